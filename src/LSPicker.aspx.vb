Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text.RegularExpressions
Imports iControls.iDropDownList

''' <summary>
''' Search and list picker page: each action fills tblCtcShortlist with RoleIDs for the current
''' login, tagged with a SearchID, then writes script that reloads the sibling 'SearchResult' frame
''' so it can read those rows.
''' </summary>
Public Class LSPicker
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' Holds the JavaScript source that SendData writes to reload the result frame; it is cleared
    ''' on first load so no reload runs until SendData sets it.
    ''' </summary>
    Protected WithEvents litScript As System.Web.UI.WebControls.Literal

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region "Display Routines"

    ''' <summary>
    ''' Runs its body only on the first request: query-string values go into hidden fields and
    ''' ViewState so later postbacks still have them after the query string is gone.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not IsPostBack Then
            litScript.Text = ""
            ' hCSID is the current search ID; with no gsid it is 0, which also skips the SendData
            ' call at the end of this method. For example, gsid=3 reloads the results for search
            ' 3.
            hCSID.Value = IIf(Request.QueryString("gsid") <> "", Request.QueryString("gsid"), 0)
            ' hCLID is the ID passed to the results for the list filters: -1 means no list filter,
            ' -2 means list rows with SearchID -1 exist (see ShowList).
            hCLID.Value = -1
            ViewState("SID") = Request.QueryString("sid")
            ViewState("Type") = Request.QueryString("type")
            ViewState("CID") = Request.QueryString("cid")
            ViewState("BP") = Request.QueryString("bp")
            ViewState("Ret") = Request.QueryString("ret")
            hAddID.Value = Request.QueryString("addid")
            ' The toggle is handled only in the browser; returning false stops the postback.
            btnViewTog.Attributes.Add("onClick", "ChangeDisplay(this);return false;")
            ' Before posting back, the result frame's URL has the BP page swapped for
            ' PleaseWait.aspx so a wait page shows while the server works; SendData swaps it back.
            btnSearch.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & HttpUtility.JavaScriptStringEncode(CStr(ViewState("BP"))) & "','PleaseWait.aspx');")
            ddlLTagsFilter.Attributes.Add("onChange", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & HttpUtility.JavaScriptStringEncode(CStr(ViewState("BP"))) & "','PleaseWait.aspx');")
            ddlLKeyFilter.Attributes.Add("onChange", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & HttpUtility.JavaScriptStringEncode(CStr(ViewState("BP"))) & "','PleaseWait.aspx');")
            ddlSearch1.ConnectionString = ConnStr
            ' Values carry a prefix that btnSearch_Click switches on: 'tlk|' plus a lookup
            ' description, '-1' for the 'Field Data:' heading row, and 'tfn|name|type' for secured
            ' field names. DispOrder 100 and 200 keep lookups first, then the heading, then
            ' fields; the session's recipient string is appended as a further join condition.
            ddlSearch1.SQLString = "SELECT LookupKey as dtf, 'tlk|' + Description as dvf, DispOrder FROM tblCtcLookup WHERE LookupCat = 'ContactSearch' " & _
                        "UNION ALL SELECT 'Field Data:' as dtf, '-1' as dvf, 100 as DispOrder " & _
                        "UNION ALL SELECT FN.FieldName as dtf, 'tfn|' + FN.FieldName + '|' + CAST(FieldType as nvarchar) as dvf, 200 as DispOrder " & _
                        "FROM tblCtcFieldNames FN " & _
                        "INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName " & _
                        "AND Permission = " & 4 & " AND " & Session("recipientstring") & _
                     " ORDER BY DispOrder, dtf"
            ddlSearch2.ConnectionString = ConnStr
            ' Same item query as ddlSearch1, so both criteria offer the same choices.
            ddlSearch2.SQLString = "SELECT LookupKey as dtf, 'tlk|' + Description as dvf, DispOrder FROM tblCtcLookup WHERE LookupCat = 'ContactSearch' " & _
                        "UNION ALL SELECT 'Field Data:' as dtf, '-1' as dvf, 100 as DispOrder " & _
                        "UNION ALL SELECT FN.FieldName as dtf, 'tfn|' + FN.FieldName + '|' + CAST(FieldType as nvarchar) as dvf, 200 as DispOrder " & _
                        "FROM tblCtcFieldNames FN " & _
                        "INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName " & _
                        "AND Permission = " & 4 & " AND " & Session("recipientstring") & _
                     " ORDER BY DispOrder, dtf"
            ddlLTagsFilter.ConnectionString = ConnStr
            ' Contact groups shared by all (LoginID -1) plus those of the current login.
            ddlLTagsFilter.SQLString = "SELECT DISTINCT TagName  FROM tblCtcGroupRolesPermissions " & _
                       "WHERE LoginID=-1 OR LoginID= " & SQLQuotes(IGWebAppSecure.Main.GetCurrentLoginID(), modData.DBType.DBStringN)
            ddlSTagsFilter.ConnectionString = ConnStr
            ddlSTagsFilter.SQLString = "SELECT DISTINCT TagName  FROM tblCtcGroupRolesPermissions " & _
                      "WHERE LoginID=-1 OR LoginID= " & SQLQuotes(IGWebAppSecure.Main.GetCurrentLoginID(), modData.DBType.DBStringN)
            ' Populate runs before the placeholders are inserted, so each placeholder lands at
            ' index 0 with value -1, which every filter test treats as "none".
            ddlSearch1.Populate(False, "", "")
            ddlSearch2.Populate(False, "", "")
            ddlLTagsFilter.Populate(False, "", "")
            ddlSTagsFilter.Populate(False, "", "")
            ddlSearch1.Items.Insert(0, New ListItem("Select Search Category", "-1"))
            ddlSearch2.Items.Insert(0, New ListItem("Select Search Category", "-1"))
            ddlLTagsFilter.Items.Insert(0, New ListItem("Select a Contacts Group", "-1"))
            ddlSTagsFilter.Items.Insert(0, New ListItem("Select a Contacts Group", "-1"))


            ' Must run after the lists are filled so saved values can be selected, and before
            ' ShowList, which reads the restored list filters.
            UserSettings(False) 'retrieve user settings for list page
            ResetSearch()
            ShowList()
            ' Type 0 gives "Name starting with"; any other type gives "Organisation starting
            ' with", matching the column the letter filters use.
            lblStartingWith.Text = IIf(CInt(ViewState("Type")) = 0, "Name", "Organisation") & " starting with"

            ' A nonzero search ID means an earlier search exists, so its results are reloaded and
            ' the list panel is hidden.
            If hCSID.Value <> 0 Then
                SendData(hCSID.Value, False)
                pnList.Style.Add("display", "none")
            End If
        End If
    End Sub

