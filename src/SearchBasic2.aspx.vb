Imports IGWebAppSecure.AppSecurity
Imports IGWebAppSecure
Imports System.Text.RegularExpressions

Partial Class SearchBasic2
    Inherits System.Web.UI.Page


    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' On the first request only, this sets up the search bar: it stores query-string flags in
    ''' ViewState, wires the client-side waiting-page swap, gives each list its query, fills the
    ''' lists and then restores the user's saved choices. Postbacks rely on ViewState to keep the
    ''' list contents and selections, so nothing here is rebuilt on a postback.
    ''' </summary>
    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        '// Populate controls if this is a first load
        If Not IsPostBack Then
            ' hCSID holds the number of the last search step, and it survives postbacks in a
            ' hidden field. Every search function adds one to it before inserting its rows. Step 0
            ' is never a search step, because the rows with SearchID 0 are the user's shortlist.
            hCSID.Value = 0

            '// Add generic client side codes
            Me.ViewState("CID") = "NS"
            ' The second "=" is a comparison, so ViewState("Admin") gets a Boolean: True only when
            ' the query string has Admin=1. Later IIf and Not calls depend on it being a Boolean.
            Me.ViewState("Admin") = Request.QueryString("Admin") = "1"
            ' The bp value is kept so that scripts built on later postbacks can still name the
            ' results page, after the query string of the posting request may no longer carry it.
            Me.ViewState("BP") = Request.QueryString("bp")
            ' Returning false stops the postback, so showing or hiding the panel happens only in
            ' the browser.
            btnViewTog.Attributes.Add("onClick", "ChangeDisplay(this);return false;")
            ' Before the postback runs, the client swaps the results page in the SearchResult
            ' frame's URL for PleaseWait.aspx. SendData later swaps it back. The same script is
            ' attached to each search and shortlist button.
            btnClearSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & BasePageScriptText() & "','PleaseWait.aspx')")
            btnViewSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & BasePageScriptText() & "','PleaseWait.aspx')")
            btnSaveSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & BasePageScriptText() & "','PleaseWait.aspx')")
            btnRemoveSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & BasePageScriptText() & "','PleaseWait.aspx')")
            btnIntersectSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & BasePageScriptText() & "','PleaseWait.aspx')")
            btnSearch.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & BasePageScriptText() & "','PleaseWait.aspx')")

            '// Dropdown options population
            ddlSearch1.ConnectionString = ConnStr
            ' The value column carries a type prefix that BuildSearchCriteria reads: "tlk|" plus a
            ' lookup description, or "tfn|" plus a field name, "|" and a numeric FieldType. Custom
            ' fields get DispOrder 200 for sorting against lookup rows. Session("recipientstring")
            ' is added as a raw SQL condition that limits the fields to those the user may view.
            ddlSearch1.SQLString = "SELECT LookupKey as dtf, 'tlk|' + Description as dvf, DispOrder FROM tblCtcLookup WHERE LookupCat = 'ContactSearch' UNION ALL SELECT FN.FieldName as dtf, 'tfn|' + FN.FieldName + '|' + CAST(FieldType as nvarchar) as dvf, 200 as DispOrder FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName AND Permission = " & Permission.View & " AND " & Session("recipientstring") & " ORDER BY DispOrder, dtf"
            ddlSearch2.ConnectionString = ConnStr
            ddlSearch2.SQLString = "SELECT LookupKey as dtf, 'tlk|' + Description as dvf, DispOrder FROM tblCtcLookup WHERE LookupCat = 'ContactSearch' UNION ALL SELECT FN.FieldName as dtf, 'tfn|' + FN.FieldName + '|' + CAST(FieldType as nvarchar) as dvf, 200 as DispOrder FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName AND Permission = " & Permission.View & " AND " & Session("recipientstring") & " ORDER BY DispOrder, dtf"
            ddlSearch3.ConnectionString = ConnStr
            ddlSearch3.SQLString = "SELECT LookupKey as dtf, 'tlk|' + Description as dvf, DispOrder FROM tblCtcLookup WHERE LookupCat = 'ContactSearch' UNION ALL SELECT FN.FieldName as dtf, 'tfn|' + FN.FieldName + '|' + CAST(FieldType as nvarchar) as dvf, 200 as DispOrder FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName AND Permission = " & Permission.View & " AND " & Session("recipientstring") & " ORDER BY DispOrder, dtf"
            ddlSearch4.ConnectionString = ConnStr
            ddlSearch4.SQLString = "SELECT LookupKey as dtf, 'tlk|' + Description as dvf, DispOrder FROM tblCtcLookup WHERE LookupCat = 'ContactSearch' UNION ALL SELECT FN.FieldName as dtf, 'tfn|' + FN.FieldName + '|' + CAST(FieldType as nvarchar) as dvf, 200 as DispOrder FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName AND Permission = " & Permission.View & " AND " & Session("recipientstring") & " ORDER BY DispOrder, dtf"
            ddlTagNames.ConnectionString = ConnStr

            ddlGroupTypes.ConnectionString = ConnStr
            ' GetRolecipientString2 supplies a condition on RoleID for the Requestor global role.
            ' It limits the group types and groups to those linked through tblCtcRoleGDA.
            ddlGroupTypes.SQLString = "SELECT DISTINCT GroupType FROM tblCtcGroups G INNER JOIN tblCtcRoleGDA GDA ON G.GroupID = GDA.GroupID AND " & GetRolecipientString2("RoleID", iGlobal.iGlobalRoleID.Requestor)
            ddlGroups.ConnectionString = ConnStr
            ddlGroups.SQLString = "SELECT DISTINCT ISNULL(ChildLabel,GroupName) AS Label, G.GroupID FROM tblCtcGroups G LEFT OUTER JOIN tblCtcGroupHierarchy GH ON G.GroupID = GH.ChildGroupID INNER JOIN tblCtcRoleGDA GDA ON G.GroupID = GDA.GroupID AND " & GetRolecipientString2("RoleID", iGlobal.iGlobalRoleID.Requestor)
            ddlGroupRole.ConnectionString = ConnStr
            ddlGroupRole.SQLString = "SELECT RoleName FROM vwCtcGroupRoleName ORDER BY RoleName"

            Dim sqltxt As String = "SELECT LookupKey FROM tblCtcLookup WHERE LookupCat='TagNameMask'"
            ' A TagNameMask lookup row that converts to True turns on masked tag labels. A missing
            ' or non-Boolean value falls back to False through NZBool.
            Dim x As Boolean = NZBool(ExecSQLScalar(sqltxt, 240, False, ""), False)
            ' In both branches, tags used by any group role are left out. With masking on, the
            ' text shown comes from MaskRole, which falls back to the tag name when the view has
            ' no mask. The value stays TagName, and TagName is what Group_SearchSQL searches on.
            If x = True Then ddlTagNames.DataTextField = "MaskRole" : ddlTagNames.SQLString = "SELECT TN.TagName,ISNULL(MaskRole,TN.TagName) as MaskRole FROM tblCtcTagNames TN LEFT OUTER JOIN vwCtcMaskRoleTagName ON TN.TagName = vwCtcMaskRoleTagName.TagName WHERE TN.TagName NOT IN (SELECT DISTINCT TagName FROM tblCtcGroupRoles) ORDER BY TN.DispOrder" Else : ddlTagNames.SQLString = "SELECT TN.TagName FROM tblCtcTagNames TN WHERE TN.TagName NOT IN (SELECT DISTINCT TagName FROM tblCtcGroupRoles) ORDER BY TN.DispOrder"

            ' The "Is a" list and the "Of" list share one query, because both relationship
            ' searches filter on the same RelKeyAB column.
            Dim sqlstrRelName As String = "SELECT DISTINCT RelKeyAB FROM tblCtcRelationSetUp ORDER BY RelKeyAB"
            ddlRelationshipIsA.ConnectionString = ConnStr
            ddlRelationshipIsA.SQLString = sqlstrRelName
            ddlRelationshipOf.ConnectionString = ConnStr
            ddlRelationshipOf.SQLString = sqlstrRelName

            ' Every search check tests Len(SelectedValue) > 0. A prompt entry with the empty value
            ' passed here therefore counts as no criterion.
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

            ' The value is LookupKey, but Achievement_SearchSQL matches on SelectedItem.Text (the
            ' Description) against the Subject column.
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

            ' The prompt "Any" has an empty value. Achievement_SearchSQL turns that into LIKE '%',
            ' which places no limit on the Misc column.
            ddlResult.SQLString = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = N'MilestoneStatus' ORDER BY DispOrder, Description"
            ddlResult.ConnectionString = ConnStr
            ddlResult.DataValueField = "LookupKey"
            ddlResult.DataTextField = "Description"
            ddlResult.Populate(True, "Any", "")

            ' IIf returns Object, so the Boolean stored in ViewState chooses between the
            ' administration titles and the search titles.
            lblPageTitle.Text = IIf(ViewState.Item("Admin"), "Contact Administration", "Search Contact Database")
            lblPageTitleCaption.Text = IIf(ViewState.Item("Admin"), "Manage your contacts here", "Search through your contacts")

            '// Load user settings
            Call UserSettings(Save:=False)
            ' UserSettings must run after the lists are populated, because setting SelectedValue
            ' needs the item to exist. With hCSID at 0, ResetSearch deletes all of this login's
            ' step rows (SearchID > 0) and keeps the SearchID 0 shortlist.
            Call ResetSearch() ''// Reset the users search
            Call GenerateSLCount() ''// Verify shortlist number
        End If
    End Sub


    ''' <summary>
    ''' This shows the size of the saved shortlist. SearchID 0 marks the shortlist, and that same
    ''' set is what the clear button deletes. The result of GetNextNo2 is lowered by one before it
    ''' is shown.
    ''' </summary>
    Private Sub GenerateSLCount()
        lblSL.Text = GetNextNo2("Count(LoginID)", "tblCtcShortlist", "WHERE (LoginID = " & GetCurrentLoginID() & " AND SearchID = 0)") - 1
    End Sub

#Region "Private Sub"
    ''' <summary>
    ''' CSID -1 means the caller named no step, and the results frame is then sent csid=0, the
    ''' shortlist. A positive CSID adds csid=&lt;step&gt;. A CSID of 0 adds no csid at all. For
    ''' example, if the frame is at ".../PleaseWait.aspx?x=1", bp is "Res.aspx" and the SearchBar
    ''' frame has no query string, step 3 gives ".../Res.aspx&amp;csid=3". Because that has no "?",
    ''' the first "&amp;" becomes "?", giving ".../Res.aspx?csid=3". location.replace is used so the
    ''' swap adds no history entry.
    ''' </summary>
    Private Sub SendData(Optional ByVal CSID As Integer = -1, Optional ByVal Hide As Boolean = False)
        '// Update the view for contact searching
        Call UpdateDisplay(Hide)

        '// Pass the stored procedure ID to results page
        If CSID <> -1 Then ClientScript.RegisterStartupScript(Me.GetType, "ShowResult", "<script>var newpage = window.parent.frames['SearchResult'].document.location.href.replace(/^([^?]+)\?.+$/,'$1').replace('PleaseWait.aspx','" & BasePageScriptText() & "') + window.parent.frames['SearchBar'].document.location.search" & IIf(CSID > 0, " + '&csid=" & CSID & "'", "") & ";window.parent.frames['SearchResult'].document.location.replace((newpage.indexOf('?')==-1)?newpage.replace(/\&/,'?'):newpage);</script>") Else ClientScript.RegisterStartupScript(Me.GetType, "ShowResult", "<script>var newpage = window.parent.frames['SearchResult'].document.location.href.replace(/^([^?]+)\?.+$/,'$1').replace('PleaseWait.aspx','" & BasePageScriptText() & "') + window.parent.frames['SearchBar'].document.location.search + '&csid=0';window.parent.frames['SearchResult'].document.location.replace((newpage.indexOf('?')==-1)?newpage.replace(/\&/,'?'):newpage);</script>")
    End Sub

    ''' <summary>
    ''' Encoding bp keeps quotes or backslashes in the query value from ending the single-quoted
    ''' script literals it is placed into.
    ''' </summary>
    Private Function BasePageScriptText() As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(CStr(Me.ViewState.Item("BP")))
    End Function

    ''' <summary>
    ''' When hide is False, removing the inline display style shows the panel again. When hide is
    ''' True, the toggle caption changes and the parent page's frmTop frame is set to a height of
    ''' 66.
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
    ''' Rows for steps after the current hCSID are deleted, so continuing from step n starts clean
    ''' at n+1. The SearchID 0 shortlist is kept, because 0 is never greater than hCSID.
    ''' </summary>
    Private Sub ResetSearch()
        '// Begin new search deleting all SP ID greater than searchID
        Call ExecSQLNonQuery("DELETE FROM tblCtcShortlist WHERE (SearchID > " & NZInt(hCSID.Value, 0) & ") AND LoginID = " & GetCurrentLoginID(), 240, False, "")
    End Sub

    ''' <summary>
    ''' The settings live in one cookie per login ID. Every key has the ViewState CID prefix, which
    ''' Page_Load sets to "NS", so the same cookie could hold separate sets under other prefixes.
    ''' </summary>
    Private Sub UserSettings(ByVal Save As Boolean)
        ' Resume Next lets each assignment fail on its own. A saved value that is no longer in a
        ' list makes the SelectedValue setter throw, and an empty checkbox value cannot convert to
        ' Boolean. Either failure skips only that line.
        On Error Resume Next

        Dim cU As System.Web.HttpCookie
        If Save Then
            '// Save cookies
            cU = Request.Cookies("draraVel" & GetCurrentLoginID())
            ' If no cookie came with the request, a new one is made. Either way it is added to
            ' Response.Cookies at the end, so the browser receives the whole set again.
            If (cU Is Nothing) Then cU = New System.Web.HttpCookie("draraVel" & GetCurrentLoginID())
            With cU.Values
                ' The four category/text pairs, the tag list and the auto-hide checkbox are the
                ' only criteria saved. Group, relationship and achievement choices are not saved.
                .Item(Me.ViewState.Item("CID") & "dd1") = ddlSearch1.SelectedValue
                .Item(Me.ViewState.Item("CID") & "dd2") = ddlSearch2.SelectedValue
                .Item(Me.ViewState.Item("CID") & "dd3") = ddlSearch3.SelectedValue
                .Item(Me.ViewState.Item("CID") & "dd4") = ddlSearch4.SelectedValue
                .Item(Me.ViewState.Item("CID") & "tb1") = txtSearch1.Text
                .Item(Me.ViewState.Item("CID") & "tb2") = txtSearch2.Text
                .Item(Me.ViewState.Item("CID") & "tb3") = txtSearch3.Text
                .Item(Me.ViewState.Item("CID") & "tb4") = txtSearch4.Text
                .Item(Me.ViewState.Item("CID") & "dd5") = ddlTagNames.SelectedValue
                .Item(Me.ViewState.Item("CID") & "cbxa") = cbxAHide.Checked
            End With
            ' The expiry is set fifty years ahead so the settings outlast the browser session.
            cU.Expires = System.DateTime.Now.AddYears(50)
            Response.Cookies.Add(cU)
        Else
            '// Retrieve cookies
            cU = Request.Cookies("draraVel" & GetCurrentLoginID())
            If Not (cU Is Nothing) Then
                ' The cookie values are read in the same key order they were written. A missing
                ' key yields Nothing, and that line is skipped by the error handler when the
                ' assignment fails.
                ddlSearch1.SelectedValue = cU.Values.Item(Me.ViewState.Item("CID") & "dd1")
                ddlSearch2.SelectedValue = cU.Values.Item(Me.ViewState.Item("CID") & "dd2")
                ddlSearch3.SelectedValue = cU.Values.Item(Me.ViewState.Item("CID") & "dd3")
                ddlSearch4.SelectedValue = cU.Values.Item(Me.ViewState.Item("CID") & "dd4")
                txtSearch1.Text = cU.Values.Item(Me.ViewState.Item("CID") & "tb1")
                txtSearch2.Text = cU.Values.Item(Me.ViewState.Item("CID") & "tb2")
                txtSearch3.Text = cU.Values.Item(Me.ViewState.Item("CID") & "tb3")
                txtSearch4.Text = cU.Values.Item(Me.ViewState.Item("CID") & "tb4")

                ddlTagNames.SelectedValue = cU.Values.Item(Me.ViewState.Item("CID") & "dd5")
                ' The value is stored as "True" or "False" text, and it converts back to Boolean
                ' here.
                cbxAHide.Checked = cU.Values.Item(Me.ViewState.Item("CID") & "cbxa")
            Else
                ' Without a cookie, the four rows default by item text to Name, Organisation, Tel
                ' and Email. Any text not present in its list is simply left unselected.
                Dim li1 As ListItem = ddlSearch1.Items.FindByText("Name")
                If Not (li1 Is Nothing) Then ddlSearch1.SelectedValue = li1.Value
                Dim li2 As ListItem = ddlSearch2.Items.FindByText("Organisation")
                If Not (li2 Is Nothing) Then ddlSearch2.SelectedValue = li2.Value
                Dim li3 As ListItem = ddlSearch3.Items.FindByText("Tel")
                If Not (li3 Is Nothing) Then ddlSearch3.SelectedValue = li3.Value
                Dim li4 As ListItem = ddlSearch4.Items.FindByText("Email")
                If Not (li4 Is Nothing) Then ddlSearch4.SelectedValue = li4.Value
            End If

        End If

        cU = Nothing
    End Sub

    ''' <summary>
    ''' The current criteria are saved as the user's defaults. The search panel is then shown again,
    ''' because the postback would otherwise lose the client-side hide.
    ''' </summary>
    Private Sub lbnDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnDefault.Click

        '// Save settings
        Call UserSettings(Save:=True)
        Call UpdateDisplay(False)

    End Sub


    ''' <summary>
    ''' The four text criteria become one step that selects people, and every matching role of those
    ''' people is inserted under the new step number. Within each pair of conditions, VB's And binds
    ''' tighter than Or, so any single pair with both a category and text is enough to run it. The
    ''' return value is the ExecSQLNonQuery result, or 0 when nothing ran. btnSearch ignores it.
    ''' </summary>
    Private Function Contact_SearchSQL() As Integer
        Dim Rtn As Integer

        Dim sSLSQL As String = ""
        Dim strWhere As String = ""
        Dim strWhere2 As String = ""
        Dim strPerID As String = ""

        '// Search criteria 4 fields
        If Len(ddlSearch1.SelectedValue) > 0 And Trim(txtSearch1.Text) <> "" Or Len(ddlSearch2.SelectedValue) > 0 And Trim(txtSearch2.Text) <> "" Or Len(ddlSearch3.SelectedValue) > 0 And Trim(txtSearch3.Text) <> "" Or Len(ddlSearch4.SelectedValue) > 0 And Trim(txtSearch4.Text) <> "" Then

            Dim ddlX As DropDownList, txtX As TextBox

            ' The step number rises once for all four rows, so their conditions are ANDed into a
            ' single step.
            hCSID.Value += 1

            Dim xSearchFor As Integer
            For xSearchFor = 1 To 4
                ' The controls are found by their numbered IDs, which lets one loop body serve
                ' ddlSearch1 to ddlSearch4 and txtSearch1 to txtSearch4.
                ddlX = Me.Page.FindControl("ddlSearch" & xSearchFor)
                txtX = Me.Page.FindControl("txtSearch" & xSearchFor)

                ' The cleaned text is written back into the box, so the page shows the same text
                ' that was searched.
                txtX.Text = Trim(Server.UrlDecode(txtX.Text))

                If Len(ddlX.SelectedValue) > 0 And Len(txtX.Text) > 0 Then
                    Dim bMustMatch As Boolean = False
                    Dim sSearchParam As String = ddlX.SelectedValue
                    ' A value that starts with "=" forces an exact match, and the "=" is stripped
                    ' before the type prefix is read.
                    If Left(sSearchParam, 1) = "=" Then bMustMatch = True : sSearchParam = Mid(sSearchParam, 2)
                    ' Dates, text containing two double quotes, and text containing a comparison
                    ' sign are passed through whole and not split into words. For example, ">5"
                    ' stays one term.
                    If IsDate(txtX.Text) Or InStr(txtX.Text, """""") > 0 Or InStr(txtX.Text, "=") > 0 Or InStr(txtX.Text, ">") > 0 Or InStr(txtX.Text, "<") > 0 Then
                        BuildSearchCriteria(sSearchParam, txtX.Text, strWhere, strWhere2)
                    ElseIf bMustMatch Then
                        BuildSearchCriteria(sSearchParam, "=" & txtX.Text, strWhere, strWhere2)
                    Else
                        ' Plain text is split on spaces, and each word adds its own ANDed
                        ' condition. For example, "John Smith" needs both "John" and "Smith" to
                        ' match. Empty pieces from repeated spaces are skipped.
                        Dim strJ() As String = Split(txtX.Text)
                        Dim xI As Integer
                        For xI = 0 To UBound(strJ)
                            If Len(Trim(strJ(xI))) > 0 Then
                                BuildSearchCriteria(sSearchParam, Trim(strJ(xI)), strWhere, strWhere2)
                            End If
                        Next
                    End If
                End If
            Next

            ' The conditions are over vwCtcProles, and they select PersonIDs rather than roles.
            ' Every role of a matching person is inserted later.
            strPerID = "(SELECT PersonID FROM vwCtcProles WHERE " & strWhere & ")"
        End If
        '//--------------------------------------
        If Len(strWhere) > 0 Then
            ' From the second step on, extra conditions follow the IN subquery. Together with the
            ' join on tblCtcShortlist below, they keep only roles that were in this login's
            ' previous step, so each step narrows the one before it.
            If hCSID.Value > 1 Then strPerID &= " AND tblCtcShortlist.LoginID = " & GetCurrentLoginID() & " AND SearchID=" & NZInt(hCSID.Value - 1, 0)
            ' For example, with hCSID at 2 this inserts (login, RoleID, 2) for the roles of
            ' matching people that have a shortlist row with SearchID 1.
            sSLSQL = "INSERT INTO tblCtcShortlist (LoginID,RoleID,SearchID) SELECT " & GetCurrentLoginID() & ",vwCtcPRoles.RoleID," & NZInt(hCSID.Value, 0) & " FROM vwCtcPRoles " & IIf(hCSID.Value > 1, " INNER JOIN tblCtcShortlist ON vwCtcPRoles.RoleID=tblCtcShortlist.RoleID", "") & " WHERE PersonID IN " & strPerID
            Rtn = ExecSQLNonQuery(sSLSQL, 240, False, "")
        End If
        Return Rtn
    End Function

    ''' <summary>
    ''' The search value's first four characters choose how the term is built. Values without a
    ''' known prefix add nothing. strWhere collects the ANDed conditions on vwCtcPRoles. strWhere2
    ''' is scratch space for a single custom-field term.
    ''' </summary>
    Private Sub BuildSearchCriteria(ByVal SearchParam As String, ByVal SearchFor As String, ByRef strWhere As String, ByRef strWhere2 As String)
        Dim SearchType As String = Left(SearchParam, 4)
        Select Case SearchType
            Case "tlk|"
                ' For "tlk|", the text after the prefix is split on "|" into the column list
                ' handed to GetStrWhere, and the result is ANDed onto strWhere.
                strWhere &= IIf(strWhere <> "", " AND ", "") & GetStrWhere(Regex.Split(Right(SearchParam, Len(SearchParam) - 4), "\|"), SearchFor, draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBStringN, False)
            Case "tfn|", "fns|"
                Dim strF() As String = Regex.Split(Right(SearchParam, Len(SearchParam) - 4), "\|")
                ' "tfn|" matches the field name exactly, while "fns|" matches it with LIKE.
                ' strF(0) is the name and strF(1) is the FieldType code. A value missing the
                ' second part would make strF(1) out of range.
                strWhere2 &= IIf(strWhere2 <> "", " AND ", "") & "(FieldName " & IIf(Left(SearchParam, 4) = "tfn|", "=", "LIKE") & " " & SQLQuotes2(strF(0), DBType.DBStringN) & " AND "
                ' The FieldType code picks how FieldData is compared. A code that is not numeric
                ' becomes 0 through NZInt and goes to the general text branch.
                Select Case NZInt(strF(1), 0)
                    Case DBType.DBDate
                        strWhere2 &= GetStrWhere("FieldData".Split("|"c), SearchFor, draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBDateTime, True)
                    Case DBType.DBNumeric, DBType.DBDecimal
                        strWhere2 &= GetStrWhere("FieldData".Split("|"c), SearchFor, draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBNumeric, True)
                    Case DBType.DBPhone
                        ' Spaces, "*" and "/" are removed from both the stored data and the search
                        ' text. For example, "01 23/45" then matches stored "012345".
                        strWhere2 &= GetStrWhere("REPLACE(REPLACE(REPLACE(FieldData,' ',''),'*',''),'/','')".Split("|"c), Trim(Replace(Replace(Replace(SearchFor, "/", "", 1), " ", "", 1), "*", "", 1)), draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBStringN, False)
                    Case Else
                        ' Spaces become % wildcards. Split words have no spaces, so this matters
                        ' for whole-text terms. For example, "=John Smith" searches as
                        ' "John%Smith".
                        strWhere2 &= GetStrWhere("FieldData".Split("|"c), Replace(SearchFor, " ", "%", 1), draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBStringN, False)

                End Select

                strWhere2 &= ")"
                ' Each custom-field term becomes its own RoleID IN subquery over tblCtcRoleData,
                ' and strWhere2 is then cleared. Two field terms can therefore match on different
                ' data rows of the same role.
                If strWhere2 <> "" Then
                    '// append rest
                    strWhere &= IIf(strWhere <> "", " AND ", "") & "(vwCtcPRoles.RoleID IN (SELECT RoleID FROM tblCtcRoleData WHERE " & strWhere2 & "))"
                    strWhere2 = ""
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Tag and group criteria become one step of role IDs. A chosen role tag takes priority: when
    ''' one is set, the group type, group, role name and membership choices are ignored.
    ''' </summary>
    Private Function Group_SearchSQL() As Integer
        Dim Rtn As Integer
        Dim sSLSQL As String = ""
        Dim strWhere As String = ""

        '// Tag
        If Len(ddlTagNames.SelectedValue) > 0 Or Len(ddlGroupTypes.SelectedValue) > 0 Or NZInt(grtbGroups.GroupID, 0) > 0 Or Len(ddlGroupRole.SelectedValue) > 0 Or cbxGroupLeaders.Checked Or cbxGroupMembers.Checked Or cbxGroupNonMembers.Checked Then
            ' Any group-section choice starts a new step. This includes the membership checkboxes
            ' on their own.
            hCSID.Value += 1

            Dim strSQLWhere As String = ""
            Dim strSQLGRWhere As String = ""
            If Len(ddlTagNames.SelectedValue) > 0 Then
                ' From step 2 on, the join on the previous step's shortlist rows limits the tagged
                ' roles to that step's result.
                strWhere = "(vwCtcProles.RoleID IN (SELECT DISTINCT RT.RoleID FROM tblCtcRoleTags RT " & IIf(hCSID.Value > 1, "INNER JOIN tblCtcShortlist SL on RT.RoleID=SL.RoleID AND SL.LoginID=" & GetCurrentLoginID() & " AND SL.SearchID=" & NZInt(hCSID.Value - 1, 0), "") & " WHERE  RT.TagName=" & SQLQuotes2(ddlTagNames.SelectedValue, DBType.DBStringN) & "))"
            Else
                If Len(ddlGroupTypes.SelectedValue) > 0 Then
                    strSQLWhere = "G.GroupType = " & SQLQuotes2(ddlGroupTypes.SelectedValue, DBType.DBStringN)
                End If
                If Len(ddlGroupRole.SelectedValue) > 0 Then
                    strSQLWhere &= IIf(strSQLWhere <> "", " AND ", "") & "GR.RoleName=" & SQLQuotes2(ddlGroupRole.SelectedValue, DBType.DBStringN)
                End If
                If NZInt(grtbGroups.GroupID, 0) > 0 Then
                    ' Without subgroups, only layout rows with Matrix 0 match. With subgroups, the
                    ' depth list's value is added straight after "GL.Matrix ", so that value must
                    ' carry its own comparison.
                    strSQLWhere &= IIf(strSQLWhere <> "", " AND ", "") & "GL.ParentGroupID = " & SQLQuotes(grtbGroups.GroupID, DBType.DBStringN) & " AND " & IIf(cbxIncludeSubgroups.Checked, "GL.Matrix " & ddlGroupDepth.SelectedValue, "GL.Matrix = 0")
                End If
                If (cbxGroupLeaders.Checked Or cbxGroupMembers.Checked Or cbxGroupNonMembers.Checked) Then
                    ' Leaders have bit 4 set and members have bit 2 set. Non-members have neither
                    ' bit, which is the test that bits 4 and 2 together (mask 6) are 0. For
                    ' example, choosing leaders and members gives "(GR.GroupRoleBitMask & 4 = 4 OR
                    ' GR.GroupRoleBitMask & 2 = 2)" once Mid drops the leading " OR ".
                    If cbxGroupLeaders.Checked Then strSQLGRWhere &= " OR GR.GroupRoleBitMask & 4 = 4"
                    If cbxGroupMembers.Checked Then strSQLGRWhere &= " OR GR.GroupRoleBitMask & 2 = 2"
                    If cbxGroupNonMembers.Checked Then strSQLGRWhere &= " OR GR.GroupRoleBitMask & 6 = 0"
                    strSQLWhere &= IIf(strSQLWhere <> "", " AND ", "") & "(" & Mid(strSQLGRWhere, 5) & ")"
                End If
                If Len(strSQLWhere) > 0 Then
                    ' The filter on the previous step's login and SearchID applies to the
                    ' tblCtcShortlist rows joined in the next statement. No join and no filter are
                    ' added at step 1.
                    strSQLWhere &= IIf(hCSID.Value > 1, "AND (LoginID= " & GetCurrentLoginID() & " AND SearchID = " & NZInt((hCSID.Value - 1), 0) & ")", "")
                    strWhere = "(vwCtcProles.RoleID IN (SELECT DISTINCT RT.RoleID FROM tblCtcGroupsLayout GL INNER JOIN tblCtcGroups G ON GL.ChildGroupID = G.GroupID INNER JOIN tblCtcGroupRoles GR ON G.GroupID = GR.GroupID INNER JOIN tblCtcRoleTags RT ON GR.TagName = RT.TagName " & IIf(hCSID.Value > 1, "INNER JOIN tblCtcShortlist SL on RT.RoleID=SL.RoleID", "") & " WHERE  " & strSQLWhere & "))"
                End If
            End If
        End If


        '//--SQL execution---------------------------------------------
        If Len(strWhere) > 0 Then
            ' The inserted RoleIDs come from vwCtcPRoles and are filtered by the IN condition, so
            ' only roles present in that view are added.
            sSLSQL = "INSERT INTO tblCtcShortlist (LoginID,RoleID,SearchID) SELECT " & GetCurrentLoginID() & " ,RoleID," & NZInt(hCSID.Value, 0) & "  FROM vwCtcPRoles WHERE" & strWhere
            Rtn = ExecSQLNonQuery(sSLSQL, 240, False, "")
        End If
        Return Rtn
    End Function


    ''' <summary>
    ''' One relationship direction makes one step. "Is a" limits RoleID_A to the previous step,
    ''' while "Of" limits RoleID_B. Each direction inserts the RoleID column of vwCtcRelationship
    ''' for the chosen RelKeyAB.
    ''' </summary>
    Private Function Relationship_SearchSQL() As Integer
        Dim Rtn As Integer
        Dim strWhere As String = ""
        Dim sSLSQL As String = ""


        '// Relationship - Is A
        If rbtnRelationshipIsA.Checked() And Len(ddlRelationshipIsA.SelectedValue) > 0 Then
            hCSID.Value += 1
            strWhere = "SELECT DISTINCT " & GetCurrentLoginID() & ",RoleID," & NZInt(hCSID.Value, 0) & " FROM vwCtcRelationship WHERE RelKeyAB=" & SQLQuotes(NZStr(ddlRelationshipIsA.SelectedValue, ""), DBType.DBStringN) & IIf(hCSID.Value > 1, " AND RoleID_A IN (SELECT RoleID FROM tblCtcShortlist WHERE LoginID=" & GetCurrentLoginID() & " AND SearchID = " & NZInt((hCSID.Value - 1), 0) & ")", "")
        End If

        '// Relationship - Of
        If rbtnRelationshipOf.Checked() And Len(ddlRelationshipOf.SelectedValue) > 0 Then
            hCSID.Value += 1
            ' When "Of" is also checked, the step number rises again and this query replaces the
            ' "Is a" query. Only the last one is run.
            strWhere = "SELECT DISTINCT " & GetCurrentLoginID() & ",RoleID," & NZInt(hCSID.Value, 0) & " FROM vwCtcRelationship WHERE RelKeyAB=" & SQLQuotes(NZStr(ddlRelationshipOf.SelectedValue, ""), DBType.DBStringN) & IIf(hCSID.Value > 1, " AND RoleID_B IN (SELECT RoleID FROM tblCtcShortlist WHERE LoginID=" & GetCurrentLoginID() & " AND SearchID = " & NZInt((hCSID.Value - 1), 0) & ")", "")
        End If

        '//--SQL execution---------------------------------------------
        If Len(strWhere) > 0 Then
            sSLSQL = "INSERT INTO tblCtcShortlist (LoginID,RoleID,SearchID)" & strWhere
            Rtn = ExecSQLNonQuery(sSLSQL, 240, False, "")
        End If
        Return Rtn
    End Function

    ''' <summary>
    ''' Milestone choices become one step. "Attended" keeps roles with a contact whose Subject is
    ''' the chosen achievement's text. "Not attended" keeps roles without one. When both are set,
    ''' the two conditions are ANDed.
    ''' </summary>
    Private Function Achievement_SearchSQL() As Integer
        Dim Rtn As Integer

        Dim sSLSQL As String = "" '/// Shortlist SQL
        Dim strMainWhere As String = ""
        Dim strWhere As String = ""
        Dim strWhere2 As String = ""


        '// Milestone - Attended
        If chkAttended.Checked And Len(ddlAchievements.SelectedValue) > 0 Or chkNotAttend.Checked And Len(ddlNotAttendAchievements.SelectedValue) > 0 Then hCSID.Value += 1

        If chkAttended.Checked And Len(ddlAchievements.SelectedValue) > 0 Then
            ' Misc is compared with LIKE against the chosen result's text, or '%' when the result
            ' is "Any". From step 2 on, the joined shortlist rows limit the matches to the
            ' previous step.
            strWhere = "SELECT DISTINCT vwCtcContactedDetails.RoleID FROM vwCtcContactedDetails" & IIf(hCSID.Value > 1, " INNER JOIN tblCtcShortlist ON vwCtcContactedDetails.RoleID=tblCtcShortlist.RoleID", "") & " WHERE Subject=" & SQLQuotes(ddlAchievements.SelectedItem.Text, DBType.DBStringN) & " AND Misc LIKE " & IIf(Len(ddlResult.SelectedValue) > 0, SQLQuotes(ddlResult.SelectedItem.Text, DBType.DBStringN), "'%'") & IIf(hCSID.Value > 1, " AND LoginID=" & GetCurrentLoginID() & " AND SearchID=" & (hCSID.Value - 1), "")

            strWhere = "RoleID IN (" & strWhere & ")"
        End If

        '// Milestone - Not attended
        If chkNotAttend.Checked And Len(ddlNotAttendAchievements.SelectedValue) > 0 Then
            strWhere2 = "SELECT DISTINCT vwCtcContactedDetails.RoleID FROM vwCtcContactedDetails" & IIf(hCSID.Value > 1, " INNER JOIN tblCtcShortlist ON vwCtcContactedDetails.RoleID=tblCtcShortlist.RoleID", "") & " WHERE Subject=" & SQLQuotes(ddlNotAttendAchievements.SelectedItem.Text, DBType.DBStringN) & IIf(hCSID.Value > 1, " AND LoginID=" & GetCurrentLoginID() & " AND SearchID=" & (hCSID.Value - 1), "")

            ' Only the NOT IN subquery is limited to the previous step. The added IN clause keeps
            ' the outer result inside that step too, because otherwise every role outside the
            ' subquery would match.
            strWhere2 = "RoleID NOT IN (" & strWhere2 & ")" & IIf(hCSID.Value > 1, " AND RoleID IN (SELECT RoleID FROM tblCtcShortlist WHERE LoginID=" & GetCurrentLoginID() & " AND SearchID=" & (hCSID.Value - 1) & ")", "")
        End If

        ' Each part ends in ")", so the "AND " joining them still leaves a valid condition.
        strMainWhere = strWhere & IIf(Len(strWhere) > 0 And Len(strWhere2) > 0, "AND ", "") & strWhere2

        '//--SQL execution---------------------------------------------
        If Len(strMainWhere) > 0 Then
            ' The step number was raised before either condition was built. Both parts therefore
            ' refer to hCSID - 1 for the previous step and insert under the new hCSID.
            sSLSQL = "INSERT INTO tblCtcShortlist (LoginID,RoleID,SearchID) SELECT " & GetCurrentLoginID() & ",RoleID," & NZInt(hCSID.Value, 0) & " FROM vwCtcProles WHERE " & strMainWhere
            Rtn = ExecSQLNonQuery(sSLSQL, 240, False, "")
        End If
        Return Rtn
    End Function

#End Region

#Region "Subs"
    ''' <summary>
    ''' The test repeats the conditions of all four search functions. If none is met, no step is
    ''' created and the user gets an alert.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        If Len(ddlSearch1.SelectedValue) > 0 And Trim(txtSearch1.Text) <> "" Or Len(ddlSearch2.SelectedValue) > 0 And Trim(txtSearch2.Text) <> "" Or Len(ddlSearch3.SelectedValue) > 0 And Trim(txtSearch3.Text) <> "" Or Len(ddlSearch4.SelectedValue) > 0 And Trim(txtSearch4.Text) <> "" Or Len(ddlTagNames.SelectedValue) > 0 Or Len(ddlGroupTypes.SelectedValue) > 0 Or NZInt(grtbGroups.GroupID, 0) > 0 Or Len(ddlGroupRole.SelectedValue) > 0 Or cbxGroupLeaders.Checked Or cbxGroupMembers.Checked Or cbxGroupNonMembers.Checked Or (rbtnRelationshipIsA.Checked And Len(ddlRelationshipIsA.SelectedValue) > 0) Or (rbtnRelationshipOf.Checked And Len(ddlRelationshipOf.SelectedValue) > 0) Or (chkAttended.Checked And Len(ddlAchievements.SelectedValue) > 0) Or (chkNotAttend.Checked And Len(ddlNotAttendAchievements.SelectedValue) > 0) Then

            '// Begin new search
            If rblSearchOptions.SelectedValue = 1 Then
                ' Search option 1 starts over: the counter goes back to 0 and every step row is
                ' deleted. Any other option continues from the last step, narrowing it.
                hCSID.Value = 0
                Call ResetSearch()
            End If

            ' The order matters. Each function that has criteria takes the next step number and
            ' filters against hCSID - 1, so a later section narrows the result of an earlier one
            ' in this same click. For example, text plus a tag makes steps n+1 and n+2, and n+2 is
            ' the final result.
            Contact_SearchSQL()
            Group_SearchSQL()
            Relationship_SearchSQL()
            Achievement_SearchSQL()

            Dim SearchCount As Integer
            If Not IsContactAdmin() Then
                ' Non-administrators get dbo.spCtc_SearchContacts run on the final step before it
                ' is counted. Contact administrators skip it.
                Call ExecSQLNonQuery("EXEC dbo.spCtc_SearchContacts " & NZInt(GetCurrentLoginID(), 0) & " ," & NZInt(hCSID.Value, 0), 240, False, "")
            End If
            ' This counts the final step's rows with the same "minus one" adjustment used for the
            ' shortlist label.
            SearchCount = GetNextNo2("Count(LoginID)", "tblCtcShortlist", "WHERE (LoginID = " & GetCurrentLoginID() & " AND SearchID =" & NZInt(hCSID.Value, 0) & " )") - 1

            ' A result with fewer than two rows cannot be narrowed usefully, so the next search is
            ' switched to start over.
            If SearchCount < 2 Then
                rblSearchOptions.SelectedValue = 1
            End If

            '// Show shortlist button
            btnSaveSL.Visible = (SearchCount <> 0) And (Not (ViewState.Item("Admin")))
            ' The shortlist save, remove and intersect buttons need a non-empty result. In
            ' administration mode they are hidden.
            btnRemoveSL.Visible = (SearchCount <> 0) And (Not (ViewState.Item("Admin")))
            btnIntersectSL.Visible = (SearchCount <> 0) And (Not (ViewState.Item("Admin")))
            '//--------------------------------------

            Call SendData(hCSID.Value, SearchCount > 0 And cbxAHide.Checked)
        Else
            ' The result frame is still sent to the current step, so the waiting page set by the
            ' button's client script is replaced.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "ErrorSearch", "<script>alert('Please select a search criteria to perform search');</script>")
            Call SendData(hCSID.Value, False)
        End If
    End Sub

    ''' <summary>
    ''' Only the SearchID 0 shortlist rows are deleted. Search steps stay, so the current step can
    ''' still be shown.
    ''' </summary>
    Private Sub btnClearSL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearSL.Click
        '// Clears current shortlist

        Call ExecSQLNonQuery("DELETE FROM tblCtcShortlist WHERE LoginID = " & GetCurrentLoginID() & " AND SearchID = 0", 240, False, "")
        ' The shortlist count is refreshed before the result frame reloads, so the label matches
        ' the emptied shortlist.
        Call GenerateSLCount()
        Call SendData(hCSID.Value)
    End Sub

    ''' <summary>
    ''' With no CSID, SendData sends csid=0 and the frame shows the shortlist. Auto-hide applies
    ''' only when the shortlist is not empty.
    ''' </summary>
    Private Sub btnViewSL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewSL.Click
        '// Display shortlist
        '// Pass '0' for stored procedure ID

        Call SendData(Hide:=IIf(NZInt(lblSL.Text, 0) = 0, False, cbxAHide.Checked))
    End Sub

    ''' <summary>
    ''' The login and the current step number are passed to the stored procedure, and the shortlist
    ''' count is then read again.
    ''' </summary>
    Private Sub btnSaveSL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveSL.Click
        '// Saves search result to shortlist
        '// Stored SP has to be started from 1

        Call ExecSQLNonQuery("EXEC dbo.spCtc_Search_SaveShortlist " & GetCurrentLoginID() & ", " & SQLQuotes(hCSID.Value, DBType.DBNumeric), 240, False, "")
        Call GenerateSLCount()
        Call SendData(hCSID.Value, cbxAHide.Checked)
    End Sub

    ''' <summary>
    ''' The current step's roles are removed from the SearchID 0 shortlist by the stored procedure.
    ''' The step itself stays on display.
    ''' </summary>
    Private Sub btnRemoveSL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveSL.Click
        '// Removes search result from shortlist

        Call ExecSQLNonQuery("EXEC dbo.spCtc_Search_RemoveFrShortlist " & GetCurrentLoginID() & ", " & SQLQuotes(hCSID.Value, DBType.DBNumeric), 240, False, "")
        Call GenerateSLCount()
        Call SendData(hCSID.Value, Hide:=IIf(NZInt(lblSL.Text, 0) = 0, False, cbxAHide.Checked))
    End Sub

    ''' <summary>
    ''' The stored procedure is given the login and current step. The count is refreshed afterwards
    ''' because the shortlist size may change.
    ''' </summary>
    Private Sub btnIntersectSL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIntersectSL.Click
        '// Intersect with shortlist

        Call ExecSQLNonQuery("EXEC dbo.spCtc_Search_IntersectWShortlist " & GetCurrentLoginID() & ", " & SQLQuotes(hCSID.Value, DBType.DBNumeric), 240, False, "")
        Call GenerateSLCount()
        Call SendData(hCSID.Value, Hide:=IIf(NZInt(lblSL.Text, 0) = 0, False, cbxAHide.Checked))
    End Sub
#End Region

    ''' <summary>
    ''' This returns "GroupName (RoleName)" for a tag used by a group role. A tag with no such row,
    ''' or with an empty result, comes back unchanged.
    ''' </summary>
    Private Function getTagNameMask(ByVal TagName As String) As String


        Dim sqlstr As String = "SELECT tblCtcGroups.GroupName + ' (' + tblCtcGroupRoles.RoleName + ')' AS MaskRole FROM  tblCtcGroupRoles  INNER JOIN tblCtcGroups ON tblCtcGroupRoles.GroupID = tblCtcGroups.GroupID INNER JOIN  tblCtcTagNames ON tblCtcGroupRoles.TagName = tblCtcTagNames.TagName  WHERE TagName =" & SQLQuotes(TagName, DBType.DBStringN)
        Dim x As String = NZStr(ExecSQLScalar(sqlstr, 240, False, ""), "")

        Return IIf(Len(x) > 0, x, TagName)
    End Function


End Class
