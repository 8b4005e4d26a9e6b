Imports draraVel.draraVel
Imports draraVel.draraVel.Main
Imports BizCubeMain
Imports BizCubeMain.Main
Imports IGWebAppSecure
Imports System.Text.RegularExpressions
Imports System.Web

Partial Public Class SearchBasicCust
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

    ''' <summary>
    ''' Runs only on the first request. It resets the search-step counter to 0, fixes the cookie key
    ''' prefix to "NS" and records Admin mode and the bp page name in ViewState, since later
    ''' postbacks read all of these.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not IsPostBack Then
            hCSID.Value = 0
            ViewState("CID") = "NS"
            ' Admin is true only when the query string has Admin=1 exactly. It controls the page
            ' titles and hides the shortlist Save, Remove and Intersect buttons.
            ViewState("Admin") = (Request.QueryString("Admin") = "1")
            ' The bp value is JavaScript-string-encoded because it is placed inside single-quoted
            ' string literals in the client scripts built below and in SendData.
            ViewState("BP") = HttpUtility.JavaScriptStringEncode(Request.QueryString("bp"))


            ' The toggle button returns false, so the client-side ChangeDisplay handles it and no
            ' postback happens.
            btnViewTog.Attributes.Add("onClick", "ChangeDisplay(this);return false;")

            ' Before the postback, the bp page name in the SearchResult frame's URL is swapped for
            ' PleaseWait.aspx. SendData later reverses this replace, so both must use the same bp
            ' text.
            btnClearSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & ViewState("BP") & "','PleaseWait.aspx')")
            btnViewSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & ViewState("BP") & "','PleaseWait.aspx')")
            btnSaveSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & ViewState("BP") & "','PleaseWait.aspx')")
            btnRemoveSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & ViewState("BP") & "','PleaseWait.aspx')")
            btnIntersectSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & ViewState("BP") & "','PleaseWait.aspx')")

            'Populate the dropdowns with connection string and an initial selection.
            ddlSearch1.ConnectionString = ConnStr
            ' The list combines ContactSearch lookup rows, whose display column is prefixed
            ' "tlk|", with custom fields the recipient may view, shown as
            ' "tfn|FieldName|FieldType". BuildSearchCriteria switches on these prefixes and on the
            ' trailing type number. Field rows all get DispOrder 200 and are then ordered by dtf.
            ddlSearch1.SQLString = "SELECT LookupKey as dtf, 'tlk|' + Description as dvf, DispOrder FROM tblCtcLookup WHERE LookupCat = 'ContactSearch' UNION ALL " &
            "SELECT FN.FieldName as dtf, 'tfn|' + FN.FieldName + '|' + CAST(FieldType as nvarchar) as dvf, 200 as DispOrder " &
            "FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName AND Permission = " & Permission.View & " AND " & Session("recipientstring") & " ORDER BY DispOrder, dtf"

            ddlSearch2.ConnectionString = ConnStr
            ' This is the same query as ddlSearch1, so all four criteria rows offer the same
            ' choices.
            ddlSearch2.SQLString = "SELECT LookupKey as dtf, 'tlk|' + Description as dvf, DispOrder FROM tblCtcLookup WHERE LookupCat = 'ContactSearch' UNION ALL " &
            "SELECT FN.FieldName as dtf, 'tfn|' + FN.FieldName + '|' + CAST(FieldType as nvarchar) as dvf, 200 as DispOrder " &
            "FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName AND Permission = " & Permission.View & " AND " & Session("recipientstring") & " ORDER BY DispOrder, dtf"

            ddlSearch3.ConnectionString = ConnStr
            ddlSearch3.SQLString = "SELECT LookupKey as dtf, 'tlk|' + Description as dvf, DispOrder FROM tblCtcLookup WHERE LookupCat = 'ContactSearch' UNION ALL " &
            "SELECT FN.FieldName as dtf, 'tfn|' + FN.FieldName + '|' + CAST(FieldType as nvarchar) as dvf, 200 as DispOrder " &
            "FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName AND Permission = " & Permission.View & " AND " & Session("recipientstring") & " ORDER BY DispOrder, dtf"

            ddlSearch4.ConnectionString = ConnStr
            ddlSearch4.SQLString = "SELECT LookupKey as dtf, 'tlk|' + Description as dvf, DispOrder FROM tblCtcLookup WHERE LookupCat = 'ContactSearch' UNION ALL " &
            "SELECT FN.FieldName as dtf, 'tfn|' + FN.FieldName + '|' + CAST(FieldType as nvarchar) as dvf, 200 as DispOrder " &
            "FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName AND Permission = " & Permission.View & " AND " & Session("recipientstring") & " ORDER BY DispOrder, dtf"

            ddlTagNames.ConnectionString = ConnStr

            ddlGroupTypes.ConnectionString = ConnStr
            ' Only group types reachable through tblCtcRoleGDA for the current requestor role
            ' string are listed.
            ddlGroupTypes.SQLString = "SELECT DISTINCT GroupType FROM tblCtcGroups G INNER JOIN tblCtcRoleGDA GDA ON G.GroupID = GDA.GroupID AND " & GetRolecipientString2("RoleID", iGlobal.iGlobalRoleID.Requestor)

            ddlGroups.ConnectionString = ConnStr
            ' Each group is labelled by its hierarchy ChildLabel when it has one; otherwise its
            ' GroupName is used.
            ddlGroups.SQLString = "SELECT DISTINCT ISNULL(ChildLabel,GroupName) AS Label, G.GroupID FROM tblCtcGroups G LEFT OUTER JOIN tblCtcGroupHierarchy GH ON G.GroupID = GH.ChildGroupID INNER JOIN tblCtcRoleGDA GDA ON G.GroupID = GDA.GroupID AND " & GetRolecipientString2("RoleID", iGlobal.iGlobalRoleID.Requestor)

            ddlGroupRole.ConnectionString = ConnStr
            ddlGroupRole.SQLString = "SELECT RoleName FROM vwCtcGroupRoleName ORDER BY RoleName"

            'check whether tagname mask should be used.
            Dim fTagNameMask As Boolean = NZBool(ExecSQLScalar("SELECT LookupKey FROM tblCtcLookup WHERE LookupCat='TagNameMask'", 240, False, ""), False)
            ' When the TagNameMask lookup is present and true, the list shows a MaskRole caption
            ' but keeps TagName as the underlying column. A missing or null result counts as
            ' false.
            If fTagNameMask Then
                ddlTagNames.DataTextField = "MaskRole"
                ' Tags used by any group role are excluded, so this list only offers tags that are
                ' not tied to groups.
                ddlTagNames.SQLString = "SELECT TN.TagName,ISNULL(MaskRole,TN.TagName) as MaskRole FROM tblCtcTagNames TN LEFT OUTER JOIN vwCtcMaskRoleTagName ON TN.TagName = vwCtcMaskRoleTagName.TagName WHERE TN.TagName NOT IN (SELECT DISTINCT TagName FROM tblCtcGroupRoles) ORDER BY TN.DispOrder"
            Else
                ddlTagNames.SQLString = "SELECT TN.TagName FROM tblCtcTagNames TN WHERE TN.TagName NOT IN (SELECT DISTINCT TagName FROM tblCtcGroupRoles) ORDER BY TN.DispOrder"
            End If


            ' The "is a" and "of" dropdowns share one query. They differ only in which side of the
            ' relationship Relationship_SearchSQL filters on.
            Dim strRelationSQL As String = "SELECT DISTINCT RelKeyAB FROM tblCtcRelationSetUp ORDER BY RelKeyAB"
            ddlRelationshipIsA.ConnectionString = ConnStr
            ddlRelationshipIsA.SQLString = strRelationSQL

            ddlRelationshipOf.ConnectionString = ConnStr
            ddlRelationshipOf.SQLString = strRelationSQL

            'For setting the initial select-views
            ddlSearch1.Populate(True, "Select Search Category", "")
            ' The search methods treat a dropdown as unset when Len(SelectedValue) is 0. The
            ' prompt item therefore has to carry the empty value passed here.
            ddlSearch2.Populate(True, "Select Search Category", "")
            ddlSearch3.Populate(True, "Select Search Category", "")
            ddlSearch4.Populate(True, "Select Search Category", "")

            ddlTagNames.Populate(True, "Select a role tag ", "")
            ddlGroupTypes.Populate(True, "Select a group type", "")
            ddlGroups.Populate(True, "Select a group", "")
            ddlGroupRole.Populate(True, "Select a RoleName", "")

            ddlRelationshipIsA.Populate(True, "Select a relation", "")
            ddlRelationshipOf.Populate(True, "Select a relation", "")
            ' These titles depend only on the Admin flag stored a few lines earlier.
            lblPageTitle.Text = IIf(ViewState("Admin"), "Contact Administration", "Search Contact Database")
            lblPageTitleCaption.Text = IIf(ViewState("Admin"), "Manage your contacts here", "Search through your contacts")

            ' Saved selections can only be restored after the dropdowns are populated. With no
            ' cookie, Name, Organisation, Tel and Email are preselected when those items exist.
            UserSettings(False)
            ' Because hCSID is 0 here, this deletes every search-step row for the login. It leaves
            ' SearchID 0, the saved shortlist, in place.
            ResetSearch()

            GenerateSLCount()
        End If
    End Sub


