Imports System.Web
Imports System.Web.UI.WebControls
Imports IGWebAppSecure

''' <summary>
''' Code-behind for a contact search form whose criteria are turned into numbered result sets in
''' tblCtcShortlist. Each search step inserts the matching RoleIDs for the current login under
''' SearchID = hCSID, and every later step is restricted to the rows of SearchID hCSID - 1. Criteria
''' from different sections are therefore ANDed together step by step. Rows with SearchID 0 form a
''' separate saved shortlist, which the SL buttons merge with the latest step.
''' </summary>
Public Class SearchBasic
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents rlbnNewContact As Global.IGWebAppSecure.RedirectLinkButton
    Protected WithEvents rlbnNewOrganisation As Global.IGWebAppSecure.RedirectLinkButton
    Protected WithEvents lblPageTitle As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblPageTitleCaption As Global.System.Web.UI.WebControls.Label
    Protected WithEvents pnSearch As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblSL As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbnDefault As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents ddlSearch1 As Global.iControls.iDropDownList
    Protected WithEvents txtSearch1 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlSearch2 As Global.iControls.iDropDownList
    Protected WithEvents txtSearch2 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlSearch3 As Global.iControls.iDropDownList
    Protected WithEvents txtSearch3 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlSearch4 As Global.iControls.iDropDownList
    Protected WithEvents txtSearch4 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlGroupTypes As Global.iControls.iDropDownList
    Protected WithEvents txtGroupRole As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlGroupRole As Global.iControls.iDropDownList
    Protected WithEvents ddlGroups As Global.iControls.iDropDownList
    Protected WithEvents grtbGroups As draraVelPickerGRTB
    Protected WithEvents cbxIncludeSubgroups As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents ddlGroupDepth As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlTagNames As Global.iControls.iDropDownList
    Protected WithEvents cbxGroupLeaders As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbxGroupMembers As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbxGroupNonMembers As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents rbtnRelationshipIsA As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents ddlRelationshipIsA As Global.iControls.iDropDownList
    Protected WithEvents rbtnRelationshipOf As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents ddlRelationshipOf As Global.iControls.iDropDownList
    Protected WithEvents chkIndividual As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkOrganisation As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkListIndividual As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents chkListOrganisation As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents chkAttended As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents ddlAchievements As Global.iControls.iDropDownList
    Protected WithEvents ddlResult As Global.iControls.iDropDownList
    Protected WithEvents chkNotAttend As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents ddlNotAttendAchievements As Global.iControls.iDropDownList
    Protected WithEvents btnSearch As Global.System.Web.UI.WebControls.Button
    Protected WithEvents rblSearchOptions As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents btnClearSL As Global.iControls.SingleClickConfirmationButton
    Protected WithEvents btnViewSL As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnMsgSL As Global.IGWebAppSecure.RedirectButton
    Protected WithEvents btnSMSSL As Global.IGWebAppSecure.RedirectButton
    Protected WithEvents btnSaveSL As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnRemoveSL As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnIntersectSL As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Holds the number of the latest search step as a string in the posted form, so it survives
    ''' postbacks. Each section that has criteria adds 1 to it before inserting its rows. Arithmetic
    ''' such as Value += 1 and Value &gt; 1 depends on VB converting that string to a number.
    ''' </summary>
    Protected WithEvents hCSID As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' When checked, a search with results collapses the criteria panel through UpdateDisplay. The
    ''' choice is stored in the per-login cookie along with the default criteria.
    ''' </summary>
    Protected WithEvents cbxAHide As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents btnViewTog As Global.System.Web.UI.WebControls.Button

