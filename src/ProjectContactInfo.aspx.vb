' Shows the tasks or events of one project in a paged, sortable grid. The Medium query value
' decides which mode is used. On the first request, Page_Load sets up the grid columns, the
' new-item button and the filter dropdown for that mode, and stores the mode and the sort order in
' ViewState so that postbacks keep them. LoadData builds SQL fragments from the dropdown, the
' personal radio button and the project ID, sets them on a DGPaging object and calls GenGrid. The
' paging buttons, sorting, refresh and a project change all go back through LoadData, and
' ItemDataBound marks rows that are overdue or due today with CSS classes.
Imports System.Data.SqlClient
Imports IGWebAppSecure
Imports iControls
Imports draraVel.DGPaging
Imports System.Web.UI.WebControls

Partial Public Class ProjectContactInfo
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The members start at 1 and are used as the dropdown item values. LoadData reads them back
    ''' with CInt(ddlShow.SelectedValue) and compares the result to these same members.
    ''' </summary>
    Protected Enum TaskFilter
        OverdueTasks = 1
        TodayTasks
        UpcomingTasks
        CompletedTasks
        CancelledTasks
        AnyTasks
    End Enum

    ''' <summary>
    ''' The event filters have no completed option. Events are only split by time and by
    ''' cancellation.
    ''' </summary>
    Protected Enum EventFilter
        TodayEvents = 1
        UpcomingEvents
        PastEvents
        CancelledEvents
        AnyEvents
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

    ''' <summary>
    ''' lblError is cleared on every request, so an error or "No records found." message lasts for
    ''' one round trip only.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblError.Text = ""

        If Not IsPostBack Then
            txtProjectID.ProjectID = Request.QueryString("PJID")
            ViewState("Medium") = Request.QueryString("Medium")

            ' The project picker is shown only when no PJID was given, so the user can choose a
            ' project on the page.
            txtProjectID.Visible = (txtProjectID.ProjectID = "")

            ' UCase makes the match case-insensitive. Any other Medium value, including a missing
            ' one, falls through to event mode.
            Select Case UCase(ViewState("Medium"))
                Case "TASK"
                    ' Short Term - hide fields
                    dgContactStatus.Columns(2).Visible = False
                    ' Columns are addressed by position. In task mode columns 2 and 4 are hidden
                    ' and column 3 becomes the due date, so reordering the columns in the markup
                    ' would change what these lines affect.
                    dgContactStatus.Columns(4).Visible = False
                    dgContactStatus.Columns(3).HeaderText = "Due Date"

                    ' Setup buttons
                    btnNewContact.URL = "../Calendar/TaskDetails.aspx?PJID=" & Server.UrlEncode(txtProjectID.ProjectID)
                    btnNewContact.Text = "New Task"

                    lblProjectID.Text = "Tasks"
                    GenerateTaskFilter()
                Case Else
                    ' Long Term
                    dgContactStatus.Columns(2).HeaderText = "Start Date"
                    dgContactStatus.Columns(3).HeaderText = "End Date"
                    dgContactStatus.Columns(4).Visible = False

                    ' Setup buttons
                    btnNewContact.URL = "../Calendar/CalendarDetails.aspx?PJID=" & Server.UrlEncode(txtProjectID.ProjectID)
                    btnNewContact.Text = "New Event"

                    lblProjectID.Text = "Events"
                    GenerateEventFilter()
            End Select


            ' The sort key has the form "outer|inner". LoadData uses the part before the pipe for
            ' strOrderBy and the part after it for strExtOrderBy. The direction keeps its leading
            ' space because it is concatenated directly onto a field name.
            ViewState("strOrderBy") = "TargetDate|TargetDate"
            ViewState("strOrderDir") = " ASC"

            ' Without a project no query runs. The grid is loaded later, when txtProjectID raises
            ' OnChange.
            If txtProjectID.ProjectID <> "" Then LoadData()
        Else
            ' On postbacks this is called without a grid. LoadData calls it again with
            ' dgContactStatus whenever the data is reloaded.
            HighlightRowOnHover(Page, Nothing)
        End If
        ' A reload is forced when the hidden field is not "0" or when the postback source name
        ' contains "Reload" (case-insensitive).
        If hRefresh.Value <> "0" Or InStr(Request.Item(postEventSourceID), "Reload", CompareMethod.Text) > 0 Then
            LoadData()
            ' Resetting the field stops the next ordinary postback from reloading again.
            hRefresh.Value = "0"
        End If
    End Sub

    Private Sub GenerateTaskFilter()
        ' The order of the Add calls sets the dropdown order. Because the "Any" item is added
        ' first, it is selected by default, so the first LoadData uses AnyTasks.
        ddlShow.Items.Add(New ListItem("Any Tasks", TaskFilter.AnyTasks))
        ddlShow.Items.Add(New ListItem("Today's Tasks", TaskFilter.TodayTasks))
        ddlShow.Items.Add(New ListItem("Overdue Tasks", TaskFilter.OverdueTasks))
        ddlShow.Items.Add(New ListItem("Upcoming Tasks", TaskFilter.UpcomingTasks))
        ddlShow.Items.Add(New ListItem("Completed Tasks", TaskFilter.CompletedTasks))
        ddlShow.Items.Add(New ListItem("Cancelled Tasks", TaskFilter.CancelledTasks))
    End Sub


    Private Sub GenerateEventFilter()
        ddlShow.Items.Add(New ListItem("Any Events", EventFilter.AnyEvents))
        ddlShow.Items.Add(New ListItem("Today's Events", EventFilter.TodayEvents))
        ddlShow.Items.Add(New ListItem("Upcoming Events", EventFilter.UpcomingEvents))
        ddlShow.Items.Add(New ListItem("Past Events", EventFilter.PastEvents))
        ddlShow.Items.Add(New ListItem("Cancelled Events", EventFilter.CancelledEvents))
    End Sub


    ''' <summary>
    ''' Defaults to RegenPaging. The paging handlers pass a navigation option instead, and the page
    ''' dropdown passes RegenGridOnly.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        Dim GP As DGPaging
        Dim strFilterSQL As String = ""

        Select Case UCase(ViewState("Medium"))
            Case "TASK"
                ' Every filter except the cancelled one excludes OStatus 'X'. Every task filter
                ' except completed and cancelled also excludes 'C', so finished tasks never count
                ' as overdue, today or upcoming.
                Select Case CInt(ddlShow.SelectedValue)
                    Case TaskFilter.AnyTasks
                        lblFilter.Text = ""
                        strFilterSQL = " AND OStatus <> " & SQLQuotes2("X", DBType.DBStringN)

                    Case TaskFilter.CancelledTasks
                        lblFilter.Text = "Status: Cancelled Tasks"
                        strFilterSQL = " AND OStatus = " & SQLQuotes2("X", DBType.DBStringN)

                    Case TaskFilter.CompletedTasks
                        lblFilter.Text = "Status: Completed Tasks"
                        strFilterSQL = " AND OStatus = " & SQLQuotes2("C", DBType.DBStringN)

                    Case TaskFilter.OverdueTasks
                        lblFilter.Text = "Status: Overdue Tasks"
                        strFilterSQL = " AND OStatus <> " & SQLQuotes2("X", DBType.DBStringN) & " AND OStatus <> " & SQLQuotes2("C", DBType.DBStringN) & " AND EndDate < " & SQLQuotes2(Now, DBType.DBDateTime)

                    Case TaskFilter.TodayTasks
                        lblFilter.Text = "Status: Today's Tasks"
                        ' The window runs from now until 23:59:59 today. At 14:00 it covers 14:00
                        ' to 23:59:59, so a task due at 09:00 today matches the Overdue filter
                        ' instead.
                        strFilterSQL = " AND OStatus <> " & SQLQuotes2("X", DBType.DBStringN) & " AND OStatus <> " & SQLQuotes2("C", DBType.DBStringN) & " AND EndDate BETWEEN " & SQLQuotes2(Now, DBType.DBDateTime) & " AND " & SQLQuotes2(Today.AddDays(1).AddSeconds(-1), DBType.DBDateTime)

                    Case TaskFilter.UpcomingTasks
                        lblFilter.Text = "Status: Upcoming Tasks"
                        strFilterSQL = " AND OStatus <> " & SQLQuotes2("X", DBType.DBStringN) & " AND OStatus <> " & SQLQuotes2("C", DBType.DBStringN) & " AND EndDate > " & SQLQuotes2(Now, DBType.DBDateTime)

                End Select

                If rbnPersonalSelect.Checked Then
                    ' This builds a label such as "Status: Overdue Tasks, Tasks Involving:
                    ' Myself". With Any selected the label is empty, so no leading comma is added.
                    lblFilter.Text &= (IIf(lblFilter.Text <> "", ", ", "")) & "Tasks Involving: Myself"
                End If
            Case Else
                Select Case CInt(ddlShow.SelectedValue)
                    Case EventFilter.AnyEvents
                        lblFilter.Text = ""
                        strFilterSQL = " AND OStatus <> " & SQLQuotes2("X", DBType.DBStringN)

                    Case EventFilter.CancelledEvents
                        strFilterSQL = " AND OStatus = " & SQLQuotes2("X", DBType.DBStringN)
                        lblFilter.Text = "Status: Cancelled Events"

                    Case EventFilter.PastEvents
                        strFilterSQL = " AND OStatus <> " & SQLQuotes2("X", DBType.DBStringN) & " AND EndDate < " & SQLQuotes2(Now, DBType.DBDateTime)
                        lblFilter.Text = "Status: Completed Events"

                    Case EventFilter.TodayEvents
                        strFilterSQL = " AND OStatus <> " & SQLQuotes2("X", DBType.DBStringN) & " AND EndDate BETWEEN " & SQLQuotes2(Now, DBType.DBDateTime) & " AND " & SQLQuotes2(Today.AddDays(1).AddSeconds(-1), DBType.DBDateTime)
                        lblFilter.Text = "Status: Today's Events"

                    Case EventFilter.UpcomingEvents
                        lblFilter.Text = "Status: Upcoming Events"
                        strFilterSQL = " AND OStatus <> " & SQLQuotes2("X", DBType.DBStringN) & " AND EndDate > " & SQLQuotes2(Now, DBType.DBDateTime)

                End Select

                If rbnPersonalSelect.Checked Then
                    lblFilter.Text &= (IIf(lblFilter.Text <> "", ", ", "")) & "Events Involving: Myself"
                End If
        End Select

        ' A new SqlConnection is created on every load and passed to DGPaging together with the
        ' grid, the paging panel and the error label.
        GP = New DGPaging(dgContactStatus, pnlPaging, lblError, New SqlConnection(modData.ConnStr))

        GP.strFields = "tcc.ContactID, " & _
                       "TargetDate, " & _
                       "EndDate, " & _
                       "ActualStartDate, " & _
                       "ActualEndDate, " & _
                       "Subject, " & _
                       "RecCount, " & _
                       "Message, " & _
                       "OStatus"
        ' Both joins are LEFT joins. tccs matches security rows that grant View to the current
        ' login, and tcci matches contact-info rows for the Requestor role. Neither join removes
        ' rows by itself.
        GP.strFrom = "tblCtcContact tcc LEFT OUTER JOIN tblCtcContactSecurity tccs ON tcc.ContactID = tccs.ContactID AND Permission = " & Permission.View & " AND " & Main.GenerateRecipientQueryStringForLoginID(Main.GetCurrentLoginID, "Target") & _
                            " LEFT OUTER JOIN tblCtcContactInfo tcci ON tcc.ContactID = tcci.ContactID AND " & GetRolecipientString2("RoleID", iGlobal.iGlobalRoleID.Requestor)
        ' A contact is kept only if at least one of the two joins matched. In personal mode only
        ' the Requestor row counts. Child contacts (those with OContactID set) are excluded.
        GP.strWhere = "(tcci.ContactID IS NOT NULL" & IIf(rbnPersonalSelect.Checked, "", " OR tccs.ContactID IS NOT NULL") & ") AND ProjectID = " & SQLQuotes2(txtProjectID.ProjectID, DBType.DBStringN) & " AND Medium = " & SQLQuotes2(ViewState("Medium"), DBType.DBStringN) & " AND OContactID IS NULL" & strFilterSQL
        GP.strKeyField = "tcc.ContactID"
        ' The grouping repeats every selected field, so the duplicate rows produced by the two
        ' one-to-many joins collapse into one row per contact.
        GP.strGroupBy = "tcc.ContactID, TargetDate, EndDate, ActualStartDate, ActualEndDate, Subject, RecCount, Message, OStatus"
        ' ContactID is added as a tie-breaker in the same direction. For example,
        ' "TargetDate|TargetDate" with " ASC" gives "TargetDate ASC, tcc.ContactID ASC".
        GP.strOrderBy = Split(ViewState("strOrderBy"), "|")(0) & ViewState("strOrderDir") & ", tcc.ContactID" & ViewState("strOrderDir")
        ' strExtJoin refers to the alias OA. CanEdit is 1 when an Edit-permission security row or
        ' a Requestor contact-info row exists for the contact, and 0 otherwise.
        GP.strOriAlias = "OA"
        GP.strExtFields = "CASE WHEN tccs2.ContactID IS NOT NULL OR tcci2.ContactID IS NOT NULL THEN 1 ELSE 0 END AS CanEdit"
        GP.strExtJoin = " LEFT OUTER JOIN tblCtcContactSecurity tccs2 ON OA.ContactID = tccs2.ContactID AND Permission = " & Permission.Edit & " AND " & Main.GenerateRecipientQueryStringForLoginID(Main.GetCurrentLoginID, "Target") & _
                            " LEFT OUTER JOIN tblCtcContactInfo tcci2 ON tcci2.ContactID = OA.ContactID AND " & GetRolecipientString2("RoleID", iGlobal.iGlobalRoleID.Requestor)
        GP.strExtOrderBy = Split(ViewState("strOrderBy"), "|")(1) & ViewState("strOrderDir")

        GP.GenGrid(PagingOpt, False)
        HighlightRowOnHover(Page, dgContactStatus)
        ' The grid is shown only when pnlPaging is visible after GenGrid.
        dgContactStatus.Visible = pnlPaging.Visible

        If dgContactStatus.Items.Count = 0 Then lblError.Text = "No records found.<br>"
    End Sub

    ''' <summary>
    ''' The label shows the chosen project ID in place of "Tasks" or "Events", and the picker is
    ''' hidden once a project is set.
    ''' </summary>
    Private Sub txtProjectID_OnChange(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtProjectID.OnChange
        lblProjectID.Text = txtProjectID.ProjectID
        txtProjectID.Visible = (txtProjectID.ProjectID = "")
        LoadData()
    End Sub
    Private Sub FirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FirstPage.Click

        ' Each paging button reloads the data with its own navigation option. The filter and sort
        ' order stay the same.
        LoadData(Paging.GotoFirstPage)

    End Sub

    Private Sub PreviousPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrevPage.Click

        LoadData(Paging.GotoPrevPage)

    End Sub

    Private Sub NextPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextPage.Click

        LoadData(Paging.GotoNextPage)

    End Sub

    Private Sub LastPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LastPage.Click

        LoadData(Paging.GotoLastPage)

    End Sub

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        ' RegenGridOnly is passed here, unlike the default RegenPaging used by the other reloads.
        LoadData(Paging.RegenGridOnly)
    End Sub

    ''' <summary>
    ''' Sorting on the current expression flips the direction. A new expression starts at ascending.
    ''' Each SortExpression must contain "|", because LoadData reads element 1 of the split.
    ''' </summary>
    Private Sub dgContactStatus_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgContactStatus.SortCommand
        If ViewState("strOrderBy") = e.SortExpression Then
            ViewState("strOrderDir") = IIf(ViewState("strOrderDir") = " ASC", " DESC", " ASC")
        Else
            ViewState("strOrderBy") = e.SortExpression
            ViewState("strOrderDir") = " ASC"
        End If

        LoadData()
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        LoadData()
    End Sub

    ''' <summary>
    ''' Only data rows with a date in EndDate are styled. Header, footer and rows without a date are
    ''' skipped.
    ''' </summary>
    Private Sub dgContactStatus_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgContactStatus.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            If IsDate(e.Item.DataItem("EndDate")) Then
                Select Case UCase(ViewState("Medium"))
                    Case "TASK"
                        ' This repeats the Overdue filter in LoadData: the end date is already
                        ' past and the status is neither C nor X.
                        If CDate(e.Item.DataItem("EndDate")) < Now() And e.Item.DataItem("OStatus") <> "C" And e.Item.DataItem("OStatus") <> "X" Then
                            e.Item.CssClass &= " OverdueET"
                        End If
                        ' Formatting Now with a fixed time and parsing it back gives today at
                        ' 23:59:59. This is the same window the Today filter uses.
                        If CDate(e.Item.DataItem("EndDate")) >= Now() And CDate(e.Item.DataItem("EndDate")) <= CDate(Format(Now(), "d MMM yyyy 23:59:59")) And e.Item.DataItem("OStatus") <> "C" And e.Item.DataItem("OStatus") <> "X" Then
                            e.Item.CssClass &= " TodayET"
                        End If
                    Case Else
                        ' Events get only the today class. An event that has already ended is
                        ' never marked overdue.
                        If CDate(e.Item.DataItem("EndDate")) >= Now() And CDate(e.Item.DataItem("EndDate")) <= CDate(Format(Now(), "d MMM yyyy 23:59:59")) And e.Item.DataItem("OStatus") <> "C" And e.Item.DataItem("OStatus") <> "X" Then
                            e.Item.CssClass &= " TodayET"
                        End If
                End Select
            End If
        End If
    End Sub
End Class
