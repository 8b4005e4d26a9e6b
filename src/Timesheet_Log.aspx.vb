' Shows one day's calendar entries in an editable grid and lets the user add, change or delete
' them. LoadData queries the chosen day into a DataTable kept in ViewState. NewEvent puts a
' placeholder row with ContactID -1 at the top of that table, and BindDg binds the table to the
' grid. The grid commands save, delete or cancel through CtcComms and then reload or rebind. The
' date picker and the previous/next buttons change the day and reload.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.Common
Imports Telerik.Web.UI
Imports iControls
Public Class Timesheet_Log
    Inherits Page


#Region "Web Form Designer Generated Code"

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
        ' Cleared on every request so a message from an earlier postback is not shown again.
        lblError.Text = ""
        ' Only the first request sets the day to today and queries; later requests work from the
        ' table held in ViewState.
        If Not (IsPostBack) Then
            dtDate.SelectedDate = Now

            LoadData()
        End If
    End Sub
    Private Sub LoadData()
        Dim dt As DataTable
        Dim SQL As String
        ' The window is half-open, from SelectedDate up to one day later, so an entry starting
        ' exactly one day after SelectedDate belongs to the next day. The left join keeps entries
        ' that have no project, whose ProjectDesc is then null.
        SQL = "SELECT C.ContactID, TargetDate, EndDate, Cat.Category, CategoryID, P.ProjectID, P.Title + ' (' + P.ProjectID + ')' AS ProjectDesc, Message, Subject" & _
            " From tblCtcContact C INNER JOIN tblCtcContactInfo CI ON C.ContactID = CI.ContactID AND C.OStatus = 'P' AND CI.Status = 'P' AND C.Medium = 'Calendar'" & _
            " AND TargetDate >= " & SQLQuotes(dtDate.SelectedDate, DBType.DBDateTime) & _
            " AND TargetDate < " & SQLQuotes(DateAdd(DateInterval.Day, 1, NZDate(dtDate.SelectedDate, DateTime.MinValue)), DBType.DBDateTime) & " AND " & GetRolecipientString2("CI.RoleID", -1) & _
            " INNER JOIN tblCtcCategories Cat ON Cat.CategoryID = C.Category AND Cat.Scope = 'E'" & _
            " LEFT OUTER JOIN tblPJTProjects P ON P.ProjectID = C.ProjectID" & _
            " ORDER BY TargetDate, EndDate"

        dt = Nothing
        ExecSQLDR(SQL, dt, 240, False, "")
        ' The table is kept in ViewState so Edit and Cancel postbacks can rebind without querying
        ' again; NewEvent and the edit handler read it back from here.
        ViewState("dt") = dt
        NewEvent()
        dt = Nothing

    End Sub
    Private Sub NewEvent()
        Dim dt As DataTable = CType(ViewState("dt"), DataTable)
        Dim dr As DataRow
        ' A ContactID of -1 marks the placeholder row; this check stops a second one being added
        ' when NewEvent runs again, for example on Cancel.
        If dt.Rows.Count > 0 AndAlso dt.Rows(0)("ContactID") = -1 Then
            'don't add another new row
        Else
            dr = dt.NewRow
            dr("ContactID") = -1
            dr("TargetDate") = dtDate.SelectedDate
            dr("EndDate") = dtDate.SelectedDate
            ' Inserting at position 0 keeps the placeholder first, which is what EditItemIndex 0
            ' below relies on.
            dt.Rows.InsertAt(dr, 0)
            dr = Nothing
            ViewState("dt") = dt
        End If
        dgTimesheet.EditItemIndex = 0
        BindDg()

        dt = Nothing
    End Sub
    Private Sub BindDg()
        lblDay.Text = Format(dtDate.SelectedDate, "dddd")
        dgTimesheet.DataSource = ViewState("dt")
        dgTimesheet.DataBind()
    End Sub
    ''' <summary>
    ''' Throws away edits to an existing row by returning edit mode to the placeholder, without
    ''' querying the database.
    ''' </summary>
    Private Sub dgTimesheet_CancelCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgTimesheet.CancelCommand
        NewEvent()
    End Sub
    Private Sub dgTimesheet_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgTimesheet.UpdateCommand
        Dim StartTime As RadTimePicker = CType(e.Item.FindControl("tmStart"), RadTimePicker)
        Dim EndTime As RadTimePicker = CType(e.Item.FindControl("tmEnd"), RadTimePicker)

        ' Both pickers must have a value before anything is saved.
        If EndTime.IsEmpty Or StartTime.IsEmpty Then
            lblError.Text = "'From' and 'To' time is required"
            Exit Sub
        End If

        Dim t As Date

        ' Reversed times are swapped, so 14:00 to 09:00 is saved as 09:00 to 14:00.
        If StartTime.SelectedDate > EndTime.SelectedDate Then
            t = CDate(StartTime.SelectedDate)
            StartTime.SelectedDate = EndTime.SelectedDate
            EndTime.SelectedDate = t

        End If

        Dim FromTime As Date
        Dim ToTime As Date

        ' Only the time part of each picker is used; it is joined to the selected day, so a start
        ' of 09:30 becomes 09:30:00 on that day.
        FromTime = CDate(Format(dtDate.SelectedDate, "d MMM yyyy") & " " & Format(StartTime.SelectedDate, "HH:mm:ss"))
        ToTime = CDate(Format(dtDate.SelectedDate, "d MMM yyyy") & " " & Format(EndTime.SelectedDate, "HH:mm:ss"))


        Dim txtTitle As TextBox = CType(e.Item.FindControl("txtTitle"), TextBox)
        Dim txtDetails As TextBox = CType(e.Item.FindControl("txtDetails"), TextBox)
        Dim ddlCategory As iDropDownList = CType(e.Item.FindControl("ddlCategory"), iDropDownList)
        Dim PPT As iProject.iProjectPickerACTB = CType(e.Item.FindControl("txtProjectPicker"), iProject.iProjectPickerACTB)

        ' A key of -1 means the placeholder row, so a new event is created; any other key updates
        ' that event.
        If dgTimesheet.DataKeys(e.Item.ItemIndex) = -1 Then
            'new one
            CtcComms.checkOutThenCheckInNewEvent(txtTitle.Text, txtDetails.Text, FromTime, ToTime, ddlCategory.SelectedValue, PPT.ProjectID, lblError.Text)
        Else
            'update existing event
            CtcComms.checkOutUpdateThenCheckInEvent(dgTimesheet.DataKeys(e.Item.ItemIndex), _
                txtTitle.Text, txtDetails.Text, FromTime, ToTime, ddlCategory.SelectedValue, PPT.ProjectID, lblError.Text)
        End If

        ' Reloading shows the saved state and brings back a fresh placeholder row in edit mode.
        LoadData()
    End Sub
    Private Sub dgTimesheet_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgTimesheet.EditCommand
        Dim dt As DataTable = CType(ViewState("dt"), DataTable)
        ' Removes the blank row, if present, so that only the chosen entry is in edit mode.
        If dt.Rows.Count > 0 AndAlso dt.Rows(0)("ContactID") = -1 Then
            dt.Rows.RemoveAt(0)

            ' Removing row 0 shifts every later row up by one, so clicking the item at index 2
            ' edits index 1 after the removal.
            dgTimesheet.EditItemIndex = e.Item.ItemIndex - 1
        Else
            dgTimesheet.EditItemIndex = e.Item.ItemIndex
        End If

        BindDg()
    End Sub
    Private Sub dgTimesheet_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgTimesheet.DeleteCommand
        ' Deletes by the row's key, then reloads the day.
        CtcComms.checkOutThenDeleteEvent(CType(dgTimesheet.DataKeys(e.Item.ItemIndex), Integer), lblError.Text)
        LoadData()
    End Sub
    Private Sub dgTimesheet_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgTimesheet.ItemDataBound

        ' Only the row in edit mode has the category list and time pickers to set up.
        If e.Item.ItemType = ListItemType.EditItem Then
            Dim ddlCategory As iDropDownList = CType(e.Item.FindControl("ddlCategory"), iDropDownList)

            ddlCategory.SQLString = "SELECT CategoryID, Category FROM tblCtcCategories WHERE Scope = 'E' ORDER BY SortOrder"
            ddlCategory.ConnectionString = ConnStr
            ddlCategory.Populate(False, "", "")
            AssignDDLValue(e.Item.DataItem("CategoryID"), ddlCategory, False, "", 0, True)

            Dim StartTime As RadTimePicker = CType(e.Item.FindControl("tmStart"), RadTimePicker)
            Dim EndTime As RadTimePicker = CType(e.Item.FindControl("tmEnd"), RadTimePicker)

            Dim FromTime As Integer
            Dim ToTime As Integer

            ' Seconds after midnight for the full-day start and end, so 08:30 gives 8*3600 + 30*60
            ' = 30600.
            FromTime = CtcComms.GetFullDayStartTime.Hour * 3600 + CtcComms.GetFullDayStartTime.Minute * 60
            ToTime = CtcComms.GetFullDayEndTime.Hour * 3600 + CtcComms.GetFullDayEndTime.Minute * 60

            ' The placeholder starts with empty pickers, so the user has to choose both times,
            ' which the update handler checks.
            If e.Item.DataItem("ContactID") = -1 Then
                StartTime.SelectedDate = Nothing
                EndTime.SelectedDate = Nothing


            End If
        End If

    End Sub
    Private Sub dtDate_SelectedDateChanged(ByVal sender As Object, ByVal e As Telerik.Web.UI.Calendar.SelectedDateChangedEventArgs) Handles dtDate.SelectedDateChanged
        LoadData()
    End Sub

    Private Sub btnPrev_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrev.Click

        ' Moves back one day; LoadData then queries that day and adds a new placeholder row.
        dtDate.SelectedDate = DateAdd(DateInterval.Day, -1, CDate(dtDate.SelectedDate))
        LoadData()
    End Sub

    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click

        dtDate.SelectedDate = DateAdd(DateInterval.Day, 1, CDate(dtDate.SelectedDate))
        LoadData()

    End Sub
End Class