#Region "Private Subs"

    ''' <summary>
    ''' Counts the login's saved shortlist rows (SearchID 0) and displays GetNextNo2's result minus
    ''' one. The View, Remove and Intersect handlers read this label to decide whether to hide the
    ''' panel.
    ''' </summary>
    Private Sub GenerateSLCount()
        lblSL.Text = GetNextNo2("Count(LoginID)", "tblCtcShortlist", "WHERE (LoginID = " & GetCurrentLoginID() & " AND SearchID = 0)") - 1
    End Sub

    ''' <summary>
    ''' CSID selects what the result frame shows. A positive value appends &amp;csid=N for that
    ''' search step, 0 appends nothing, and the default -1 appends &amp;csid=0, which is what the
    ''' View Shortlist button uses.
    ''' </summary>
    Private Sub SendData(Optional ByVal CSID As Integer = -1, Optional ByVal Hide As Boolean = False)
        'This also serves as a renderer of the hide/show function
        UpdateDisplay(Hide)
        If CSID <> -1 Then
            ' The script drops the result frame's query string, swaps PleaseWait.aspx back to the
            ' bp page, and appends the SearchBar frame's query string plus csid. If no '?'
            ' results, the first '&' becomes '?'. For example, an empty SearchBar query with CSID
            ' 3 turns "Page.aspx&csid=3" into "Page.aspx?csid=3".
            ClientScript.RegisterStartupScript(Me.GetType(), "ShowResult", "<script>var newpage = window.parent.frames['SearchResult'].document.location.href.replace(/^([^?]+)\?.+$/,'$1').replace('PleaseWait.aspx','" & ViewState("BP") & "') + window.parent.frames['SearchBar'].document.location.search" & IIf(CSID > 0, " + '&csid=" & CSID & "'", "") & ";window.parent.frames['SearchResult'].document.location.replace((newpage.indexOf('?')==-1)?newpage.replace(/\&/,'?'):newpage);</script>")
        Else
            ClientScript.RegisterStartupScript(Me.GetType(), "ShowResult", "<script>var newpage = window.parent.frames['SearchResult'].document.location.href.replace(/^([^?]+)\?.+$/,'$1').replace('PleaseWait.aspx','" & ViewState("BP") & "') + window.parent.frames['SearchBar'].document.location.search + '&csid=0';window.parent.frames['SearchResult'].document.location.replace((newpage.indexOf('?')==-1)?newpage.replace(/\&/,'?'):newpage);</script>")
        End If
    End Sub

    ''' <summary>
    ''' Hiding collapses the search panel on the server and registers a script that shrinks the
    ''' parent's frmTop frame. Showing only removes the display style and does not register a script
    ''' to resize the frame back.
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

    Private Sub ResetSearch()
        ' Removes the login's shortlist rows for steps after the current hCSID value. With hCSID 0
        ' this clears all search steps but keeps SearchID 0.
        ExecSQLNonQuery("DELETE FROM tblCtcShortlist WHERE (SearchID > " & Val(hCSID.Value) & ") AND LoginID = " & GetCurrentLoginID(), 240, False, "")
    End Sub

    ''' <summary>
    ''' Save writes the four criteria dropdowns and text boxes, the tag dropdown and the auto-hide
    ''' checkbox into a per-login cookie. Load restores them or applies the defaults. Keys are
    ''' prefixed with ViewState("CID"), for example "NSdd1".
    ''' </summary>
    Private Sub UserSettings(ByVal Save As Boolean)
        ' On Error Resume Next lets each assignment fail on its own. A stored value that is no
        ' longer a dropdown item is skipped, and the remaining fields are still restored or saved.
        On Error Resume Next
        Dim userSetting As HttpCookie
        Dim li As ListItem
        If Save Then
            userSetting = Request.Cookies("draraVel" & GetCurrentLoginID())
            ' If the browser sent no cookie for this login, a new one is created, so saving always
            ' yields a cookie.
            If userSetting Is Nothing Then userSetting = New HttpCookie("draraVel" & GetCurrentLoginID())
            userSetting.Values.Item(ViewState("CID") & "dd1") = ddlSearch1.SelectedValue
            userSetting.Values.Item(ViewState("CID") & "dd2") = ddlSearch2.SelectedValue
            userSetting.Values.Item(ViewState("CID") & "dd3") = ddlSearch3.SelectedValue
            userSetting.Values.Item(ViewState("CID") & "dd4") = ddlSearch4.SelectedValue

            userSetting.Values.Item(ViewState("CID") & "tb1") = txtSearch1.Text
            userSetting.Values.Item(ViewState("CID") & "tb2") = txtSearch2.Text
            userSetting.Values.Item(ViewState("CID") & "tb3") = txtSearch3.Text
            userSetting.Values.Item(ViewState("CID") & "tb4") = txtSearch4.Text

            userSetting.Values.Item(ViewState("CID") & "dd5") = ddlTagNames.SelectedValue
            userSetting.Values.Item(ViewState("CID") & "cbxa") = cbxAHide.Checked
            ' A 50-year expiry makes the cookie persistent across browser sessions.
            userSetting.Expires = DateTime.Now.AddYears(50)
            Response.Cookies.Add(userSetting)
        Else
            userSetting = Request.Cookies("draraVel" & GetCurrentLoginID())
            If Not userSetting Is Nothing Then
                ddlSearch1.SelectedValue = userSetting.Values.Item(ViewState("CID") & "dd1")
                ddlSearch2.SelectedValue = userSetting.Values.Item(ViewState("CID") & "dd2")
                ddlSearch3.SelectedValue = userSetting.Values.Item(ViewState("CID") & "dd3")
                ddlSearch4.SelectedValue = userSetting.Values.Item(ViewState("CID") & "dd4")

                txtSearch1.Text = userSetting.Values.Item(ViewState("CID") & "tb1")
                txtSearch2.Text = userSetting.Values.Item(ViewState("CID") & "tb2")
                txtSearch3.Text = userSetting.Values.Item(ViewState("CID") & "tb3")
                txtSearch4.Text = userSetting.Values.Item(ViewState("CID") & "tb4")

                ddlTagNames.SelectedValue = userSetting.Values.Item(ViewState("CID") & "dd5")
                cbxAHide.Checked = userSetting.Values.Item(ViewState("CID") & "cbxa")
            Else
                li = ddlSearch1.Items.FindByText("Name")
                If Not li Is Nothing Then ddlSearch1.SelectedValue = li.Value
                li = ddlSearch2.Items.FindByText("Organisation")
                If Not li Is Nothing Then ddlSearch2.SelectedValue = li.Value
                li = ddlSearch3.Items.FindByText("Tel")
                If Not li Is Nothing Then ddlSearch3.SelectedValue = li.Value
                li = ddlSearch4.Items.FindByText("Email")
                If Not li Is Nothing Then ddlSearch4.SelectedValue = li.Value
            End If
        End If
        userSetting = Nothing
    End Sub

#End Region

#Region " Event Handlers"

    ''' <summary>
    ''' Stores the current criteria as this user's defaults and makes sure the search panel is
    ''' visible.
    ''' </summary>
    Private Sub lbnDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnDefault.Click
        UserSettings(True)
        UpdateDisplay(False)
    End Sub

#Region " Generate Search SQL"


    ''' <summary>
    ''' Adds one search step from the four field/text pairs. Matching roles are inserted into
    ''' tblCtcShortlist under the new hCSID. When an earlier step exists, the insert is limited to
    ''' roles from that step. It returns the insert's row count, or 0 when no criteria were built.
    ''' </summary>
    Private Function Contact_SearchSQL() As Integer
        'check if text boxes and dropdown lists has selection and values
        Dim strSQL As String = ""
        Dim strWhere, strWhere2, strPreSQL As String

        strWhere = ""
        strWhere2 = ""
        strPreSQL = ""


        ' And binds tighter than Or in VB, so each line is a dropdown-and-text pair. One complete
        ' pair is enough to run the contact search.
        If Len(ddlSearch1.SelectedValue) > 0 And Trim(txtSearch1.Text) <> "" _
        Or Len(ddlSearch2.SelectedValue) > 0 And Trim(txtSearch2.Text) <> "" _
        Or Len(ddlSearch3.SelectedValue) > 0 And Trim(txtSearch3.Text) <> "" _
        Or Len(ddlSearch4.SelectedValue) > 0 And Trim(txtSearch4.Text) <> "" Then

            Dim ddl As System.Web.UI.WebControls.DropDownList
            Dim tb As System.Web.UI.WebControls.TextBox
            Dim strTemp() As String
            Dim i, j As Integer

            ' The step counter is bumped before any SQL is built, so the inserted rows take the
            ' new step number and step n-1 is the one to narrow.
            hCSID.Value += 1

            For i = 1 To 4
                ddl = CType(Me.Page.FindControl("ddlSearch" & i), System.Web.UI.WebControls.DropDownList)
                tb = CType(Me.Page.FindControl("txtSearch" & i), System.Web.UI.WebControls.TextBox)

                ' The text is URL-decoded and trimmed back into the text box, so the cleaned value
                ' is also what UserSettings later saves.
                tb.Text = Trim(Server.UrlDecode(tb.Text))
                If Len(ddl.SelectedValue) > 0 And Len(tb.Text) > 0 Then
                    Dim fExact As Boolean = False
                    Dim searchParam As String = ddl.SelectedValue   '"tfn|" & tf.FieldName & "|" & tf.FieldType
                    ' A dropdown value starting with "=" requests an exact match. The marker is
                    ' stripped before the prefix switch in BuildSearchCriteria.
                    If Left(searchParam, 1) = "=" Then 'conduct exact match search
                        fExact = True
                        searchParam = Mid(searchParam, 2)
                    End If
                    'check for search type 
                    If (IsDate(tb.Text) Or InStr(tb.Text, """""") > 0 Or InStr(tb.Text, "=") > 0 Or InStr(tb.Text, ">") > 0 Or InStr(tb.Text, "<") > 0) Then
                        ' Dates, and text containing "", =, > or <, are passed whole as one
                        ' criterion rather than being split into words.
                        BuildSearchCriteria(searchParam, tb.Text, strWhere, strWhere2)
                    Else
                        If fExact Then
                            ' An exact-match search keeps the whole phrase as one criterion, with
                            ' "=" put in front of the text.
                            BuildSearchCriteria(searchParam, "=" & tb.Text, strWhere, strWhere2)
                        Else
                            ' Otherwise each space-separated word becomes its own criterion joined
                            ' with AND. For example, "John Smith" requires both "John" and "Smith"
                            ' to match.
                            strTemp = Split(tb.Text)
                            For j = 0 To UBound(strTemp)
                                If Len(Trim(strTemp(j))) > 0 Then
                                    BuildSearchCriteria(searchParam, Trim(strTemp(j)), strWhere, strWhere2)
                                End If
                            Next
                        End If
                    End If
                End If
            Next

            'now assemble all parts
            strPreSQL = "(SELECT PersonID FROM vwCtcProles WHERE " & strWhere & ")"
        End If

        ' An empty strWhere means no recognised prefix produced a criterion, so nothing is
        ' inserted.
        If Len(strWhere) > 0 Then
            ' From the second step on, the previous step's rows are joined in. The conditions
            ' appended after the subquery limit the result to the current login and SearchID n-1.
            If hCSID.Value > 1 Then
                strPreSQL &= " AND tblCtcShortlist.LoginID = " & GetCurrentLoginID() & " AND SearchID=" & NZInt(hCSID.Value - 1, 0)
            End If
            strSQL = "INSERT INTO tblCtcShortlist (LoginID,RoleID,SearchID) " & _
                "SELECT " & GetCurrentLoginID() & ",vwCtcPRoles.RoleID," & NZInt(hCSID.Value, 0) &
                " FROM vwCtcPRoles " & IIf(hCSID.Value > 1, " INNER JOIN tblCtcShortlist ON vwCtcPRoles.RoleID=tblCtcShortlist.RoleID", "") &
                " WHERE PersonID IN " & strPreSQL

            Return ExecSQLNonQuery(strSQL, 240, False, "")

        End If


    End Function

    ''' <summary>
    ''' "tlk|" entries put their pipe-separated column list straight into strWhere. "tfn|"
    ''' (FieldName equals) and "fns|" (FieldName LIKE) entries build a tblCtcRoleData test using the
    ''' field-type number after the second pipe. Any other prefix adds nothing.
    ''' </summary>
    Private Sub BuildSearchCriteria(ByVal SearchParam As String, ByVal SearchFor As String, ByRef strWhere As String, ByRef strWhere2 As String)
        'First determine what is being searched
        Dim searchOnArray() As String
        Select Case Left(SearchParam, 4)
            Case "tlk|"
                strWhere &= IIf(strWhere <> "", " AND ", "") & _
                            GetStrWhere(Regex.Split(Right(SearchParam, Len(SearchParam) - 4), "\|"), SearchFor, draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBStringN, False)
            Case "tfn|", "fns|"
                searchOnArray = Regex.Split(Right(SearchParam, Len(SearchParam) - 4), "\|")
                ' searchOnArray(0) is the field name and searchOnArray(1) is the type number. For
                ' "tfn|Phone|5" that gives FieldName = 'Phone' and type 5.
                strWhere2 &= IIf(strWhere2 <> "", " AND ", "") & "(FieldName " & IIf(Left(SearchParam, 4) = "tfn|", "=", "LIKE") & " " & SQLQuotes2(searchOnArray(0), DBType.DBStringN) & " AND "
                Select Case NZInt(searchOnArray(1), 0)
                    Case 1
                        ' Type 1 compares FieldData as a date, and types 2 and 3 compare it as
                        ' numeric. The final true argument is given only for these two cases.
                        strWhere2 &= GetStrWhere(Split("FieldData", "|"), SearchFor, draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBDateTime, True)
                    Case 2, 3
                        strWhere2 &= GetStrWhere(Split("FieldData", "|"), SearchFor, draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBNumeric, True)
                    Case 5
                        ' Type 5 strips spaces, '*' and '/' from both FieldData and the search
                        ' text before comparing. For example, "01 23/45*" is matched as "012345".
                        strWhere2 &= GetStrWhere(Split("REPLACE(REPLACE(REPLACE(FieldData,' ',''),'*',''),'/','')", "|"), Trim(Replace(Replace(Replace(SearchFor, "/", ""), " ", ""), "*", "")), draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBStringN, False)
                    Case Else
                        ' Other types turn spaces in the text into '%' wildcards for the LIKE
                        ' match.
                        strWhere2 &= GetStrWhere(Split("FieldData", "|"), Replace(SearchFor, " ", "%"), draraVelPickerTextBox.Matching.LikeMatch, True, False, DBType.DBStringN, False)
                End Select
                strWhere2 &= ")"

                ' Each custom-field criterion gets its own RoleID IN subquery, and strWhere2 is
                ' cleared. Two field criteria can therefore match different tblCtcRoleData rows of
                ' the same role.
                If strWhere2 <> "" Then
                    strWhere &= IIf(strWhere <> "", " AND ", "") & "(vwCtcPRoles.RoleID IN (SELECT RoleID FROM tblCtcRoleData WHERE " & strWhere2 & "))"
                    strWhere2 = ""
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Adds one search step from the group and tag filters, narrowing the previous step when there
    ''' is one. A selected tag name takes precedence: when it is set, the group type, group, role
    ''' and membership filters are ignored.
    ''' </summary>
    Private Function Group_SearchSQL() As Integer

        Dim rowsAffected As Integer
        Dim strWhere, strWhere2, StrCmd As String
        StrCmd = ""
        strWhere = ""

        ' This must stay in step with the group part of btnSearch_Click's check. If only this
        ' check is true, the step counter advances here.
        If Len(ddlTagNames.SelectedValue) > 0 _
        Or Len(ddlGroupTypes.SelectedValue) > 0 Or NZInt(grtbGroups.GroupID, 0) > 0 _
        Or Len(ddlGroupRole.SelectedValue) > 0 Or cbxGroupLeaders.Checked _
        Or cbxGroupMembers.Checked Or cbxGroupNonMembers.Checked Then
            hCSID.Value += 1
            strWhere2 = ""
            Dim stMembers As String = ""

            If Len(ddlTagNames.SelectedValue) > 0 Then
                StrCmd = "(vwCtcProles.RoleID IN (SELECT DISTINCT RT.RoleID FROM tblCtcRoleTags RT " & _
                 IIf(hCSID.Value > 1, "INNER JOIN tblCtcShortlist SL on RT.RoleID=SL.RoleID AND SL.LoginID=" & GetCurrentLoginID() & " AND SL.SearchID=" & NZInt(hCSID.Value - 1, 0), "") & _
                 " WHERE  RT.TagName=" & draraVel.SQLQuotes2(ddlTagNames.SelectedValue, DBType.DBStringN) & "))"
            Else
                If Len(ddlGroupTypes.SelectedValue) > 0 Then
                    strWhere2 = "G.GroupType = " & draraVel.SQLQuotes2(ddlGroupTypes.SelectedValue, DBType.DBStringN)
                End If
                If Len(ddlGroupRole.SelectedValue) > 0 Then
                    strWhere2 &= IIf(strWhere2 <> "", " AND ", "") & "GR.RoleName=" & draraVel.SQLQuotes2(ddlGroupRole.SelectedValue, DBType.DBStringN)
                End If

                If NZInt(grtbGroups.GroupID, 0) > 0 Then
                    ' With subgroups included, the ddlGroupDepth value is appended directly after
                    ' "GL.Matrix", so it must supply the comparison itself. Without subgroups only
                    ' Matrix 0 rows are matched.
                    strWhere2 &= IIf(strWhere2 <> "", " AND ", "") & "GL.ParentGroupID = " & SQLQuotes(grtbGroups.GroupID, DBType.DBStringN) & " AND " & IIf(cbxIncludeSubgroups.Checked, "GL.Matrix " & ddlGroupDepth.SelectedValue, "GL.Matrix = 0")
                End If

                ' Add optional Group Leaders, Group Members and Group non-member restriction in Staff search
                If (cbxGroupLeaders.Checked Or cbxGroupMembers.Checked Or cbxGroupNonMembers.Checked) Then
                    ' The membership checkboxes are ORed together. Bit 4 marks leaders, bit 2
                    ' marks members, and "& 6 = 0" means neither bit is set.
                    If cbxGroupLeaders.Checked Then stMembers &= " OR GR.GroupRoleBitMask & 4 = 4"
                    If cbxGroupMembers.Checked Then stMembers &= " OR GR.GroupRoleBitMask & 2 = 2"
                    If cbxGroupNonMembers.Checked Then stMembers &= " OR GR.GroupRoleBitMask & 6 = 0"

                    ' Mid(…, 5) drops the leading " OR ". For example, leaders and members give
                    ' "(GR.GroupRoleBitMask & 4 = 4 OR GR.GroupRoleBitMask & 2 = 2)".
                    strWhere2 = strWhere2 & IIf(strWhere2 <> "", " AND ", "") & "(" & Mid(stMembers, 5) & ")"
                End If

                If Len(strWhere2) > 0 Then
                    ' The shortlist join added below for steps after the first is limited through
                    ' these LoginID and SearchID n-1 conditions.
                    strWhere = "AND (LoginID= " & GetCurrentLoginID() & " AND SearchID = " & NZInt(hCSID.Value - 1, 0) & ")"
                    strWhere2 &= IIf(hCSID.Value > 1, strWhere, "")

                    StrCmd = "(vwCtcProles.RoleID IN (SELECT DISTINCT RT.RoleID FROM tblCtcGroupsLayout GL " &
                             "INNER JOIN tblCtcGroups G ON GL.ChildGroupID = G.GroupID INNER JOIN tblCtcGroupRoles GR " &
                             "ON G.GroupID = GR.GroupID INNER JOIN tblCtcRoleTags RT ON GR.TagName = RT.TagName " &
                             IIf(hCSID.Value > 1, "INNER JOIN tblCtcShortlist SL on RT.RoleID=SL.RoleID", "") &
                             " WHERE  " & strWhere2 & "))"

                End If
            End If

        End If

        If Len(StrCmd) > 0 Then
            ' This inserts the new step's role IDs for the current login. The row count is
            ' returned; it is 0 when no command was built.
            strWhere2 = "INSERT INTO tblCtcShortlist (LoginID,RoleID,SearchID) " &
                        "SELECT " & GetCurrentLoginID() & " ,RoleID," & NZInt(hCSID.Value, 0) & "  FROM vwCtcPRoles WHERE" & StrCmd
            rowsAffected = ExecSQLNonQuery(strWhere2, 240, False, "")
        End If

        Return rowsAffected
    End Function

    ''' <summary>
    ''' Adds a relationship step. "Is a" restricts on RoleID_A from the previous step, and "of"
    ''' restricts on RoleID_B. The inserted RoleID comes from vwCtcRelationship.
    ''' </summary>
    Private Function Relationship_SearchSQL() As Integer
        Dim rowsAffected As Integer
        Dim strSQL As String = ""
        Dim StrCmd As String = ""

        ' Each branch runs only when its radio button is checked and a relation is chosen. Each
        ' branch advances the step counter itself.
        If rbtnRelationshipIsA.Checked And Len(ddlRelationshipIsA.SelectedValue) > 0 Then
            hCSID.Value += 1
            strSQL = "SELECT DISTINCT " & GetCurrentLoginID() & ",RoleID," & NZInt(hCSID.Value, 0) & " FROM vwCtcRelationship WHERE RelKeyAB=" & SQLQuotes(NZStr(ddlRelationshipIsA.SelectedValue, ""), DBType.DBStringN) & IIf(hCSID.Value > 1, " AND RoleID_A IN (SELECT RoleID FROM tblCtcShortlist WHERE LoginID=" & GetCurrentLoginID() & " AND SearchID = " & NZInt(hCSID.Value - 1, 0) & ")", "")
        End If

        If rbtnRelationshipOf.Checked And Len(ddlRelationshipOf.SelectedValue) > 0 Then
            hCSID.Value += 1
            strSQL = "SELECT DISTINCT " & GetCurrentLoginID() & ",RoleID," & NZInt(hCSID.Value, 0) & " FROM vwCtcRelationship WHERE RelKeyAB=" & SQLQuotes(NZStr(ddlRelationshipOf.SelectedValue, ""), DBType.DBStringN) & IIf(hCSID.Value > 1, " AND RoleID_B IN (SELECT RoleID FROM tblCtcShortlist WHERE LoginID=" & GetCurrentLoginID() & " AND SearchID = " & NZInt(hCSID.Value - 1, 0) & ")", "")
        End If

        If Len(strSQL) > 0 Then
            StrCmd = "INSERT INTO tblCtcShortlist (LoginID,RoleID,SearchID)" & strSQL
            rowsAffected = ExecSQLNonQuery(StrCmd, 240, False, "")
        End If
        Return rowsAffected
    End Function

