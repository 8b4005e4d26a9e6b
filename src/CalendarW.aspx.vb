Imports System.Web
Imports System.Web.UI.WebControls
Imports IGWebAppSecure

Partial Public Class CalendarW
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Format strings for the week header label: DteFmt gives the full date, and DteFmtSmeYr drops
    ''' the year when both ends of the week fall in the same year.
    ''' </summary>
    Dim DteFmt As String = "d MMM yyyy"
    ''' <summary>
    ''' Includes hours and minutes so that each day's Add Event link passes a time of day to the
    ''' details popup.
    ''' </summary>
    Dim DteLinkFmt As String = "d MMM yyyy HH:mm"
    ''' <summary>
    ''' Time-only format used to build the period text of each event, such as "09:30 - 11:00",
    ''' "09:30 onwards" or "until 11:00".
    ''' </summary>
    Dim DteFmtDy As String = "HH:mm"
    Dim DteFmtSmeDy As String = "HH:mm"
    Dim DteFmtSmeYr As String = "d MMM"
    ''' <summary>
    ''' Cell index of the subject column in dgTasks; the item-bound handler replaces that cell's
    ''' text with a popup link.
    ''' </summary>
    Dim iColTskSubj As Integer = 0
    ''' <summary>
    ''' Anchor date for the displayed week. It is read from the Date query string on every request
    ''' and defaults to today, and CalWeekDates and every add link derive from it.
    ''' </summary>
    Dim SelDate As Date

    ''' <summary>
    ''' On first load the filters are set up before any data is fetched. On a postback, the
    ''' __EventTarget value picks a partial reload raised from client script. Other postbacks are
    ''' left to the control event handlers.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        SelDate = NZDate(Request.QueryString.Item("Date"), Today)

        Dim SelStartDate As Date
        Dim SelEndDate As Date
        If Not Page.IsPostBack Then
            ' Must run before LoadTasks, because it sets the picker RoleID from the query string
            ' and restores the task filter and sort dropdowns that LoadTasks reads.
            InitPageControlValues()
            CalWeekDates(SelStartDate, SelEndDate)
            LoadEvents(SelStartDate, SelEndDate)
            LoadTasks(SelStartDate, SelEndDate)
            ' The header and the add links use the picker RoleID, so a missing RID shows the
            ' current user's own scope.
            SetControlsForScopeAndDate(SelStartDate, SelEndDate, ictcPersonPicker.RoleID)
        ElseIf Request("__EventTarget") = "ReloadSchd" Then
            'Schedule filter changed or calendar redraw action triggered
            Dim _SelStartDate As Date
            Dim _SelEndDate As Date
            ' Only the schedule literals are rebuilt for this target; the task grid keeps the
            ' state restored from the postback.
            CalWeekDates(_SelStartDate, _SelEndDate)
            LoadEvents(_SelStartDate, _SelEndDate)

        ElseIf Request("__EventTarget") = "ReloadTasks" Then
            'Task filter changed 
            Dim SelStartDate2 As Date
            Dim SelEndDate2 As Date
            CalWeekDates(SelStartDate2, SelEndDate2)
            ' For this target both events and tasks are rebuilt for the same week.
            LoadEvents(SelStartDate2, SelEndDate2)
            LoadTasks(SelStartDate2, SelEndDate2)
        End If

    End Sub

    Private Sub InitPageControlValues()

        ' A missing or non-numeric RID gives -1. The rest of the page treats that as the user's
        ' own calendar, since only values above zero select another role.
        Dim RoleID As Integer = NZInt(Request.QueryString.Item("RID"), -1)
        ictcPersonPicker.RoleID = RoleID
        ddlFilterBy.ConnectionString = ConnStr
        ' The category list must be filled before UserSettings runs, because a saved CatFilter is
        ' applied only when FindByValue can locate it in the list.
        ddlFilterBy.Populate(True, "None", "")
        UserSettings(False)

    End Sub

    ''' <summary>
    ''' Saves or restores the four filter and sort selections in a cookie for each login. With Save
    ''' False and an existing cookie it restores the dropdowns. When no cookie exists it writes one
    ''' from the current selections, even when Save is False. Any error jumps to Err and returns
    ''' False instead of raising.
    ''' </summary>
    Private Function UserSettings(Optional ByVal Save As Boolean = False) As Boolean

        On Error GoTo Err
        ' The login ID is added to the cookie name so that each login on the same browser keeps
        ' its own settings.
        Dim Cook As HttpCookie = Request.Cookies.Item("CalOpts" & GetCurrentLoginID)
        Dim NewCook As Boolean = False
        If Save Or (Cook Is Nothing) Then
            If (Cook Is Nothing) Then
                Cook = New HttpCookie("CalOpts" & GetCurrentLoginID)
                NewCook = True
            End If
            Cook.Values.Item("TskSort") = ddlTaskFilter.SelectedIndex
            Cook.Values.Item("DteSortBy") = ddlSortby.SelectedIndex
            Cook.Values.Item("DteSortDir") = ddlSortDir.SelectedIndex
            Cook.Values.Item("CatFilter") = ddlFilterBy.SelectedValue

            ' An expiry fifty years ahead keeps the settings across browser sessions.
            Cook.Expires = Date.Now.AddYears(50)
            ' Add is used for a new cookie and Set for one read from the request, so the response
            ' carries a single entry under this name.
            If NewCook Then
                Response.Cookies.Add(Cook)
            Else
                Response.Cookies.Set(Cook)
            End If
        Else
            ' Each stored index is capped at the last item, so a value saved for a longer list
            ' still selects a valid item. For example, a stored 5 with 3 items gives 2. A
            ' non-numeric value falls back to 0.
            ddlTaskFilter.SelectedIndex = Math.Min(NZInt(Cook.Values.Item("TskSort"), 0), ddlTaskFilter.Items.Count - 1)
            ddlSortby.SelectedIndex = Math.Min(NZInt(Cook.Values.Item("DteSortBy"), 0), ddlSortby.Items.Count - 1)
            ddlSortDir.SelectedIndex = Math.Min(NZInt(Cook.Values.Item("DteSortDir"), 0), ddlSortDir.Items.Count - 1)
            ' Applied only when the saved category still exists, so setting SelectedValue never
            ' targets a missing item.
            If ddlFilterBy.Items.FindByValue(NZStr(Cook.Values.Item("CatFilter"), "")) IsNot Nothing Then
                ddlFilterBy.SelectedValue = NZStr(Cook.Values.Item("CatFilter"), "")
            End If

        End If
        Return True
