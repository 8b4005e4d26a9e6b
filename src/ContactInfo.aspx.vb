Option Explicit On

Imports IGWebAppSecure.Main
Imports System.Web.UI.WebControls
Imports PeterBlum.PetersDatePackage
Imports IGWebAppSecure
Imports iControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Imports System.Math

''' <summary>
''' Code-behind page that lists one person's recorded communications, ten per page, with medium,
''' category, date-range and text filters, a calendar of past contact dates and
''' First/Previous/Next/Last navigation. Page state between postbacks lives in cmbPage,
''' lblTotalPages and the hidden fields hShowAll and hRefresh.
''' </summary>
Public Class ContactInfo
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Page size. It is used both as the TOP count in getSearchSQL and as the divisor when
    ''' PopulateCmbPage works out the number of pages.
    ''' </summary>
    Const iDetailsPerPage As Integer = 10

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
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
    ''' The person comes from the PID query value, and a missing or non-numeric PID becomes 0. A
    ''' user without view permission gets an alert script that closes the window. On a postback that
    ''' script is written and the response ends at once. On a first load it is registered as a
    ''' client script block and the rest of the load is skipped.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here
        dtbEnd.xDateTimeFormatInfo = DTFI
        dtbStart.xDateTimeFormatInfo = DTFI

        If Not HavePersonPermission(NZInt(Request.QueryString("PID"), 0), Permission.View) Then
            If IsPostBack Then
                Response.Write("<script>alert('You do not have permission to view this record.');top.close();</script>")
                Response.End()
            End If
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "nopermission", _
                "<script>alert('You do not have permission to view this record.');top.close();</script>")
            Exit Sub
        End If

        If Not IsPostBack Then

            ' The edit permission is computed once on first load and kept in view state for later
            ' requests.
            ViewState("CanEdit") = HavePersonPermission(NZInt(Request.QueryString("PID"), 0), Permission.Edit)

            ddlFilter.ConnectionString = ConnStr
            ' Populate(True, "All") adds a leading "All" entry. LoadData reruns on a filter
            ' change, and the queries add a Medium or Category condition only when the selected
            ' value is non-empty.
            ddlFilter.Populate(True, "All")
            ddlCategory.ConnectionString = ConnStr
            ddlCategory.Populate(True, "All")
            ' Appends the person ID to whatever URL the button already carries, so it must run
            ' only once, on first load.
            btnNewContact.URL &= NZInt(Request.QueryString("PID"), 0)

            ViewState("DispName") = ""
            GetPersonDetails(NZInt(Request.QueryString("PID"), 0), vbNullString, vbNullString, vbNullString, vbNullString, vbNullString, ViewState("DispName"), vbNullString, vbNullString, vbNullString, vbNullString, vbNullString, vbNullString, vbNullString, vbNullString, vbNullString, vbNullString, vbNullString)

            ' Links the calendar to the SDprevContacts special-dates list that LoadCalender fills.
            CSprevContacts.xSpecialDatesControlID = "SDprevContacts"

            lblHeading.Text = "All Communications"
            LoadData()
        End If

        ' Runs on every request, postbacks included, so the marked contact dates follow the
        ' current medium filter.
        LoadCalender()

        ' hRefresh is a hidden field, and any value other than "0" asks for a reload. If pages
        ' already exist, the currently selected page is redrawn. Otherwise a full recount is done.
        ' The field is reset to "0" so that the next postback does not reload again.
        If hRefresh.Value <> "0" Then
            If cmbPage.Items.Count <> "0" Then
                RefreshPnPaging()
                LoadContactedInfo()
            Else
                LoadData()
            End If
            hRefresh.Value = "0"
        End If
    End Sub

    'Handle data load to grid
    Private Sub LoadData()
        ' Clearing the page list makes the following check true on every call. Each call therefore
        ' recounts, rebuilds the page list and shows page 1, or shows the "No records found" state
        ' when the count is zero.
        cmbPage.Items.Clear()

        If cmbPage.Items.Count = 0 Then
            Dim iNumOfItems As Integer = countItems()
            lblResultCount.Text = iNumOfItems
            If iNumOfItems > 0 Then
                PopulateCmbPage(iNumOfItems)
                RefreshPnPaging(CInt(cmbPage.SelectedValue))
                LoadContactedInfo()
            Else
                RefreshPnPaging(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts the rows that the current filters select, so that the result count and the page count
    ''' match what getSearchSQL pages through. PersonID, medium and category always apply. The date
    ''' and subject/message text conditions apply only when hShowAll is not "1". The filtered SELECT
    ''' is wrapped as a derived table and counted.
    ''' </summary>
    Private Function countItems() As Integer
        Dim baseQuery, sqlQuery As String
        Dim sqlCount As String = "SELECT ContactInfoID "

        sqlCount &= "FROM vwCtcContactedDetails "
        sqlCount &= "WHERE PersonID = " & NZInt(Request.QueryString("PID"), 0)

        If Len(ddlFilter.SelectedValue) > 0 Then
            sqlCount &= " AND Medium LIKE " & SQLQuotes2("%" & ddlFilter.SelectedValue & "%", DBType.DBStringN)
        End If

        If Len(ddlCategory.SelectedValue) > 0 Then
            sqlCount &= " AND Category = " & SQLQuotes2(ddlCategory.SelectedValue, DBType.DBStringN)
        End If

        baseQuery = sqlCount
        sqlQuery = ""
        Dim searchCons As String = ""

        ModuleLog("hShowAll.Value" & hShowAll.Value, SeverityLvl.DebugInfo, Nothing, Nothing)
        'Append search Condition
        If hShowAll.Value = "1" Then
        Else
            ModuleLog("filtering", SeverityLvl.DebugInfo, Nothing, Nothing)
            ' When start and end are the same day, the match is on the whole day. ContactedDate is
            ' converted with SQL Server style 106 (day, abbreviated month, year) and compared with
            ' the same day formatted as "dd MMM yyy", which gives four year digits for modern
            ' years.
            If dtbStart.xIsEmpty = False And dtbEnd.xIsEmpty = False And dtbStart.xDate = dtbEnd.xDate Then

                sqlQuery &= " AND CONVERT(nvarchar ,ContactedDate,106) = '" & dtbStart.xDate.ToString("dd MMM yyy") & "' "
            Else
                If dtbStart.xIsEmpty = False Then
                    sqlQuery &= " AND ContactedDate >= '" & dtbStart.xDate.ToString("dd MMM yyy") & "'"
                End If

                If dtbEnd.xIsEmpty = False Then
                    ' Subtracting a day from ContactedDate makes the end date inclusive. With end
                    ' 5 Mar, a contact at 5 Mar 14:00 becomes 4 Mar 14:00, which is before 5 Mar,
                    ' so it is kept. A contact at 6 Mar 09:00 becomes 5 Mar 09:00 and is dropped.
                    sqlQuery &= " AND DATEADD(dd,-1,ContactedDate) < '" & dtbEnd.xDate.ToString("dd MMM yyy") & "'"
                End If
            End If

            If txtSearch.Text <> "" Then
                ' Subject and Message are joined with "|" so that one LIKE pattern searches both
                ' fields.
                searchCons = " AND Subject + '|' + Message LIKE " & SQLQuotes2("%" & txtSearch.Text & "%", DBType.DBStringN)
            End If

            ModuleLog("searchCondition=" & searchCons, SeverityLvl.DebugInfo, Nothing, Nothing)

            baseQuery = baseQuery & sqlQuery
            baseQuery = baseQuery & searchCons
        End If

        'run the sql here to count
        Dim countSQL As String = "SELECT Count(ContactInfoID) AS Result FROM (" & baseQuery & ") CntTbl"
        Return NZInt(ExecSQLScalar(countSQL), 0)
    End Function

    'Gets Search Main Query
    Private Function getSearchSQL() As String
        Dim sqlCmd, sqlQuery As String
        Dim sqlSearch As String = "  SELECT TOP " & iDetailsPerPage & " ContactInfoID, ContactPerson, ContactedDate, Subject, "
        sqlSearch &= " Message, Medium, Status, ContactedVia, Category, Remarks, ContactedUnder, RecCount, "
        ' Editable is forced to 0 for any entry whose ContactPerson is not the logged-in user.
        sqlSearch &= " CASE WHEN ContactPerson <> " & GetCurrentLoginID() & " THEN 0 ELSE Editable END as Editable "
        sqlSearch &= " FROM vwCtcContactedDetails "
        sqlSearch &= "WHERE PersonID = " & NZInt(Request.QueryString("PID"), 0)

        If Len(ddlFilter.SelectedValue) > 0 Then
            sqlSearch &= " AND Medium LIKE " & SQLQuotes2("%" & ddlFilter.SelectedValue & "%", DBType.DBStringN)
        End If

        If Len(ddlCategory.SelectedValue) > 0 Then
            sqlSearch &= " AND Category = " & SQLQuotes2(ddlCategory.SelectedValue, DBType.DBStringN)
        End If

        sqlCmd = sqlSearch
        sqlQuery = ""
        Dim searchCons As String = ""

        ' In show-all mode only the PersonID, medium and category conditions are used, in both the
        ' outer query and the exclusion subquery, which matches countItems.
        If hShowAll.Value = "1" Then
            'append pagination condition
            sqlCmd &= " AND ContactInfoID NOT IN ("
            sqlCmd &= " SELECT TOP " & CInt(NZInt(cmbPage.SelectedValue, 0) - 1) * iDetailsPerPage & " ContactInfoID "
            sqlCmd &= " FROM vwCtcContactedDetails "
            sqlCmd &= "WHERE PersonID = " & NZInt(Request.QueryString("PID"), 0)

            If Len(ddlFilter.SelectedValue) > 0 Then
                sqlCmd &= " AND Medium LIKE " & SQLQuotes2("%" & ddlFilter.SelectedValue & "%", DBType.DBStringN)
            End If

            If Len(ddlCategory.SelectedValue) > 0 Then
                sqlCmd &= " AND Category = " & SQLQuotes2(ddlCategory.SelectedValue, DBType.DBStringN)
            End If

            sqlCmd &= " ORDER BY ContactedDate DESC) ORDER BY ContactedDate DESC"
        Else

            'Append search Condition
            If dtbStart.xIsEmpty = False And dtbEnd.xIsEmpty = False And dtbStart.xDate = dtbEnd.xDate Then

                sqlQuery &= " AND CONVERT(nvarchar ,ContactedDate,106) = '" & dtbStart.xDate.ToString("dd MMM yyy") & "' "
            Else
                If dtbStart.xIsEmpty = False Then
                    sqlQuery &= " AND ContactedDate >= '" & dtbStart.xDate.ToString("dd MMM yyy") & "'"
                End If

                If dtbEnd.xIsEmpty = False Then
                    sqlQuery &= " AND DATEADD(dd,-1,ContactedDate) < '" & dtbEnd.xDate.ToString("dd MMM yyy") & "'"
                End If
            End If

            If txtSearch.Text <> "" Then
                searchCons = " AND Subject + '|' + Message LIKE " & SQLQuotes2("%" & txtSearch.Text & "%", DBType.DBStringN)
            End If

            ' The date and text conditions are added to the outer query here and again to the
            ' exclusion subquery below, which keeps the two row sets equal.
            sqlCmd &= sqlQuery & searchCons

            'append pagination condition
            sqlCmd &= "AND ContactInfoID NOT IN ("
            sqlCmd &= " SELECT TOP " & CInt(NZInt(cmbPage.SelectedValue, 0) - 1) * iDetailsPerPage & " ContactInfoID "
            sqlCmd &= " FROM vwCtcContactedDetails "


            sqlCmd &= "WHERE PersonID = " & NZInt(Request.QueryString("PID"), 0)

            If Len(ddlFilter.SelectedValue) > 0 Then
                sqlCmd &= " AND Medium LIKE " & SQLQuotes2("%" & ddlFilter.SelectedValue & "%", DBType.DBStringN)
            End If

            If Len(ddlCategory.SelectedValue) > 0 Then
                sqlCmd &= " AND Category = " & SQLQuotes2(ddlCategory.SelectedValue, DBType.DBStringN)
            End If

            sqlCmd &= sqlQuery & searchCons
            sqlCmd &= " ORDER BY ContactedDate DESC) ORDER BY ContactedDate DESC"
        End If

        ModuleLog(sqlCmd, SeverityLvl.DebugInfo, Nothing, Nothing)

        Return sqlCmd
    End Function

    ''' <summary>
    ''' Joins the items with the connector between them. Each connector is put in front of an item,
    ''' and then the leading one is removed. With ", " and {a, b}, the string ", a, b" becomes "a,
    ''' b". An empty list returns "".
    ''' </summary>
    Private Function arraylistToString(ByVal connector As String, ByVal a As ArrayList) As String
        'Takes an arraylist and generates a string seperated by the connector
        Dim s As String = "", i As String
        If a.Count = 0 Then Return ""
        For Each i In a
            s &= connector & i
        Next
        s = s.Substring(connector.Length)
        Return s
    End Function

    ''' <summary>
    ''' Marks every date on which this person has a contact matching the current medium filter as a
    ''' non-selectable special date on the calendar. An empty filter value gives LIKE '%%', which
    ''' does not narrow the medium. The category filter is not applied here. Rows whose
    ''' ContactedDate is not a date are skipped.
    ''' </summary>
    Private Sub LoadCalender()
        Dim strSQL As String = ""

        strSQL = "SELECT ContactInfoID,ContactedDate FROM vwCtcContactedDetails WHERE Medium LIKE " & SQLQuotes2("%" & ddlFilter.SelectedValue & "%", DBType.DBStringN) & " AND PersonID = " & NZInt(Request.QueryString("PID"), 0) & " ORDER BY ContactedDate DESC"
        Dim contacts As New DataTable
        ExecSQLDR(strSQL, contacts)

        For Each row As DataRow In contacts.Rows

            If IsDate(row("ContactedDate")) Then
                Dim singleDateToDisable As New SpecialSingleDate
                singleDateToDisable.xSelectable = SelectableState.No
                singleDateToDisable.xDate = CDate(row("ContactedDate"))
                SDprevContacts.xDates.Add(singleDateToDisable)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the HTML for the current page of results. Each database row yields a clickable header
    ''' row and a detail row that holds a nested table. The finished table is rendered to a string
    ''' and placed into litPreviousContacts, so it never joins the page's control tree and is
    ''' rebuilt from the query on every call. Callers must set cmbPage first, because getSearchSQL
    ''' reads the selected page from it.
    ''' </summary>
    Private Sub LoadContactedInfo()
        Dim sqlSearch As String
        Dim lbl1, lbl2 As String
        Dim pnlContent As Panel
        Dim objImage As Web.UI.WebControls.Image
        Dim RBtn As RedirectButton
        Dim RImgBtn As RedirectImageButton
        Dim tc As TableCell
        Dim pagingTable As New Table
        Dim crow, pagingrow As Integer
        Dim tr As TableRow
        Dim dtSearch As DataTable
        Dim dbRow As DataRow

        'create new table for linked subject to show the data below subject grid
        pagingTable.CellPadding = 2
        pagingTable.CellSpacing = 0
        pagingTable.BackColor = Drawing.Color.Black
        Dim newSubjectTable As New Table
        Dim tempTable As Table
        'build sql 
        sqlSearch = getSearchSQL()

        'Start populating the pagingtable
        pagingTable.Width = New Unit(100, UnitType.Percentage)
        pagingTable.CssClass = "tblPreviousContacts"

        dtSearch = New DataTable
        crow = 0
        'Grab the Search Results into a DataTable
        ExecSQLDR(sqlSearch, dtSearch)
        For Each dbRow In dtSearch.Rows
            ' crow numbers the rows 1 to 10 within the page. The header's showRow(n) click, the
            ' arrow image "rowarrow" n and the detail row "row" n share that number.
            crow += 1
            pagingrow += 1

            ' Every database value written into cell text is HTML-encoded before use.
            lbl1 = Server.HtmlEncode(GetDisplayName(CInt(NZInt(dbRow("ContactPerson"), 0))))
            lbl2 = Server.HtmlEncode(NZStr(dbRow("ContactedUnder")))

            tempTable = New Table
            tempTable.Width = New Unit(100, UnitType.Percentage)
            tempTable.CellSpacing = 0
            tempTable.CellPadding = 3

            'First table - append rows and cells to subject table

            newSubjectTable = tempTable
            'first row of contacted user's information
            tr = New TableRow
            tr.VerticalAlign = VerticalAlign.Top

            'first cell of tr
            tc = New TableCell
            tc.Width = New Unit(33, UnitType.Percentage)
            Dim sCat As String = Server.HtmlEncode(GetCategoryName(NZStr(dbRow("Category"), "")))


            ' The layout of the left cell depends on Medium, compared in lower case. Calendar and
            ' task entries show the author and category, and tasks also show the status. Every
            ' other medium shows the author, the contacted-as name, medium and category with the
            ' channel, and the status. "Group " is prefixed when RecCount is above 1.
            Select Case LCase(NZStr(dbRow("Medium"), ""))
                Case "calendar"
                    tc.Text = "<span class='labelText'>Calendar Entry By</span><br><span class='dataText'>" & lbl1 & "</span>" &
                     "<br><span class='labelText'>Category</span><br><span class='dataText'>" & sCat & "</span>"
                Case "task"
                    tc.Text = "<span class='labelText'>Task Entry By</span><br><span class='dataText'>" & lbl1 & "</span>" &
                    "<br><span class='labelText'>Category</span><br><span class='dataText'>" & sCat & "</span>" &
                    "<br><span class='labelText'>Status</span><br><span class='dataText'>" & Server.HtmlEncode(NZStr(dbRow("Status"), "")) & "</span>"
                Case Else
                    tc.Text = "<span class='labelText'>" & IIf(dbRow("RecCount") > 1, "Group ", "") & "Contact By</span><br><span class='dataText'>" & lbl1 & "</span><br>" &
                    "<span class='labelText'>Contacted As</span><br><span class='dataText'>" & lbl2 & "</span><br>" &
                    "<span class='labelText'>Medium \ Category</span><br><span class='dataText'>" & Server.HtmlEncode(NZStr(dbRow("Medium"))) & IIf(Len(sCat) > 0, " \ " & sCat, "") & " (" & Server.HtmlEncode(NZStr(dbRow("ContactedVia"), "")) & ")</span><br>" &
                    "<span class='labelText'>Status</span><br><span class='dataText'>" & Server.HtmlEncode(NZStr(dbRow("Status"), "")) & "</span>"
            End Select
            tr.Cells.Add(tc)

            'second cell of tr
            tc = New TableCell
            ' This cell spans two rows so that the details and remarks sit beside both the info
            ' cell and the View button. Each block appears only when its trimmed text is
            ' non-empty.
            tc.RowSpan = 2
            Dim msg As String = Trim(NZStr(dbRow("Message"), ""))
            Dim rmk As String = Trim(NZStr(dbRow("Remarks"), ""))
            tc.Text = IIf(Len(msg) > 0, "<span class='labelText'>Details</span><br><div class='dataTextBox'>" & Server.HtmlEncode(msg) & "</div>", "") & _
                    IIf(Len(rmk) > 0, "<span class='labelText'>Remarks</span><br><div class='dataTextBox'>" & Server.HtmlEncode(rmk) & "</div>", "")
            tr.Cells.Add(tc)

            newSubjectTable.Rows.Add(tr)
            'end of first row

            '2nd row of contacted user's information
            tr = New TableRow

            '2nd cell of row
            tc = New TableCell
            RBtn = New RedirectButton
            RBtn.Text = "View"
            RBtn.Width = New Unit(72, UnitType.Pixel)
            RBtn.IsPopup = True
            RBtn.Redirect = True
            RBtn.PWidth = 920
            RBtn.PHeight = 350
            ' Opens the single-contact page as a 920 by 350 popup. Using the contact ID as the
            ' window ID gives each contact its own window.
            RBtn.URL = "SingleContact.aspx?PID=" & NZInt(Request.QueryString("PID"), 0) & "&CIID=" & NZInt(dbRow("ContactInfoID"), 0)
            RBtn.WindowID = "SingleContact" & NZInt(dbRow("ContactInfoID"), 0)
            tc.Controls.Add(RBtn)
            tr.Cells.Add(tc)

            newSubjectTable.Rows.Add(tr)
            'end of 2nd row

            'third rolw of contacted userinformation
            Dim hd1, hd2 As TableRow

            hd1 = New TableRow

            '1st cell of third row
            tc = New TableCell
            If IsDate((dbRow("ContactedDate"))) = True Then
                ' Non-date values leave the cell empty rather than failing in Format.
                tc.Text = Format(dbRow("ContactedDate"), "d MMM yyyy h:mmtt")
            Else
                tc.Text = ""
            End If
            tc.CssClass = "cellContactHeader1"
            hd1.Controls.Add(tc)

            '2nd cell of third row
            tc = New TableCell
            tc.Text = "Subject: " & Server.HtmlEncode(Trim(NZStr(dbRow("Subject"), ""))) & " (" & Server.HtmlEncode(NZStr(dbRow("Medium"), "")) & ")"
            tc.CssClass = "cellContactHeader1"
            hd1.Controls.Add(tc)

            '3rd cell of the third row
            tc = New TableCell
            RImgBtn = New RedirectImageButton
            RImgBtn.ToolTip = "View Contact"
            RImgBtn.ImageUrl = "../../styles/default/images/draraVel/view.gif"
            RImgBtn.IsPopup = True
            RImgBtn.Redirect = True
            RImgBtn.PWidth = 920
            RImgBtn.PHeight = 350
            RImgBtn.URL = "SingleContact.aspx?PID=" & NZInt(Request.QueryString("PID"), 0) & "&CIID=" & dbRow("ContactInfoID")
            RImgBtn.WindowID = "SingleContact" & dbRow("ContactInfoID")
            tc.Controls.Add(RImgBtn)

            objImage = New Image
            objImage.ImageUrl = "../../styles/default/images/draraVel/arrow_down.gif"
            objImage.ID = "rowarrow" & crow.ToString
            tc.Controls.Add(objImage)

            tc.CssClass = "cellContactHeader2"
            hd1.Controls.Add(tc)

            ' Clicking anywhere on the header row calls the client-side showRow function with this
            ' row's number, to act on the detail row whose ID is set below.
            hd1.Attributes.Add("onClick", "showRow('" & crow.ToString & "')")

            pagingTable.Rows.Add(hd1)
            'end of third row

            'fourth row of contacted userinformation
            hd2 = New TableRow

            '1st cell of fourth row
            tc = New TableCell
            pnlContent = New Panel
            pnlContent.Controls.Add(newSubjectTable)
            tc.Controls.Add(pnlContent)
            tc.CssClass = "cellContact"
            tc.ColumnSpan = 3
            hd2.Controls.Add(tc)

            hd2.ID = "row" & crow.ToString
            pagingTable.Rows.Add(hd2)
            'end of fourth row

        Next
        'End of For each
        '*************************End of paging table****************************

        Dim myStrWriter As New System.IO.StringWriter
        Dim myHtmlWriter As New HtmlTextWriter(myStrWriter)
        ' Rendering to a StringWriter turns the table into plain markup for the literal.
        pagingTable.RenderControl(myHtmlWriter)
        litPreviousContacts.Text = myStrWriter.ToString()

        pagingTable = Nothing
        myHtmlWriter = Nothing
        myStrWriter = Nothing
    End Sub

    ''' <summary>
    ''' Looks up the display text for a category key in ddlCategory. An unknown key is returned
    ''' unchanged, so the raw key is still shown.
    ''' </summary>
    Private Function GetCategoryName(ByVal CatKey As String) As String
        'Returns the text of Category key from the ddlCategory
        '(if the category exists)
        Dim li As ListItem = ddlCategory.Items.FindByValue(CatKey)
        If Not li Is Nothing Then
            Return li.Text
        End If

        Return CatKey
    End Function

    'Usage: AddTab(3) -> this function will append 3 tabs to the output
    Private Function AddTab(ByVal tabnum As Integer) As String
        Dim i As Integer
        Dim sResults As String = ""
        For i = 1 To tabnum
            sResults &= CChar(vbTab)
        Next
        Return sResults
    End Function
    ''' <summary>
    ''' Fills cmbPage with page numbers, where the text and value of each item are the same number,
    ''' and selects page 1. The page count is the record count divided by 10, rounded up, so 23
    ''' records give 3 pages. The navigation links are shown only when there is more than one page.
    ''' </summary>
    Private Sub PopulateCmbPage(ByVal iRecords As Integer)
        Dim i As Integer
        Dim iPages As Integer = (CInt(Ceiling(CDec(iRecords) / iDetailsPerPage)))
        lblTotalPages.Text = iPages

        For i = 1 To iPages
            Dim litem As New ListItem(i, i)
            cmbPage.Items.Add(litem)
        Next

        cmbPage.SelectedIndex = 0

        If iPages > 1 Then
            FirstPage.Visible = True
            PrevPage.Visible = True
            NextPage.Visible = True
            LastPage.Visible = True
        Else
            FirstPage.Visible = False
            PrevPage.Visible = False
            NextPage.Visible = False
            LastPage.Visible = False
        End If

    End Sub
    ''' <summary>
    ''' Selects the requested page in cmbPage and sets the navigation links for it. A page number of
    ''' 0 means there are no results. On Error Resume Next lets an out-of-range index fall through
    ''' to the link and label settings.
    ''' </summary>
    Private Sub RefreshPnPaging(Optional ByVal iPageNum As Integer = 1)
        On Error Resume Next
        cmbPage.SelectedIndex = iPageNum - 1

        'Set all to disabled
        FirstPage.CssClass = "PagingDisabled"
        FirstPage.Attributes.Add("OnClick", "return false")
        PrevPage.CssClass = "PagingDisabled"
        PrevPage.Attributes.Add("OnClick", "return false")
        NextPage.CssClass = "PagingDisabled"
        NextPage.Attributes.Add("OnClick", "return false")
        LastPage.CssClass = "PagingDisabled"
        LastPage.Attributes.Add("OnClick", "return false")

        lblNoContact.Visible = False

        'No objects to display
        If iPageNum > 0 Then
            pnlPaging.Visible = True
        Else
            pnlPaging.Visible = False
        End If

        ' Case 1 is tested before the last-page case, so a single page stays fully disabled. With
        ' 3 pages, page 1 enables Next and Last, page 3 enables First and Previous, and page 2
        ' enables all four.
        Select Case iPageNum
            Case 0
                lblNoContact.Visible = True
                lblNoContact.Text = "No records found.<br>"
                litPreviousContacts.Text = ""


            Case 1
                If NZInt(lblTotalPages.Text, 0) <> 1 Then
                    NextPage.CssClass = "PagingEnabled"
                    NextPage.Attributes.Remove("OnClick")
                    LastPage.CssClass = "PagingEnabled"
                    LastPage.Attributes.Remove("OnClick")
                End If
            Case NZInt(lblTotalPages.Text, 0)
                FirstPage.CssClass = "PagingEnabled"
                FirstPage.Attributes.Remove("OnClick")
                PrevPage.CssClass = "PagingEnabled"
                PrevPage.Attributes.Remove("OnClick")

            Case Else
                FirstPage.CssClass = "PagingEnabled"
                FirstPage.Attributes.Remove("OnClick")
                PrevPage.CssClass = "PagingEnabled"
                PrevPage.Attributes.Remove("OnClick")
                NextPage.CssClass = "PagingEnabled"
                NextPage.Attributes.Remove("OnClick")
                LastPage.CssClass = "PagingEnabled"
                LastPage.Attributes.Remove("OnClick")
        End Select
    End Sub

    ''' <summary>
    ''' Every page handler calls RefreshPnPaging before LoadContactedInfo, because the query reads
    ''' the page that RefreshPnPaging has just selected.
    ''' </summary>
    Private Sub FirstPage_Click(sender As Object, e As System.EventArgs) Handles FirstPage.Click
        RefreshPnPaging()
        LoadContactedInfo()
    End Sub

    Private Sub PreviousPage_Click(sender As Object, e As System.EventArgs) Handles PrevPage.Click
        RefreshPnPaging(NZInt(cmbPage.SelectedValue, 0) - 1)
        LoadContactedInfo()
    End Sub

    Private Sub NextPage_Click(sender As Object, e As System.EventArgs) Handles NextPage.Click
        RefreshPnPaging(NZInt(cmbPage.SelectedValue, 0) + 1)
        LoadContactedInfo()
    End Sub

    Private Sub LastPage_Click(sender As Object, e As System.EventArgs) Handles LastPage.Click
        ' The last page number comes from lblTotalPages, which PopulateCmbPage set during the
        ' latest count.
        RefreshPnPaging(NZInt(lblTotalPages.Text, 0))
        LoadContactedInfo()
    End Sub

    Private Sub cmbPage_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        RefreshPnPaging(NZInt(cmbPage.SelectedValue, 0))
        LoadContactedInfo()
    End Sub

    ''' <summary>
    ''' Redraws the current page only when results exist. Otherwise the list is left as it is.
    ''' </summary>
    Private Sub btnNewContact_Click(sender As Object, e As System.EventArgs) Handles btnNewContact.Click
        If cmbPage.Items.Count <> 0 Then
            LoadContactedInfo()
        End If
    End Sub

    ''' <summary>
    ''' A filter change starts again from a fresh count at page 1.
    ''' </summary>
    Private Sub ddlFilter_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ddlFilter.SelectedIndexChanged
        LoadData()
    End Sub

    Private Sub ddlCategory_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles ddlCategory.SelectedIndexChanged
        LoadData()
    End Sub

    ''' <summary>
    ''' Picking a calendar day sets both date boxes to that day, so the queries use the same-day
    ''' comparison. hShowAll is cleared so that the date filter takes effect. The selected date is
    ''' also written into the response as an HTML comment.
    ''' </summary>
    Private Sub CSprevContacts_OnDateChanged(sender As Object, e As System.EventArgs) Handles CSprevContacts.OnDateChanged
        Response.Write("<!--Selected date:" & CSprevContacts.xSelectedDate.ToString("dd MMM yyyy") & "-->")
        lblHeading.Text = "Communications on " & CSprevContacts.xSelectedDate.ToString("dd MMM yyy")

        dtbStart.xDate = CSprevContacts.xSelectedDate
        dtbEnd.xDate = CSprevContacts.xSelectedDate

        hShowAll.Value = "0"
        LoadData()
    End Sub

    ''' <summary>
    ''' Clears the text, medium, category and date filters and sets hShowAll to "1". Both queries
    ''' then skip the date and text conditions.
    ''' </summary>
    Private Sub btnShowAll_Click(sender As Object, e As System.EventArgs) Handles btnShowAll.Click
        lblHeading.Text = "Communications"
        hShowAll.Value = "1"
        txtSearch.Text = ""
        ddlFilter.SelectedIndex = 0
        ddlCategory.SelectedIndex = 0
        dtbStart.xDate = Nothing
        dtbEnd.xDate = Nothing
        LoadData()
    End Sub

    ''' <summary>
    ''' Sets hShowAll back to "0" so that the current dates and search text are applied, then
    ''' recounts from page 1.
    ''' </summary>
    Private Sub btnFilter_Click(sender As Object, e As System.EventArgs) Handles btnFilter.Click
        lblHeading.Text = "Communications"
        hShowAll.Value = "0"
        LoadData()
    End Sub
End Class
