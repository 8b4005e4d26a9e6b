Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class FBSearch1
    Inherits System.Web.UI.MasterPage

#Region "Property"

    ''' <summary>
    ''' Exposes the master's controls to content pages so they can attach handlers or read values.
    ''' </summary>
    Public ReadOnly Property btnMasterSearch() As Button
        Get
            Return Me.btnSearch
        End Get
    End Property

    Public ReadOnly Property btnMasterAdd() As Button
        Get
            Return Me.btnAdd
        End Get
    End Property

    Public ReadOnly Property btnMasterUpdate() As Button
        Get
            Return Me.btnUpdate
        End Get
    End Property

    Public ReadOnly Property hMasterRID() As HtmlControls.HtmlInputHidden
        Get
            Return Me.hRID
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Runs on every load, postbacks included, so the client IDs reach the page script each time.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        JSIDInit()
    End Sub

    Private Sub JSIDInit()
        ' Passes the rendered client IDs of the add button, the update button and hRID to the
        ' page's JSIDInit script function. The IDs are quoted for single-quoted script strings.
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "JSIDInit", "JSIDInit('" & ScriptQuotes(btnAdd.ClientID) & "','" & ScriptQuotes(btnUpdate.ClientID) & "','" & ScriptQuotes(hRID.ClientID) & "');", True)
    End Sub

#Region "Methods"

    ''' <summary>
    ''' Len of Nothing is 0, so a missing or empty query calls showResult with no argument. Both
    ''' branches share one key, so only the first call in a request takes effect.
    ''' </summary>
    Public Sub ShowResult(Optional ByVal query As String = Nothing)
        If Len(query) > 0 Then
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "ShowResult", "showResult('" & ScriptQuotes(query) & "');", True)
        Else
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "ShowResult", "showResult();", True)
        End If
    End Sub

    ''' <summary>
    ''' Registers a script that writes the role's display text, ID and sector into the calling
    ''' window's form, then closes the popup or hides the frame.
    ''' </summary>
    Public Sub SelectRole(ByVal RoleID As Integer)
        Dim strExp, strID As String
        Dim strStaff, strSector, strPost As String
        Dim strScript As String = ""
        strID = ""
        strStaff = ""
        strPost = ""
        strSector = ""
        Dim strName As String = Nothing
        Dim strAka As String = Nothing
        Dim strAddress As String = Nothing
        Dim strFinancier As String = Nothing
        Dim strCategory As String = Nothing
        Dim strParent As String = Nothing
        Dim strRole As String = Nothing
        Dim strGroup As String = Nothing
        Dim strBranch As String = Nothing
        Dim strStream As String = Nothing
        Dim strSkill As String = Nothing
        Dim strAssociatedCo As String = Nothing
        Dim strType As String = Nothing
        Dim strProjectName As String = Nothing
        Dim strDetails As String = Nothing
        Dim strFinancialYears As String = Nothing
        Dim strPaymentCurrency As String = Nothing
        Dim strBudgetAmount As String = Nothing
        Dim strApprovedContracts As String = Nothing
        Dim strCurrency As String = Nothing
        Dim strOfficer As String = Nothing
        Dim strName2 As String = Nothing
        Dim strTitle As String = Nothing
        Dim strEmail As String = Nothing
        Dim strSalutation As String = Nothing
        Dim strRemark1 As String = Nothing
        Dim strRemark2 As String = Nothing
        Dim strCountryD As String = Nothing
        Dim strSectorD As String = Nothing
        Dim strAdmin As String = Nothing

        ' The role lookup fills the variables by reference; staff, post and sector are the only
        ' ones used afterwards.
        Call GetRoleDetails(RoleID, strName, strAka, strAddress, strFinancier, strCategory, strStaff, strParent, strRole, strGroup, strBranch, strStream, strSector, strPost, strSkill, strAssociatedCo, strType, strProjectName, strDetails, strFinancialYears, strPaymentCurrency, strBudgetAmount, strApprovedContracts, strCurrency, strOfficer, strName2, strTitle, strEmail, strSalutation, strRemark1, strRemark2, strCountryD, strSectorD, strAdmin, strID)

        ' type=0 gives "staff, post"; any other type gives the post alone. "Individual" posts and
        ' "&nbsp;" staff are dropped. shid=1 adds the role ID. Example: staff "HR", post
        ' "Individual", type 1, RoleID 7 and shid=1 give "HR (7)".
        strExp = ScriptQuotes(Trim(IIf(CInt(Request.QueryString("type")) = 0, IIf(strStaff <> "&nbsp;", strStaff, "") & IIf(strPost <> "Individual", ", " & strPost, ""), IIf(strPost <> "Individual", strPost, IIf(strStaff <> "&nbsp;", strStaff, ""))) & IIf(Request.QueryString("shid") = 1, " (" & RoleID & ")", "")))

        ' The target is the popup's opener, or else the grandparent of the framed page.
        strScript = "var WID;" & _
                    "if (window.parent.opener != null) {WID = window.parent.opener;} else {WID = window.parent.parent;}"

        ' The writes to Tid, hid, lid and dtb only run when the Tid element exists in the target's
        ' first form.
        strScript = strScript & "if (" & FormField(Request.QueryString("Tid")) & " != null) {" & _
                    FormField(Request.QueryString("Tid")) & ".value = '" & strExp & "';"

        strScript = strScript & FormField(Request.QueryString("hid")) & ".value = '" & ScriptQuotes(RoleID) & "';" & _
                    FormField(Request.QueryString("lid")) & ".value = '" & ScriptQuotes(strSector) & "';"

        ' When dtb is present, it receives the same display text as Tid.
        If Len(Request.QueryString("dtb")) > 0 Then
            strScript = strScript & FormField(Request.QueryString("dtb")) & ".value='" & strExp & "';"
        End If

        ' The postback uses the Tid name, encoded as a script string, as its event target.
        If Request.QueryString("PB") = "y" Then
            strScript = strScript & " WID.__doPostBack(" & HttpUtility.JavaScriptStringEncode(Request.QueryString("Tid"), True) & ",'');"
        End If

        ' The close-or-hide step runs after the guarded block, whether or not any field was found.
        strScript = strScript & "}" & _
                    "if (window.parent.opener == WID) {window.parent.close();} else {window.parent.parent.HideFrame();}"

        Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "ReturnValue", strScript, True)
    End Sub

    ''' <summary>
    ''' Yields an indexed lookup such as WID.document.forms[0]["abc"], with the name kept inside a
    ''' quoted literal.
    ''' </summary>
    Private Function FormField(ByVal name As String) As String
        Return "WID.document.forms[0][" & HttpUtility.JavaScriptStringEncode(name, True) & "]"
    End Function

#End Region

End Class