Err:
        Return False
    End Function
    ''' <summary>
    ''' Builds the seven day literals for the week from StartDate up to, but not including, EndDate.
    ''' Each row is expanded day by day, so an event spanning several days appears under every day
    ''' it covers, with text saying which part of the event falls on that day.
    ''' </summary>
    Private Sub LoadEvents(ByVal StartDate As Date, ByVal EndDate As Date)

        ' A result below 1 leaves the schedule as it was; the called method also receives
        ' lblErrMsgs.Text for its message.
        Dim RoleID As Integer = CtcComms.EnsureCurUserHasRole(lblErrMsgs.Text)
        If RoleID < 1 Then
            Exit Sub
        End If
        ' Viewing another person uses the team-member access query, whose rows supply ZFlag. The
        ' user's own list is fetched with the plain event query and passes 0 instead.
        Dim ViewRoleID As Integer = IIf(ictcPersonPicker.RoleID > 0, ictcPersonPicker.RoleID, RoleID)
        Dim Dt As DataTable = Nothing
        Dim GetCompleteEventsList As Boolean = False
        If ViewRoleID <> RoleID Then
            CtcComms.GetCompleteEventCRList2(StartDate, EndDate, ViewRoleID, Nothing, "P", Nothing, Nothing, Dt, CtcComms.SecurityModel.CurUserHasAccessToRoleTeamMember, CtcComms.DateFilterType.LessThanOrIsNullByDay, "tblCtcContact.TargetDate, tblCtcContact.CreatedDate", 500, lblErrMsgs.Text)
            GetCompleteEventsList = True
        Else
            CtcComms.GetEventList2(StartDate, EndDate, ViewRoleID, "P", Nothing, Nothing, Dt, "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", 500, lblErrMsgs.Text)

        End If
        ' The literals are cleared first because WriteEvent adds to their current text.
        litMonSchd.Text = ""
        litTuesSchd.Text = ""
        litWedSchd.Text = ""
        litThursSchd.Text = ""
        litFriSchd.Text = ""
        litSatSchd.Text = ""
        litSunSchd.Text = ""
        If Dt IsNot Nothing Then
            Dim iRow As Integer
            Dim iSubRow As Integer
            Dim RowStartDate As Date
            Dim RowEndDate As Date
            Dim RowPeriod As String
            For iRow = 0 To Dt.Rows.Count - 1

                RowStartDate = NZDate(Dt.Rows(iRow).Item("TargetDate"), Date.MinValue)
                RowEndDate = NZDate(Dt.Rows(iRow).Item("EndDate"), Date.MinValue)
                ' Both ends are cut to their calendar date before DateDiff, so spans counts the
                ' day boundaries crossed. For example, 1 Mar 22:00 to 3 Mar 08:00 gives 2, which
                ' produces three day entries. A missing EndDate becomes Date.MinValue, so spans is
                ' negative and the inner loop does not run.
                Dim spans As Integer = DateDiff(DateInterval.Day, CDate(Format(RowStartDate, "d MMM yyyy")), CDate(Format(RowEndDate, "d MMM yyyy")))

                For iSubRow = 0 To spans
                    ' The upper bound is exclusive, matching EndDate being the Monday after the
                    ' displayed Sunday.
                    Dim ThisDate As Date = DateAdd(DateInterval.Day, iSubRow, RowStartDate)
                    If (ThisDate < EndDate And ThisDate >= StartDate) Then
                        ' For the three-day example, the first day shows "22:00 onwards", the
                        ' middle day "Whole day" and the last day "until 08:00".
                        If spans > 0 Then
                            If iSubRow > 0 And iSubRow <> spans Then
                                RowPeriod = "Whole day"
                            ElseIf iSubRow = spans Then
                                RowPeriod = "until " & Format(RowEndDate, DteFmtDy)
                            Else
                                RowPeriod = Format(RowStartDate, DteFmtDy) & " onwards"
                            End If
                        Else

                            ' A one-day event whose times equal the configured full-day start and
                            ' end is shown as Whole day. Any other one-day event is shown as a
                            ' start - end range.
                            If Format(RowStartDate, "HH:mm") = Format(CtcComms.FullDayStartTime, "HH:mm") And Format(RowEndDate, "HH:mm") = Format(CtcComms.FullDayEndTime, "HH:mm") Then
                                RowPeriod = "Whole day"

                            Else
                                RowPeriod = Format(RowStartDate, DteFmtDy) & " - " & Format(RowEndDate, DteFmtDy)
                            End If

                        End If

                        If GetCompleteEventsList Then
                            WriteEvent(ThisDate, NZInt(Dt.Rows(iRow).Item("ContactID"), 0), RowPeriod, NZStr(Dt.Rows(iRow).Item("Subject"), ""), NZInt(Dt.Rows(iRow).Item("ZFlag"), 0), True)

                        Else
                            WriteEvent(ThisDate, NZInt(Dt.Rows(iRow).Item("ContactID"), 0), RowPeriod, NZStr(Dt.Rows(iRow).Item("Subject"), ""), 0, False)
                        End If
                    End If

                Next
            Next

        End If

    End Sub
    ''' <summary>
    ''' Adds one event line to the literal for EventDate's weekday, counting Monday as 1 through
    ''' Sunday as 7.
    ''' </summary>
    Private Sub WriteEvent(ByVal EventDate As Date, ByVal ContactID As Integer, ByVal Period As String, ByVal Subject As String, ByVal PrivateFlag As Short, ByVal ViewingOthersSchd As Boolean)

        Dim ThisWeekDayLit As Literal = Nothing
        Select Case Weekday(EventDate, FirstDayOfWeek.Monday)
            Case 1
                ThisWeekDayLit = litMonSchd
            Case 2
                ThisWeekDayLit = litTuesSchd
            Case 3
                ThisWeekDayLit = litWedSchd
            Case 4
                ThisWeekDayLit = litThursSchd
            Case 5
                ThisWeekDayLit = litFriSchd
            Case 6
                ThisWeekDayLit = litSatSchd
            Case 7
                ThisWeekDayLit = litSunSchd

        End Select
        Dim LinkTxt As String
        ' The subject is HTML-encoded before it goes into the markup; Period comes only from
        ' format strings and fixed text.
        Subject = HttpUtility.HtmlEncode(Subject)

        ' On another person's schedule, a flag of 1 shows the linked period and the subject. Any
        ' other value shows the period as plain text and replaces the subject with a Private
        ' marker.
        If ViewingOthersSchd Then
            If PrivateFlag = 1 Then
                LinkTxt = JSPopupWindowHTML("CalendarDetails.aspx?CID=" & ContactID.ToString, "c" & ContactID.ToString, Period, 700, 500, True, True, True, True, "")
            Else
                LinkTxt = Period
                Subject = " <SPAN class='privateEvent'>Private</SPAN>"
            End If

        Else
            LinkTxt = JSPopupWindowHTML("CalendarDetails.aspx?CID=" & ContactID.ToString, "c" & ContactID.ToString, Period, 700, 500, True, True, True, True, "")

        End If
        ' Whole-day entries are placed first so they sit above timed entries in the day cell.
        ' Other entries follow the order of the query.
        If StrComp(Period, "Whole day", CompareMethod.Text) = 0 Then
            ThisWeekDayLit.Text = "<SPAN class='WkEvent'>" & LinkTxt & " " & Subject & "</SPAN><BR>" & ThisWeekDayLit.Text
        Else
            ThisWeekDayLit.Text = ThisWeekDayLit.Text & "<SPAN class='WkEvent'>" & LinkTxt & " " & Subject & "</SPAN><BR>"

        End If

    End Sub
    ''' <summary>
    ''' Fills the task grid for the week using the task filter, category and sort dropdowns. A
    ''' filter value starting with "-" is passed, without the dash, as the owner or team argument
    ''' with no status. Any other value is passed as the status.
    ''' </summary>
    Private Sub LoadTasks(ByVal StartDate As Date, ByVal EndDate As Date)

        Dim RoleID As Integer = IIf(ictcPersonPicker.RoleID > 0, ictcPersonPicker.RoleID, draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickOrganisation))

        Dim taskList As DataTable = Nothing

        ' The sort-direction value is appended both to the chosen column and to the fallback date
        ' expression, so both keys sort the same way.
        If InStr(ddlTaskFilter.SelectedValue, "-") = 1 Then
            'load oustanding , by owner or team member
            CtcComms.GetTaskList2(StartDate, EndDate, RoleID, Nothing, Mid(ddlTaskFilter.SelectedValue, 2), ddlFilterBy.SelectedValue, taskList, "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", ddlSortby.SelectedValue & ddlSortDir.SelectedValue & ", ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)" & ddlSortDir.SelectedValue, 500, lblErrMsgs.Text)
        Else
            'use selected status
            CtcComms.GetTaskList2(StartDate, EndDate, RoleID, ddlTaskFilter.SelectedValue, Nothing, ddlFilterBy.SelectedValue, taskList, "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", ddlSortby.SelectedValue & ddlSortDir.SelectedValue & ", ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)" & ddlSortDir.SelectedValue, 500, lblErrMsgs.Text)

        End If
        If taskList IsNot Nothing Then
            dgTasks.DataSource = taskList
            dgTasks.DataBind()
        End If
        ' The footer is shown only when no rows are bound, which makes it the empty-list display.
        ' When taskList is Nothing, the grid keeps whatever items it already holds.
        dgTasks.ShowFooter = (dgTasks.Items.Count < 1)

    End Sub
    ''' <summary>
    ''' Weekday with Monday first returns 1 to 7, so StartOfWk is the Monday on or before SelDate.
    ''' For example, Thursday 14 Mar gives 4, and the start is 11 Mar. EndOfWk is the following
    ''' Monday and serves as an exclusive bound.
    ''' </summary>
    Private Sub CalWeekDates(ByRef StartOfWk As Date, ByRef EndOfWk As Date)
        StartOfWk = DateAdd(DateInterval.Day, 0 - Weekday(SelDate, FirstDayOfWeek.Monday) + 1, SelDate)
        EndOfWk = DateAdd(DateInterval.Day, 7, StartOfWk)


    End Sub
    Private Sub SetControlsForScopeAndDate(ByVal StartDate As Date, ByVal EndDate As Date, ByVal RoleID As Integer)

        If RoleID > 0 Then
            Dim PersonID As Integer = GetPersonID(RoleID, Nothing)
            Dim GivenName As String = Nothing
            Dim MiddleName As String = Nothing
            Dim FamilyName As String = Nothing
            Dim tWorkPhone As String = Nothing
            Dim tWorkE As String = Nothing
            ' litScope.Text takes the display name from this call, and the possessive is then
            ' appended to it.
            GetPersonDetails(PersonID, GivenName, MiddleName, FamilyName, tWorkPhone, tWorkE, litScope.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            litScope.Text &= "'s"
            lbnRevertToMyself.Visible = True

        Else
            litScope.Text = "My"
            lbnRevertToMyself.Visible = False
        End If
        ' Keeps the viewed role in a hidden field on the page.
        hRID.Value = RoleID
        ' StartDate is shifted by the configured start hour so that the day add links carry that
        ' time; the day labels show only the day and month.
        StartDate = DateAdd(DateInterval.Hour, CtcComms.StartHour, StartDate)
        ' EndDate minus one day is the Sunday. For example, 11 Mar 2024 with an exclusive end of
        ' 18 Mar gives "11 Mar - 17 Mar 2024".
        lblDate.Text = (Format(StartDate, IIf(Year(StartDate) = Year(EndDate), DteFmtSmeYr, DteFmt))) & " - " & (Format(DateAdd(DateInterval.Day, -1, EndDate), DteFmt))

        litAddEvent.Text = JSPopupWindowHTML("CalendarDetails.aspx?Date=" & HttpUtility.UrlEncode(DateAdd(DateInterval.Hour, CtcComms.StartHour, SelDate)) & "&RID=" & RoleID, "MyPopUpWindow", "Add Event", 700, 500, True, True, True, True, "")
        ' The task link passes SelDate itself, not the week start.
        litAddTask.Text = JSPopupWindowHTML("TaskDetails.aspx?Date=" & HttpUtility.UrlEncode(SelDate) & "&RID=" & RoleID, "MyPopUpWindow", "Add Task", 700, 500, True, True, True, True, "")
        litMonDate.Text = Format(StartDate, "d MMM")
        ' Each day link passes that day's date plus the start hour in DteLinkFmt, URL-encoded,
        ' along with the viewed role.
        litMonAdd.Text = JSPopupWindowHTML("CalendarDetails.aspx?Date=" & HttpUtility.UrlEncode(Format(StartDate, DteLinkFmt)) & "&RID=" & RoleID, "MyPopUpWindow", "Add Event", 700, 500, True, True, True, True, "")

        litTuesDate.Text = Format(DateAdd(DateInterval.Day, 1, StartDate), "d MMM")
        litTuesAdd.Text = JSPopupWindowHTML("CalendarDetails.aspx?Date=" & HttpUtility.UrlEncode(Format(DateAdd(DateInterval.Day, 1, StartDate), DteLinkFmt)) & "&RID=" & RoleID, "MyPopUpWindow", "Add Event", 700, 500, True, True, True, True, "")

        litWedDate.Text = Format(DateAdd(DateInterval.Day, 2, StartDate), "d MMM")
        litWedAdd.Text = JSPopupWindowHTML("CalendarDetails.aspx?Date=" & HttpUtility.UrlEncode(Format(DateAdd(DateInterval.Day, 2, StartDate), DteLinkFmt)) & "&RID=" & RoleID, "MyPopUpWindow", "Add Event", 700, 500, True, True, True, True, "")

        litThursDate.Text = Format(DateAdd(DateInterval.Day, 3, StartDate), "d MMM")
        litThursAdd.Text = JSPopupWindowHTML("CalendarDetails.aspx?Date=" & HttpUtility.UrlEncode(Format(DateAdd(DateInterval.Day, 3, StartDate), DteLinkFmt)) & "&RID=" & RoleID, "MyPopUpWindow", "Add Event", 700, 500, True, True, True, True, "")

        litFriDate.Text = Format(DateAdd(DateInterval.Day, 4, StartDate), "d MMM")
        litFriAdd.Text = JSPopupWindowHTML("CalendarDetails.aspx?Date=" & HttpUtility.UrlEncode(Format(DateAdd(DateInterval.Day, 4, StartDate), DteLinkFmt)) & "&RID=" & RoleID, "MyPopUpWindow", "Add Event", 700, 500, True, True, True, True, "")

        litSatDate.Text = Format(DateAdd(DateInterval.Day, 5, StartDate), "d MMM")
        litSatAdd.Text = JSPopupWindowHTML("CalendarDetails.aspx?Date=" & HttpUtility.UrlEncode(Format(DateAdd(DateInterval.Day, 5, StartDate), DteLinkFmt)) & "&RID=" & RoleID, "MyPopUpWindow", "Add Event", 700, 500, True, True, True, True, "")

        litSunDate.Text = Format(DateAdd(DateInterval.Day, 6, StartDate), "d MMM")
        litSunAdd.Text = JSPopupWindowHTML("CalendarDetails.aspx?Date=" & HttpUtility.UrlEncode(Format(DateAdd(DateInterval.Day, 6, StartDate), DteLinkFmt)) & "&RID=" & RoleID, "MyPopUpWindow", "Add Event", 700, 500, True, True, True, True, "")

    End Sub

    ''' <summary>
    ''' Only data rows are rewritten; header and footer rows are left alone. The subject cell
    ''' becomes a popup link keyed by the row's ContactID.
    ''' </summary>
    Private Sub dgTasks_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgTasks.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim tc As TableCell
            tc = e.Item.Cells(iColTskSubj)
            tc.Text = JSPopupWindowHTML("TaskDetails.aspx?CID=" & NZInt(e.Item.DataItem("ContactID"), 0).ToString, "t" & NZInt(e.Item.DataItem("ContactID"), 0).ToString, NZStr(e.Item.DataItem("Subject"), ""), 700, 500, True, True, True, True, "")
        End If


    End Sub

    ''' <summary>
    ''' The labels are refreshed before the data is reloaded, so the header and links match the
    ''' newly picked role.
    ''' </summary>
    Private Sub ictcPersonPicker_OnChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles ictcPersonPicker.OnChange
        Dim StartDate As Date
        Dim EndDate As Date
        CalWeekDates(StartDate, EndDate)
        SetControlsForScopeAndDate(StartDate, EndDate, ictcPersonPicker.RoleID)
        LoadEvents(StartDate, EndDate)
        LoadTasks(StartDate, EndDate)

    End Sub

    Private Sub lbnRevertToMyself_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnRevertToMyself.Click
        ' Setting -1 returns the page to the current user's own calendar, since only role IDs
        ' above zero select another person.
        ictcPersonPicker.RoleID = -1
        Dim StartDate As Date
        Dim EndDate As Date
        CalWeekDates(StartDate, EndDate)
        SetControlsForScopeAndDate(StartDate, EndDate, ictcPersonPicker.RoleID)
        LoadEvents(StartDate, EndDate)
        LoadTasks(StartDate, EndDate)

    End Sub

    Private Sub lbnTaskFilter_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnTaskFilter.Click
        Dim StartDate As Date
        Dim EndDate As Date
        CalWeekDates(StartDate, EndDate)
        LoadTasks(StartDate, EndDate)
        ' The settings are saved after the filter is applied, so the cookie holds the selections
        ' behind the shown list.
        UserSettings(True)

    End Sub

    ''' <summary>
    ''' Requests a rendered print version of the week. A job number above zero is then fetched, and
    ''' errors go to lblErrMsgs.
    ''' </summary>
    Private Sub rlbPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles rlbPrint.Click
        Dim RoleID As Integer = IIf(ictcPersonPicker.RoleID > 0, ictcPersonPicker.RoleID, draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickOrganisation))
        ' Uses the same role fallback as LoadTasks and passes SelDate in DteFmt's pattern along
        ' with the role.
        Dim wpc As Integer = BizCubeMain.PrintMain.RequestPrintHTML(PrintAppProtocol & PrintAppIP & PrintAppName & "/draraVel/Calendar/CalendarWPrint.aspx?RID=" & RoleID & "&Date=" & Format(SelDate, "d MMM yyyy"), 7, False, 100, True, lblErrMsgs.Text)
        If wpc > 0 Then
            BizCubeMain.PrintMain.FetchPrintJob(wpc, True, 500, 500, lblErrMsgs.Text, "")

        End If

    End Sub
End Class
