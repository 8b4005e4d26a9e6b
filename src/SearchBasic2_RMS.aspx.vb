Imports System.Web
Imports System.Web.UI.WebControls
Imports draraVel.draraVelLookUp
Imports IGWebAppSecure.Main
Imports System.Text.RegularExpressions

''' <summary>
''' Runs a staged contact search in which each stage inserts matching role IDs into tblCtcShortlist
''' under the current login, with a SearchID taken from the hidden field hCSID. Every stage after
''' the first is restricted to the rows left by the stage before it, and SearchID 0 holds the saved
''' shortlist. On first load the page sets up the drop-down queries, restores the user's choices
''' from a cookie, deletes leftover stage rows and counts the shortlist. A search click runs the
''' contact, group, relationship and achievement stages in that order. SendData then makes the
''' parent frameset reload the SearchResult frame with the csid of the chosen stage.
''' </summary>
Public Class SearchBasic2_RMS
    Inherits System.Web.UI.Page


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents cbxSaveSL As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbxRemoveSL As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbxIntersectSL As System.Web.UI.WebControls.CheckBox

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    'Use Control type boolean values in ViewState Else See APP_Code --> TypeCode
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Setup runs only on the first request. On postbacks the page state comes from ViewState
        ' and from hCSID, which keeps the number of the latest search stage.
        If (Not IsPostBack) Then

            ' A value of 0 means no stage has run yet. Each stage that contributes criteria raises
            ' hCSID by one before it inserts its rows.
            hCSID.Value = 0 'New Search
            ' "NS" is used as the prefix of every preference key that UserSettings reads and
            ' writes in the cookie.
            ViewState("CID") = "NS"
            ' The flag is stored as a Boolean: true only when the query string has Admin=1, and
            ' false for a missing or different value.
            ViewState("Admin") = (Request.QueryString("Admin") = "1")
            ViewState("ShowGr") = (Request.QueryString("ShowGr") = "1")
            ' BP is the text in the SearchResult frame's URL that each button swaps for
            ' PleaseWait.aspx while its postback runs. SendData later swaps it back.
            ViewState("BP") = Request.QueryString("bp") 'BackPath
            ' The value is encoded so it can sit inside the single-quoted JavaScript literals
            ' built below.
            Dim jsBP As String = HttpUtility.JavaScriptStringEncode(CStr(ViewState("BP")))
            ' The toggle runs only on the client, and "return false" stops it from posting back.
            btnViewTog.Attributes.Add("onClick", "ChangeDisplay(this);return false;")
            ' Each posting button first points the results frame at PleaseWait.aspx by replacing
            ' the BP text in that frame's current URL.
            btnClearSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & jsBP & "','PleaseWait.aspx')")
            btnViewSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & jsBP & "','PleaseWait.aspx')")
            btnSaveSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & jsBP & "','PleaseWait.aspx')")
            btnRemoveSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & jsBP & "','PleaseWait.aspx')")
            btnIntersectSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & jsBP & "','PleaseWait.aspx')")
            btnSearch.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & jsBP & "','PleaseWait.aspx')")

            ' All four category lists use the same query. Lookup rows get a 'tlk|' prefix, and
            ' viewable custom fields get 'tfn|name|type'. BuildSearchCriteria reads these prefixes
            ' from the selected value.
            ddlSearch1.ConnectionString = ConnStr
            ' The field-name rows carry a fixed DispOrder of 200, so they sort against the lookup
            ' rows by that number and then by key. The session recipient fragment is appended as
            ' an extra join condition.
            ddlSearch1.SQLString = "SELECT LookupKey as dtf, 'tlk|' + Description as dvf, DispOrder FROM tblCtcLookup WHERE LookupCat = 'ContactSearch' " & _
                                    "UNION ALL SELECT FN.FieldName as dtf, 'tfn|' + FN.FieldName + '|' + CAST(FieldType as nvarchar) as dvf, 200 as DispOrder FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS " & _
                                    "ON FN.FieldName = FNS.FieldName AND Permission = " & Permission.View & " AND " & Session("recipientstring") & " " & _
                                    "ORDER BY DispOrder, dtf"
            ddlSearch2.ConnectionString = ConnStr
            ddlSearch2.SQLString = "SELECT LookupKey as dtf, 'tlk|' + Description as dvf, DispOrder FROM tblCtcLookup WHERE LookupCat = 'ContactSearch' " & _
                                    "UNION ALL SELECT FN.FieldName as dtf, 'tfn|' + FN.FieldName + '|' + CAST(FieldType as nvarchar) as dvf, 200 as DispOrder FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS " & _
                                    "ON FN.FieldName = FNS.FieldName AND Permission = " & Permission.View & " AND " & Session("recipientstring") & " " & _
                                    "ORDER BY DispOrder, dtf"
            ddlSearch3.ConnectionString = ConnStr
            ddlSearch3.SQLString = "SELECT LookupKey as dtf, 'tlk|' + Description as dvf, DispOrder FROM tblCtcLookup WHERE LookupCat = 'ContactSearch' " & _
                                    "UNION ALL SELECT FN.FieldName as dtf, 'tfn|' + FN.FieldName + '|' + CAST(FieldType as nvarchar) as dvf, 200 as DispOrder FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS " & _
                                    "ON FN.FieldName = FNS.FieldName AND Permission = " & Permission.View & " AND " & Session("recipientstring") & " " & _
                                    "ORDER BY DispOrder, dtf"
            ddlSearch4.ConnectionString = ConnStr
            ddlSearch4.SQLString = "SELECT LookupKey as dtf, 'tlk|' + Description as dvf, DispOrder FROM tblCtcLookup WHERE LookupCat = 'ContactSearch' " & _
                                   "UNION ALL SELECT FN.FieldName as dtf, 'tfn|' + FN.FieldName + '|' + CAST(FieldType as nvarchar) as dvf, 200 as DispOrder FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS " & _
                                   "ON FN.FieldName = FNS.FieldName AND Permission = " & Permission.View & " AND " & Session("recipientstring") & " " & _
                                   "ORDER BY DispOrder, dtf"
            ddlTagNames.ConnectionString = ConnStr
            ddlGroupTypes.ConnectionString = ConnStr
            ' Only group types of groups linked in tblCtcRoleGDA to roles that meet the
            ' requestor-role condition are offered.
            ddlGroupTypes.SQLString = "SELECT DISTINCT GroupType FROM tblCtcGroups G INNER JOIN tblCtcRoleGDA GDA ON G.GroupID = GDA.GroupID AND " & GetRolecipientString2("RoleID", iGlobal.iGlobalRoleID.Requestor)
            ddlGroups.ConnectionString = ConnStr
            ' ISNULL shows a group's ChildLabel from the hierarchy when there is one, and its
            ' GroupName otherwise.
            ddlGroups.SQLString = "SELECT DISTINCT ISNULL(ChildLabel,GroupName) AS Label, G.GroupID FROM tblCtcGroups G LEFT OUTER JOIN tblCtcGroupHierarchy GH ON G.GroupID = GH.ChildGroupID INNER JOIN tblCtcRoleGDA GDA ON G.GroupID = GDA.GroupID AND " & GetRolecipientString2("RoleID", iGlobal.iGlobalRoleID.Requestor)

            ddlGroupRole.ConnectionString = ConnStr
            ddlGroupRole.SQLString = "SELECT RoleName FROM vwCtcGroupRoleName ORDER BY RoleName"

            ' A TagNameMask lookup row turns on masked labels. When the scalar is null, NZBool
            ' gives False, and the plain tag list is used.
            Dim sqlTn As String = "SELECT LookupKey FROM tblCtcLookup WHERE LookupCat='TagNameMask'"
            Dim SecGp As Boolean = NZBool(ExecSQLScalar(sqlTn, 240, False, ""), False)
            If SecGp = True Then
                ' With masking on, the list shows MaskRole, which falls back to the tag name when
                ' the view has no mask for it.
                ddlTagNames.DataTextField = "MaskRole"
                ddlTagNames.SQLString = "SELECT TN.TagName,ISNULL(MaskRole,TN.TagName) as MaskRole FROM tblCtcTagNames TN LEFT OUTER JOIN vwCtcMaskRoleTagName ON TN.TagName = vwCtcMaskRoleTagName.TagName WHERE TN.TagName NOT IN (SELECT DISTINCT TagName FROM tblCtcGroupRoles) ORDER BY TN.DispOrder"
            Else
                ' Both variants leave out tags that are already used by group roles and sort by
                ' DispOrder.
                ddlTagNames.SQLString = "SELECT TN.TagName FROM tblCtcTagNames TN WHERE TN.TagName NOT IN (SELECT DISTINCT TagName FROM tblCtcGroupRoles) ORDER BY TN.DispOrder"
            End If


            ' Each list is filled only after its connection and SQL are set. The empty string
            ' passed with each prompt matches the Len(SelectedValue) > 0 tests that the handlers
            ' use to tell whether a list was chosen.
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

            ' IIf returns Object, so both captions are chosen at run time from the stored Admin
            ' flag.
            lblPageTitle.Text = IIf(CType(ViewState("Admin"), Boolean), "Contact Administration", "Search Contact Database")
            lblPageTitleCaption.Text = IIf(CType(ViewState("Admin"), Boolean), "Manage your contacts here", "Search through your contacts")
            ' The group filter panel shows only when the query string has ShowGr=1.
            GroupFilters.Visible = CType(ViewState("ShowGr"), Boolean)

            ' The order matters. The lists must be populated before UserSettings can select saved
            ' values. ResetSearch runs while hCSID is 0, so it clears every stage row for this
            ' login and keeps the SearchID 0 shortlist.
            UserSettings(False)
            ResetSearch()
            GenerateSLCount()

        End If

    End Sub

    ''' <summary>
    ''' Counts this login's SearchID 0 rows. The displayed number is the helper's result minus one.
    ''' </summary>
    Private Sub GenerateSLCount()

        lblSL.Text = GetNextNo2("Count(LoginID)", "tblCtcShortlist", "WHERE (LoginID = " & GetCurrentLoginID() & " AND SearchID = 0)") - 1

    End Sub

    ''' <summary>
    ''' A CSID of -1 (the default) shows the saved shortlist via csid=0. A positive CSID shows that
    ''' stage, and 0 appends no csid.
    ''' </summary>
    Private Sub SendData(Optional ByVal CSID As Integer = -1, Optional ByVal Hide As Boolean = False)

        ' The panel state is applied first, so the postback's markup matches the script that
        ' reloads the results frame.
        UpdateDisplay(Hide)
        Dim jsBP As String = HttpUtility.JavaScriptStringEncode(CStr(ViewState("BP")))
        ' Worked example: the frame URL "PleaseWait.aspx?x=1" loses its query string, gets the BP
        ' value back in place of PleaseWait.aspx, and then gains the SearchBar query plus
        ' "&csid=3". If neither part contains '?', the first '&' becomes '?'.
        If CSID <> -1 Then

            'This is for latest CSID only
            ClientScript.RegisterStartupScript(Me.GetType(), _
                 "ShowResult", "<script>var newpage = " & _
                 "window.parent.frames['SearchResult'].document.location.href.replace(/^([^?]+)\?.+$/,'$1')." & _
                 "replace('PleaseWait.aspx','" & jsBP & "') + " & _
                 "window.parent.frames['SearchBar'].document.location.search" & _
                 IIf(CSID > 0, " + '&csid=" & CSID & "'", "") & ";" & _
                 "window.parent.frames['SearchResult']." & _
                 "document.location.replace((newpage.indexOf('?')==-1)?newpage.replace(/\&/,'?'):newpage);</script>")

        Else


            'This is for Full Search Result
            ClientScript.RegisterStartupScript(Me.GetType(), _
                 "ShowResult", "<script>var newpage = " & _
                 "window.parent.frames['SearchResult'].document.location.href.replace(/^([^?]+)\?.+$/,'$1')." & _
                 "replace('PleaseWait.aspx','" & jsBP & "') + " & _
                 "window.parent.frames['SearchBar'].document.location.search" & _
                  " + '&csid=0';" & _
                 "window.parent.frames['SearchResult']." & _
                 "document.location.replace((newpage.indexOf('?')==-1)?newpage.replace(/\&/,'?'):newpage);</script>")

        End If

    End Sub

    ''' <summary>
    ''' Hiding collapses the search panel and sets the parent's frmTop element height to 66. Showing
    ''' removes the inline display style, so the panel falls back to its default display.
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
    ''' Deletes this login's stage rows above the current hCSID. With hCSID at 0, this removes every
    ''' stage and keeps only the saved shortlist at SearchID 0.
    ''' </summary>
    Private Sub ResetSearch()

        Dim strSQL As String
        strSQL = "DELETE FROM tblCtcShortlist WHERE (SearchID > " & NZInt(hCSID.Value, 0) & ") AND LoginID = " & GetCurrentLoginID()
        ExecSQLNonQuery(strSQL, 240, False, "")

    End Sub

    Private Sub UserSettings(ByVal Save As Boolean)

        ' Any failing statement is skipped and the next one runs. For example, setting
        ' SelectedValue to a value that no longer exists in a list throws, and that one restore is
        ' then ignored.
        On Error Resume Next
        Dim cookie As HttpCookie
        Dim itm As ListItem

        If Save Then

            'Save user's personal search preference
            'This is done partially because the module containing this function is run as Admin
            cookie = Request.Cookies("draraVel" & GetCurrentLoginID())
            If cookie Is Nothing Then cookie = New HttpCookie("draraVel" & GetCurrentLoginID())
            cookie.Values.Item(ViewState("CID") & "dd1") = ddlSearch1.SelectedValue
            cookie.Values.Item(ViewState("CID") & "dd2") = ddlSearch2.SelectedValue
            cookie.Values.Item(ViewState("CID") & "dd3") = ddlSearch3.SelectedValue
            cookie.Values.Item(ViewState("CID") & "dd4") = ddlSearch4.SelectedValue
            cookie.Values.Item(ViewState("CID") & "tb1") = txtSearch1.Text
            cookie.Values.Item(ViewState("CID") & "tb2") = txtSearch2.Text
            cookie.Values.Item(ViewState("CID") & "tb3") = txtSearch3.Text
            cookie.Values.Item(ViewState("CID") & "tb4") = txtSearch4.Text
            cookie.Values.Item(ViewState("CID") & "dd5") = ddlTagNames.SelectedValue
            cookie.Values.Item(ViewState("CID") & "cbxa") = cbxAHide.Checked
            ' A 50-year expiry keeps the preferences as a persistent cookie.
            cookie.Expires = DateTime.Now.AddYears(50)
            Response.Cookies.Add(cookie)

        Else

            'Get user's personal search preference if there is one
            cookie = Request.Cookies("draraVel" & GetCurrentLoginID())
            ' Without a cookie, the defaults below are chosen by display text. A category is
            ' selected only if an item with that text exists in the list.
            If Not cookie Is Nothing Then
                ddlSearch1.SelectedValue = cookie.Values(ViewState("CID") & "dd1")
                ddlSearch2.SelectedValue = cookie.Values(ViewState("CID") & "dd2")
                ddlSearch3.SelectedValue = cookie.Values(ViewState("CID") & "dd3")
                ddlSearch4.SelectedValue = cookie.Values(ViewState("CID") & "dd4")
                txtSearch1.Text = cookie.Values(ViewState("CID") & "tb1")
                txtSearch2.Text = cookie.Values(ViewState("CID") & "tb2")
                txtSearch3.Text = cookie.Values(ViewState("CID") & "tb3")
                txtSearch4.Text = cookie.Values(ViewState("CID") & "tb4")
                ddlTagNames.SelectedValue = cookie.Values(ViewState("CID") & "dd5")
                ' The stored value is the string form of the Boolean written in the save branch,
                ' and it is converted back implicitly.
                cbxAHide.Checked = cookie.Values(ViewState("CID") & "cbxa")
            Else

                'Default preferences (Name, Organisation, Tel, Email)
                itm = ddlSearch1.Items.FindByText("Name")
                If Not itm Is Nothing Then ddlSearch1.SelectedValue = itm.Value
                itm = ddlSearch2.Items.FindByText("Organisation")
                If Not itm Is Nothing Then ddlSearch2.SelectedValue = itm.Value
                itm = ddlSearch3.Items.FindByText("Tel")
                If Not itm Is Nothing Then ddlSearch3.SelectedValue = itm.Value
                itm = ddlSearch4.Items.FindByText("Email")
                If Not itm Is Nothing Then ddlSearch4.SelectedValue = itm.Value

            End If

        End If

        cookie = Nothing

    End Sub

    ''' <summary>
    ''' Stores the current categories, texts, tag and auto-hide choice as this login's defaults. The
    ''' panel is kept visible afterwards.
    ''' </summary>
    Private Sub lbnDefault_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnDefault.Click

        'Save preference
        UserSettings(True)
        UpdateDisplay()

    End Sub

    ''' <summary>
    ''' Combines up to four category/text pairs into one set of conditions on vwCtcProles. It
    ''' inserts the matching roles as a new stage and returns the affected row count. It returns 0
    ''' when no pair was filled.
    ''' </summary>
    Private Function Contact_SearchSQL() As Integer

        Dim RoleIDs As String
        Dim strSQL, strWhereA, strWhereB As String
        Dim i As Integer
        Dim MatchOption As Boolean
        Dim SearchParam As String
        Dim ddl As DropDownList
        Dim txt As TextBox

        strSQL = ""
        strWhereA = ""
        strWhereB = ""
        RoleIDs = ""

        If (Len(ddlSearch1.SelectedValue) > 0 And Not Trim(txtSearch1.Text) = "") Or _
           (Len(ddlSearch2.SelectedValue) > 0 And Not Trim(txtSearch2.Text) = "") Or _
           (Len(ddlSearch3.SelectedValue) > 0 And Not Trim(txtSearch3.Text) = "") Or _
           (Len(ddlSearch4.SelectedValue) > 0 And Not Trim(txtSearch4.Text) = "") Then

            ' hCSID.Value is a string. With late binding, "2" += 1 gives 3, which is stored back
            ' as "3".
            hCSID.Value += 1
            For i = 1 To 4

                ' The controls are found by ID, so the pairs must be named ddlSearch1–4 and
                ' txtSearch1–4 and be reachable from the page.
                ddl = CType(Page.FindControl("ddlSearch" & i), DropDownList)
                txt = CType(Page.FindControl("txtSearch" & i), TextBox)
                ' The decoded, trimmed text is written back to the box, so the user sees exactly
                ' what was searched. If it is now empty, that pair adds nothing.
                txt.Text = Trim(Server.UrlDecode(txt.Text))
                If Len(ddl.SelectedValue) > 0 And Len(txt.Text) > 0 Then

                    MatchOption = False
                    SearchParam = ddl.SelectedValue
                    ' A selected value that starts with "=" asks for an exact match. The "=" is
                    ' removed from the parameter and moved to the front of the search text.
                    If Left(SearchParam, 1) = "=" Then
                        MatchOption = True
                        SearchParam = Mid(SearchParam, 2)
                    End If
                    ' Text that is a date, or that contains "", =, > or <, is passed unchanged.
                    ' The exact-match "=" is then never added in front of an operator or date
                    ' already in the text.
                    If IsDate(txt.Text) Or InStr(txt.Text, """""") > 0 Or InStr(txt.Text, "=") > 0 Or _
                        InStr(txt.Text, ">") > 0 Or InStr(txt.Text, "<") > 0 Then

                        BuildSearchCriteria(SearchParam, txt.Text, strWhereA, strWhereB)

                    Else

                        If MatchOption Then

                            BuildSearchCriteria(SearchParam, "=" & txt.Text, strWhereA, strWhereB)

                        Else

                            BuildSearchCriteria(SearchParam, txt.Text, strWhereA, strWhereB)

                        End If

                    End If

                End If

            Next

            ' strWhereA already holds the lookup conditions and any custom-field subqueries, all
            ' joined with AND. Together they select the matching PersonIDs.
            RoleIDs = "(SELECT PersonID FROM vwCtcProles WHERE " & strWhereA & ")"

        End If

        ' Nothing is inserted unless at least one pair produced a condition.
        If Len(strWhereA) > 0 Then

            ' From the second stage on, conditions are appended after the subquery. They apply to
            ' the joined tblCtcShortlist rows. For example, with hCSID 2, only roles that are in
            ' this login's stage 1 are kept.
            If CDbl(hCSID.Value) > 1 Then
                RoleIDs = RoleIDs & " AND tblCtcShortlist.LoginID = " & GetCurrentLoginID() & " AND SearchID=" & NZInt(hCSID.Value - 1, 0)
            End If

            strSQL = "INSERT INTO tblCtcShortlist (LoginID,RoleID,SearchID) " & _
                        "SELECT " & GetCurrentLoginID() & ",vwCtcPRoles.RoleID," & NZInt(hCSID.Value, 0) & " " & _
                        "FROM vwCtcPRoles " & _
                        IIf(hCSID.Value > 1, " INNER JOIN tblCtcShortlist ON vwCtcPRoles.RoleID=tblCtcShortlist.RoleID", "") & _
                        " WHERE PersonID IN " & RoleIDs

            ' The number of rows inserted becomes the result. btnSearch_Click reads the stage size
            ' separately.
            Contact_SearchSQL = ExecSQLNonQuery(strSQL, 240, False, "")

        End If

    End Function

    ''' <summary>
    ''' The first four characters of the parameter choose the handling. Any other prefix adds no
    ''' condition. strWhere collects the final conditions, and strWhere2 is scratch space for one
    ''' custom field.
    ''' </summary>
    Private Sub BuildSearchCriteria(ByVal SearchParam As String, ByVal SearchFor As String, ByRef strWhere As String, ByRef strWhere2 As String)

        Dim SearchCriteria As String
        Dim arrTP() As String

        SearchCriteria = Left(SearchParam, 4)

        Select Case SearchCriteria

            Case "tlk|"

                ' For 'tlk|', the rest of the parameter split on '|' gives the column list that
                ' GetStrWhere matches against the search text.
                strWhere = strWhere & (IIf(Not strWhere = "", " AND ", "") & GetStrWhere(Regex.Split(Right(SearchParam, Len(SearchParam) - 4), "\|"), SearchFor, draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBStringN, False))

            Case "tfn|", "fns|"

                ' For custom fields, the rest of the parameter is "FieldName|FieldType". 'tfn|'
                ' compares the name with =, and 'fns|' uses LIKE.
                arrTP = Regex.Split(Right(SearchParam, Len(SearchParam) - 4), "\|")
                strWhere2 = strWhere2 & (IIf(Not strWhere2 = "", " AND ", "") & "(FieldName " & IIf(Left(SearchParam, 4) = "tfn|", "=", "LIKE") & " " & SQLQuotes2(arrTP(0), DBType.DBStringN) & " AND ")
                ' A field type of 1 is matched as a date, 2 or 3 as numeric, and 5 as text with
                ' formatting stripped. Any other type, or a missing one read as 0, is matched as
                ' text with spaces as wildcards.
                Select Case NZInt(arrTP(1), 0)
                    Case 1

                        strWhere2 = strWhere2 & (GetStrWhere("FieldData".Split("|"c), SearchFor, draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBDateTime, True))

                    Case 2, 3

                        strWhere2 = strWhere2 & (GetStrWhere("FieldData".Split("|"c), SearchFor, draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBNumeric, True))

                    Case 5

                        ' Spaces, '*' and '/' are removed from both the stored data and the search
                        ' text, so "12 34/5" and "12345" compare equal.
                        strWhere2 = strWhere2 & (GetStrWhere("REPLACE(REPLACE(REPLACE(FieldData,' ',''),'*',''),'/','')".Split("|"c), Trim(Replace(Replace(Replace(SearchFor, "/", ""), " ", ""), "*", "")), draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBStringN, False))

                    Case Else

                        ' Each space becomes a '%' wildcard, so "John Smith" matches "John A.
                        ' Smith".
                        strWhere2 = strWhere2 & (GetStrWhere("FieldData".Split("|"c), Replace(SearchFor, " ", "%"), draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBStringN, False))

                End Select
                strWhere2 = strWhere2 & ")"

                If Not strWhere2 = "" Then
                    ' Each custom field becomes its own RoleID subquery on tblCtcRoleData, joined
                    ' by AND. Clearing strWhere2 afterwards stops one field's conditions from
                    ' leaking into the next.
                    strWhere = strWhere & (IIf(Not strWhere = "", " AND ", "") & "(vwCtcPRoles.RoleID IN " & _
                                "(SELECT RoleID FROM tblCtcRoleData WHERE " & strWhere2 & "))")
                    strWhere2 = ""

                End If

        End Select

    End Sub

    ''' <summary>
    ''' Adds a group stage. A chosen role tag takes precedence, and the type, role name, group and
    ''' leader/member filters are then ignored. Otherwise those filters are combined with AND over
    ''' the group layout, groups, group roles and role tags.
    ''' </summary>
    Private Function Group_SearchSQL() As Integer

        Dim RoleIDs As String
        Dim strSQL, strWhere2, strWhere3 As String

        strSQL = ""
        RoleIDs = ""

        If Len(ddlTagNames.SelectedValue) > 0 Or _
            Len(ddlGroupTypes.SelectedValue) > 0 Or _
            NZInt(grtbGroups.GroupID, 0) > 0 Or _
            Len(ddlGroupRole.SelectedValue) > 0 Or _
            cbxGroupLeaders.Checked Or cbxGroupMembers.Checked Or cbxGroupNonMembers.Checked Then

            ' Group Section

            hCSID.Value += 1
            strWhere2 = ""
            strWhere3 = ""

            If Len(ddlTagNames.SelectedValue) > 0 Then

                ' Roles carrying the selected tag are taken. From stage 2 on, the tag rows are
                ' joined to this login's previous-stage rows.
                RoleIDs = "(vwCtcProles.RoleID IN " & _
                      "(SELECT DISTINCT RT.RoleID FROM tblCtcRoleTags RT " & _
                      IIf(hCSID.Value > 1, "INNER JOIN tblCtcShortlist SL on RT.RoleID=SL.RoleID AND SL.LoginID=" & GetCurrentLoginID() & " AND SL.SearchID=" & NZInt(hCSID.Value - 1, 0), "") & _
                      " WHERE  RT.TagName=" & SQLQuotes2(ddlTagNames.SelectedValue, DBType.DBStringN) & "))"

            Else

                If Len(ddlGroupTypes.SelectedValue) > 0 Then
                    strWhere2 = "G.GroupType = " & SQLQuotes2(ddlGroupTypes.SelectedValue, DBType.DBStringN)

                End If

                If Len(ddlGroupRole.SelectedValue) > 0 Then
                    strWhere2 = strWhere2 & IIf(Not strWhere2 = "", " AND ", "") & _
                                "GR.RoleName=" & SQLQuotes2(ddlGroupRole.SelectedValue, DBType.DBStringN)
                End If

                If NZInt(grtbGroups.GroupID, 0) > 0 Then

                    ' The chosen group matches as a parent in the layout. Without subgroups only
                    ' Matrix 0 is taken. With subgroups, the depth list's value is appended
                    ' directly after GL.Matrix, so it must hold the comparison as well as the
                    ' number.
                    strWhere2 = strWhere2 & IIf(Not strWhere2 = "", " AND ", "") & _
                                "GL.ParentGroupID = " & SQLQuotes(grtbGroups.GroupID, DBType.DBStringN) & " AND " & _
                                IIf(cbxIncludeSubgroups.Checked, "GL.Matrix " & ddlGroupDepth.SelectedValue, "GL.Matrix = 0")

                End If


                ' In the bitmask, bit 4 marks leaders and bit 2 marks members, and "& 6 = 0" means
                ' neither bit. Mid(...,5) strips the leading " OR ". For example, leaders plus
                ' non-members gives "(GR.GroupRoleBitMask & 4 = 4 OR GR.GroupRoleBitMask & 6 =
                ' 0)".
                If (cbxGroupLeaders.Checked Or cbxGroupMembers.Checked Or cbxGroupNonMembers.Checked) Then

                    If cbxGroupLeaders.Checked Then
                        strWhere3 = strWhere3 & " OR GR.GroupRoleBitMask & 4 = 4"
                    End If

                    If cbxGroupMembers.Checked Then
                        strWhere3 = strWhere3 & " OR GR.GroupRoleBitMask & 2 = 2"
                    End If

                    If cbxGroupNonMembers.Checked Then
                        strWhere3 = strWhere3 & " OR GR.GroupRoleBitMask & 6 = 0"
                    End If

                    strWhere2 = strWhere2 & IIf(Not strWhere2 = "", " AND ", "") & _
                                "(" & Mid(strWhere3, 5) & ")"
                End If


                If Len(strWhere2) > 0 Then
                    ' From stage 2 on, the filter is limited to the joined shortlist rows of this
                    ' login's previous stage.
                    strWhere2 = strWhere2 & IIf(hCSID.Value > 1, _
                                                "AND (LoginID= " & GetCurrentLoginID() & _
                                                " AND SearchID = " & NZInt(hCSID.Value - 1, 0) & ")", "")


                    RoleIDs = "(vwCtcProles.RoleID IN " & _
                                "(SELECT DISTINCT RT.RoleID FROM tblCtcGroupsLayout GL " & _
                                "INNER JOIN tblCtcGroups G ON GL.ChildGroupID = G.GroupID " & _
                                "INNER JOIN tblCtcGroupRoles GR ON G.GroupID = GR.GroupID " & _
                                "INNER JOIN tblCtcRoleTags RT ON GR.TagName = RT.TagName " & _
                                IIf(hCSID.Value > 1, "INNER JOIN tblCtcShortlist SL on RT.RoleID=SL.RoleID", "") & _
                                " WHERE  " & strWhere2 & "))"
                End If


            End If


        End If

        ' RoleIDs stays empty when no group filter produced a condition, and then nothing is
        ' inserted.
        If Len(RoleIDs) > 0 Then

            strSQL = "INSERT INTO tblCtcShortlist (LoginID,RoleID,SearchID) " & _
                    "SELECT " & GetCurrentLoginID() & " ,RoleID," & NZInt(hCSID.Value, 0) & " " & _
                    " FROM vwCtcPRoles WHERE" & RoleIDs
            Group_SearchSQL = ExecSQLNonQuery(strSQL, 240, False, "")

        End If

    End Function

    ''' <summary>
    ''' Adds a relationship stage from one of two radio choices, each keyed by the selected
    ''' RelKeyAB. The SELECT already produces the three insert columns: login, RoleID and stage
    ''' number.
    ''' </summary>
    Private Function Relationship_SearchSQL() As Integer

        Dim RoleIDs, strSQL As String

        RoleIDs = ""
        strSQL = ""

        If rbtnRelationshipIsA.Checked And Len(ddlRelationshipIsA.SelectedValue) > 0 Then

            'Select receipients that are bound to the IsA Relationship 
            hCSID.Value += 1


            ' For the IsA choice, a later stage keeps only relationships whose RoleID_A is in the
            ' previous stage.
            RoleIDs = "SELECT DISTINCT " & GetCurrentLoginID() & ",RoleID," & NZInt(hCSID.Value, 0) & _
                       " FROM vwCtcRelationship WHERE RelKeyAB=" & SQLQuotes(NZStr(ddlRelationshipIsA.SelectedValue, ""), DBType.DBStringN) & _
                       IIf(hCSID.Value > 1, " AND RoleID_A IN (SELECT RoleID FROM tblCtcShortlist WHERE LoginID=" & GetCurrentLoginID() & " AND SearchID = " & NZInt(hCSID.Value - 1, 0) & ")", "")

        End If


        ' For the Of choice, the previous-stage filter is applied to RoleID_B instead.
        If rbtnRelationshipOf.Checked And Len(ddlRelationshipOf.SelectedValue) > 0 Then
            hCSID.Value += 1
            RoleIDs = "SELECT DISTINCT " & GetCurrentLoginID() & ",RoleID," & NZInt(hCSID.Value, 0) & _
                                " FROM vwCtcRelationship WHERE RelKeyAB=" & SQLQuotes(NZStr(ddlRelationshipOf.SelectedValue, ""), DBType.DBStringN) & _
                                       IIf(hCSID.Value > 1, " AND RoleID_B IN (SELECT RoleID FROM tblCtcShortlist WHERE LoginID=" & GetCurrentLoginID() & " AND SearchID = " & NZInt(hCSID.Value - 1, 0) & ")", "")
        End If

        If Len(RoleIDs) > 0 Then

            strSQL = "INSERT INTO tblCtcShortlist (LoginID,RoleID,SearchID)" & RoleIDs
            Relationship_SearchSQL = ExecSQLNonQuery(strSQL, 240, False, "")

        End If

    End Function

    ''' <summary>
    ''' Adds an achievement stage. Roles that attended the selected subject are kept (optionally
    ''' with a matching result), roles that attended the excluded subject are dropped, and both
    ''' filters can apply together.
    ''' </summary>
    Private Function Achievement_SearchSQL() As Integer

        Dim strWhere, strSQL As String
        Dim strWhere1, strWhere2, strWhere3 As String

        strSQL = ""
        strWhere1 = ""
        strWhere2 = ""
        strWhere3 = ""
        ' hCSID is raised once, even when both filters are used, so both land in the same stage.
        If chkAttended.Checked And Len(ddlAchievements.SelectedValue) > 0 Or chkNotAttend.Checked And Len(ddlNotAttendAchievements.SelectedValue) > 0 Then
            hCSID.Value += 1
        End If

        If chkAttended.Checked And Len(ddlAchievements.SelectedValue) > 0 Then


            ' Subjects and results are matched on the items' display text. With no result chosen,
            ' "Misc LIKE '%'" accepts any non-null Misc.
            strWhere3 = "SELECT DISTINCT vwCtcContactedDetails.RoleID FROM vwCtcContactedDetails" & _
                         IIf(hCSID.Value > 1, " INNER JOIN tblCtcShortlist ON vwCtcContactedDetails.RoleID=tblCtcShortlist.RoleID", "") & _
                        " WHERE Subject=" & SQLQuotes(ddlAchievements.SelectedItem.Text, DBType.DBStringN) & " AND Misc LIKE " & IIf(Len(ddlResult.SelectedValue) > 0, SQLQuotes(ddlResult.SelectedItem.Text, DBType.DBStringN), "'%'") & _
                            IIf(hCSID.Value > 1, " AND LoginID=" & GetCurrentLoginID() & " AND SearchID=" & (hCSID.Value - 1), "")
            strWhere1 = "RoleID IN (" & strWhere3 & ")"
        End If

        If chkNotAttend.Checked And Len(ddlNotAttendAchievements.SelectedValue) > 0 Then
            strWhere3 = "SELECT DISTINCT vwCtcContactedDetails.RoleID FROM vwCtcContactedDetails" & _
                        IIf(hCSID.Value > 1, " INNER JOIN tblCtcShortlist ON vwCtcContactedDetails.RoleID=tblCtcShortlist.RoleID", "") & _
                        " WHERE Subject=" & SQLQuotes(ddlNotAttendAchievements.SelectedItem.Text, DBType.DBStringN) & _
                        IIf(hCSID.Value > 1, " AND LoginID=" & GetCurrentLoginID() & " AND SearchID=" & (hCSID.Value - 1), "")
            ' The second filter excludes roles that have a record for the selected subject.
            strWhere2 = "RoleID NOT IN (" & strWhere3 & ")"
        End If

        ' With both filters, the result has the form "RoleID IN (...)AND RoleID NOT IN (...)".
        ' With one, it is just that filter.
        strWhere = strWhere1 & IIf(Len(strWhere1) > 0 And Len(strWhere2) > 0, "AND ", "") & strWhere2

        If Len(strWhere) > 0 Then
            strSQL = "INSERT INTO tblCtcShortlist (LoginID,RoleID,SearchID)" & _
                     " SELECT " & GetCurrentLoginID() & ",RoleID," & NZInt(hCSID.Value, 0) & _
                     " FROM vwCtcProles WHERE " & strWhere
            Achievement_SearchSQL = ExecSQLNonQuery(strSQL, 240, False, "")
        End If

    End Function

    ''' <summary>
    ''' Runs only if some criterion is set. Option 1 starts over, and any other option refines from
    ''' the current stage. The four stages then run in order, each narrowing the one before it.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click

        Dim i As Integer
        Dim strMsg As String

        Dim strSQL As String

        If (Len(ddlSearch1.SelectedValue) > 0 And Not Trim(txtSearch1.Text) = "") Or _
           (Len(ddlSearch2.SelectedValue) > 0 And Not Trim(txtSearch2.Text) = "") Or _
           (Len(ddlSearch3.SelectedValue) > 0 And Not Trim(txtSearch3.Text) = "") Or _
           (Len(ddlSearch4.SelectedValue) > 0 And Not Trim(txtSearch4.Text) = "") Or _
           (Len(ddlTagNames.SelectedValue) > 0) Or _
           Len(ddlGroupTypes.SelectedValue) > 0 Or _
           NZInt(grtbGroups.GroupID, 0) > 0 Or _
           Len(ddlGroupRole.SelectedValue) > 0 Or _
           cbxGroupLeaders.Checked Or cbxGroupMembers.Checked Or cbxGroupNonMembers.Checked Or _
           (rbtnRelationshipIsA.Checked And Len(ddlRelationshipIsA.SelectedValue) > 0) Or _
            (rbtnRelationshipOf.Checked And Len(ddlRelationshipOf.SelectedValue) > 0) Or _
            (chkAttended.Checked And Len(ddlAchievements.SelectedValue) > 0) Or _
            (chkNotAttend.Checked And Len(ddlNotAttendAchievements.SelectedValue) > 0) Then

            'They are added in addition to summation and an seperate SearchID is created

            'And if backtracked the search history up to particular SearchID is deleted first
            'Then a new search incremental search is conducted
            'Like first name then Organisation then Communication or others as mentioned above

            If (CDbl(rblSearchOptions.SelectedValue) = 1) Then
                ' Resetting to 0 before ResetSearch deletes every earlier stage. The next stage
                ' then becomes stage 1 and is not restricted by old rows.
                hCSID.Value = 0
                ResetSearch()
            End If

            ' The row counts from the stages are not used here. The final size is counted from
            ' tblCtcShortlist below.
            i = Contact_SearchSQL()
            i = Group_SearchSQL()
            i = Relationship_SearchSQL()
            i = Achievement_SearchSQL()

            If Not IsContactAdmin() Then
                ' For users who are not contact admins, the latest stage number is passed to
                ' spCtc_SearchContacts after all stages have run.
                strSQL = "EXEC dbo.spCtc_SearchContacts " & NZInt(GetCurrentLoginID, 0) & " ," & NZInt(hCSID.Value, 0)
                strMsg = ""
                ExecSQLNonQuery(strSQL, 240, False, strMsg)
            End If

            ' The latest stage's row count is the helper's result minus one, in the same way as
            ' GenerateSLCount.
            i = GetNextNo2("Count(LoginID)", "tblCtcShortlist", _
                                          "WHERE (LoginID = " & GetCurrentLoginID() & _
                                          " AND SearchID =" & NZInt(hCSID.Value, 0) & " )") - 1

            ' With fewer than two results, the option switches back to 1, so the next search
            ' starts over instead of refining a near-empty stage.
            If i < 2 Then
                rblSearchOptions.SelectedValue = 1
            End If


            ' The shortlist buttons appear only when the stage has results and the page is not in
            ' admin mode.
            btnSaveSL.Visible = ((Not i = 0) And Not ViewState("Admin"))
            btnRemoveSL.Visible = ((Not i = 0) And Not ViewState("Admin"))
            btnIntersectSL.Visible = ((Not i = 0) And Not ViewState("Admin"))
            ' The panel is hidden only when there are results and auto-hide is ticked.
            SendData(hCSID.Value, (i > 0 And cbxAHide.Checked))

        Else

            ' With no criteria, an alert is shown and the results frame is still restored to the
            ' current stage, away from PleaseWait.aspx.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "ErrorSearch", "<script>alert('Please select a search criteria to perform search');</script>")
            SendData(hCSID.Value)

        End If

    End Sub

    ''' <summary>
    ''' Deletes this login's saved shortlist at SearchID 0, then refreshes the count and reloads the
    ''' current stage.
    ''' </summary>
    Private Sub btnClearSL_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClearSL.Click

        Dim i As Integer
        Dim strSQL As String

        strSQL = "DELETE FROM tblCtcShortlist WHERE LoginID = " & GetCurrentLoginID() & " AND SearchID = 0"
        i = ExecSQLNonQuery(strSQL, 240, False, "")

        GenerateSLCount()
        SendData(hCSID.Value)

    End Sub

    Private Sub btnViewSL_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnViewSL.Click

        ' With CSID omitted, SendData shows the saved shortlist. The panel hides only if the
        ' shortlist is not empty and auto-hide is ticked.
        SendData(, IIf(NZInt(lblSL.Text, 0) = 0, False, cbxAHide.Checked))
    End Sub

    Private Sub btnSaveSL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveSL.Click

        Dim i As Integer
        Dim strSQL As String

        ' The stored procedure gets the login and the current stage number, which is quoted as
        ' numeric. The shortlist count is refreshed afterwards.
        strSQL = "EXEC dbo.spCtc_Search_SaveShortlist " & GetCurrentLoginID() & ", " & SQLQuotes(hCSID.Value, DBType.DBNumeric)
        i = ExecSQLNonQuery(strSQL, 240, False, "")

        GenerateSLCount()
        SendData(hCSID.Value, cbxAHide.Checked)

    End Sub

    Private Sub btnRemoveSL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveSL.Click

        Dim i As Integer
        Dim strSQL As String

        ' Same call pattern as saving. Afterwards the panel hides only if the shortlist still has
        ' rows.
        strSQL = "EXEC dbo.spCtc_Search_RemoveFrShortlist " & GetCurrentLoginID() & ", " & SQLQuotes(hCSID.Value, DBType.DBNumeric)
        i = ExecSQLNonQuery(strSQL, 240, False, "")

        GenerateSLCount()
        SendData(hCSID.Value, IIf(NZInt(lblSL.Text, 0) = 0, False, cbxAHide.Checked))

    End Sub

    Private Sub btnIntersectSL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIntersectSL.Click

        Dim i As Integer
        Dim strSQL As String

        ' Same call pattern as the other shortlist buttons, with the current stage passed for the
        ' intersection.
        strSQL = "EXEC dbo.spCtc_Search_IntersectWShortlist " & GetCurrentLoginID() & ", " & SQLQuotes(hCSID.Value, DBType.DBNumeric)
        i = ExecSQLNonQuery(strSQL, 240, False, "")

        GenerateSLCount()
        SendData(hCSID.Value, IIf(NZInt(lblSL.Text, 0) = 0, False, cbxAHide.Checked))

    End Sub

    ''' <summary>
    ''' Builds a "GroupName (RoleName)" label for the tag. When the query gives null or empty text,
    ''' the tag name itself is returned.
    ''' </summary>
    Private Function getTagNameMask(ByVal TagName As String) As String
        'This function check wheater mask names exists for a tagname
        Dim sqlTn As String
        Dim TagNameMask As String

        sqlTn = "SELECT tblCtcGroups.GroupName + ' (' + tblCtcGroupRoles.RoleName + ')' AS MaskRole FROM  tblCtcGroupRoles  " & _
                "INNER JOIN tblCtcGroups ON tblCtcGroupRoles.GroupID = tblCtcGroups.GroupID " & _
                "INNER JOIN  tblCtcTagNames ON tblCtcGroupRoles.TagName = tblCtcTagNames.TagName " & _
                " WHERE TagName =" & SQLQuotes(TagName, DBType.DBStringN)

        TagNameMask = NZStr(ExecSQLScalar(sqlTn, 240, False, ""), "")
        Return IIf(Len(TagNameMask) > 0, TagNameMask, TagName)

    End Function

End Class
