' Shows the current login's pending calendar entries for one chosen day in an editable grid and
' lets the user add, edit or delete them. LoadData queries the day's rows into a DataTable kept in
' ViewState. NewEvent then puts a placeholder row with ContactID -1 at the top in edit mode, and
' BindDg binds the grid from ViewState. Saving or deleting hands off to the check-out routines and
' then calls LoadData again. Changing the date, or stepping a day back or forward, also reloads.
Imports Telerik.Web.UI
Imports IGWebAppSecure

Public Class Timesheet_Log2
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
    ''' lblError is cleared on every request, so a message appears only on the postback that set it.
    ''' On first load the date defaults to today.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblError.Text = ""
        If Not IsPostBack Then
            dtDate.SelectedDate = Now()

            LoadData()

        End If
    End Sub


    Private Sub LoadData()
        Dim dt As DataTable
        Dim sSQL As String
        Dim rowEvents As DataRowCollection

        ' Picks entries whose TargetDate falls in a half-open range from the selected date up to
        ' one day later, so a single day's rows come back. The join to vwCtcPRoles keeps only
        ' roles of the current login.
        sSQL = "SELECT C.ContactID,	CO.RoleID,Organisation, TargetDate, EndDate, Cat.Category, CategoryID, P.ProjectID, " + _
                "P.Title + ' (' + P.ProjectID + ')' AS ProjectDesc, Message, Subject " + _
                "From tblCtcContact C INNER JOIN tblCtcContactInfo CI ON C.ContactID = CI.ContactID " + _
                "AND C.OStatus = 'P' AND CI.Status = 'P' AND C.Medium = 'Calendar' " + _
                "AND TargetDate >= " & SQLQuotes(dtDate.SelectedDate, DBType.DBDateTime) & " " + _
                "AND TargetDate < " & SQLQuotes(DateAdd(DateInterval.Day, 1, NZDate(dtDate.SelectedDate, Date.MinValue)), DBType.DBDateTime) & " " + _
                "INNER JOIN tblCtcCategories Cat ON Cat.CategoryID = C.Category AND Cat.Scope = 'E' " + _
                "INNER JOIN vwCtcPRoles as CO ON CI.RoleID = CO.RoleID " + _
                "LEFT OUTER JOIN tblPJTProjects P ON P.ProjectID = C.ProjectID " + _
                "WHERE CO.LoginID=" & Main.GetCurrentLoginID() & "ORDER BY TargetDate, EndDate"

        dt = Nothing

        ' dt is passed in empty for ExecSQLDR to fill with the query result.
        ExecSQLDR(sSQL, dt, 240, False, "")

        ' The table is kept in ViewState so that edit, cancel and rebind postbacks work on the
        ' same rows without querying again.
        ViewState("dt") = dt


        NewEvent()

        dt = Nothing

    End Sub


    Private Sub NewEvent()

        Dim dt As DataTable
        Dim dr As DataRow
        dt = ViewState("dt")


        ' The placeholder is added only when row 0 is not one already, so repeated calls such as
        ' Cancel do not stack extra new-entry rows. An empty table still gets one.
        If dt.Rows.Count > 0 AndAlso dt.Rows(0)("ContactID") = -1 Then
        Else
            dr = dt.NewRow()

            dr("ContactID") = -1
            dr("TargetDate") = dtDate.SelectedDate
            dr("EndDate") = dtDate.SelectedDate
            ' Inserting at position 0 matches EditItemIndex 0 below. Both dates default to the
            ' selected day, and every other column stays DBNull.
            dt.Rows.InsertAt(dr, 0) ' Add a new row

            dr = Nothing

            ViewState("dt") = dt
        End If

        dgTimesheet.EditItemIndex = 0


        BindDg()

        dt = Nothing

    End Sub

    Private Sub BindDg()
        ' Shows the weekday name of the selected date, for example "Monday".
        lblDay.Text = Format(dtDate.SelectedDate, "dddd")

        dgTimesheet.DataSource = ViewState("dt")
        dgTimesheet.DataBind()

    End Sub

    ''' <summary>
    ''' Cancel puts the grid back on the new-entry row in edit mode. If Edit had removed the
    ''' placeholder, NewEvent adds it again.
    ''' </summary>
    Private Sub dgTimesheet_CancelCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgTimesheet.CancelCommand

        NewEvent()

    End Sub

    Private Sub dgTimesheet_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgTimesheet.UpdateCommand
        Dim tmStart As RadTimePicker
        Dim tmEnd As RadTimePicker

        Dim dtStart As Date
        Dim dtFinish As Date

        tmStart = e.Item.FindControl("tmStart")
        tmEnd = e.Item.FindControl("tmEnd")

        ' Both times are required. When start is later than end the two are swapped, so 17:00 to
        ' 09:00 is saved as 09:00 to 17:00.
        If tmEnd.IsEmpty = True Or tmStart.IsEmpty = True Then
            lblError.Text = "'From' and 'To' time is required"
            Exit Sub
        Else
            If Not tmStart.SelectedDate Is Nothing _
                    And Not tmEnd.SelectedDate Is Nothing _
                    AndAlso tmStart.SelectedDate > tmEnd.SelectedDate Then

                Dim tmp As Date
                tmp = tmStart.SelectedDate
                tmStart.SelectedDate = tmEnd.SelectedDate
                tmEnd.SelectedDate = tmp
            End If
        End If
        ' Joins the selected day's date with each picker's time as text, which is then converted
        ' to Date. A 09:30 start on the chosen day becomes that day at 09:30:00.
        dtFinish = Format(dtDate.SelectedDate, "d MMM yyyy") & " " & Format(tmEnd.SelectedDate, "HH:mm:ss")
        dtStart = Format(dtDate.SelectedDate, "d MMM yyyy") & " " & Format(tmStart.SelectedDate, "HH:mm:ss")

        Dim ddlCo As iControls.iDropDownList
        Dim ddlCat As iControls.iDropDownList
        Dim txtDesc, txtTitle As TextBox
        Dim txtPicker As iProject.iProjectPickerACTB

        ddlCo = e.Item.FindControl("ddlCompany")
        txtTitle = e.Item.FindControl("txtTitle")
        txtDesc = e.Item.FindControl("txtDetails")
        ddlCat = e.Item.FindControl("ddlCategory")
        txtPicker = e.Item.FindControl("txtProjectPicker")

        ' A blank title is taken from the details. Details longer than 150 characters are cut to
        ' 147 plus "...", so a 200-character text gives a 150-character title.
        If txtTitle.Text = "" Then
            If Len(txtDesc.Text) > 150 Then
                txtTitle.Text = Mid(txtDesc.Text, 1, 147) & "..."
            Else
                txtTitle.Text = txtDesc.Text
            End If
        End If
        ' A key of -1 marks the placeholder row, which is created as a new entry. Any other key
        ' updates the existing entry with that ID. lblError.Text is passed along as the error
        ' argument.
        If dgTimesheet.DataKeys(e.Item.ItemIndex) = -1 Then
            checkOutThenCheckInNewEvent2(txtTitle.Text, txtDesc.Text, dtStart, dtFinish, ddlCat.SelectedValue, txtPicker.ProjectID, ddlCo.SelectedValue, lblError.Text)
        Else
            checkOutUpdateThenCheckInEvent2(dgTimesheet.DataKeys(e.Item.ItemIndex), txtTitle.Text, txtDesc.Text, dtStart, dtFinish, ddlCat.SelectedValue, txtPicker.ProjectID, ddlCo.SelectedValue, lblError.Text)
        End If
        ' Reloading shows the saved entry and inserts a fresh placeholder row.
        LoadData()

    End Sub

    Private Sub dgTimesheet_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgTimesheet.EditCommand
        Dim dt As DataTable

        'When cancelling an add row
        dt = ViewState("dt")

        ' When row 0 is the placeholder that NewEvent inserts, it is removed. Removing it shifts every
        ' real row up by one, so the clicked grid index is reduced by one to stay on the same
        ' entry.
        If dt.Rows.Count > 0 AndAlso dt.Rows(0)("ContactID") = -1 Then
            dt.Rows.RemoveAt(0)

            dgTimesheet.EditItemIndex = e.Item.ItemIndex - 1
        Else
            dgTimesheet.EditItemIndex = e.Item.ItemIndex
        End If

        BindDg()
    End Sub


    Private Sub dgTimesheet_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgTimesheet.DeleteCommand

        ' Deletes the entry by its grid key, then reloads so the list and placeholder are rebuilt.
        checkOutThenDeleteEvent(dgTimesheet.DataKeys(e.Item.ItemIndex), lblError.Text)

        LoadData()
    End Sub

    Private Sub dgTimesheet_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgTimesheet.ItemDataBound
        Dim ddlCo As iControls.iDropDownList
        Dim ddlCat As iControls.iDropDownList

        Dim sSQL, sSQLCo As String

        Dim tmStart As RadTimePicker
        Dim tmEnd As RadTimePicker
        Dim tmStartSecs As Integer
        Dim tmEndSecs As Integer
        Dim ScheduleDate As Date?
        Dim sError As String

        ' The dropdowns and time pickers are set up only for the row in edit mode.
        If e.Item.ItemType = ListItemType.EditItem Then

            ddlCo = e.Item.FindControl("ddlCompany")

            ' If the login has roles with an organisation, those are listed. Otherwise one role is
            ' listed under the label 'NA', so the dropdown still holds a role to save against.
            sSQLCo = "SELECT Count(RoleID) FROM vwCtcPRoles WHERE LEN(Organisation)> 0 AND LoginID= " & GetCurrentLoginID()

            sError = ""
            If NZInt(ExecSQLScalar(sSQLCo, 240, False, sError), 0) > 0 Then
                sSQL = "SELECT RoleID, Organisation FROM vwCtcPRoles WHERE LEN(Organisation)> 0 AND LoginID=" & GetCurrentLoginID()
            Else
                sSQL = "SELECT TOP 1 RoleID, CASE WHEN Len(Organisation)< 0 THEN 'NA' ELSE 'NA' END as Organisation FROM vwCtcPRoles WHERE LoginID=" & GetCurrentLoginID()

            End If
            ddlCo.SQLString = sSQL
            ddlCo.ConnectionString = ConnStr

            ddlCo.Populate(False, "", "")

            ' Preselects the row's stored role. On the placeholder row the value is DBNull.
            AssignDDLValue(e.Item.DataItem("RoleID"), ddlCo, False, "", 0, True)

            ddlCat = e.Item.FindControl("ddlCategory")
            ' Only scope 'E' categories are offered, in SortOrder. This is the same scope LoadData
            ' joins on.
            ddlCat.SQLString = "SELECT CategoryID, Category FROM tblCtcCategories WHERE Scope = 'E' ORDER BY SortOrder"
            ddlCat.ConnectionString = ConnStr
            ddlCat.Populate(False, "", "")

            AssignDDLValue(e.Item.DataItem("CategoryID"), ddlCat, False, "", 0, True)

            tmStart = e.Item.FindControl("tmStart")
            tmEnd = e.Item.FindControl("tmEnd")


            ' Converts the full-day start and end times to seconds since midnight, for example
            ' 08:30 gives 8*3600 + 30*60 = 30600.
            tmStartSecs = CtcComms.GetFullDayStartTime().Hour * 3600 + CtcComms.GetFullDayStartTime().Minute * 60
            tmEndSecs = CtcComms.GetFullDayEndTime().Hour * 3600 + CtcComms.GetFullDayEndTime().Minute * 60

            ' On the new-entry row both pickers receive ScheduleDate, which holds no value here.
            ' They start empty, and Update then requires the user to fill them.
            If e.Item.DataItem("ContactID") = -1 Then
                tmStart.SelectedDate = ScheduleDate
                tmEnd.SelectedDate = ScheduleDate
            End If

        End If

    End Sub

    ''' <summary>
    ''' Picking another date reloads that day's entries along with a new placeholder row.
    ''' </summary>
    Private Sub dtDate_SelectedDateChanged(ByVal sender As Object, ByVal e As Telerik.Web.UI.Calendar.SelectedDateChangedEventArgs) Handles dtDate.SelectedDateChanged
        LoadData()
    End Sub

    ''' <summary>
    ''' Moves the selection one day back, then reloads. CDate turns the nullable SelectedDate into a
    ''' Date for DateAdd.
    ''' </summary>
    Private Sub btnPrev_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrev.Click
        dtDate.SelectedDate = DateAdd(DateInterval.Day, -1, CDate(dtDate.SelectedDate))

        LoadData()
    End Sub

    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click
        ' Moves the selection one day forward, then reloads.
        dtDate.SelectedDate = DateAdd(DateInterval.Day, 1, CDate(dtDate.SelectedDate))

        LoadData()
    End Sub

End Class
