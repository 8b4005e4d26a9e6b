Imports draraVel.ContactDALinfo
Imports draraVel.ContactBLLinfo
Imports Telerik.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Shows a paged list of one person's calendar entries in a chosen category, read from
''' vwCtcContactedDetails, after checking that the current user may view the person given by the PID
''' query value. Page_Load checks that permission on every request. On the first load it also fills
''' the category list and display name, then calls LoadData, which counts matching rows, builds the
''' page dropdown and renders the selected page. countItems and getSearchSQL apply the same filters
''' so the page count and the page contents agree: person, medium and category always, plus date
''' range and text search unless hShowAll is "1". RefreshPnPaging must set cmbPage before
''' LoadContactedInfo runs, because getSearchSQL reads the page number from cmbPage's selected
''' value. LoadContactedInfo then renders the rows as HTML into litPreviousContacts.
''' </summary>
Public Class ContactInfo2
    Inherits System.Web.UI.Page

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
    ''' Rows per page, used for the TOP clause and the skip offset in getSearchSQL.
    ''' </summary>
    Const iDetailsPerPage As Integer = 10
    ''' <summary>
    ''' Fixed Medium value that every query on this page filters on, including the unfiltered
    ''' calendar query in LoadCalender.
    ''' </summary>
    Const MediumFilter As String = "Calendar"
    ''' <summary>
    ''' Replaced on every load by the Cat query value, so this initial value only holds until
    ''' Page_Load runs.
    ''' </summary>
    Private CategoryFilter As String = "Achievements"
    ''' <summary>
    ''' Set in Page_Load on every request, since a new page instance starts at False; LoadData and
    ''' LoadContactedInfo return early while it is False.
    ''' </summary>
    Private bCanView As Boolean = False

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Both count and list queries filter on this exact category key, so a missing Cat value
        ' changes what every query matches.
        CategoryFilter = Request.QueryString("Cat")

        ' A PID that is missing or not an integer becomes 0 through NZInt before the permission
        ' check.
        bCanView = HavePersonPermission(NZInt(Request.QueryString("PID"), 0), Permission.View)
        If Not bCanView Then
            ' When viewing is not allowed, the registered script shows an alert and closes the top
            ' window; exiting here skips all data loading on this request.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "nopermission",
                                                   "<script>alert('You do not have permission to view this record.');top.close();</script>")
            Exit Sub
        End If

        ' The edit permission, the category list, the display name and the initial listing are set
        ' up only once, on the first request; later requests rely on ViewState and the posted
        ' control values.
        If Not IsPostBack Then

            ' Stored in ViewState so the edit permission survives postbacks without another
            ' permission lookup.
            ViewState("CanEdit") = HavePersonPermission(NZInt(Request.QueryString("PID"), 0), Permission.Edit)

            ddlCategory.ConnectionString = ConnStr
            ' The category list must be filled before LoadData, because LoadContactedInfo looks up
            ' category display names from its items.
            ddlCategory.Populate(True, "All", "")
            ViewState("DispName") = ""
            GetPersonDetails(NZInt(Request.QueryString("PID"), 0), Nothing, Nothing, Nothing, Nothing, Nothing, ViewState("DispName"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            lblHeading.Text = "Achievements"

            LoadData()
        End If

        ' Runs on every request, including postbacks, after the permission check has passed.
        LoadCalender()

        ' A nonzero hRefresh value posted back triggers a reload of the list, after which the
        ' field is reset so the reload does not repeat.
        If hRefresh.Value <> "0" Then
            ' When pages already exist, the list returns to page 1 using the current filters
            ' without recounting; otherwise LoadData recounts from scratch.
            If cmbPage.Items.Count <> "0" Then
                RefreshPnPaging()
                LoadContactedInfo()
            Else
                LoadData()
            End If

            hRefresh.Value = "0"
        End If
    End Sub

    ''' <summary>
    ''' Recounts matching rows and rebuilds the page dropdown, so any change to the filters or
    ''' hShowAll sends the user back to page 1.
    ''' </summary>
    Private Sub LoadData()
        If Not bCanView Then Exit Sub
        ' Clearing the dropdown first means the count check below always passes, so each call
        ' rebuilds the pages from a fresh count.
        cmbPage.Items.Clear()
        If cmbPage.Items.Count = 0 Then
            Dim iResultCount As Integer = countItems()
            lblResultCount.Text = iResultCount
            If iResultCount > 0 Then
                PopulateCmbPage(iResultCount)
                ' PopulateCmbPage selects index 0, so this passes page 1, and the selected value
                ' is converted from the string "1" to an integer.
                RefreshPnPaging(cmbPage.SelectedValue)
                LoadContactedInfo()
            Else
                ' Page 0 hides the paging panel, shows "No records found." and blanks the listing.
                RefreshPnPaging(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts rows with the same WHERE filters as getSearchSQL, without paging, and wraps them as a
    ''' derived table for COUNT. The result sets lblResultCount and the number of pages.
    ''' </summary>
    Private Function countItems() As Integer
        Dim SQL As String
        Dim dateSQL As String = ""
        Dim searchSQL As String = ""

        SQL = "SELECT ContactInfoID "
        SQL += "FROM vwCtcContactedDetails "
        SQL += "WHERE PersonID = " & NZInt(Request.QueryString("PID"), 0)
        SQL += " AND Medium = " & SQLQuotes2(MediumFilter, DBType.DBStringN)
        SQL += " AND Category = " & SQLQuotes2(CategoryFilter, DBType.DBStringN)

        ModuleLog("hShowAll.Value" & hShowAll.Value)
        ' With hShowAll "1", only the person, medium and category filters apply, and the date and
        ' text-search controls are ignored.
        If hShowAll.Value = "1" Then
        Else
            ModuleLog("Start Date : " & dtbStart.SelectedDate.GetValueOrDefault.ToString("dd MMM yyy"))
            ModuleLog("End Date : " & dtbEnd.SelectedDate.GetValueOrDefault.ToString("dd MMM yyy"))
            ' GetValueOrDefault turns an unselected date into DateTime.MinValue, so MinValue means
            ' no bound was picked.
            If dtbStart.SelectedDate.GetValueOrDefault <> DateTime.MinValue And dtbEnd.SelectedDate.GetValueOrDefault <> DateTime.MinValue And
                dtbStart.SelectedDate.GetValueOrDefault = dtbEnd.SelectedDate.GetValueOrDefault Then
                ' When start and end are the same day, the row's date is converted to style 106
                ' text and compared with the picked date in "dd MMM yyy" form. For 5 March 2024
                ' both sides read "05 Mar 2024", so any time on that day matches.
                dateSQL += " AND CONVERT(nvarchar ,ContactedDate,106) = '" & dtbStart.SelectedDate.GetValueOrDefault.ToString("dd MMM yyy") & "' "
            Else
                If dtbStart.SelectedDate.GetValueOrDefault <> DateTime.MinValue Then
                    dateSQL += " AND ContactedDate >= '" & dtbStart.SelectedDate.GetValueOrDefault.ToString("dd MMM yyy") & "'"
                End If
                If dtbEnd.SelectedDate.GetValueOrDefault <> DateTime.MinValue Then
                    ' Subtracting a day makes the end date inclusive. With end 10 Mar 2024, a row
                    ' at 10 Mar 15:00 becomes 9 Mar 15:00, which is earlier, so it is kept. A row
                    ' at 11 Mar 00:00 becomes 10 Mar 00:00, which is not earlier, so it is
                    ' dropped.
                    dateSQL += " AND DATEADD(dd,-1,ContactedDate) < '" & dtbEnd.SelectedDate.GetValueOrDefault.ToString("dd MMM yyy") & "'"
                End If
            End If
            If txtSearch.Text <> "" Then
                ' The subject and message are joined with '|' so one LIKE pattern searches both
                ' fields for the typed text anywhere.
                searchSQL = " AND Subject + '|' + Message LIKE " & SQLQuotes2("%" & txtSearch.Text & "%", DBType.DBStringN)
            End If

            SQL += dateSQL
            SQL += searchSQL
        End If
        ' Counting over a derived table of IDs keeps this query in step with the filter text built
        ' above.
        SQL = "SELECT Count(ContactInfoID) AS Result FROM (" & SQL & ") CntTbl"

        Return NZInt(ExecSQLScalar(SQL), 0)
    End Function

    ''' <summary>
    ''' Returns one page of rows, newest first. It takes the top iDetailsPerPage rows whose IDs are
    ''' not among the first (page-1)*iDetailsPerPage IDs under the same ordering. For page 3 that
    ''' skips the first 20 IDs and returns the next 10.
    ''' </summary>
    Private Function getSearchSQL() As String

        Dim SQL As String = "  SELECT TOP " & iDetailsPerPage & " ContactInfoID, ContactPerson, ContactedDate, Subject, "
        Dim dateSQL As String = ""
        Dim searchSQL As String = ""

        SQL += " Message, Medium, Status, ContactedVia, Category, Remarks, ContactedUnder, RecCount, "
        ' Editable is forced to 0 for any row whose ContactPerson is not the current login ID.
        SQL += " CASE WHEN ContactPerson <> " & GetCurrentLoginID() & " THEN 0 ELSE Editable END as Editable "
        SQL += " FROM vwCtcContactedDetails "
        SQL += "WHERE PersonID = " & NZInt(Request.QueryString("PID"), 0)

        SQL += " AND Medium = " & SQLQuotes2(MediumFilter, DBType.DBStringN)
        SQL += " AND Category = " & SQLQuotes2(CategoryFilter, DBType.DBStringN)


        ' The show-all branch applies no date or search filter to either the outer query or the
        ' skip subquery, which matches countItems in the same mode.
        If hShowAll.Value = "1" Then
            'and contact info not in the firstn(10) contact info
            SQL += " AND ContactInfoID NOT IN ("
            ' On page 1 this becomes TOP 0, so the subquery excludes nothing. The page number
            ' comes from cmbPage, so RefreshPnPaging must have set it first.
            SQL += " SELECT TOP " & (NZInt(cmbPage.SelectedValue, 0) - 1) * iDetailsPerPage & " ContactInfoID "
            SQL += " FROM vwCtcContactedDetails "
            SQL += "WHERE PersonID = " & NZInt(Request.QueryString("PID"), 0)
            SQL += " AND Medium = " & SQLQuotes2(MediumFilter, DBType.DBStringN)
            SQL += " AND Category = " & SQLQuotes2(CategoryFilter, DBType.DBStringN)
            SQL += " ORDER BY ContactedDate DESC) ORDER BY ContactedDate DESC"
        Else
            If dtbStart.SelectedDate.GetValueOrDefault <> DateTime.MinValue And dtbEnd.SelectedDate.GetValueOrDefault <> DateTime.MinValue And
                dtbStart.SelectedDate.GetValueOrDefault = dtbEnd.SelectedDate.GetValueOrDefault Then
                dateSQL += " AND CONVERT(nvarchar ,ContactedDate,106) = '" & dtbStart.SelectedDate.GetValueOrDefault.ToString("dd MMM yyy") & "' "
            Else
                If dtbStart.SelectedDate.GetValueOrDefault <> DateTime.MinValue Then
                    dateSQL += " AND ContactedDate >= '" & dtbStart.SelectedDate.GetValueOrDefault.ToString("dd MMM yyy") & "'"
                End If
                If dtbEnd.SelectedDate.GetValueOrDefault <> DateTime.MinValue Then
                    dateSQL += " AND DATEADD(dd,-1,ContactedDate) < '" & dtbEnd.SelectedDate.GetValueOrDefault.ToString("dd MMM yyy") & "'"
                End If
            End If
            If txtSearch.Text <> "" Then
                searchSQL = " AND Subject + '|' + Message LIKE " & SQLQuotes2("%" & txtSearch.Text & "%", DBType.DBStringN)
            End If

            SQL += dateSQL
            SQL += searchSQL

            ' The skip subquery must repeat the same date and search filters as the outer query;
            ' otherwise the rows it skips would not line up with the filtered list.
            SQL += "AND ContactInfoID NOT IN ("
            SQL += " SELECT TOP " & (NZInt(cmbPage.SelectedValue, 0) - 1) * iDetailsPerPage & " ContactInfoID "
            SQL += " FROM vwCtcContactedDetails "
            SQL += "WHERE PersonID = " & NZInt(Request.QueryString("PID"), 0)
            SQL += " AND Medium = " & SQLQuotes2(MediumFilter, DBType.DBStringN)
            SQL += " AND Category = " & SQLQuotes2(CategoryFilter, DBType.DBStringN)
            SQL += dateSQL
            SQL += searchSQL
            SQL += " ORDER BY ContactedDate DESC) ORDER BY ContactedDate DESC"
        End If

        ModuleLog(SQL)
        Return SQL

    End Function

    ''' <summary>
    ''' Joins the items with the connector between each pair by putting the connector before every
    ''' item and then cutting the leading one. For connector ", " and items a and b, the string ",
    ''' a, b" becomes "a, b". An empty list returns an empty string.
    ''' </summary>
    Private Function arraylistToString(ByVal connector As String, ByVal a As ArrayList) As String
        Dim s As String = ""
        If a.Count = 0 Then
            arraylistToString = ""
            Exit Function
        End If

        Dim x As String
        For Each x In a
            s += connector & x
        Next

        ' Only reached with at least one item, so the string is always at least as long as the
        ' connector.
        s = s.Substring(connector.Length)

        Return s
    End Function

    ''' <summary>
    ''' Reads every calendar-medium entry for the person, newest first, with no category, date or
    ''' search filter, and visits each row that has a valid date.
    ''' </summary>
    Private Sub LoadCalender()
        Dim SQL As String
        SQL = "SELECT ContactInfoID,ContactedDate FROM vwCtcContactedDetails WHERE Medium = " & SQLQuotes2(MediumFilter, DBType.DBStringN) & " AND PersonID = " & NZInt(Request.QueryString("PID"), 0) & " ORDER BY ContactedDate DESC"
        Dim dt As New DataTable
        ExecSQLDR(SQL, dt)
        Dim dr As DataRow
        For Each dr In dt.Rows
            If IsDate(dr("ContactedDate")) Then
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds an outer table with two rows per record. The first is a clickable header with the
    ''' date, subject, a view image button and an arrow image. The second holds a panel with the
    ''' detail table. The whole table is rendered to a string, so these controls become static HTML
    ''' in the literal rather than live page controls.
    ''' </summary>
    Private Sub LoadContactedInfo()
        If Not bCanView Then Exit Sub
        Dim tableLeft, tableCtc As Table
        tableLeft = New Table
        tableLeft.CellPadding = 2
        tableLeft.CellSpacing = 0
        tableLeft.BackColor = Drawing.Color.Black
        tableLeft.Width = New Unit(100, UnitType.Percentage)
        tableLeft.CssClass = "tblPreviousContacts"
        Dim cellLeft As TableCell
        Dim rowLeft As TableRow
        Dim ctr As Integer = 0
        Dim img As System.Web.UI.WebControls.Image
        Dim pnCollapsible As Panel
        Dim dr As DataRow
        Dim ctcPerson, ctcThrough, Category As String
        Dim ctcDetails, ctcRemarks As String

        ' The page rows depend on cmbPage's current selection, so paging state must be updated
        ' before this call.
        Dim sSQL As String = getSearchSQL()
        Dim dtLeftTA As New DataTable
        ExecSQLDR(sSQL, dtLeftTA)
        ' The counter restarts at 1 on each call, so rowN and rowarrowN ids are unique only within
        ' one rendered page.
        For Each dr In dtLeftTA.Rows
            ctr = ctr + 1
            ' Person names, category and every database text are HTML-encoded before they are put
            ' into cell markup.
            ctcPerson = Server.HtmlEncode(GetDisplayName(NZInt(dr("ContactPerson"), 0)))
            ctcThrough = Server.HtmlEncode(dr("ContactedUnder"))
            tableCtc = New Table
            tableCtc.Width = New Unit(100, UnitType.Percentage)
            tableCtc.CellSpacing = 0
            tableCtc.CellPadding = 3
            rowLeft = New TableRow()
            rowLeft.VerticalAlign = VerticalAlign.Top
            cellLeft = New TableCell
            cellLeft.Width = New Unit(33, UnitType.Percentage)

            Category = Server.HtmlEncode(GetCategoryName(NZStr(dr("Category"), "")))
            ' Medium is compared in lower case. Calendar and task entries show who entered them,
            ' and any other medium shows contact person, role, medium with category and channel,
            ' and status.
            Select Case LCase(NZStr(dr("Medium"), ""))
                Case "calendar"
                    cellLeft.Text = "<span class='labelText'>Calendar Entry By</span><br><span class='dataText'>" & ctcPerson & "</span><br>" & _
                             "<span class='labelText'>Category</span><br><span class='dataText'>" & Category & "</span>"
                Case "task"
                    cellLeft.Text = "<span class='labelText'>Task Entry By</span><br><span class='dataText'>" & ctcPerson & "</span><br>" & _
                             "<span class='labelText'>Category</span><br><span class='dataText'>" & Category & "</span><br>" & _
                             "<span class='labelText'>Status</span><br><span class='dataText'>" & Server.HtmlEncode(NZStr(dr("Status"), "")) & "</span>"


                Case Else
                    ' The label gets the "Group " prefix only when RecCount is greater than 1.
                    cellLeft.Text = "<span class='labelText'>" & IIf(dr("RecCount") > 1, "Group ", "") & "Contact By</span><br><span class='dataText'>" & ctcPerson & "</span><br>" & _
                        "<span class='labelText'>Contacted As</span><br><span class='dataText'>" & ctcThrough & "</span><br>" & _
                        "<span class='labelText'>Medium \ Category</span><br><span class='dataText'>" & Server.HtmlEncode(NZStr(dr("Medium"), "")) & IIf(Len(Category) > 0, " \ " & Category, "") & " (" & Server.HtmlEncode(NZStr(dr("ContactedVia"), "")) & ")</span><br>" & _
                        "<span class='labelText'>Status</span><br><span class='dataText'>" & Server.HtmlEncode(NZStr(dr("Status"), "")) & "</span>"
            End Select


            rowLeft.Cells.Add(cellLeft)

            cellLeft = New TableCell
            ' The details cell spans both rows of the inner table, so it sits beside the summary
            ' cell and the View button row.
            cellLeft.RowSpan = 2

            ctcDetails = Server.HtmlEncode(Trim(NZStr(dr("Message"), "")))
            ctcRemarks = Server.HtmlEncode(Trim(NZStr(dr("Remarks"), "")))
            ' Details and Remarks blocks are added only when their trimmed, encoded text is not
            ' empty; if both are empty the cell is blank.
            cellLeft.Text = IIf(Len(ctcDetails) > 0, "<span class='labelText'>Details</span><br><div class='dataTextBox'>" & ctcDetails & "</div>", "") & _
                IIf(Len(ctcRemarks) > 0, "<span class='labelText'>Remarks</span><br><div class='dataTextBox'>" & ctcRemarks & "</div>", "")
            rowLeft.Cells.Add(cellLeft)

            tableCtc.Rows.Add(rowLeft)

            rowLeft = New TableRow
            cellLeft = New TableCell
            Dim btnView As New IGWebAppSecure.RedirectButton
            btnView.Text = "View"
            btnView.Width = New Unit(72, UnitType.Pixel)
            btnView.IsPopup() = True
            btnView.Redirect = True
            btnView.PWidth = 920
            btnView.PHeight = 350
            ' The popup URL carries the person ID and this entry's ID. The window ID includes the
            ' entry ID, so each entry opens in its own named window.
            btnView.URL = "SingleContact.aspx?PID=" & NZInt(Request.QueryString("PID"), 0) & "&CIID=" & NZInt(dr("ContactInfoID"), 0)
            btnView.WindowID = "SingleContact" & NZInt(dr("ContactInfoID"), 0)
            cellLeft.Controls.Add(btnView)
            rowLeft.Cells.Add(cellLeft)
            tableCtc.Rows.Add(rowLeft)


            rowLeft = New TableRow
            cellLeft = New TableCell
            If IsDate(dr("ContactedDate")) Then
                ' Non-date values leave the header date cell empty rather than failing the Format
                ' call.
                cellLeft.Text = Format(dr("ContactedDate"), "d MMM yyyy h:mmtt")
            Else
                cellLeft.Text = ""
            End If
            cellLeft.CssClass = "cellContactHeader1"
            rowLeft.Controls.Add(cellLeft)
            cellLeft = New TableCell

            cellLeft.Text = "Subject: " + Server.HtmlEncode(Trim(NZStr(dr("Subject"), ""))) + " (" + Server.HtmlEncode(NZStr(dr("Medium"), "")) + ")"
            cellLeft.CssClass = "cellContactHeader1"
            rowLeft.Controls.Add(cellLeft)

            cellLeft = New TableCell
            Dim btnNew As New IGWebAppSecure.RedirectImageButton
            btnNew.ToolTip = "View Contact"
            btnNew.ImageUrl = "../../styles/default/images/draraVel/view.gif"
            btnNew.IsPopup() = True
            btnNew.Redirect = True
            btnNew.PWidth = 920
            btnNew.PHeight = 350
            btnNew.URL = "SingleContact.aspx?PID=" & NZInt(Request.QueryString("PID"), 0) & "&CIID=" & dr("ContactInfoID")
            btnNew.WindowID = "SingleContact" & dr("ContactInfoID")
            cellLeft.Controls.Add(btnNew)
            img = New System.Web.UI.WebControls.Image
            img.ImageUrl = "../../styles/default/images/draraVel/arrow_down.gif"
            ' The arrow image and the detail row share the counter suffix, which pairs a header
            ' with its detail row for the showRow script.
            img.ID = "rowarrow" & ctr.ToString
            cellLeft.Controls.Add(img)
            cellLeft.CssClass = "cellContactHeader2"
            rowLeft.Controls.Add(cellLeft)

            ' Clicking anywhere on the header row calls showRow with this record's counter.
            rowLeft.Attributes.Add("onClick", "showRow('" & ctr.ToString & "')")
            tableLeft.Rows.Add(rowLeft)

            rowLeft = New TableRow
            cellLeft = New TableCell
            pnCollapsible = New Panel
            pnCollapsible.Controls.Add(tableCtc)
            cellLeft.Controls.Add(pnCollapsible)
            cellLeft.CssClass = "cellContact"
            cellLeft.ColumnSpan = 3
            rowLeft.Controls.Add(cellLeft)
            ' The id set here is "row" plus the counter, the same number passed to showRow in the
            ' header's click handler.
            rowLeft.ID = "row" & ctr.ToString
            tableLeft.Rows.Add(rowLeft)
        Next 'each DR

        Dim oStringWriter As New System.IO.StringWriter
        Dim oHtmlTextWriter As New System.Web.UI.HtmlTextWriter(oStringWriter)
        tableLeft.RenderControl(oHtmlTextWriter)
        ' The rendered HTML replaces the literal's content, so each call shows only the rows of
        ' the current page.
        litPreviousContacts.Text = oStringWriter.ToString
        tableLeft = Nothing
        oHtmlTextWriter = Nothing
        oStringWriter = Nothing
    End Sub

    ''' <summary>
    ''' Maps a category key to its display text through the items in ddlCategory. An unknown or
    ''' empty key falls back to the key itself.
    ''' </summary>
    Private Function GetCategoryName(ByVal CatKey As String) As String
        Dim o As ListItem = ddlCategory.Items.FindByValue(CatKey)
        If Not o Is Nothing Then
            GetCategoryName = o.Text
        Else
            GetCategoryName = CatKey
        End If

    End Function

    ''' <summary>
    ''' Returns tabnum tab characters; zero or a negative count gives an empty string.
    ''' </summary>
    Private Function AddTab(ByVal tabnum As Integer) As String
        Dim str As String = ""

        For i As Integer = 1 To tabnum
            str += vbTab
        Next
        AddTab = str
    End Function

    ''' <summary>
    ''' Fills cmbPage with page numbers 1 to N, where each item's text and value are the same
    ''' number. N is also written to lblTotalPages, which the paging logic reads back.
    ''' </summary>
    Private Sub PopulateCmbPage(ByVal iRecords As Integer)
        ' The divisor 10 must match iDetailsPerPage for the page count and the row offsets to
        ' agree. For example, 23 rows give 2.3, which rounds up to 3 pages.
        Dim ipages As Integer = Math.Ceiling(iRecords / 10D)
        Dim i As Integer

        lblTotalPages.Text = ipages

        For i = 1 To ipages
            Dim lt As New ListItem(i, i)
            cmbPage.Items.Add(lt)
        Next

        cmbPage.SelectedIndex = 0

        ' The four navigation links are only visible when there is more than one page.
        If ipages > 1 Then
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
    ''' Selects the given page in cmbPage and enables only the navigation links that make sense for
    ''' it. It takes 0 for no records and defaults to page 1.
    ''' </summary>
    Private Sub RefreshPnPaging(Optional ByVal iPageNum As Integer = 1)
        ' Errors are ignored here, so a page number outside the dropdown's range does not stop the
        ' rest of the link setup.
        On Error Resume Next

        ' Page 0 sets the index to -1, which leaves nothing selected.
        cmbPage.SelectedIndex = iPageNum - 1

        ' All four links start disabled, and their click is cancelled on the client; the Select
        ' below re-enables only the ones that apply.
        FirstPage.CssClass = "PagingDisabled"
        FirstPage.Attributes.Add("OnClick", "return false")
        PrevPage.CssClass = "PagingDisabled"
        PrevPage.Attributes.Add("OnClick", "return false")
        NextPage.CssClass = "PagingDisabled"
        NextPage.Attributes.Add("OnClick", "return false")
        LastPage.CssClass = "PagingDisabled"
        LastPage.Attributes.Add("OnClick", "return false")

        lblNoContact.Visible = False
        ' The paging panel is hidden only for page 0, meaning no records.
        pnlPaging.Visible = (iPageNum > 0)

        ' Cases are checked in order, so with a single page, page 1 matches the first-page case
        ' and all links stay disabled.
        Select Case iPageNum
            Case 0
                lblNoContact.Visible = True
                lblNoContact.Text = "No records found.<br>"
                litPreviousContacts.Text = ""

            ' On page 1 of several pages, only Next and Last are enabled.
            Case 1 'first page                
                If NZInt(lblTotalPages.Text, 0) <> 1 Then 'more than one page
                    NextPage.CssClass = "PagingEnabled"
                    NextPage.Attributes.Remove("OnClick")
                    LastPage.CssClass = "PagingEnabled"
                    LastPage.Attributes.Remove("OnClick")
                End If
            ' The last page is read from lblTotalPages; on it only First and Prev are enabled.
            Case NZInt(lblTotalPages.Text, 0) 'last page                
                FirstPage.CssClass = "PagingEnabled"
                FirstPage.Attributes.Remove("OnClick")
                PrevPage.CssClass = "PagingEnabled"
                PrevPage.Attributes.Remove("OnClick")
            Case Else 'page in between                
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
    ''' Page_Load runs before this handler, so the posted filters and the dropdown are already in
    ''' place when page 1 is loaded.
    ''' </summary>
    Private Sub FirstPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        RefreshPnPaging()
        LoadContactedInfo()
    End Sub

    ''' <summary>
    ''' The previous page is one less than the page posted back in cmbPage.
    ''' </summary>
    Private Sub PreviousPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PrevPage.Click
        RefreshPnPaging(NZInt(cmbPage.SelectedValue, 0) - 1)
        LoadContactedInfo()
    End Sub

    ''' <summary>
    ''' The next page is one more than the page posted back in cmbPage.
    ''' </summary>
    Private Sub NextPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NextPage.Click
        RefreshPnPaging(NZInt(cmbPage.SelectedValue, 0) + 1)
        LoadContactedInfo()
    End Sub

    Private Sub LastPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LastPage.Click
        RefreshPnPaging(NZInt(lblTotalPages.Text, 0))
        LoadContactedInfo()
    End Sub

    ''' <summary>
    ''' Picking a page from the dropdown reloads that page and updates the link states to match it.
    ''' </summary>
    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        RefreshPnPaging(NZInt(cmbPage.SelectedValue, 0))
        LoadContactedInfo()
    End Sub

    ''' <summary>
    ''' Redraws the current page only when the dropdown has pages, meaning a count has found rows.
    ''' </summary>
    Private Sub btnNewContact_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If cmbPage.Items.Count <> 0 Then
            LoadContactedInfo()
        End If
    End Sub

    ''' <summary>
    ''' Applies the current date and search filters: hShowAll is turned off, then LoadData recounts
    ''' the rows and shows page 1.
    ''' </summary>
    Private Sub btnFilter_Click(sender As Object, e As EventArgs) Handles btnFilter.Click
        lblHeading.Text = "Achievements"
        hShowAll.Value = "0"
        LoadData()
    End Sub
End Class