#End Region

#Region " Search Button Clicked "
    ''' <summary>
    ''' Runs the contact, group and relationship searches in that order. Each one that has input
    ''' adds a step that narrows the one before it, so the last step holds the combined result.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        'declaration
        Dim strSQL As String

        'check for the existence of combination
        If Len(ddlSearch1.SelectedValue) > 0 And Trim(txtSearch1.Text) <> "" _
        Or Len(ddlSearch2.SelectedValue) > 0 And Trim(txtSearch2.Text) <> "" _
        Or Len(ddlSearch3.SelectedValue) > 0 And Trim(txtSearch3.Text) <> "" _
        Or Len(ddlSearch4.SelectedValue) > 0 And Trim(txtSearch4.Text) <> "" _
        Or Len(ddlTagNames.SelectedValue) > 0 _
        Or Len(ddlGroupTypes.SelectedValue) > 0 Or NZInt(grtbGroups.GroupID, 0) > 0 _
        Or Len(ddlGroupRole.SelectedValue) > 0 Or cbxGroupLeaders.Checked _
        Or cbxGroupMembers.Checked Or cbxGroupNonMembers.Checked _
        Or rbtnRelationshipIsA.Checked = True And Len(ddlRelationshipIsA.SelectedValue) > 0 _
        Or rbtnRelationshipOf.Checked = True And Len(ddlRelationshipOf.SelectedValue) > 0 Then

            ' Option 1 starts a fresh search by resetting the counter to 0 and deleting earlier
            ' steps. Any other option keeps narrowing the last step from the previous click.
            If rblSearchOptions.SelectedValue = 1 Then
                hCSID.Value = 0
                ResetSearch()
            End If

            Contact_SearchSQL()
            Group_SearchSQL()
            Relationship_SearchSQL()

            If Not IsContactAdmin() Then
                ' Non-admin users also run spCtc_SearchContacts with their login and final step
                ' number after the inserts.
                strSQL = "EXEC dbo.spCtc_SearchContacts " & NZInt(GetCurrentLoginID(), 0) & " ," & NZInt(hCSID.Value, 0)
                ExecSQLNonQuery(strSQL, 240, False, "")
            End If
            Dim SLCount As Integer = GetNextNo2("Count(LoginID)", "tblCtcShortlist", "WHERE (LoginID = " & GetCurrentLoginID() & " AND SearchID =" & NZInt(hCSID.Value, 0) & " )") - 1
            ' With fewer than two results there is little to narrow, so the option is forced back
            ' to a new search.
            If SLCount < 2 Then rblSearchOptions.SelectedValue = 1

            btnSaveSL.Visible = (SLCount <> 0) And Not ViewState("Admin")
            btnRemoveSL.Visible = (SLCount <> 0) And Not ViewState("Admin")
            btnIntersectSL.Visible = (SLCount <> 0) And Not ViewState("Admin")

            ' The panel hides automatically only when the step found rows and auto-hide is ticked.
            SendData(hCSID.Value, SLCount > 0 And cbxAHide.Checked)
        Else
            ' If nothing was selected, no step is added. The alert shows, and the result frame
            ' reloads the current step.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "ErrorSearch", "<script>alert('Please select a search criteria to perform search');</script>")
            SendData(hCSID.Value)
        End If
    End Sub
#End Region


#Region " Shortlist "
    Private Sub btnClearSL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearSL.Click
        ' Only the saved shortlist (SearchID 0) is cleared. Search steps are kept, so the current
        ' results can still be shown.
        ExecSQLNonQuery("DELETE FROM tblCtcShortlist WHERE LoginID = " & GetCurrentLoginID() & " AND SearchID = 0", 240, False, "")
        GenerateSLCount()
        SendData(hCSID.Value)
    End Sub

    Private Sub btnViewSL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewSL.Click
        ' Passing -1 makes SendData request csid=0, the saved shortlist. The panel is never hidden
        ' while the shortlist count is 0.
        SendData(-1, IIf(NZInt(lblSL.Text, 0) = 0, False, cbxAHide.Checked))
    End Sub

    Private Sub btnSaveSL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveSL.Click
        ' The current step's roles are copied into the saved shortlist, skipping roles already
        ' saved so no duplicates arise. SearchID is left to the table's default.
        ExecSQLNonQuery("INSERT INTO tblCtcShortlist (LoginID, RoleID) (SELECT " & GetCurrentLoginID() & ", RoleID FROM tblCtcShortlist WHERE (LoginID = " & GetCurrentLoginID() & " AND SearchID = " & Val(hCSID.Value) & ") AND RoleID NOT IN (SELECT RoleID From tblCtcShortlist WHERE LoginID = " & GetCurrentLoginID() & " AND SearchID = 0))", 240, False, "")
        GenerateSLCount()
        SendData(hCSID.Value, cbxAHide.Checked)
    End Sub

    Private Sub btnRemoveSL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveSL.Click
        ' Removes from the saved shortlist every role that appears in the current search step.
        ExecSQLNonQuery("DELETE FROM tblCtcShortlist WHERE (LoginID = " & GetCurrentLoginID() & " AND SearchID = 0) AND RoleID IN (SELECT RoleID From tblCtcShortlist WHERE LoginID = " & GetCurrentLoginID() & " AND SearchID = " & Val(hCSID.Value) & ")", 240, False, "")
        GenerateSLCount()
        SendData(hCSID.Value, IIf(NZInt(lblSL.Text, 0) = 0, False, cbxAHide.Checked))
    End Sub

    Private Sub btnIntersectSL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIntersectSL.Click
        ' Keeps only the saved roles that also appear in the current search step, intersecting the
        ' two sets.
        ExecSQLNonQuery("DELETE FROM tblCtcShortlist WHERE (LoginID = " & GetCurrentLoginID() & " AND SearchID = 0) AND RoleID NOT IN (SELECT RoleID From tblCtcShortlist WHERE LoginID = " & GetCurrentLoginID() & " AND SearchID = " & Val(hCSID.Value) & ")", 240, False, "")
        GenerateSLCount()
        SendData(hCSID.Value, IIf(NZInt(lblSL.Text, 0) = 0, False, cbxAHide.Checked))
    End Sub
#End Region

#End Region

#Region "Client functions"
    ''' <summary>
    ''' Looks up a "GroupName (RoleName)" caption for the tag and returns the tag name itself when
    ''' the lookup gives nothing.
    ''' </summary>
    Private Function getTagNameMask(ByVal TagName As String) As String
        Dim strMask As String = NZStr(ExecSQLScalar("SELECT tblCtcGroups.GroupName + ' (' + tblCtcGroupRoles.RoleName + ')' AS MaskRole FROM  tblCtcGroupRoles  INNER JOIN tblCtcGroups ON tblCtcGroupRoles.GroupID = tblCtcGroups.GroupID INNER JOIN  tblCtcTagNames ON tblCtcGroupRoles.TagName = tblCtcTagNames.TagName  WHERE TagName =" & SQLQuotes(TagName, DBType.DBStringN), 240, False, ""), "")

        getTagNameMask = IIf(Len(strMask) > 0, strMask, TagName)
    End Function

#End Region

End Class
