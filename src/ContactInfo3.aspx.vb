Imports System.Data.SqlClient
Imports System.Globalization
Imports PeterBlum.PetersDatePackage
Imports System.web.ui.webcontrols
Imports System.Web.UI.HtmlControls
Imports IGWebAppSecure
''' <summary>
''' Shows one person's contact records of the "Calendar" medium and the category named by the Cat
''' query-string value, ten per page, with a date-range and text filter and a calendar marking
''' earlier contact dates. Page_Load sets PID and checks view permission. On first load it fills the
''' category list and calls LoadData, which counts rows with countItems, builds the page list with
''' PopulateCmbPage, sets the paging links with RefreshPnPaging and draws the page with
''' LoadContactedInfo. State between requests lives in controls: cmbPage's selected value,
''' lblTotalPages' text, hShowAll, hRefresh, the two date boxes and txtSearch. RefreshPnPaging must
''' set cmbPage before LoadContactedInfo runs, because getSearchSQL reads the selected page from it.
''' </summary>
Public Class ContactInfo3
    Inherits System.Web.UI.Page
#Region "Page Declaration "

    ''' <summary>
    ''' Page size used by PopulateCmbPage for the page count and by getSearchSQL for both the TOP
    ''' size and the skip count; for example, page 3 skips 20 rows and takes the next 10.
    ''' </summary>
    Private Const iDetailsPerPage As Integer = 10
    ''' <summary>
    ''' Every query, including the one in LoadCalender, restricts rows to this medium.
    ''' </summary>
    Private Const MediumFilter As String = "Calendar"
    ''' <summary>
    ''' Page_Load replaces this with the Cat query-string value on every request, so the queries
    ''' never see the initial value.
    ''' </summary>
    Private CategoryFilter As String = "Achievements"

    ''' <summary>
    ''' Page fields are not kept between requests, so Page_Load sets this again on each request
    ''' before any query uses it.
    ''' </summary>
    Private PID As Integer
    Private RoleID As Integer

#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Dim designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Runs on every request before the click handlers, so PID and CategoryFilter are already set
    ''' when a handler queries.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        PID = GetCurrentPersonID()
        dtbEnd.xDateTimeFormatInfo = DTFI
        dtbStart.xDateTimeFormatInfo = DTFI
        CategoryFilter = Request.QueryString("Cat")
        ' A postback without view permission gets the alert script and Response.End, so no event
        ' handler runs afterwards.
        If IsPostBack AndAlso HavePersonPermission(PID, Permission.View) = False Then Response.Write("<script>alert('You do not have permission to view this record.');top.close();</script>") : Response.End()
        If Not IsPostBack Then
            'Permission Check
            'Check View
            If HavePersonPermission(PID, Permission.View) = False Then
                ' On first load the alert is only registered; Exit Sub leaves every control
                ' unfilled, and the script closes the window.
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "nopermission", "<script>alert('You do not have permission to view this record.');top.close();</script>")
                Exit Sub
            End If

            ' Kept in ViewState so the edit permission survives postbacks without being checked
            ' again.
            Me.ViewState("CanEdit") = HavePersonPermission(PID, Permission.Edit)

            ddlCategory.ConnectionString = ConnStr
            ' GetCategoryName looks category keys up in these items, so this list must be filled
            ' before LoadContactedInfo draws rows.
            ddlCategory.Populate(True, "All", "")

            Me.ViewState("DispName") = ""
            GetPersonDetails(PID, , , , , , Me.ViewState("DispName"))
            CSprevContacts.xSpecialDatesControlID = "SDprevContacts"

            lblHeading.Text = "Achievements"

            LoadData()
        End If
        ' Runs on every request, not only the first, so the calendar's special dates are added
        ' again after each postback.
        LoadCalender()

        ' A nonzero hRefresh asks for a reload. If pages already exist, it jumps to page 1 and
        ' redraws. Otherwise it recounts through LoadData. The flag is reset to "0" so the next
        ' postback does not reload again.
        If hRefresh.Value <> "0" Then
            If (cmbPage.Items.Count <> "0") Then
                RefreshPnPaging(1)
                LoadContactedInfo()
            Else
                LoadData()
            End If
            hRefresh.Value = "0"
        End If
    End Sub

    ''' <summary>
    ''' Because cmbPage is cleared first, the Count = 0 test always passes and every call recounts.
    ''' With 0 records, RefreshPnPaging(0) shows "No records found." and hides paging; otherwise
    ''' page 1 is shown.
    ''' </summary>
    Private Sub LoadData() ' loads number of contacts when pn is clicked
        cmbPage.Items.Clear()
        If cmbPage.Items.Count = 0 Then
            Dim iRecords As Integer = countItems()
            lblResultCount.Text = CStr(iRecords)
            If iRecords > 0 Then
                PopulateCmbPage(iRecords)
                ' PopulateCmbPage has just selected index 0, so this passes page 1.
                RefreshPnPaging(CInt(cmbPage.SelectedValue))
                LoadContactedInfo()
            Else
                RefreshPnPaging(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the same WHERE clause as getSearchSQL without paging and wraps it in a COUNT
    ''' subquery. When hShowAll is "1", the date and text filters are skipped, which matches the
    ''' show-all branch of getSearchSQL.
    ''' </summary>
    Private Function countItems() As Integer ' count total number of contacts of a user in search
        Dim SQL As String

        SQL = "SELECT ContactInfoID "
        SQL += "FROM vwCtcContactedDetails "
        SQL += "WHERE PersonID = " & PID
        SQL += " AND Medium = " + SQLQuotes2(MediumFilter, modData.DBType.DBStringN)
        SQL += " AND Category = " & SQLQuotes2(CategoryFilter, modData.DBType.DBStringN)

        Dim dateRange As String = ""
        Dim msgFilter As String = ""

        If hShowAll.Value = "1" Then
        Else
            ' When both dates are set and equal, it matches whole days by comparing ContactedDate
            ' converted with SQL Server style 106 (day, abbreviated month, year) against the same
            ' layout from "dd MMM yyy", which gives the full year for four-digit years.
            If Not dtbStart.xIsEmpty And Not dtbEnd.xIsEmpty And dtbStart.xDate = dtbEnd.xDate Then
                dateRange &= " AND CONVERT(nvarchar ,ContactedDate,106) = '" & dtbStart.xDate.ToString("dd MMM yyy") & "' "
            Else
                If Not dtbStart.xIsEmpty Then dateRange &= " AND ContactedDate >= '" & dtbStart.xDate.ToString("dd MMM yyy") & "'"
                ' Subtracting a day from ContactedDate makes the end date inclusive. With end date
                ' D, an entry at D 15:00 becomes D-1 15:00, which is before D, so it is kept. An
                ' entry at D+1 09:00 becomes D 09:00, which is not before D, so it is dropped.
                If Not dtbEnd.xIsEmpty Then dateRange &= " AND DATEADD(dd,-1,ContactedDate) < '" & dtbEnd.xDate.ToString("dd MMM yyy") & "'"

            End If
            If txtSearch.Text <> "" Then
                ' Subject and Message are joined with '|' so one LIKE searches both. Under SQL
                ' Server's default null concatenation, a NULL in either column makes the whole
                ' expression NULL, and the row does not match.
                msgFilter = " AND Subject + '|' + Message LIKE " + SQLQuotes2("%" & txtSearch.Text & "%", modData.DBType.DBStringN)
            End If

            SQL &= dateRange
            SQL &= msgFilter
        End If

        SQL = "SELECT Count(ContactInfoID) AS Result FROM (" & SQL & ") CntTbl"


        ' The scalar count goes through NZInt with default 0, so an empty result counts as no
        ' records.
        Return modData.NZInt(modData.ExecSQLScalar(SQL, 240, False), 0)
    End Function

    ''' <summary>
    ''' Pages with TOP and NOT IN. The inner query takes the first (page-1)*10 IDs in ContactedDate
    ''' DESC order, and the outer query returns the next 10 rows in that order. For page 3 the inner
    ''' query is TOP 20 and the outer returns rows 21–30; for page 1 it is TOP 0, so nothing is
    ''' excluded.
    ''' </summary>
    Private Function getSearchSQL() As String
        Dim SQL As String
        SQL = "  SELECT TOP " & iDetailsPerPage & " ContactInfoID, ContactPerson, ContactedDate, Subject, "
        SQL += " Message, Medium, Status, ContactedVia, Category, Remarks, ContactedUnder, RecCount, "
        ' Editable is forced to 0 for rows whose ContactPerson is not the current login ID.
        SQL += " CASE WHEN ContactPerson <> " & GetCurrentLoginID() & " THEN 0 ELSE Editable END as Editable "
        SQL += " FROM vwCtcContactedDetails "
        SQL += "WHERE PersonID = " & PID
        SQL += " AND Medium = " + SQLQuotes2(MediumFilter, modData.DBType.DBStringN)
        SQL += " AND Category = " & SQLQuotes2(CategoryFilter, modData.DBType.DBStringN)

        Dim dateRange As String = ""
        Dim msgFilter As String = ""

        'List table after filtering ignoring previous pages
        If hShowAll.Value = "1" Then
            'Shows all result in order of most recent contacted date
            SQL &= " AND ContactInfoID NOT IN ("
            ' An empty or non-numeric page value makes NZInt return 0, which gives TOP -10 here.
            SQL &= " SELECT TOP " & ((NZInt(cmbPage.SelectedValue, 0) - 1) * iDetailsPerPage) & " ContactInfoID "
            SQL &= " FROM vwCtcContactedDetails "
            SQL += "WHERE PersonID = " & PID
            SQL += " AND Medium = " + SQLQuotes2(MediumFilter, modData.DBType.DBStringN)
            SQL += " AND Category = " & SQLQuotes2(CategoryFilter, modData.DBType.DBStringN)
            ' Rows with equal ContactedDate have no tie-breaker, so which one falls on which side
            ' of a page boundary depends on the database's ordering.
            SQL &= " ORDER BY ContactedDate DESC) ORDER BY ContactedDate DESC"

        Else
            'Shows list according to filter criteria
            If Not dtbStart.xIsEmpty And Not dtbEnd.xIsEmpty And dtbStart.xDate = dtbEnd.xDate Then

                dateRange &= " AND CONVERT(nvarchar ,ContactedDate,106) = '" & dtbStart.xDate.ToString("dd MMM yyy") & "' "
            Else

                If Not dtbStart.xIsEmpty Then dateRange &= " AND ContactedDate >= '" & dtbStart.xDate.ToString("dd MMM yyy") & "'"

                If Not dtbEnd.xIsEmpty Then dateRange &= " AND DATEADD(dd,-1,ContactedDate) < '" & dtbEnd.xDate.ToString("dd MMM yyy") & "'"

            End If
            If txtSearch.Text <> "" Then
                msgFilter = " AND Subject + '|' + Message LIKE " + SQLQuotes2("%" & txtSearch.Text & "%", modData.DBType.DBStringN)
            End If

            SQL &= dateRange
            SQL &= msgFilter

            SQL &= "AND ContactInfoID NOT IN ("
            SQL &= " SELECT TOP " & ((NZInt(cmbPage.SelectedValue, 0) - 1) * iDetailsPerPage) & " ContactInfoID "
            SQL &= " FROM vwCtcContactedDetails "
            SQL += "WHERE PersonID = " & PID
            SQL += " AND Medium = " + SQLQuotes2(MediumFilter, modData.DBType.DBStringN)
            SQL += " AND Category = " & SQLQuotes2(CategoryFilter, modData.DBType.DBStringN)
            ' The skip subquery repeats the date and text filters so the rows it skips are exactly
            ' the rows shown on earlier pages; without them, pages would overlap or leave rows
            ' out.
            SQL &= dateRange
            SQL &= msgFilter
            SQL &= " ORDER BY ContactedDate DESC) ORDER BY ContactedDate DESC"
        End If
        ' Logs the final paging query at debug level.
        ModuleLog(SQL, modLogging.SeverityLvl.DebugInfo)
        Return SQL
    End Function

    ''' <summary>
    ''' Adds the connector before each item, then strips the first connector; with ", " and
    ''' {"a","b"} it builds ", a, b" and returns "a, b". An empty list returns "".
    ''' </summary>
    Private Function arraylistToString(ByVal connector As String, ByVal a As ArrayList) As String
        Dim s As String
        Dim allString As String

        s = ""
        allString = ""

        If a.Count = 0 Then
            Return ""
        End If

        For Each s In a
            allString = allString & connector & s
        Next
        allString = allString.Substring(connector.Length)
        Return allString
    End Function

    ''' <summary>
    ''' Filters only by medium and PID, not by category, dates or search text, so the calendar marks
    ''' every calendar-medium date for the person.
    ''' </summary>
    Private Sub LoadCalender() ' populates "Previous Contacts in Calender"
        Dim dt As DataTable
        Dim sql As String
        Dim ssd As SpecialSingleDate
        Dim dr As DataRow

        sql = "SELECT ContactInfoID,ContactedDate FROM vwCtcContactedDetails WHERE Medium = " + SQLQuotes2(MediumFilter, modData.DBType.DBStringN) + " AND PersonID = " + CStr(PID) + " ORDER BY ContactedDate DESC"

        dt = New DataTable

        modData.ExecSQLDR(sql, dt)

        For Each dr In dt.Rows
            ' Rows whose ContactedDate is not a date are skipped, not marked.
            If IsDate(dr("ContactedDate")) Then
                ssd = New SpecialSingleDate
                ssd.xSelectable = SelectableState.Selectable
                ssd.xDate = CType(dr("ContactedDate"), Date)
                Me.SDprevContacts.xDates.Add(ssd)
            End If
        Next dr
    End Sub

    ''' <summary>
    ''' For each row of the current page it adds two rows to an outer table. The first is a header
    ''' with the date, subject and view icon, whose click calls showRow with the row's index. The
    ''' second is a detail row with ID "row" plus the index, holding a nested table of who,
    ''' category, details and a View button. The table is rendered to an HTML string, not added to
    ''' the page's controls.
    ''' </summary>
    Private Sub LoadContactedInfo() ' loads collapse for each ContactInfo in search for a particular user
        Dim btnView As RedirectButton
        Dim tblPreviousContacts As New Table
        Dim tbl As Table
        Dim tblRow As TableRow
        Dim tblCell As TableCell
        Dim SQL As String
        Dim sComm, sContactC As String
        Dim pnl As Panel
        Dim rowArrow As Image
        Dim dtC As DataTable
        Dim i As Integer
        Dim tw1 As HtmlTextWriter
        Dim sw1 As IO.StringWriter
        Dim trNextStep As TableRow
        Dim tdDate As TableCell
        Dim ibtnView As RedirectImageButton

        tblPreviousContacts = New Table
        tblPreviousContacts.CellPadding = 2
        tblPreviousContacts.CellSpacing = 0
        tblPreviousContacts.BackColor = Drawing.Color.Black
        tblPreviousContacts.Width = New Unit(100, UnitType.Percentage)
        tblPreviousContacts.CssClass = "tblPreviousContacts"

        SQL = getSearchSQL()

        dtC = New DataTable
        i = 0

        modData.ExecSQLDR(SQL, dtC)
        For Each dr As DataRow In dtC.Rows

            ' The index starts at 1 on every page, so the IDs rowarrow1… and row1… repeat across
            ' pages and only need to be unique within one rendering.
            i += 1

            ' TableCell.Text is written out without encoding, so every database value is
            ' HTML-encoded before it is joined into markup.
            sComm = Server.HtmlEncode(GetDisplayName(modData.NZInt(dr("ContactPerson"), 0)))
            sContactC = Server.HtmlEncode(CStr(dr("ContactedUnder")))

            tbl = New Table
            tbl.Width = New Unit(100, UnitType.Percentage)
            tbl.CellSpacing = 0
            tbl.CellPadding = 3

            tblRow = New TableRow
            tblRow.VerticalAlign = VerticalAlign.Top

            tblCell = New TableCell
            tblCell.Width = New Unit(33, UnitType.Percentage)

            Dim categoryValue As String
            categoryValue = Server.HtmlEncode(GetCategoryName(NZStr(dr("Category"), "")))
            ' The medium is lowercased, so the branch choice does not depend on letter case:
            ' calendar and task entries get short layouts, and anything else gets the full contact
            ' layout.
            If LCase(dr("Medium")) = "calendar" Then
                tblCell.Text = "<span class='labelText'>Calendar Entry By</span><br><span class='dataText'>" & sComm & "</span><br>" & "<span class='labelText'>Category</span><br><span class='dataText'>" & categoryValue & "</span>"
            ElseIf LCase(dr("Medium")) = "task" Then
                tblCell.Text = "<span class='labelText'>Task Entry By</span><br><span class='dataText'>" & sComm & "</span><br>" & "<span class='labelText'>Category</span><br><span class='dataText'>" & categoryValue & "</span><br>" & "<span class='labelText'>Status</span><br><span class='dataText'>" & Server.HtmlEncode(NZStr(dr("Status"), "")) & "</span>"
            Else
                ' RecCount above 1 adds "Group " to the label. The category is added after " \ "
                ' only when its display name is not empty.
                tblCell.Text = "<span class='labelText'>" & IIf(dr("RecCount") > 1, "Group ", "") & "Contact By</span><br><span class='dataText'>" & sComm & "</span><br>" & "<span class='labelText'>Contacted As</span><br><span class='dataText'>" & sContactC & "</span><br>" & "<span class='labelText'>Medium \ Category</span><br><span class='dataText'>" & Server.HtmlEncode(NZStr(dr("Medium"), "")) & IIf(Len(categoryValue) > 0 = True, " \ " & categoryValue, "") & " (" & Server.HtmlEncode(NZStr(dr("ContactedVia"), "")) & ")</span><br>" & "<span class='labelText'>Status</span><br><span class='dataText'>" & Server.HtmlEncode(NZStr(dr("Status"), "")) & "</span>"

            End If

            tblRow.Cells.Add(tblCell)

            'Content
            tblCell = New TableCell
            ' Spanning two rows keeps the details cell beside both the info cell and the View
            ' button row.
            tblCell.RowSpan = 2
            Dim sMessage As String = Server.HtmlEncode(Trim(NZStr(dr("Message"), "")))
            Dim sRemarks As String = Server.HtmlEncode(Trim(NZStr(dr("Remarks"), "")))
            ' Details and Remarks blocks appear only when their trimmed text is not empty.
            tblCell.Text = _
                IIf(Len(sMessage) > 0, "<span class='labelText'>Details</span><br><div class='dataTextBox'>" & sMessage & "</div>", "") & _
                IIf(Len(sRemarks) > 0, "<span class='labelText'>Remarks</span><br><div class='dataTextBox'>" & sRemarks & "</div>", "")

            tblRow.Cells.Add(tblCell)

            tbl.Rows.Add(tblRow)

            tblRow = New TableRow

            tblCell = New TableCell

            btnView = New RedirectButton
            btnView.Text = "View"
            btnView.Width = New Unit(72, UnitType.Pixel)

            btnView.IsPopup = True
            btnView.Redirect = True
            btnView.PWidth = 920
            btnView.PHeight = 350
            ' Opens SingleContact.aspx in a 920x350 popup for this person and contact. The
            ' WindowID differs for each contact ID, so each contact gets its own window name.
            btnView.URL = "SingleContact.aspx?PID=" & PID & "&CIID=" & NZInt(dr("ContactInfoID"), 0)
            btnView.WindowID = "SingleContact" & NZInt(dr("ContactInfoID"), 0)

            tblCell.Controls.Add(btnView)

            tblRow.Cells.Add(tblCell)

            tbl.Rows.Add(tblRow)

            trNextStep = New TableRow
            tdDate = New TableCell
            If IsDate(dr("ContactedDate")) Then
                ' Uses the layout day, abbreviated month, year, then hour:minute with AM/PM; a
                ' value that is not a date leaves the cell empty.
                tdDate.Text = Format(dr("ContactedDate"), "d MMM yyyy h:mmtt")
            Else
                tdDate.Text = ""
            End If
            tdDate.CssClass = "cellContactHeader1"
            trNextStep.Controls.Add(tdDate)


            tdDate = New TableCell
            tdDate.Text = "Subject: " & Server.HtmlEncode(Trim(NZStr(dr("Subject"), ""))) & " (" & Server.HtmlEncode(NZStr(dr("Medium"), "")) & ")"

            tdDate.CssClass = "cellContactHeader1"
            trNextStep.Controls.Add(tdDate)

            tdDate = New TableCell
            ibtnView = New RedirectImageButton
            ibtnView.ToolTip = "View Contact"
            ibtnView.ImageUrl = "../../styles/default/images/draraVel/view.gif"
            ibtnView.IsPopup = True
            ibtnView.Redirect = True
            ibtnView.PWidth = 920
            ibtnView.PHeight = 350
            ibtnView.URL = "SingleContact.aspx?PID=" & PID & "&CIID=" & dr("ContactInfoID")
            ibtnView.WindowID = "SingleContact" & dr("ContactInfoID")
            tdDate.Controls.Add(ibtnView)
            rowArrow = New Image
            rowArrow.ImageUrl = "../../styles/default/images/draraVel/arrow_down.gif"
            rowArrow.ID = "rowarrow" & i.ToString
            tdDate.Controls.Add(rowArrow)
            tdDate.CssClass = "cellContactHeader2"
            trNextStep.Controls.Add(tdDate)

            ' The header row's click passes the same index used in the detail row ID and the arrow
            ' image ID.
            trNextStep.Attributes.Add("onClick", "showRow('" & i.ToString & "')")
            tblPreviousContacts.Rows.Add(trNextStep)

            trNextStep = New TableRow
            tblCell = New TableCell
            pnl = New Panel
            pnl.Controls.Add(tbl)

            tblCell.Controls.Add(pnl)

            tblCell.CssClass = "cellContact"
            tblCell.ColumnSpan = 3
            trNextStep.Controls.Add(tblCell)
            ' This ID pairs the detail row with the showRow index of the header above it.
            trNextStep.ID = "row" & i.ToString
            tblPreviousContacts.Rows.Add(trNextStep)

        Next

        ' Rendering into a StringWriter turns the built table into markup for the literal, so the
        ' View buttons exist only as HTML on the client.
        sw1 = New IO.StringWriter()
        tw1 = New HtmlTextWriter(sw1)
        tblPreviousContacts.RenderControl(tw1)
        litPreviousContacts.Text = sw1.ToString()

        tblPreviousContacts = Nothing
        tw1 = Nothing
        sw1 = Nothing
    End Sub


    ''' <summary>
    ''' Maps a category key to its dropdown text; a key not in the list is returned unchanged.
    ''' </summary>
    Private Function GetCategoryName(ByVal CatKey As String) As String
        Dim li As ListItem

        li = Me.ddlCategory.Items.FindByValue(CatKey)
        If Not (li Is Nothing) Then
            Return li.Text
        Else
            Return CatKey
        End If
    End Function
    ''' <summary>
    ''' Returns tabnum tab characters; zero or a negative value gives "".
    ''' </summary>
    Private Function AddTab(ByVal tabnum As Integer) As String
        Dim s As String = ""
        Dim i As Integer
        For i = 1 To tabnum
            s += vbTab
        Next
        Return s
    End Function

    ''' <summary>
    ''' The page count is the ceiling of records / 10: 25 records give 3 pages, and 10 records give
    ''' 1. The First/Prev/Next/Last links are visible only when there is more than one page.
    ''' </summary>
    Private Sub PopulateCmbPage(ByVal iRecords As Integer) ' called in LoadData, repial item in pnpage dropdown
        Dim i As Integer
        Dim iTP As Integer
        Dim li As ListItem

        iTP = System.Convert.ToInt32(System.Math.Ceiling(iRecords / iDetailsPerPage))
        lblTotalPages.Text = CStr(iTP)

        For i = 1 To iTP
            li = New ListItem(CStr(i), CStr(i))
            cmbPage.Items.Add(li)

        Next
        cmbPage.SelectedIndex = 0

        If iTP > 1 Then
            Me.FirstPage.Visible = True
            Me.PrevPage.Visible = True
            Me.NextPage.Visible = True
            Me.LastPage.Visible = True
        Else
            Me.FirstPage.Visible = False
            Me.PrevPage.Visible = False
            Me.NextPage.Visible = False
            Me.LastPage.Visible = False
        End If
    End Sub

    Private Sub RefreshPnPaging(Optional ByVal iPageNum As Integer = 1) 'updates paging before and after contacts
        ' Any error below is ignored and execution goes on, so an out-of-range SelectedIndex does
        ' not stop the link updates.
        On Error Resume Next

        ' Page 0 sets index -1, which clears the selection.
        cmbPage.SelectedIndex = iPageNum - 1

        ' All four links start disabled through the CSS class and an OnClick that returns false;
        ' the Select below enables only those that make sense for the page.
        Me.FirstPage.CssClass = "PagingDisabled"
        Me.FirstPage.Attributes.Add("OnClick", "return false")
        Me.PrevPage.CssClass = "PagingDisabled"
        Me.PrevPage.Attributes.Add("OnClick", "return false")
        Me.NextPage.CssClass = "PagingDisabled"
        Me.NextPage.Attributes.Add("OnClick", "return false")
        Me.LastPage.CssClass = "PagingDisabled"
        Me.LastPage.Attributes.Add("OnClick", "return false")

        Me.lblNoContact.Visible = False

        ' Paging is hidden only when page 0 is asked for, which means there are no records.
        Me.pnlPaging.Visible = iPageNum > 0

        Select Case iPageNum
            Case 0
                Me.lblNoContact.Visible = True
                Me.lblNoContact.Text = "No records found.<br>"
                Me.litPreviousContacts.Text = ""
            ' Case 1 is tested before the last-page case, so a single-page result lands here and,
            ' because the total is 1, leaves every link disabled.
            Case 1
                If modData.NZInt(Me.lblTotalPages.Text, 0) <> 1 Then
                    Me.NextPage.CssClass = "PagingEnabled"
                    Me.NextPage.Attributes.Remove("OnClick")
                    Me.LastPage.CssClass = "PagingEnabled"
                    Me.LastPage.Attributes.Remove("OnClick")
                End If
            ' Compared at run time against the total in lblTotalPages: on the last page only First
            ' and Prev are enabled.
            Case modData.NZInt(Me.lblTotalPages.Text, 0)
                Me.FirstPage.CssClass = "PagingEnabled"
                Me.FirstPage.Attributes.Remove("OnClick")
                Me.PrevPage.CssClass = "PagingEnabled"
                Me.PrevPage.Attributes.Remove("OnClick")
            Case Else
                Me.FirstPage.CssClass = "PagingEnabled"
                Me.FirstPage.Attributes.Remove("OnClick")
                Me.PrevPage.CssClass = "PagingEnabled"
                Me.PrevPage.Attributes.Remove("OnClick")
                Me.NextPage.CssClass = "PagingEnabled"
                Me.NextPage.Attributes.Remove("OnClick")
                Me.LastPage.CssClass = "PagingEnabled"
                Me.LastPage.Attributes.Remove("OnClick")
        End Select
    End Sub

    Private Sub FirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        RefreshPnPaging(1)
        LoadContactedInfo()
    End Sub

    Private Sub PreviousPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrevPage.Click
        ' On page 1 this link is disabled client-side by its "return false" OnClick, which is what
        ' keeps the page number from dropping below 1.
        RefreshPnPaging(modData.NZInt(Me.cmbPage.SelectedValue, 0) - 1)
        LoadContactedInfo()
    End Sub

    Private Sub NextPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextPage.Click
        ' On the last page, Next is likewise disabled by its OnClick, which keeps this handler
        ' from going past the total.
        RefreshPnPaging(modData.NZInt(Me.cmbPage.SelectedValue, 0) + 1)
        LoadContactedInfo()
    End Sub

    Private Sub LastPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LastPage.Click
        RefreshPnPaging(modData.NZInt(Me.lblTotalPages.Text, 0))
        LoadContactedInfo()
    End Sub

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        RefreshPnPaging(modData.NZInt(cmbPage.SelectedValue, 0))
        LoadContactedInfo()
    End Sub

    ''' <summary>
    ''' Redraws the current page only when pages exist; with an empty page list there is nothing to
    ''' show.
    ''' </summary>
    Private Sub btnNewContact_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If cmbPage.Items.Count = 0 Then Exit Sub
        LoadContactedInfo()

    End Sub

    ''' <summary>
    ''' Setting both date boxes to the chosen day makes countItems and getSearchSQL use their
    ''' same-day branch. Setting hShowAll to "0" makes them apply those dates, and LoadData then
    ''' starts again at page 1.
    ''' </summary>
    Private Sub CSprevContacts_OnDateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CSprevContacts.OnDateChanged
        Response.Write("<!--Selected date:" & CSprevContacts.xSelectedDate.ToString("dd MMM yyyy") & "-->")
        Me.lblHeading.Text = "Communications on " & CSprevContacts.xSelectedDate.ToString("dd MMM yyy")
        dtbStart.xDate = CSprevContacts.xSelectedDate
        dtbEnd.xDate = CSprevContacts.xSelectedDate
        hShowAll.Value = "0" 'reset showall
        LoadData()
    End Sub
    ''' <summary>
    ''' Setting hShowAll to "1" makes both queries skip date and text filters. The boxes are also
    ''' cleared so a later Filter click does not reuse old values.
    ''' </summary>
    Private Sub btnShowAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShowAll.Click
        Me.lblHeading.Text = "Achievements"
        hShowAll.Value = "1" 'set showall
        txtSearch.Text = ""
        dtbStart.xDate = Nothing
        dtbEnd.xDate = Nothing
        LoadData()
    End Sub
    ''' <summary>
    ''' Applies whatever is currently in the date boxes and search text, starting again from page 1
    ''' through LoadData.
    ''' </summary>
    Private Sub btnFilter_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFilter.Click
        'reset showall in case it is being used
        Me.lblHeading.Text = "Achievements"
        hShowAll.Value = "0"
        LoadData()
    End Sub
#Region " Web Form Designer Generated Code "

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

End Class