#End Region

#Region "Search Routines"

    ''' <summary>
    ''' Deletes this login's shortlist rows above the current search ID, plus the SID rows when a
    ''' SID was given. Example: hCSID=2, SID=7 deletes SearchID &gt; 2 or = 7, keeping searches 1
    ''' and 2. Val yields 0 for non-numeric text.
    ''' </summary>
    Private Sub ResetSearch()
        Dim strSQL As String = "DELETE FROM tblCtcShortlist WHERE (SearchID > " & Val(hCSID.Value) & IIf(ViewState("SID") = "", "", " OR SearchID = " & Val(ViewState("SID"))) & ") AND LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID()
        ExecSQLNonQuery(strSQL, 240, False, "")
    End Sub

    ''' <summary>
    ''' SearchID -1 rows belong to the list filters; these and any SID rows are cleared before the
    ''' list is rebuilt.
    ''' </summary>
    Private Sub ResetList()
        Dim strSQL As String = "DELETE FROM tblCtcShortlist WHERE (SearchID = -1" & IIf(ViewState("SID") = "", "", " OR SearchID = " & Val(ViewState("SID"))) & ") AND LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID()
        ExecSQLNonQuery(strSQL, 240, False, "")
    End Sub

    ''' <summary>
    ''' Builds one WHERE clause over vwCtcPRoles from up to two criteria, a group and a letter, then
    ''' inserts the matching roles under a new search ID.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        'Insert into tblCtcShortlist all records based on criteria
        Dim strWhere As String = ""
        Dim strWhere2 As String = ""
        Dim Parameter As String()
        ' And binds tighter than Or, so any one of these suffices: criterion 1 with text,
        ' criterion 2 with text, a group, or a one-character letter value.
        If ddlSearch1.SelectedValue <> "-1" And Trim(txtSearch1.Text) <> "" Or _
           ddlSearch2.SelectedValue <> "-1" And Trim(txtSearch2.Text) <> "" Or _
           ddlSTagsFilter.SelectedValue <> "-1" Or Len((ddlSKeyFilter.SelectedValue)) = 1 Then
            Dim ddlSearch As DropDownList
            For p As Integer = 1 To 2
                ' Controls are found by name so both criterion pairs share one body.
                ddlSearch = Me.Page.FindControl("ddlSearch" & p)
                Dim txtSearch As TextBox = Me.Page.FindControl("txtSearch" & p)
                ' The box is decoded in place, so the decoded text is also what the page shows
                ' afterwards.
                txtSearch.Text = Server.UrlDecode(txtSearch.Text)
                If ddlSearch.SelectedValue <> "-1" And Trim(txtSearch.Text) <> "" Then
                    Select Case Left(ddlSearch.SelectedValue, 4)
                        Case "tlk|" 'Lookup keys
                            ' The text after 'tlk|' is split on '|' and passed as the first
                            ' argument, the column-expression list, as the FieldData calls below
                            ' do.
                            strWhere &= IIf(strWhere <> "", " AND ", "") & GetStrWhere(Regex.Split(Right(ddlSearch.SelectedValue, Len(ddlSearch.SelectedValue) - 4), "\|"), txtSearch.Text, draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBStringN, False)
                        Case "tfn|", "fns|" 'Field names
                            ' Parameter(0) is the field name and Parameter(1) its type code;
                            ' 'tfn|' matches the name exactly, 'fns|' with LIKE. Example:
                            ' 'tfn|Birthday|1' gives FieldName = 'Birthday' and a date match.
                            Parameter = Regex.Split(Right(ddlSearch.SelectedValue, Len(ddlSearch.SelectedValue) - 4), "\|")
                            strWhere2 &= IIf(strWhere2 <> "", " AND ", "") & "(FieldName " & IIf(Left(ddlSearch.SelectedValue, 4) = "tfn|", "=", "LIKE") & " " & SQLQuotes2(Parameter(0), DBType.DBStringN) & " AND "
                            ' Type 1 matches as a date, 2 and 3 as numbers, 5 as a phone, anything
                            ' else (including a missing type, through NZInt's 0) as text.
                            Select Case NZInt(Parameter(1), 0)
                                Case 1 'date
                                    strWhere2 &= GetStrWhere("FieldData".Split("|"c), txtSearch.Text, draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBDateTime, True)
                                Case 2, 3 'number, currency
                                    strWhere2 &= GetStrWhere("FieldData".Split("|"c), txtSearch.Text, draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBNumeric, True)
                                Case 5 'phone
                                    ' Spaces, '*' and '/' are stripped from both the stored value
                                    ' and the input, so "02 / 1234*5" is compared as "0212345".
                                    strWhere2 &= GetStrWhere("REPLACE(REPLACE(REPLACE(FieldData,' ',''),'*',''),'/','')".Split("|"c), Trim(Replace(Replace(Replace(txtSearch.Text, "/", ""), " ", ""), "*", "")), draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBStringN, False)
                                Case Else 'string
                                    strWhere2 &= GetStrWhere("FieldData".Split("|"c), txtSearch.Text, draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBStringN, False)
                            End Select
                            strWhere2 &= ")"
                            ' Each field criterion becomes its own RoleID IN subquery over
                            ' tblCtcRoleData and is then cleared; two field names in one WHERE
                            ' could never match a single data row, so separate subqueries let both
                            ' apply.
                            If strWhere2 <> "" Then
                                strWhere &= IIf(strWhere <> "", " AND ", "") & "(vwCtcPRoles.RoleID IN (SELECT RoleID FROM tblCtcRoleData WHERE " & strWhere2 & "))"
                                strWhere2 = ""
                            End If
                    End Select
                End If
            Next

            If Not ddlSTagsFilter.SelectedValue = "-1" Then
                strWhere &= IIf(strWhere <> "", " AND ", "") & "(vwCtcPRoles.RoleID IN (SELECT RoleID FROM tblCtcRoleTags WHERE TagName = " & SQLQuotes2(ddlSTagsFilter.SelectedValue, DBType.DBStringN) & "))"
            End If

            ' A one-character value is treated as a starting letter; Type picks DisplayName or
            ' Organisation as the column.
            If Len(ddlSKeyFilter.SelectedValue) = 1 Then
                strWhere &= IIf(strWhere <> "", " AND ", "") & "(" & IIf(CInt(Me.ViewState("Type")) = 0, "DisplayName", "Organisation") & " Like '" & (ddlSKeyFilter.SelectedValue) & "%')"
            End If
        Else
            ' With no criterion the shortlist is left untouched and the current results are
            ' reloaded.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "ErrorSearch", "<script>alert('Please select a search criteria to perform search');</script>")
            SendData(hCSID.Value, False)
            Exit Sub
        End If

        ' Option 1 starts a new sequence: the ID drops to 0, so ResetSearch clears every earlier
        ' search and the new one gets ID 1. Otherwise, with hCSID=2, rows above 2 go and the new
        ' search is 3, keeping earlier ones.
        If rblSearchOptions.SelectedValue = 1 Then
            hCSID.Value = 0
        End If
        ResetSearch()
        ' The hidden field's text is converted to a number for the addition, so "2" becomes 3.
        hCSID.Value += 1
        Dim SQL As String = "INSERT INTO tblCtcShortlist (LoginID, RoleID, SearchID) (SELECT " & IGWebAppSecure.Main.GetCurrentLoginID() & ", vwCtcPRoles.RoleID, " & hCSID.Value & _
                            " FROM vwCtcPRoles " & _
                            " WHERE " & strWhere & IIf(CInt(ViewState("Ret")) = 1, " AND vwCtcPRoles.LoginID IS NOT NULL", "") & ")"
        ModuleLog(SQL, modLogging.SeverityLvl.DebugInfo, False, False)
        ' rowCount is the number of inserted roles; below 2, the option is forced to 1 so the next
        ' search starts a new sequence instead of building on this one.
        Dim rowCount As Integer = ExecSQLNonQuery(SQL, 240, False, "")
        If rowCount < 2 Then
            rblSearchOptions.SelectedValue = 1
        End If

        ' Panels are hidden only when something was found and auto-hide is ticked.
        SendData(hCSID.Value, rowCount > 0 And cbxAHide.Checked)
    End Sub

    ''' <summary>
    ''' Hiding also shrinks the parent's frmTop frame to 49 through a startup script; showing
    ''' removes the inline display style so the stylesheet applies again.
    ''' </summary>
    Private Sub UpdateDisplay(ByVal Hide As Boolean)
        If Hide Then
            btnViewTog.Text = "Show"
            pnSearch.Style.Add("display", "none")
            pnTabs.Style.Add("display", "none")
            pnList.Style.Add("display", "none")
            ClientScript.RegisterStartupScript(Me.GetType(), "HidePanel", "<script>window.parent.document.getElementById('frmTop').style.height='49';</script>")
        Else
            btnViewTog.Text = "Hide"
            pnSearch.Style.Remove("display")
            pnTabs.Style.Remove("display")
            pnList.Style.Remove("display")
        End If
    End Sub

    ''' <summary>
    ''' The script strips the result frame's query string, swaps PleaseWait.aspx back to BP, appends
    ''' the SearchBar frame's query string and, when CSID is nonzero, '&amp;csid='. If no '?'
    ''' remains, the first '&amp;' becomes '?': with BP "Results.aspx", an empty SearchBar query and
    ''' CSID 3, the frame loads "Results.aspx?csid=3".
    ''' </summary>
    Private Sub SendData(Optional ByVal CSID As Integer = 0, Optional ByVal Hide As Boolean = False)
        UpdateDisplay(Hide)
        If CSID <> 0 Then
            litScript.Text = "var newpage = window.parent.frames['SearchResult'].document.location.href.replace(/^([^?]+)\?.+$/,'$1').replace('PleaseWait.aspx','" & HttpUtility.JavaScriptStringEncode(CStr(ViewState("BP"))) & "') + window.parent.frames['SearchBar'].document.location.search" & IIf(CSID <> 0, " + '&csid=" & CSID & "'", "") & ";" & _
                                "window.parent.frames['SearchResult'].document.location.replace((newpage.indexOf('?')==-1)?newpage.replace(/\&/,'?'):newpage);"
        Else
            litScript.Text = "var newpage = window.parent.frames['SearchResult'].document.location.href.replace(/^([^?]+)\?.+$/,'$1').replace('PleaseWait.aspx','" & HttpUtility.JavaScriptStringEncode(CStr(ViewState("BP"))) & "') + window.parent.frames['SearchBar'].document.location.search;" & _
                                "window.parent.frames['SearchResult'].document.location.replace((newpage.indexOf('?')==-1)?newpage.replace(/\&/,'?'):newpage);"
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Rebuilds the list rows and reloads the results with hCLID (-1 or -2) as the csid.
    ''' </summary>
    Private Sub ddlLTagsFilter_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlLTagsFilter.SelectedIndexChanged
        Dim ItemCount As Integer = ShowList()
        SendData(hCLID.Value, ItemCount > 0 And cbxAHide.Checked)
    End Sub

    Private Sub ddlLKeyFilter_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlLKeyFilter.SelectedIndexChanged
        Dim ItemCount As Integer = ShowList() ' set displaystatus
        SendData(hCLID.Value, ItemCount > 0 And cbxAHide.Checked)
    End Sub

#Region "List Routine"

    ''' <summary>
    ''' Returns the number of list rows inserted. With no list filter it sets hCLID to -1 and
    ''' returns 1, so callers treat it as having items and auto-hide can still apply.
    ''' </summary>
    Private Function ShowList() As Integer
        ResetList()
        If Len(ddlLKeyFilter.SelectedValue) <> 1 And ddlLTagsFilter.SelectedValue = "-1" Then
            hCLID.Value = -1
            Return 1
        End If
        hCLID.Value = -2
        Dim SQL As String
        Dim Filters As String = ""
        If Not ddlLTagsFilter.SelectedValue = "-1" Then
            Filters &= IIf(Filters <> "", " AND ", "") & "(RoleID IN (SELECT RoleID FROM tblCtcRoleTags WHERE TagName = " & SQLQuotes2(ddlLTagsFilter.SelectedValue, DBType.DBStringN) & "))"
        End If

        If Len(ddlLKeyFilter.SelectedValue) = 1 Then
            Filters &= IIf(Filters <> "", " AND ", "") & "(" & IIf(CInt(ViewState("Type")) = 0, "DisplayName", "Organisation") & " Like '" & (ddlLKeyFilter.SelectedValue) & "%')"
        End If

        ' List rows always use SearchID -1, which is why ResetList clears -1 before this insert.
        SQL = "INSERT INTO tblCtcShortlist (LoginID, RoleID, SearchID) (SELECT " & IGWebAppSecure.Main.GetCurrentLoginID() & ", vwCtcPRoles.RoleID, -1 FROM vwCtcPRoles WHERE " & Filters & ")"
        Return ExecSQLNonQuery(SQL, 240, False, "")
    End Function

#End Region

#Region "User Settings"

    Private Sub lbnSetDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnSetDefault.Click
        UserSettings(True)
    End Sub

    ''' <summary>
    ''' Errors are ignored and the next statement runs, so a stored value that a list no longer
    ''' contains leaves that list's selection as it was.
    ''' </summary>
    Private Sub UserSettings(ByVal Save As Boolean)
        On Error Resume Next

        Dim dd1 As HttpCookie
        If Save Then
            ' One cookie per login; keys are prefixed with CID so each caller keeps its own
            ' selections, for example CID 5 gives "5dd1".
            dd1 = Request.Cookies("draraVel" & IGWebAppSecure.Main.GetCurrentLoginID())
            If dd1 Is Nothing Then
                dd1 = New HttpCookie("draraVel" & IGWebAppSecure.Main.GetCurrentLoginID())
            End If
            dd1.Values(ViewState("CID") & "dd1") = ddlSearch1.SelectedValue
            dd1.Values(ViewState("CID") & "dd2") = ddlSearch2.SelectedValue
            dd1.Values(ViewState("CID") & "dd3") = ddlSTagsFilter.SelectedValue
            dd1.Values(ViewState("CID") & "dd4") = ddlSKeyFilter.SelectedValue
            dd1.Values(ViewState("CID") & "dd5") = ddlLTagsFilter.SelectedValue
            dd1.Values(ViewState("CID") & "dd6") = ddlLKeyFilter.SelectedValue
            dd1.Values(ViewState("CID") & "cbxa") = cbxAHide.Checked
            dd1.Expires = DateTime.Now.AddYears(50)
            Response.Cookies.Add(dd1)
        Else
            dd1 = Request.Cookies("draraVel" & IGWebAppSecure.Main.GetCurrentLoginID())
            If Not dd1 Is Nothing Then
                ddlSearch1.SelectedValue = dd1.Values(ViewState("CID") & "dd1")
                ddlSearch2.SelectedValue = dd1.Values(ViewState("CID") & "dd2")
                ddlSTagsFilter.SelectedValue = dd1.Values(ViewState("CID") & "dd3")
                ddlSKeyFilter.SelectedValue = dd1.Values(ViewState("CID") & "dd4")
                ddlLTagsFilter.SelectedValue = dd1.Values(ViewState("CID") & "dd5")
                ddlLKeyFilter.SelectedValue = dd1.Values(ViewState("CID") & "dd6")
                ' The saved "True"/"False" text is converted back to a Boolean.
                cbxAHide.Checked = dd1.Values(ViewState("CID") & "cbxa")
            Else
                'Default settings if cookie not exist
                Dim itemtext As ListItem
                ' Without a cookie, criterion 1 defaults to the item shown as "Name" and criterion
                ' 2 to "Organisation", when those items exist.
                itemtext = ddlSearch1.Items.FindByText("Name")
                If Not itemtext Is Nothing Then
                    ddlSearch1.SelectedValue = itemtext.Value
                End If
                itemtext = ddlSearch2.Items.FindByText("Organisation")
                If Not itemtext Is Nothing Then
                    ddlSearch2.SelectedValue = itemtext.Value
                End If
            End If
        End If
        dd1 = Nothing
    End Sub

#End Region

End Class