#Region " Web Form Designer Generated Code "
    'This call is required by the Web Form Designer.
    <Global.System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    Protected WithEvents cbxSaveSL As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbxRemoveSL As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbxIntersectSL As Global.System.Web.UI.WebControls.CheckBox

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub
#End Region

    ''' <summary>
    ''' All setup runs only on the first request. On postbacks the dropdown contents, ViewState
    ''' flags and the hidden step counter carry over, and only the click handlers act.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            ' Starting at 0 makes the first search step write SearchID 1, which is the case where
            ' no previous-step join is added.
            hCSID.Value = 0
            ' Used only as the prefix of every key that UserSettings reads from or writes to the
            ' cookie.
            ViewState("CID") = "NS"
            ' Stored as a Boolean. It picks the title texts and hides the Save/Remove/Intersect
            ' buttons after a search.
            ViewState("Admin") = (Request.QueryString("Admin") = "1")
            ' Encoded for JavaScript so it can be placed inside the single-quoted literals of the
            ' onClick scripts and of SendData's startup script.
            ViewState("BP") = HttpUtility.JavaScriptStringEncode(Request.QueryString("bp"))
            ' Returning false stops the postback, so showing and hiding the panel this way is
            ' handled entirely in the browser.
            btnViewTog.Attributes.Add("onClick", "ChangeDisplay(this);return false;")
            ' Before each postback, the result frame's URL has the BP text replaced with
            ' PleaseWait.aspx. After the postback, SendData reverses this by replacing
            ' PleaseWait.aspx with BP again. The same script is attached to every button that
            ' posts back and reloads results.
            btnClearSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & ViewState("BP") & "','PleaseWait.aspx')")
            btnViewSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & ViewState("BP") & "','PleaseWait.aspx')")
            btnSaveSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & ViewState("BP") & "','PleaseWait.aspx')")
            btnRemoveSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & ViewState("BP") & "','PleaseWait.aspx')")
            btnIntersectSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & ViewState("BP") & "','PleaseWait.aspx')")
            btnSearch.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & ViewState("BP") & "','PleaseWait.aspx')")

            ' Each of the four category lists shows the same entries, so any slot can search any
            ' category. The 'tlk|' and 'tfn|' prefixes built here are the format
            ' BuildSearchCriteria parses from SelectedValue. A 'tfn|' entry carries the field name
            ' and then its numeric FieldType. The constant DispOrder of 200 sorts all custom
            ' fields as one block, ordered by name within it. The session's recipient string is
            ' appended as an extra join condition on the security table.
            ddlSearch1.ConnectionString = ConnStr
            ddlSearch1.SQLString = "SELECT LookupKey as dtf, 'tlk|' + Description as dvf, DispOrder FROM tblCtcLookup WHERE LookupCat = 'ContactSearch' UNION ALL " & _
                    "SELECT FN.FieldName as dtf, 'tfn|' + FN.FieldName + '|' + CAST(FieldType as nvarchar) as dvf, 200 as DispOrder FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName AND Permission = " & Permission.View & " AND " & Session("recipientstring") & _
                    " ORDER BY DispOrder, dtf"
            ddlSearch2.ConnectionString = ConnStr
            ddlSearch2.SQLString = "SELECT LookupKey as dtf, 'tlk|' + Description as dvf, DispOrder FROM tblCtcLookup WHERE LookupCat = 'ContactSearch' UNION ALL " & _
                                    "SELECT FN.FieldName as dtf, 'tfn|' + FN.FieldName + '|' + CAST(FieldType as nvarchar) as dvf, 200 as DispOrder FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName AND Permission = " & Permission.View & " AND " & Session("recipientstring") & _
                                    " ORDER BY DispOrder, dtf"
            ddlSearch3.ConnectionString = ConnStr
            ddlSearch3.SQLString = "SELECT LookupKey as dtf, 'tlk|' + Description as dvf, DispOrder FROM tblCtcLookup WHERE LookupCat = 'ContactSearch' UNION ALL " & _
                                    "SELECT FN.FieldName as dtf, 'tfn|' + FN.FieldName + '|' + CAST(FieldType as nvarchar) as dvf, 200 as DispOrder FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName AND Permission = " & Permission.View & " AND " & Session("recipientstring") & _
                                    " ORDER BY DispOrder, dtf"
            ddlSearch4.ConnectionString = ConnStr
            ddlSearch4.SQLString = "SELECT LookupKey as dtf, 'tlk|' + Description as dvf, DispOrder FROM tblCtcLookup WHERE LookupCat = 'ContactSearch' UNION ALL " & _
                                    "SELECT FN.FieldName as dtf, 'tfn|' + FN.FieldName + '|' + CAST(FieldType as nvarchar) as dvf, 200 as DispOrder FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName AND Permission = " & Permission.View & " AND " & Session("recipientstring") & _
                                    " ORDER BY DispOrder, dtf"
            ddlTagNames.ConnectionString = ConnStr

            ddlGroupTypes.ConnectionString = ConnStr
            ' Only group types that have a tblCtcRoleGDA row matching the condition from
            ' GetRolecipientString2 for the Requestor role are listed.
            ddlGroupTypes.SQLString = "SELECT DISTINCT GroupType FROM tblCtcGroups G INNER JOIN tblCtcRoleGDA GDA ON G.GroupID = GDA.GroupID AND " & GetRolecipientString2("RoleID", iGlobal.iGlobalRoleID.Requestor)

            ddlGroups.ConnectionString = ConnStr
            ' The LEFT OUTER JOIN keeps groups that have no hierarchy row; ISNULL then falls back
            ' to GroupName for them. DISTINCT collapses repeats, but a group whose parent links
            ' carry different ChildLabels still appears once per label.
            ddlGroups.SQLString = "SELECT DISTINCT ISNULL(ChildLabel,GroupName) AS Label, G.GroupID " & _
                                  "FROM tblCtcGroups G LEFT OUTER JOIN tblCtcGroupHierarchy GH ON G.GroupID = GH.ChildGroupID " & _
                                  "INNER JOIN tblCtcRoleGDA GDA ON G.GroupID = GDA.GroupID AND " & GetRolecipientString2("RoleID", iGlobal.iGlobalRoleID.Requestor)

            ddlGroupRole.ConnectionString = ConnStr
            ddlGroupRole.SQLString = "SELECT RoleName FROM vwCtcGroupRoleName ORDER BY RoleName"

            ' Whether a TagNameMask lookup row exists decides whether tags are displayed by their
            ' masked role text or by their plain name.
            Dim sSQL As String = "SELECT LookupKey FROM tblCtcLookup WHERE LookupCat='TagNameMask'"
            With ddlTagNames
                ' A missing or null scalar becomes False, which selects the plain TagName query.
                Dim HasMask As Boolean = NZBool(ExecSQLScalar(sSQL, 240, False, ""), False)
                If HasMask Then
                    ' The display text comes from MaskRole, which ISNULL falls back to TagName
                    ' when the view has no match. In both queries, tags used by group roles are
                    ' excluded.
                    .DataTextField = "MaskRole"
                    .SQLString = "SELECT TN.TagName,ISNULL(MaskRole,TN.TagName) as MaskRole FROM tblCtcTagNames TN " & _
                        "LEFT OUTER JOIN vwCtcMaskRoleTagName ON TN.TagName = vwCtcMaskRoleTagName.TagName " & _
                        "WHERE TN.TagName NOT IN (SELECT DISTINCT TagName FROM tblCtcGroupRoles) ORDER BY TN.DispOrder"
                Else
                    .SQLString = "SELECT TN.TagName FROM tblCtcTagNames TN WHERE TN.TagName NOT IN (SELECT DISTINCT TagName FROM tblCtcGroupRoles) ORDER BY TN.DispOrder"
                End If
            End With

            ' Both relationship lists offer the same RelKeyAB values. The two search directions
            ' differ only in which side of vwCtcRelationship is matched to the previous step.
            Dim sSQLRelation As String = "SELECT DISTINCT RelKeyAB FROM tblCtcRelationSetUp ORDER BY RelKeyAB"
            ddlRelationshipIsA.ConnectionString = ConnStr
            ddlRelationshipIsA.SQLString = sSQLRelation
            ddlRelationshipOf.ConnectionString = ConnStr
            ddlRelationshipOf.SQLString = sSQLRelation
            ' Populate runs only after every ConnectionString and SQLString above is set. Each
            ' list gets a leading prompt item with an empty value. The Len(SelectedValue) > 0
            ' tests throughout the page treat that empty value as "no criterion".
            ddlSearch1.Populate(True, "Select Search Category", "")
            ddlSearch2.Populate(True, "Select Search Category", "")
            ddlSearch3.Populate(True, "Select Search Category", "")
            ddlSearch4.Populate(True, "Select Search Category", "")
            ddlTagNames.Populate(True, "Select a role tag ", "")
            ddlGroupTypes.Populate(True, "Select a group type", "")
            ddlGroups.Populate(True, "Select a group", "")
            ddlGroupRole.Populate(True, "Select a RoleName", "")
            ddlRelationshipIsA.Populate(True, "Select a relation", "")
            ddlRelationshipOf.Populate(True, "Select a relation", "")

            ' The value is LookupKey, but Achievement_SearchSQL matches Subject against
            ' SelectedItem.Text. The Description text is therefore what actually filters.
            ddlAchievements.SQLString = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat= N'Milestone' ORDER BY DispOrder, Description"
            ddlAchievements.ConnectionString = ConnStr
            ddlAchievements.DataTextField = "Description"
            ddlAchievements.DataValueField = "LookupKey"
            ddlAchievements.Populate(True, "- Select an achievement -", "")

            ddlNotAttendAchievements.SQLString = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat= N'Milestone' ORDER BY DispOrder, Description"
            ddlNotAttendAchievements.ConnectionString = ConnStr
            ddlNotAttendAchievements.DataTextField = "Description"
            ddlNotAttendAchievements.DataValueField = "LookupKey"
            ddlNotAttendAchievements.Populate(True, "- Select an achievement -", "")

            'populate result codes
            ddlResult.SQLString = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = N'MilestoneStatus' ORDER BY DispOrder, Description"
            ddlResult.ConnectionString = ConnStr
            ddlResult.DataValueField = "LookupKey"
            ddlResult.DataTextField = "Description"
            ' Leaving "Any" selected gives an empty value, so Achievement_SearchSQL uses Misc LIKE
            ' '%' instead of a specific result.
            ddlResult.Populate(True, "Any", "")

            lblPageTitle.Text = IIf(ViewState("Admin"), "Contact Administration", "Search Contact Database")
            lblPageTitleCaption.Text = IIf(ViewState("Admin"), "Manage your contacts here", "Search through your contacts")
            ' This must run after the Populate calls, because restoring a SelectedValue needs that
            ' item to already be in the list.
            UserSettings(False)
            ' With hCSID at 0, this deletes every numbered search step for this login and keeps
            ' the SearchID 0 shortlist.
            ResetSearch()
            GenerateSLCount()
        End If
    End Sub
    ''' <summary>
    ''' Shows how many saved shortlist rows (SearchID 0) this login has, using GetNextNo2 minus 1 as
    ''' btnSearch_Click does. The label text is later read back with NZInt to decide whether an
    ''' empty shortlist should keep the panel visible.
    ''' </summary>
    Private Sub GenerateSLCount()
        lblSL.Text = GetNextNo2("Count(LoginID)", "tblCtcShortlist", "WHERE (LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID() & " AND SearchID = 0)") - 1
    End Sub
    ''' <summary>
    ''' Rebuilds the result frame's URL and reloads it. A CSID above 0 appends csid=CSID. A CSID of
    ''' 0 appends nothing. The default -1 appends csid=0, which btnViewSL_Click uses for the saved
    ''' shortlist. The script cuts the query off the current result URL, swaps PleaseWait.aspx back
    ''' to BP, and adds the SearchBar frame's query string. If no '?' remains, the first '&amp;'
    ''' becomes '?'. For example, an empty bar query with CSID 3 gives base&amp;csid=3, which
    ''' becomes base?csid=3. location.replace avoids adding a history entry.
    ''' </summary>
    Private Sub SendData(Optional ByVal CSID As Integer = -1, Optional ByVal Hide As Boolean = False)
        UpdateDisplay(Hide)
        If CSID <> -1 Then
            ClientScript.RegisterStartupScript(Me.GetType(), "ShowResult", "<script>var newpage = window.parent.frames['SearchResult'].document.location.href.replace(/^([^?]+)\?.+$/,'$1').replace('PleaseWait.aspx','" & ViewState("BP") & "') + window.parent.frames['SearchBar'].document.location.search" & IIf(CSID > 0, " + '&csid=" & CSID & "'", "") & _
                ";window.parent.frames['SearchResult'].document.location.replace((newpage.indexOf('?')==-1)?newpage.replace(/\&/,'?'):newpage);</script>")
        Else
            ClientScript.RegisterStartupScript(Me.GetType(), "ShowResult", "<script>var newpage = window.parent.frames['SearchResult'].document.location.href.replace(/^([^?]+)\?.+$/,'$1').replace('PleaseWait.aspx','" & ViewState("BP") & "') + window.parent.frames['SearchBar'].document.location.search + '&csid=0';window.parent.frames['SearchResult'].document.location.replace((newpage.indexOf('?')==-1)?newpage.replace(/\&/,'?'):newpage);</script>")
        End If
    End Sub
    ''' <summary>
    ''' Hiding also shrinks the parent page's frmTop element to a height of 66 through a startup
    ''' script. The show branch only resets the button text and removes the display style.
    ''' </summary>
    Private Sub UpdateDisplay(Optional ByVal hide As Boolean = False)
        If hide Then
            btnViewTog.Text = "Show"
            pnSearch.Style.Add("display", "none")
            ClientScript.RegisterStartupScript(Me.GetType(), "HidePanel", "<script>window.parent.document.getElementById('frmTop').style.height='66';</script>")
        Else
            btnViewTog.Text = "Hide"
            pnSearch.Style.Remove("display")
        End If
    End Sub
    ''' <summary>
    ''' Deletes this login's step rows numbered above the current hCSID. The strict &gt; means the
    ''' saved shortlist at SearchID 0 is never touched. Called with hCSID 0, it clears every step.
    ''' </summary>
    Private Sub ResetSearch()
        Dim sSQL As String = "DELETE FROM tblCtcShortlist WHERE (SearchID > " & NZInt(hCSID.Value, 0) & ") AND LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID()
        ExecSQLNonQuery(sSQL, 240, False, "")
    End Sub
    ''' <summary>
    ''' Save writes the current criteria into a per-login cookie. Otherwise the criteria are
    ''' restored from that cookie, or set to default categories when there is no cookie. On Error
    ''' Resume Next skips any failing line, for example a stored value that is no longer in a list,
    ''' and carries on with the next one.
    ''' </summary>
    Private Sub UserSettings(ByVal Save As Boolean)
        On Error Resume Next

        If Save Then
            Dim objCookie As HttpCookie = Request.Cookies("draraVel" & IGWebAppSecure.Main.GetCurrentLoginID)
            If objCookie Is Nothing Then
                objCookie = New HttpCookie("draraVel" & IGWebAppSecure.Main.GetCurrentLoginID)
            End If
            ' Keys are the CID prefix plus a slot name, such as NSdd1 or NStb3. The cookie is
            ' created if missing, then re-sent with a 50-year expiry.
            objCookie.Values.Item(ViewState("CID") & "dd1") = ddlSearch1.SelectedValue
            objCookie.Values.Item(ViewState("CID") & "dd2") = ddlSearch2.SelectedValue
            objCookie.Values.Item(ViewState("CID") & "dd3") = ddlSearch3.SelectedValue
            objCookie.Values.Item(ViewState("CID") & "dd4") = ddlSearch4.SelectedValue
            objCookie.Values.Item(ViewState("CID") & "tb1") = txtSearch1.Text
            objCookie.Values.Item(ViewState("CID") & "tb2") = txtSearch2.Text
            objCookie.Values.Item(ViewState("CID") & "tb3") = txtSearch3.Text
            objCookie.Values.Item(ViewState("CID") & "tb4") = txtSearch4.Text
            objCookie.Values.Item(ViewState("CID") & "dd5") = ddlTagNames.SelectedValue
            objCookie.Values.Item(ViewState("CID") & "cbxa") = cbxAHide.Checked
            objCookie.Expires = DateTime.Now.AddYears(50)
            Response.Cookies.Add(objCookie)
        Else
            Dim objCookie As HttpCookie = Request.Cookies("draraVel" & IGWebAppSecure.Main.GetCurrentLoginID)
            If Not objCookie Is Nothing Then
                ddlSearch1.SelectedValue = objCookie.Values.Item(ViewState("CID") & "dd1")
                ddlSearch2.SelectedValue = objCookie.Values.Item(ViewState("CID") & "dd2")
                ddlSearch3.SelectedValue = objCookie.Values.Item(ViewState("CID") & "dd3")
                ddlSearch4.SelectedValue = objCookie.Values.Item(ViewState("CID") & "dd4")
                txtSearch1.Text = objCookie.Values.Item(ViewState("CID") & "tb1")
                txtSearch2.Text = objCookie.Values.Item(ViewState("CID") & "tb2")
                txtSearch3.Text = objCookie.Values.Item(ViewState("CID") & "tb3")
                txtSearch4.Text = objCookie.Values.Item(ViewState("CID") & "tb4")
                ddlTagNames.SelectedValue = objCookie.Values.Item(ViewState("CID") & "dd5")
                cbxAHide.Checked = objCookie.Values.Item(ViewState("CID") & "cbxa")
            Else
                ' With no cookie, each slot is preset by exact item text. A slot whose text is not
                ' found keeps the empty prompt item.
                Dim li As ListItem
                li = ddlSearch1.Items.FindByText("Name")
                If Not (li Is Nothing) Then
                    ddlSearch1.SelectedValue = li.Value
                End If
                li = ddlSearch2.Items.FindByText("Organisation")
                If Not (li Is Nothing) Then
                    ddlSearch2.SelectedValue = li.Value
                End If
                li = ddlSearch3.Items.FindByText("Tel")
                If Not (li Is Nothing) Then
                    ddlSearch3.SelectedValue = li.Value
                End If
                li = ddlSearch4.Items.FindByText("Email")
                If Not (li Is Nothing) Then
                    ddlSearch4.SelectedValue = li.Value
                End If
            End If
            objCookie = Nothing
        End If
    End Sub
    ''' <summary>
    ''' The integer 1 converts to True, so this saves the current criteria as this login's defaults.
    ''' The panel is then shown again.
    ''' </summary>
    Private Sub lbnDefault_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnDefault.Click
        UserSettings(1)
        UpdateDisplay()
    End Sub
    ''' <summary>
    ''' Builds one search step from the four category/text pairs and inserts the matching roles. It
    ''' returns ExecSQLNonQuery's result, or 0 when nothing was inserted because no criteria
    ''' applied.
    ''' </summary>
    Private Function Contact_SearchSQL() As Integer
        Dim sSQL As String = ""
        Dim sWhere As String = ""
        Dim sWhere2 As String = ""
        Dim sSearchSQL As String = ""

        ' This is the same test btnSearch_Click uses. The step number only advances when at least
        ' one pair has both a category and text.
        If (Len(ddlSearch1.SelectedValue) > 0 And Trim(txtSearch1.Text) <> "") Or (Len(ddlSearch2.SelectedValue) > 0 And Trim(txtSearch2.Text) <> "") Or (Len(ddlSearch3.SelectedValue) > 0 And Trim(txtSearch3.Text) <> "") Or (Len(ddlSearch4.SelectedValue) > 0 And Trim(txtSearch4.Text) <> "") Then
            hCSID.Value += 1
            For i As Integer = 1 To 4
                ' The controls are found by ID, so the names ddlSearch1–4 and txtSearch1–4 must
                ' stay as they are.
                Dim g As System.Web.UI.WebControls.DropDownList = CType(Me.Page.FindControl("ddlSearch" & i), System.Web.UI.WebControls.DropDownList)
                Dim t As System.Web.UI.WebControls.TextBox = CType(Me.Page.FindControl("txtSearch" & i), System.Web.UI.WebControls.TextBox)
                ' The decoded, trimmed text is written back into the box, so the user sees exactly
                ' what was searched.
                t.Text = Trim(Server.UrlDecode(t.Text))
                If Len(g.SelectedValue) > 0 And Len(t.Text) > 0 Then
                    Dim strindividual As Boolean = False
                    Dim SearchParam As String = g.SelectedValue
                    ' A value starting with '=' is stripped of it and requests an exact match: the
                    ' search text is sent as "=" plus the text and is not split into words.
                    If Left(SearchParam, 1) = "=" Then
                        strindividual = True
                        SearchParam = Mid(SearchParam, 2)
                    End If
                    ' Dates and text containing "" (two double quotes), =, > or < are passed
                    ' through whole. Any other text is split on spaces, and each word becomes a
                    ' separate ANDed criterion. For example, "John Smith" adds one condition for
                    ' "John" and one for "Smith".
                    If IsDate(t.Text) Or InStr(t.Text, """""") > 0 Or InStr(t.Text, "=") > 0 Or InStr(t.Text, ">") > 0 Or InStr(t.Text, "<") > 0 Then

                        BuildSearchCriteria(SearchParam, t.Text, sSearchSQL, sWhere2)
                    ElseIf strindividual Then
                        BuildSearchCriteria(SearchParam, "=" & t.Text, sSearchSQL, sWhere2)
                    Else
                        Dim strThisArray() As String = Split(t.Text, " ")
                        For j As Integer = 0 To UBound(strThisArray)
                            If Len(Trim(strThisArray(j))) > 0 Then BuildSearchCriteria(SearchParam, Trim(strThisArray(j)), sSearchSQL, sWhere2)
                        Next
                    End If
                End If
            Next
            ' The criteria select persons, so the insert below takes every role of a matching
            ' person, not only the role whose data matched.
            sWhere = "(SELECT PersonID FROM vwCtcProles WHERE " & sSearchSQL & ")"
        End If
        If Len(sSearchSQL) > 0 Then
            ' From step 2 onward, this text is appended after the subquery's closing parenthesis,
            ' so it lands in the outer WHERE. Together with the INNER JOIN on tblCtcShortlist, it
            ' keeps only roles in the previous step. For example, when hCSID is 3, roles must be
            ' in SearchID 2.
            If hCSID.Value > 1 Then sWhere &= " AND tblCtcShortlist.LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID() & " AND SearchID=" & NZInt(hCSID.Value - 1, 0)
            sSQL = "INSERT INTO tblCtcShortlist (LoginID,RoleID,SearchID) " & _
                   "SELECT " & IGWebAppSecure.Main.GetCurrentLoginID() & ",vwCtcPRoles.RoleID," & NZInt(hCSID.Value, 0) & " FROM vwCtcPRoles " & _
                   IIf(hCSID.Value > 1, " INNER JOIN tblCtcShortlist ON vwCtcPRoles.RoleID=tblCtcShortlist.RoleID", "") & _
                   " WHERE PersonID IN " & sWhere
            Return ExecSQLNonQuery(sSQL, 240, False, "")
        End If
    End Function
    ''' <summary>
    ''' Appends one condition to strWhere. A 'tlk|' value lists '|'-separated fields, and
    ''' GetStrWhere matches them with LIKE. A 'tfn|' or 'fns|' value holds a field name and a
    ''' FieldType number, searched through tblCtcRoleData; 'tfn|' matches the name exactly and
    ''' 'fns|' with LIKE. Any other prefix adds nothing.
    ''' </summary>
    Private Sub BuildSearchCriteria(ByVal SearchParam As String, ByVal SearchFor As String, ByRef strWhere As String, ByRef strWhere2 As String)
        '-- When a new fieldtype is added to the search, decide which field(s) to search from the tblCtcFieldNames FieldNames field, tblCtcFieldNames FieldType and the tblCtcRoleData FieldNames field.
        Dim arr() As String
        Select Case Left(SearchParam, 4)
            Case "tlk|"
                '-- combining a lookup-based field. tblCtcRoleData FieldNames will be comma-sep List
                strWhere &= IIf(strWhere <> "", " AND ", "") & GetStrWhere(Split(Right(SearchParam, Len(SearchParam) - 4), "|"), SearchFor, draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBStringN, False)
            Case "tfn|", "fns|"
                '-- combining a text-based field. tblCtcRoleData FieldNames will be the exact fields to search
                arr = Split(Right(SearchParam, Len(SearchParam) - 4), "|")
                strWhere2 &= IIf(strWhere2 <> "", " AND ", "") & "(FieldName " & IIf(Left(SearchParam, 4) = "tfn|", "=", "LIKE") & " " & SQLQuotes2(arr(0), DBType.DBStringN) & " AND "
                ' Type 1 is compared as a date and types 2 and 3 as numbers. Type 5 removes
                ' spaces, '*' and '/' from both the stored data and the search text before the
                ' LIKE match. Every other type turns spaces into '%' wildcards.
                Select Case NZInt(arr(1), 0)
                    Case 1
                        strWhere2 &= GetStrWhere(Split("FieldData", "|"), SearchFor, draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBDateTime, True)

                    Case 2, 3
                        strWhere2 &= GetStrWhere(Split("FieldData", "|"), SearchFor, draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBNumeric, True)

                    Case 5
                        strWhere2 &= GetStrWhere(Split("REPLACE(REPLACE(REPLACE(FieldData,' ',''),'*',''),'/','')", "|"), Trim(Replace(Replace(Replace(SearchFor, "/", ""), " ", ""), "*", "")), draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBStringN, False)
                    Case Else
                        strWhere2 &= GetStrWhere(Split("FieldData", "|"), Replace(SearchFor, " ", "%"), draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBStringN, False)

                End Select
                strWhere2 &= ")"
                ' Each field condition is moved into its own RoleID IN subquery and strWhere2 is
                ' cleared. Two words on the same field thus become two ANDed subqueries, and each
                ' may match a different tblCtcRoleData row of the role.
                If strWhere2 <> "" Then
                    strWhere &= IIf(strWhere <> "", " AND ", "") & "(vwCtcPRoles.RoleID IN (SELECT RoleID FROM tblCtcRoleData WHERE " & strWhere2 & "))"
                    strWhere2 = ""
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Builds one step from the role tag or the group criteria. When a role tag is chosen, it alone
    ''' decides the step and the group type, group, role name and membership options are ignored.
    ''' Otherwise all of those are ANDed. Returns 0 if nothing was inserted.
    ''' </summary>
    Private Function Group_SearchSQL() As Integer
        Dim sSQL As String = ""
        Dim sSWhere As String = ""
        Dim sWhere As String
        Dim sWhere2 As String


        If Len(ddlTagNames.SelectedValue) > 0 Or Len(ddlGroupTypes.SelectedValue) > 0 Or _
            NZInt(grtbGroups.GroupID, 0) > 0 Or _
            Len(ddlGroupRole.SelectedValue) > 0 Or cbxGroupLeaders.Checked Or cbxGroupMembers.Checked Or cbxGroupNonMembers.Checked Then

            hCSID.Value += 1
            sWhere = ""
            sWhere2 = ""
            If Len(ddlTagNames.SelectedValue) > 0 Then
                ' From step 2 onward, the tag lookup joins tblCtcShortlist on the previous step,
                ' so only roles already in that step can match.
                sSWhere = "(vwCtcProles.RoleID IN (SELECT DISTINCT RT.RoleID FROM tblCtcRoleTags RT " & _
                            IIf(hCSID.Value > 1, "INNER JOIN tblCtcShortlist SL on RT.RoleID=SL.RoleID AND SL.LoginID=" & GetCurrentLoginID() & " AND SL.SearchID=" & NZInt(hCSID.Value - 1, 0), "") & _
                            " WHERE  RT.TagName=" & SQLQuotes2(ddlTagNames.SelectedValue, DBType.DBStringN) & "))"
            Else
                If Len(ddlGroupTypes.SelectedValue) > 0 Then sWhere = "G.GroupType = " & SQLQuotes2(ddlGroupTypes.SelectedValue, DBType.DBStringN)
                If Len(ddlGroupRole.SelectedValue) > 0 Then sWhere &= IIf(sWhere <> "", " AND ", "") & "GR.RoleName=" & SQLQuotes2(ddlGroupRole.SelectedValue, DBType.DBStringN)
                ' Without "include subgroups", only layout rows with Matrix = 0 under the chosen
                ' parent count. With it, the comparison text from GetGroupDepthCondition follows
                ' "GL.Matrix".
                If NZInt(grtbGroups.GroupID, 0) > 0 Then sWhere &= IIf(sWhere <> "", " AND ", "") & "GL.ParentGroupID = " & SQLQuotes(grtbGroups.GroupID, DBType.DBStringN) & " AND " & IIf(cbxIncludeSubgroups.Checked, "GL.Matrix " & GetGroupDepthCondition(), "GL.Matrix = 0")
                If (cbxGroupLeaders.Checked Or cbxGroupMembers.Checked Or cbxGroupNonMembers.Checked) Then
                    ' Each ticked box adds " OR test", and Mid(..., 5) drops the leading
                    ' four-character " OR ". For example, Leaders plus Non-members gives
                    ' "(GR.GroupRoleBitMask & 4 = 4 OR GR.GroupRoleBitMask & 6 = 0)". The & 6 = 0
                    ' test means neither the 2 bit nor the 4 bit is set.
                    If cbxGroupLeaders.Checked Then sWhere2 &= " OR GR.GroupRoleBitMask & 4 = 4"
                    If cbxGroupMembers.Checked Then sWhere2 &= " OR GR.GroupRoleBitMask & 2 = 2"
                    If cbxGroupNonMembers.Checked Then sWhere2 &= " OR GR.GroupRoleBitMask & 6 = 0"
                    sWhere &= IIf(sWhere <> "", " AND ", "") & "(" & Mid(sWhere2, 5) & ")"
                End If
                If Len(sWhere) > 0 Then
                    ' From step 2 onward, this adds a LoginID/SearchID filter for the previous
                    ' step, used together with the tblCtcShortlist join added to the FROM clause
                    ' below.
                    sWhere &= IIf(hCSID.Value > 1, "AND (LoginID= " & _
                                    IGWebAppSecure.Main.GetCurrentLoginID() & " AND SearchID = " & NZInt(hCSID.Value - 1, 0) & ")", "")
                    sSWhere = "(vwCtcProles.RoleID IN (SELECT DISTINCT RT.RoleID FROM tblCtcGroupsLayout GL " & _
                            "INNER JOIN tblCtcGroups G ON GL.ChildGroupID = G.GroupID " & _
                            "INNER JOIN tblCtcGroupRoles GR ON G.GroupID = GR.GroupID " & _
                            "INNER JOIN tblCtcRoleTags RT ON GR.TagName = RT.TagName " & _
                            IIf(hCSID.Value > 1, "INNER JOIN tblCtcShortlist SL on RT.RoleID=SL.RoleID", "") & _
                            " WHERE  " & sWhere & "))"
                End If
            End If
        End If
        If Len(sSWhere) > 0 Then
            sSQL = "INSERT INTO tblCtcShortlist (LoginID,RoleID,SearchID) " & _
                   "SELECT " & IGWebAppSecure.Main.GetCurrentLoginID() & " ,RoleID," & NZInt(hCSID.Value, 0) & _
                   "  FROM vwCtcPRoles WHERE" & sSWhere
            Return ExecSQLNonQuery(sSQL, 240, False, "")
        End If
    End Function

    ''' <summary>
    ''' Returns the selected depth item's value as SQL comparison text placed after "GL.Matrix". The
    ''' dropdown's values must therefore be valid comparisons. With no matching item, it gives "=
    ''' 0", the same as not including subgroups.
    ''' </summary>
    Private Function GetGroupDepthCondition() As String
        Dim li As ListItem = ddlGroupDepth.Items.FindByValue(ddlGroupDepth.SelectedValue)
        If li Is Nothing Then Return "= 0"
        Return li.Value
    End Function

    ''' <summary>
    ''' Builds one step from the "is a" or "of" relationship. sWhere holds a complete SELECT that is
    ''' placed directly after the INSERT column list. "Is a" limits RoleID_A to the previous step,
    ''' and "of" limits RoleID_B. If both radios are checked, the counter advances twice and the
    ''' second query replaces the first.
    ''' </summary>
    Private Function Relationship_SearchSQL() As Integer
        Dim sWhere, sSQL As String
        sWhere = ""
        sSQL = ""
        If rbtnRelationshipIsA.Checked And Len(ddlRelationshipIsA.SelectedValue) > 0 Then
            hCSID.Value += 1
            sWhere = "SELECT DISTINCT " & IGWebAppSecure.Main.GetCurrentLoginID() & ",RoleID," & NZInt(hCSID.Value, 0) & " FROM vwCtcRelationship WHERE RelKeyAB=" & SQLQuotes(NZStr(ddlRelationshipIsA.SelectedValue, ""), DBType.DBStringN) & _
                IIf(hCSID.Value > 1, " AND RoleID_A IN (SELECT RoleID FROM tblCtcShortlist WHERE LoginID=" & IGWebAppSecure.Main.GetCurrentLoginID() & " AND SearchID = " & NZInt(hCSID.Value - 1, 0) & ")", "")
        End If
        If rbtnRelationshipOf.Checked And Len(ddlRelationshipOf.SelectedValue) > 0 Then
            hCSID.Value += 1
            sWhere = "SELECT DISTINCT " & IGWebAppSecure.Main.GetCurrentLoginID() & ",RoleID," & NZInt(hCSID.Value, 0) & " FROM vwCtcRelationship WHERE RelKeyAB=" & SQLQuotes(NZStr(ddlRelationshipOf.SelectedValue, ""), DBType.DBStringN) & _
                IIf(hCSID.Value > 1, " AND RoleID_B IN (SELECT RoleID FROM tblCtcShortlist WHERE LoginID=" & IGWebAppSecure.Main.GetCurrentLoginID() & " AND SearchID = " & NZInt(hCSID.Value - 1, 0) & ")", "")
        End If

        If Len(sWhere) > 0 Then
            sSQL = "INSERT INTO tblCtcShortlist (LoginID,RoleID,SearchID)" & sWhere
            Return ExecSQLNonQuery(sSQL, 240, False, "")
        End If
    End Function
    ''' <summary>
    ''' Builds one step from achievements. "Attended" keeps roles with a contacted-details row whose
    ''' Subject and Misc match the chosen texts. "Not attended" keeps roles with no such Subject.
    ''' When both are set, they are ANDed. The step counter advances once if either applies.
    ''' </summary>
    Private Function Achievement_SearchSQL() As Integer

        Dim sWhereAtt As String = ""
        Dim sWhereNot As String = ""
        Dim sSQL As String = ""
        Dim sAchSQL As String
        Dim sNoSQL As String

        If chkAttended.Checked And Len(ddlAchievements.SelectedValue) > 0 Or chkNotAttend.Checked And Len(ddlNotAttendAchievements.SelectedValue) > 0 Then hCSID.Value += 1

        If chkAttended.Checked And Len(ddlAchievements.SelectedValue) > 0 Then
            sAchSQL = "SELECT DISTINCT vwCtcContactedDetails.RoleID " &
                        "FROM vwCtcContactedDetails" & _
                            IIf(hCSID.Value > 1, " INNER JOIN tblCtcShortlist ON vwCtcContactedDetails.RoleID=tblCtcShortlist.RoleID", "") & _
                        " WHERE Subject=" & SQLQuotes(ddlAchievements.SelectedItem.Text, DBType.DBStringN) & _
                        " AND Misc LIKE " & IIf(Len(ddlResult.SelectedValue) > 0, SQLQuotes(ddlResult.SelectedItem.Text, DBType.DBStringN), "'%'") & _
                              IIf(hCSID.Value > 1, " AND LoginID=" & IGWebAppSecure.Main.GetCurrentLoginID() & _
                                " AND SearchID=" & hCSID.Value - 1, "")
            sWhereAtt = "RoleID IN (" & sAchSQL & ")"
        End If

        If chkNotAttend.Checked And Len(ddlNotAttendAchievements.SelectedValue) > 0 Then
            sNoSQL = "SELECT DISTINCT vwCtcContactedDetails.RoleID " &
                        "FROM vwCtcContactedDetails" & _
                            IIf(hCSID.Value > 1, " INNER JOIN tblCtcShortlist ON vwCtcContactedDetails.RoleID=tblCtcShortlist.RoleID", "") & _
                        " WHERE Subject=" & SQLQuotes(ddlNotAttendAchievements.SelectedItem.Text, DBType.DBStringN) & _
                              IIf(hCSID.Value > 1, " AND LoginID=" & IGWebAppSecure.Main.GetCurrentLoginID() & _
                                " AND SearchID=" & hCSID.Value - 1, "")
            ' NOT IN on its own would also admit roles outside the chain. From step 2 onward, the
            ' extra IN clause keeps the result within the previous step.
            sWhereNot = "RoleID NOT IN (" & sNoSQL & ")" & IIf(hCSID.Value > 1, " AND RoleID IN (SELECT RoleID FROM tblCtcShortlist WHERE LoginID=" & IGWebAppSecure.Main.GetCurrentLoginID() & " AND SearchID=" & hCSID.Value - 1 & ")", "")
        End If

        ' sWhereAtt always ends with ")", so joining it with "AND " without a leading space still
        ' gives ")AND RoleID NOT IN ...".
        Dim sWhere As String = sWhereAtt & IIf(Len(sWhereAtt) > 0 And Len(sWhereNot) > 0, "AND ", "") & sWhereNot

        If Len(sWhere) > 0 Then
            sSQL = "INSERT INTO tblCtcShortlist (LoginID,RoleID,SearchID) " & _
                    "SELECT " & IGWebAppSecure.Main.GetCurrentLoginID() & ",RoleID," & NZInt(hCSID.Value, 0) & _
                    " FROM vwCtcProles WHERE " & sWhere
            Return ExecSQLNonQuery(sSQL, 240, False, "")
        End If

    End Function

    ''' <summary>
    ''' Runs only when some criterion is set. It then runs the four step builders in a fixed order,
    ''' and each non-empty section narrows the one before it. For example, a name search plus a role
    ''' tag writes step 1 for the name and step 2 for tag holders within step 1, and the results
    ''' show step 2.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click

        If (Len(ddlSearch1.SelectedValue) > 0 And Trim(txtSearch1.Text) <> "") Or (Len(ddlSearch2.SelectedValue) > 0 And Trim(txtSearch2.Text) <> "") Or (Len(ddlSearch3.SelectedValue) > 0 And Trim(txtSearch3.Text) <> "") Or (Len(ddlSearch4.SelectedValue) > 0 And Trim(txtSearch4.Text) <> "") Or
                (Len(ddlTagNames.SelectedValue) > 0) Or
            (Len(ddlGroupTypes.SelectedValue) > 0 Or
             NZInt(grtbGroups.GroupID, 0) > 0 Or
             Len(ddlGroupRole.SelectedValue) > 0 Or cbxGroupLeaders.Checked Or cbxGroupMembers.Checked Or cbxGroupNonMembers.Checked) Or
            ((rbtnRelationshipIsA.Checked And Len(ddlRelationshipIsA.SelectedValue) > 0) Or (rbtnRelationshipOf.Checked And Len(ddlRelationshipOf.SelectedValue) > 0)) Or
            (chkAttended.Checked And Len(ddlAchievements.SelectedValue) > 0) Or
            (chkNotAttend.Checked And Len(ddlNotAttendAchievements.SelectedValue) > 0) Then

            ' A value of 1 means start a new search: all steps are cleared and numbering restarts
            ' at 1. Any other option keeps the existing steps and chains the new criteria onto the
            ' current hCSID.
            If rblSearchOptions.SelectedValue = 1 Then
                hCSID.Value = 0
                ResetSearch()
            End If

            Contact_SearchSQL()
            Group_SearchSQL()
            Relationship_SearchSQL()
            Achievement_SearchSQL()

            ' For users who are not contact admins, the stored procedure gets the login and the
            ' final step number after all inserts. What it changes is decided by the procedure.
            If Not IsContactAdmin() Then
                Dim sSQL As String = "EXEC dbo.spCtc_SearchContacts " & NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0) & " ," & NZInt(hCSID.Value, 0)
                ExecSQLNonQuery(sSQL, 240, False, "")
            End If


            ' Counts the final step's rows, using the same GetNextNo2 minus 1 pattern as
            ' GenerateSLCount.
            Dim SLCount As Integer = GetNextNo2("Count(LoginID)", "tblCtcShortlist", "WHERE (LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID() & " AND SearchID =" & NZInt(hCSID.Value, 0) & " )") - 1

            ' With 0 or 1 result, the next search is switched back to a new search, since
            ' narrowing further would be pointless.
            If SLCount < 2 Then rblSearchOptions.SelectedValue = 1

            ' The merge buttons need rows in the current step and are never offered in Admin mode.
            btnSaveSL.Visible = (SLCount <> 0) And Not ViewState("Admin")
            btnRemoveSL.Visible = (SLCount <> 0) And Not ViewState("Admin")
            btnIntersectSL.Visible = (SLCount <> 0) And Not ViewState("Admin")
            ' The panel is hidden only when there are results and auto-hide is checked, so an
            ' empty search leaves the criteria on screen.
            SendData(hCSID.Value, SLCount > 0 And cbxAHide.Checked)
        Else
            ' No criteria were set. The user is alerted and the result frame is still reloaded,
            ' because the client script already switched it to PleaseWait.aspx.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "ErrorSearch", "<script>alert('Please select a search criteria to perform search');</script>")
            SendData(hCSID.Value, False)
        End If
    End Sub
    ''' <summary>
    ''' Empties only the saved shortlist (SearchID 0). The numbered search steps and hCSID stay as
    ''' they were.
    ''' </summary>
    Private Sub btnClearSL_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClearSL.Click
        Dim sSQL As String = "DELETE FROM tblCtcShortlist WHERE LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID() & " AND SearchID = 0"
        ExecSQLNonQuery(sSQL, 240, False, "")
        GenerateSLCount()
        SendData(hCSID.Value, False)
    End Sub
    ''' <summary>
    ''' Passing -1 makes SendData request csid=0, which shows the saved shortlist. An empty
    ''' shortlist never hides the panel.
    ''' </summary>
    Private Sub btnViewSL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewSL.Click
        SendData(-1, IIf(NZInt(lblSL.Text, 0) = 0, False, cbxAHide.Checked))
    End Sub
    ''' <summary>
    ''' Adds the current step's roles to the saved shortlist. The NOT IN clause skips roles already
    ''' there, so repeated saves add no duplicates. SearchID is left out of the insert.
    ''' </summary>
    Private Sub btnSaveSL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveSL.Click

        Dim sSQL As String = "INSERT INTO tblCtcShortlist (LoginID, RoleID) " & _
            "(SELECT " & IGWebAppSecure.Main.GetCurrentLoginID() & ", RoleID FROM tblCtcShortlist WHERE (LoginID = " & _
                    IGWebAppSecure.Main.GetCurrentLoginID() & " AND " & "SearchID = " & NZInt(hCSID.Value, 0) & ") " & _
                    "AND RoleID NOT IN (SELECT RoleID From tblCtcShortlist WHERE LoginID = " & _
                    IGWebAppSecure.Main.GetCurrentLoginID() & " AND SearchID = 0))"
        ExecSQLNonQuery(sSQL, 240, False, "")
        GenerateSLCount()
        SendData(hCSID.Value, cbxAHide.Checked)

    End Sub
    ''' <summary>
    ''' Removes from the saved shortlist every role that is in the current step. For example, a
    ''' shortlist of {A,B,C} and a step of {B,D} leaves {A,C}.
    ''' </summary>
    Private Sub btnRemoveSL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveSL.Click

        Dim sSQL As String = "DELETE FROM tblCtcShortlist WHERE (LoginID = " & _
                    IGWebAppSecure.Main.GetCurrentLoginID() & " AND " & "SearchID = 0) " & _
                    "AND RoleID IN (SELECT RoleID From tblCtcShortlist WHERE LoginID = " & _
                    IGWebAppSecure.Main.GetCurrentLoginID() & " AND SearchID = " & NZInt(hCSID.Value, 0) & ")"
        ExecSQLNonQuery(sSQL, 240, False, "")
        GenerateSLCount()
        SendData(hCSID.Value, IIf(NZInt(lblSL.Text, 0) = 0, False, cbxAHide.Checked))

    End Sub
    ''' <summary>
    ''' Keeps only saved shortlist roles that are also in the current step. For example, a shortlist
    ''' of {A,B,C} and a step of {B,D} leaves {B}.
    ''' </summary>
    Private Sub btnIntersectSL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIntersectSL.Click

        Dim sSQL As String = "DELETE FROM tblCtcShortlist WHERE (LoginID = " & _
                IGWebAppSecure.Main.GetCurrentLoginID() & " AND " & _
            "SearchID = 0) AND RoleID NOT IN (SELECT RoleID From tblCtcShortlist WHERE LoginID = " & _
            IGWebAppSecure.Main.GetCurrentLoginID() & " AND SearchID = " & NZInt(hCSID.Value, 0) & ")"
        ExecSQLNonQuery(sSQL, 240, False, "")
        GenerateSLCount()
        SendData(hCSID.Value, IIf(NZInt(lblSL.Text, 0) = 0, False, cbxAHide.Checked))

    End Sub
    ''' <summary>
    ''' Returns "GroupName (RoleName)" for a tag that belongs to a group role. If the query gives
    ''' null or an empty string, the tag name itself is returned.
    ''' </summary>
    Private Function getTagNameMask(ByVal TagName As String) As String
        Dim sSQL As String = _
            "SELECT tblCtcGroups.GroupName + ' (' + tblCtcGroupRoles.RoleName + ')' AS MaskRole " & _
            "FROM  tblCtcGroupRoles  " & _
            "INNER JOIN tblCtcGroups ON tblCtcGroupRoles.GroupID = tblCtcGroups.GroupID " & _
            "INNER JOIN  tblCtcTagNames ON tblCtcGroupRoles.TagName = tblCtcTagNames.TagName  " & _
            "WHERE TagName =" & SQLQuotes(TagName, DBType.DBStringN)

        Dim sMask As String = NZStr(ExecSQLScalar(sSQL, 240, False, ""), "")
        Return IIf(Len(sMask) > 0, sMask, TagName)
    End Function
End Class
