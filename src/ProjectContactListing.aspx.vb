' Lists a project's tasks or events in a paged, sortable grid. On the first request Page_Load
' reads the project ID and the medium ("Task", or anything else, which is treated as events) from
' the query string. It fills the status drop-down with the matching filter choices and stores the
' medium and sort order in ViewState. Every reload goes through LoadData, which asks GenFilter to
' turn the drop-down and the "involving" radio list into dates, status codes and a role. It then
' has the shared list builders produce SQL parts, narrows them to the project and hands them to
' DGPaging to fill the grid, whose rows ItemDataBound tags with overdue or due-today CSS classes.
Imports draraVel.CtcComms
Imports IGWebAppSecure

Public Class ProjectContactListing
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These values become the drop-down item values and are read back by GenFilter with CInt.
    ''' Today is added first, so it is shown by default even though Overdue has the lowest number.
    ''' </summary>
    Protected Enum TaskFilter
        OverdueTasks = 1
        TodayTasks = 2
        UpcomingTasks = 3
        CompletedTasks = 4
        CancelledTasks = 5
        AnyTasks = 6
    End Enum

    ''' <summary>
    ''' These numbers overlap TaskFilter's (1 is TodayEvents here but OverdueTasks there), so
    ''' GenFilter must pick the enum by medium before reading the drop-down value.
    ''' </summary>
    Protected Enum EventFilter
        TodayEvents = 1
        UpcomingEvents = 2
        PastEvents = 3
        CancelledEvents = 4
        AnyEvents = 5
    End Enum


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


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Cleared on every request so a message from an earlier request does not carry over.
        lblError.Text = ""

        If Not IsPostBack Then

            txtProjectID.ProjectID = Request.QueryString("PJID")
            ' Kept in ViewState so postback handlers see the same medium; every comparison uses
            ' UCase, so "task" also matches, and a missing value falls to the events branch.
            ViewState("Medium") = Request.QueryString("Medium")

            ' The project picker is shown only when no project ID came in the query string,
            ' letting the user choose one.
            txtProjectID.Visible = txtProjectID.ProjectID = ""
            Select Case UCase(ViewState("Medium"))
                Case "TASK"
                    ' Relies on the fourth grid column being the date column.
                    dgContactStatus.Columns(3).HeaderText = "Due Date"
                    btnNewContact.URL = "../Calendar/TaskDetails.aspx?PJID=" & Server.UrlEncode(txtProjectID.ProjectID)
                    btnNewContact.Text = "New Task"
                    lblProjectID.Text = "Tasks"

                    ' Runs only on the first request, because the items are added without clearing
                    ' the list and a second call would duplicate them.
                    GenerateTaskFilter()
                Case Else
                    btnNewContact.URL = "../Calendar/CalendarDetails.aspx?PJID=" & Server.UrlEncode(txtProjectID.ProjectID)
                    btnNewContact.Text = "New Event"
                    lblProjectID.Text = "Events"

                    GenerateEventFilter()
            End Select

            ViewState("strOrderBy") = "TargetDate"
            ' The leading space matters: LoadData concatenates this directly after the column
            ' name.
            ViewState("strOrderDir") = " ASC"

            If txtProjectID.ProjectID <> "" Then
                LoadData(DGPaging.Paging.RegenPaging)
            End If
        Else
            HighlightRowOnHover(Page)
        End If

        ' A nonzero hidden field forces a full reload; resetting it to 0 makes it a one-shot
        ' signal.
        If hRefresh.Value <> 0 Then
            LoadData(DGPaging.Paging.RegenPaging)

            hRefresh.Value = 0
        End If
    End Sub

    Private Sub GenerateTaskFilter()
        ddlShow.Items.Add(New ListItem("Today's Tasks", CInt(TaskFilter.TodayTasks)))
        ddlShow.Items.Add(New ListItem("Overdue Tasks", CInt(TaskFilter.OverdueTasks)))
        ddlShow.Items.Add(New ListItem("Upcoming Tasks", CInt(TaskFilter.UpcomingTasks)))
        ddlShow.Items.Add(New ListItem("Completed Tasks", CInt(TaskFilter.CompletedTasks)))
        ddlShow.Items.Add(New ListItem("Cancelled Tasks", CInt(TaskFilter.CancelledTasks)))
        ddlShow.Items.Add(New ListItem("Any Tasks", CInt(TaskFilter.AnyTasks)))
    End Sub

    Private Sub GenerateEventFilter()
        ddlShow.Items.Add(New ListItem("Today's Events", CInt(EventFilter.TodayEvents)))
        ddlShow.Items.Add(New ListItem("Upcoming Events", CInt(EventFilter.UpcomingEvents)))
        ddlShow.Items.Add(New ListItem("Past Events", CInt(EventFilter.PastEvents)))
        ddlShow.Items.Add(New ListItem("Cancelled Events", CInt(EventFilter.CancelledEvents)))
        ddlShow.Items.Add(New ListItem("Any Events", CInt(EventFilter.AnyEvents)))
    End Sub

    ''' <summary>
    ''' Results come back through ByRef parameters; any a case does not set keep the caller's
    ''' values, e.g. "Any Tasks" sets only Filter, leaving dates at their defaults and statuses
    ''' empty.
    ''' </summary>
    Private Sub GenFilter(ByVal Medium As String, ByRef StartDate As Date, ByRef EndDate As Date, ByRef IncludeStatus As String, ByRef ExcludeStatus As String, ByRef RoleID As Integer, ByRef Filter As DateFilterType)
        Dim strMedium As String

        If UCase(Medium) = "TASK" Then
            Select Case CInt(ddlShow.SelectedValue)
                Case TaskFilter.CancelledTasks
                    IncludeStatus = "X"

                    Filter = DateFilterType.CustomTask
                Case TaskFilter.CompletedTasks
                    IncludeStatus = "C"

                    Filter = DateFilterType.CustomTask
                Case TaskFilter.OverdueTasks
                    ' Pipe-separated status codes to leave out; the cancelled and completed
                    ' choices include "X" and "C" respectively.
                    ExcludeStatus = "X|C"

                    Filter = DateFilterType.CustomTaskOverdue
                    EndDate = Now
                Case TaskFilter.TodayTasks
                    ExcludeStatus = "X|C"

                    StartDate = Today
                    ' Example: at 14:30 on some day this gives midnight that day to midnight the
                    ' next, covering the whole day.
                    EndDate = DateAdd(DateInterval.Day, 1, Today)

                    Filter = DateFilterType.CustomTask
                Case TaskFilter.UpcomingTasks
                    ExcludeStatus = "X|C"

                    ' Starts at the current moment rather than midnight, so tasks due earlier
                    ' today fall under Today or Overdue, not Upcoming.
                    StartDate = Now

                    Filter = DateFilterType.CustomTaskUpcoming
                Case TaskFilter.AnyTasks
                    Filter = DateFilterType.CustomTask
            End Select

            strMedium = "Tasks"
        Else
            Select Case CInt(ddlShow.SelectedValue)
                Case EventFilter.CancelledEvents
                    IncludeStatus = "X"

                    ' Cancelled, Today and Any events use this filter type, while Past and
                    ' Upcoming events reuse the task overdue and upcoming types.
                    Filter = DateFilterType.TgtNEndDtNULLStart
                Case EventFilter.PastEvents
                    ExcludeStatus = "X"

                    Filter = DateFilterType.CustomTaskOverdue
                    EndDate = Now
                Case EventFilter.TodayEvents
                    ExcludeStatus = "X"

                    Filter = DateFilterType.TgtNEndDtNULLStart
                    StartDate = Today
                    EndDate = DateAdd(DateInterval.Day, 1, Today)
                Case EventFilter.UpcomingEvents
                    ExcludeStatus = "X"

                    Filter = DateFilterType.CustomTaskUpcoming

                    StartDate = Now
                Case EventFilter.AnyEvents
                    Filter = DateFilterType.TgtNEndDtNULLStart
            End Select

            strMedium = "Events"
        End If

        ' Rebuilt on each load to describe the active filter, e.g. "Status: Overdue Tasks, Tasks
        ' Involving: Myself".
        lblFilter.Text = "Status: " & ddlShow.SelectedItem.Text

        ' The second radio item restricts to the current user's role; otherwise -1 is passed as
        ' the role.
        If rdolstInvolving.SelectedIndex = 1 Then
            lblFilter.Text &= IIf(lblFilter.Text <> "", ", ", "") & strMedium & " Involving: Myself"

            RoleID = GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickOrganisation)

        Else
            RoleID = -1
        End If
    End Sub

    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)

        Dim Filter As DateFilterType
        Dim EndDate As Date
        Dim ExcludeStatus As String
        ' Empty rather than Nothing, so filters that set no status pass empty strings to the SQL
        ' builders.
        Dim IncludeStatus As String = String.Empty
        ExcludeStatus = String.Empty
        Dim RoleID As Integer
        Dim StartDate As Date
        GenFilter(UCase(ViewState("Medium")), StartDate, EndDate, IncludeStatus, ExcludeStatus, RoleID, Filter)

        ' A new connection is handed to DGPaging on every load.
        Dim objPaging As New DGPaging(dgContactStatus, pnlPaging, lblError, New SqlClient.SqlConnection(ConnStr))

        Select Case UCase(ViewState("Medium"))
            Case "TASK"
                ' EndDate and OStatus must stay in the field list because ItemDataBound reads them
                ' from each row.
                GenSQLPartsForTaskList(objPaging.strFields, objPaging.strFrom, objPaging.strWhere, objPaging.strOrderBy, StartDate, EndDate, RoleID, IncludeStatus, ExcludeStatus, Filter, "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", 500, lblError.Text)
            Case Else
                GenSQLPartsForEventList(objPaging.strFields, objPaging.strFrom, objPaging.strWhere, objPaging.strOrderBy, StartDate, EndDate, RoleID, IncludeStatus, ExcludeStatus, Filter, "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", 500, lblError.Text)
        End Select
        ' Appended with AND, so it relies on the builder having already produced a WHERE
        ' condition; SQLQuotes quotes the project ID as a string.
        objPaging.strWhere &= " AND tblCtcContact.ProjectID = " & SQLQuotes(txtProjectID.ProjectID, DBType.DBStringN)
        ' Overrides any order the builder set, e.g. "TargetDate" & " ASC" gives "TargetDate ASC".
        objPaging.strOrderBy = ViewState("strOrderBy") & ViewState("strOrderDir")

        objPaging.strKeyField = "tblCtcContact.ContactID"

        ' PagingOpt decides whether the page list is rebuilt or a different page is shown.
        objPaging.GenGrid(PagingOpt, False)

        HighlightRowOnHover(Page, dgContactStatus)
        ' The grid follows the paging panel's visibility as set by DGPaging.
        dgContactStatus.Visible = pnlPaging.Visible
        If dgContactStatus.Items.Count = 0 Then
            lblError.Text = "No records found.<br>"
        End If

    End Sub

    Private Sub txtProjectID_OnChange(ByVal sender As Object, ByVal e As EventArgs) Handles txtProjectID.OnChange
        ' Replaces the "Tasks"/"Events" heading with the chosen project ID.
        lblProjectID.Text = txtProjectID.ProjectID

        txtProjectID.Visible = txtProjectID.ProjectID = ""

        LoadData(DGPaging.Paging.RegenPaging)
    End Sub

#Region " Paging "

    ''' <summary>
    ''' Each button reloads with its own navigation option; the filter and sort are rebuilt from the
    ''' controls and ViewState each time.
    ''' </summary>
    Private Sub FirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        LoadData(DGPaging.Paging.GotoFirstPage)
    End Sub
    Private Sub PreviousPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrevPage.Click
        LoadData(DGPaging.Paging.GotoPrevPage)
    End Sub
    Private Sub NextPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextPage.Click
        LoadData(DGPaging.Paging.GotoNextPage)
    End Sub
    Private Sub LastPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LastPage.Click
        LoadData(DGPaging.Paging.GotoLastPage)
    End Sub
    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        ' Only the grid is regenerated so the page list the user just chose from stays as it is.
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

#End Region

    Private Sub dgContactStatus_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgContactStatus.SortCommand
        ' Clicking the current sort column flips direction ("TargetDate ASC" becomes DESC); a new
        ' column always starts ascending, and paging is regenerated.
        If ViewState("strOrderBy") = e.SortExpression Then
            ViewState("strOrderDir") = IIf(ViewState("strOrderDir") = " ASC", " DESC", " ASC")
        Else
            ViewState("strOrderBy") = e.SortExpression
            ViewState("strOrderDir") = " ASC"
        End If

        LoadData(DGPaging.Paging.RegenPaging)
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRefresh.Click
        LoadData(DGPaging.Paging.RegenPaging)
    End Sub

    Private Sub dgContactStatus_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgContactStatus.ItemDataBound
        ' Only data rows carry a DataItem; header, footer and pager rows are skipped.
        If (e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item) Then
            ' Rows with no date in EndDate, such as database nulls, get no highlight.
            If IsDate(e.Item.DataItem("EndDate")) Then
                Select Case UCase(ViewState("Medium"))
                    Case "TASK"
                        ' Overdue means an end before now on a task that is neither completed
                        ' ("C") nor cancelled ("X"); the class is appended with a leading space so
                        ' existing classes remain.
                        If e.Item.DataItem("EndDate") < Now And e.Item.DataItem("OStatus") <> "C" And e.Item.DataItem("OStatus") <> "X" Then
                            e.Item.CssClass &= " OverdueET"
                        End If
                        ' Due today spans now to 23:59:59 today, with the upper bound built as a
                        ' formatted string. Example: at 10:00, a task ending 16:00 gets TodayET
                        ' and one ending 09:00 gets OverdueET.
                        If e.Item.DataItem("EndDate") >= Now And e.Item.DataItem("EndDate") <= Format(Now, "d MMM yyyy 23:59:59") And e.Item.DataItem("OStatus") <> "C" And e.Item.DataItem("OStatus") <> "X" Then
                            e.Item.CssClass &= " TodayET"
                        End If
                    Case Else
                        ' Events are only ever marked as due today, never overdue.
                        If e.Item.DataItem("EndDate") >= Now And e.Item.DataItem("EndDate") <= Format(Now, "d MMM yyyy 23:59:59") And e.Item.DataItem("OStatus") <> "C" And e.Item.DataItem("OStatus") <> "X" Then
                            e.Item.CssClass &= " TodayET"
                        End If
                End Select
            End If
        End If
    End Sub

End Class
