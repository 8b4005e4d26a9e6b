Imports Telerik.Web.UI

''' <summary>
''' Month-view calendar page: it shows events for a chosen person in a six-week grid, with a task
''' list and print support driven by the same visible date range.
''' </summary>
Public Class CalendarM
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Dim DteFmt As String = "d MMM yyyy"
    ''' <summary>
    ''' Time-of-day format for event period labels, giving text such as "14:00 onwards" or "until
    ''' 09:00".
    ''' </summary>
    Dim DteFmtDy As String = "HH:mm"
    Dim DteFmtSmeDy As String = "HH:mm"
    Dim DteFmtSmeYr As String = "d MMM"

    ''' <summary>
    ''' Index of the task grid cell whose text dgTasks_ItemDataBound replaces with a popup link to
    ''' the task.
    ''' </summary>
    Dim iColTskSubj As Integer = 0

    ''' <summary>
    ''' Set again on every request, postbacks included, from the "Date" query value. It sets the
    ''' visible range, the month header and each grid row's CurMonth flag.
    ''' </summary>
    Dim SelDate As Date


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A missing or unreadable "Date" value falls back to today, so the page always has a month
        ' to show.
        SelDate = NZDate(Request.QueryString("Date"), Today)
        If Not IsPostBack Then
            ' Must run before LoadEvents, because LoadEvents reads ictcPersonPicker.RoleID to
            ' choose whose schedule to load.
            InitPageControlValues()

            Dim StartOfMonth As Date, EndOfMonth As Date
            CalMonthDates(StartOfMonth, EndOfMonth)
            LoadEvents(StartOfMonth, EndOfMonth)
            SetControlsForDate(StartOfMonth, EndOfMonth)
            SetControlsForScope(ictcPersonPicker.RoleID)

            Dim bResult As Boolean = True
            ' The task bar is hidden on first load. Tasks are only bound by the ReloadTasks
            ' postback, a filter change or a scope change.
            TDTaskBar.Visible = False
        ElseIf Request("__EventTarget") = "ReloadSchd" Then
            ' A postback whose __EventTarget is "ReloadSchd" rebuilds only the month grid and
            ' leaves the header, scope and tasks as they were.
            Dim StartOfMonth As Date, EndOfMonth As Date
            CalMonthDates(StartOfMonth, EndOfMonth)
            LoadEvents(StartOfMonth, EndOfMonth)

            Dim bResult As Boolean = True
        ElseIf Request("__EventTarget") = "ReloadTasks" Then
            ' "ReloadTasks" refreshes the month grid as well as the task list, over the same
            ' visible range.
            Dim StartOfMonth As Date, EndOfMonth As Date
            CalMonthDates(StartOfMonth, EndOfMonth)
            LoadEvents(StartOfMonth, EndOfMonth)
            LoadTasks(StartOfMonth, EndOfMonth)
        End If
    End Sub


#Region " Data handling "

    Private Sub InitPageControlValues()

        ' A missing "RID" becomes -1, which every scope check here treats as viewing the current
        ' user's own calendar.
        ictcPersonPicker.RoleID = NZInt(Request.QueryString("RID"), -1)

        UserSettings()
    End Sub

    ''' <summary>
    ''' Returns True on success and False if any step raises an error. With Save False it restores
    ''' the task filter from a per-login cookie; with Save True it writes the filter to that cookie.
    ''' </summary>
    Private Function UserSettings(Optional ByVal Save As Boolean = False) As Boolean
        Dim bIsNew As Boolean
        On Error GoTo L1

        Dim c As System.Web.HttpCookie = Request.Cookies("CalOpts" & IGWebAppSecure.GetCurrentLoginID)

        ' When no cookie exists, even a read writes one holding the dropdown's current index, so
        ' the default filter is saved on the first visit.
        If Save Or c Is Nothing Then
            If c Is Nothing Then
                c = New System.Web.HttpCookie("CalOpts" & IGWebAppSecure.GetCurrentLoginID)
                bIsNew = True
            End If

            c.Values("TskSort") = ddlTaskFilter.SelectedIndex

            c.Expires = Date.Now.AddYears(50)

            ' A new cookie is added to the response; an existing one is replaced with Set so the
            ' response does not carry a duplicate.
            If bIsNew Then
                Response.Cookies.Add(c)
            Else
                Response.Cookies.Set(c)
            End If
        Else
            'Retrieve
            ddlTaskFilter.SelectedIndex = Math.Min(NZInt(c.Values("TskSort"), 0), ddlTaskFilter.Items.Count - 1)
        End If
        UserSettings = True

L0:
        c = Nothing
        Exit Function
' Error path: the result is set to False, then control goes back to L0 to release the cookie
' reference and leave.
L1:
        UserSettings = False
        GoTo L0
    End Function

    ''' <summary>
    ''' Builds the month grid's HTML for each day in [StartDate, EndDate). Nothing is bound if the
    ''' current user has no role (result below 1).
    ''' </summary>
    Private Sub LoadEvents(ByVal StartDate As Date, _
                            ByVal EndDate As Date)

        ' Keyed by "d MMM" with no year, so GenCalendarDT finds entries by day and month only.
        Dim DatesWEventsList As New SortedList
        Dim dt As System.Data.DataTable = Nothing
        Dim iRoleID As Integer, iResult As Integer
        iResult = EnsureCurUserHasRole(lblErrMsgs.Text)
        If iResult < 1 Then Exit Sub

        ' A positive picker RoleID selects another person; otherwise the current user's own role
        ' from EnsureCurUserHasRole is used.
        iRoleID = IIf(ictcPersonPicker.RoleID > 0, ictcPersonPicker.RoleID, iResult)

        Dim bViewingOthersSchd As Boolean
        ' For another person's schedule the complete list is queried. Its rows supply the ZFlag
        ' that WriteEvent uses to decide whether to show details.
        If iRoleID <> iResult Then
            CtcComms.GetCompleteEventCRList2(StartDate, EndDate, iRoleID, Nothing, "P", Nothing, Nothing, dt, CtcComms.SecurityModel.EmployeeOrg, CtcComms.DateFilterType.CreatedDate, "tblCtcContact.TargetDate, tblCtcContact.CreatedDate", 500, lblErrMsgs.Text)
            bViewingOthersSchd = True
        Else
            CtcComms.GetEventList2(StartDate, EndDate, iRoleID, "P", Nothing, Nothing, dt, "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", 500, lblErrMsgs.Text)
        End If

        If Not dt Is Nothing Then
            Dim iRow As Integer, dteStart As Date, dteEnd As Date, dteWElem As Date
            Dim iDays As Integer, iWIndx As Integer, strDateInfo As String
            For iRow = 0 To dt.Rows.Count - 1
                dteStart = NZDate(dt.Rows(iRow)("TargetDate"), Date.MinValue)
                dteEnd = NZDate(dt.Rows(iRow)("EndDate"), Date.MinValue)
                ' Rounding both ends to whole dates counts calendar days crossed, not elapsed
                ' time. For example, 23:00 on 10 Mar to 01:00 on 11 Mar gives 1.
                iDays = DateDiff(DateInterval.Day, CDate(Format(dteStart, "d MMM yyyy")), CDate(Format(dteEnd, "d MMM yyyy")))
                For iWIndx = 0 To iDays
                    ' The event's start time-of-day is kept, and the range check below compares
                    ' against that.
                    dteWElem = DateAdd(DateInterval.Day, iWIndx, dteStart)

                    ' Days of a multi-day event that fall outside the visible range are skipped,
                    ' so only the in-range part is written.
                    If dteWElem < EndDate And dteWElem >= StartDate Then
                        ' Labels for multi-day events: the first day gets "start onwards", the
                        ' last day "until end", and days between "Whole day". For example, 10 Mar
                        ' 14:00 to 12 Mar 09:00 gives "14:00 onwards", "Whole day", "until 09:00".
                        If iDays > 0 Then
                            If iWIndx > 0 And iWIndx <> iDays Then
                                strDateInfo = "Whole day"
                            ElseIf iWIndx = iDays Then
                                strDateInfo = "until " & Format(dteEnd, DteFmtDy)
                            Else
                                strDateInfo = Format(dteStart, DteFmtDy) & " onwards"
                            End If
                        Else
                            ' A single-day event is labelled "Whole day" only when both times
                            ' exactly match the configured full-day start and end times.
                            If Format(dteStart, "HH:mm") = Format(CtcComms.FullDayStartTime, "HH:mm") And Format(dteEnd, "HH:mm") = Format(CtcComms.FullDayEndTime, "HH:mm") Then
                                strDateInfo = "Whole day"
                            Else
                                strDateInfo = Format(dteStart, DteFmtDy) & " - " & Format(dteEnd, DteFmtDy)
                            End If
                        End If
                        If bViewingOthersSchd Then
                            WriteEvent(DatesWEventsList, dteWElem, NZInt(dt.Rows(iRow)("ContactID"), 0), strDateInfo, NZStr(dt.Rows(iRow)("Subject"), ""), NZInt(dt.Rows(iRow)("ZFlag"), 0), True)
                        Else
                            ' On the user's own calendar the flag is unused, so 0 is passed.
                            WriteEvent(DatesWEventsList, dteWElem, NZInt(dt.Rows(iRow)("ContactID"), 0), strDateInfo, NZStr(dt.Rows(iRow)("Subject"), ""), 0, False)
                        End If
                    End If
                Next
            Next
        End If

        Dim dtWEv As DataTable = Nothing
        GenCalendarDT(StartDate, EndDate, dtWEv, DatesWEventsList)

        rptMonthView.DataSource = dtWEv
        rptMonthView.DataBind()
    End Sub

    ''' <summary>
    ''' Turns one event on one day into an HTML span and merges it into that day's entry. For
    ''' another person's schedule, a ZFlag of 1 shows the popup link and subject; any other value
    ''' shows the period as plain text and a "Private" label in place of the subject.
    ''' </summary>
    Private Sub WriteEvent(ByRef DatesWEventsList As SortedList, ByVal EventDate As Date, ByVal ContactID As Integer, ByVal Period As String, ByVal Subject As String, ByVal PrivateFlag As Int16, ByVal ViewingOthersSchd As Boolean)

        Dim strD As String = Format(EventDate, "d MMM")
        Dim strWkEvent As String

        Dim strTime As String
        If ViewingOthersSchd Then
            If PrivateFlag = 1 Then
                strTime = IGWebAppSecure.Main.JSPopupWindowHTML("CalendarDetails.aspx?CID=" & ContactID, "c" & ContactID, Period, 700, 500, True, True, False)
                ' The subject is HTML-encoded because it is concatenated straight into markup.
                Subject = System.Web.HttpUtility.HtmlEncode(Subject)
            Else
                strTime = Period
                Subject = " <SPAN class='privateEvent'>Private</SPAN>"
            End If
        Else
            strTime = IGWebAppSecure.Main.JSPopupWindowHTML("CalendarDetails.aspx?CID=" & ContactID, "c" & ContactID, Period, 700, 500, True, True, False)
            Subject = System.Web.HttpUtility.HtmlEncode(Subject)
        End If
        strWkEvent = "<SPAN class='WkEvent'>" & strTime & " " & Subject & "</SPAN><BR>"

        ' "Whole day" entries are put before the day's existing text so they list first; timed
        ' entries are appended in query order.
        If DatesWEventsList.ContainsKey(strD) Then
            If StrComp(Period, "Whole day", vbTextCompare) = 0 Then
                DatesWEventsList(strD) = strWkEvent & DatesWEventsList(strD)
            Else
                DatesWEventsList(strD) = DatesWEventsList(strD) & strWkEvent
            End If
        Else
            DatesWEventsList.Add(strD, strWkEvent)
        End If
    End Sub

    ''' <summary>
    ''' Always builds 42 rows, six weeks of seven days, starting at StartDate. Each row holds the
    ''' display label, that day's event HTML, a current-month flag and a full date reference.
    ''' </summary>
    Private Sub GenCalendarDT(ByVal StartDate As Date, ByVal EndDate As Date, ByRef dt As System.Data.DataTable, ByVal DatesWEventsList As SortedList)
        dt = New System.Data.DataTable
        Dim myDataColumn As New DataColumn
        myDataColumn.DataType = GetType(System.String)
        myDataColumn.ColumnName = "DateDisp"
        dt.Columns.Add(myDataColumn)

        myDataColumn = New DataColumn
        myDataColumn.DataType = GetType(System.String)
        myDataColumn.ColumnName = "Events"
        dt.Columns.Add(myDataColumn)

        myDataColumn = New DataColumn
        myDataColumn.DataType = GetType(System.Int32)
        myDataColumn.ColumnName = "CurMonth"
        dt.Columns.Add(myDataColumn)

        myDataColumn = New DataColumn
        myDataColumn.DataType = GetType(System.String)
        myDataColumn.ColumnName = "DateRef"
        dt.Columns.Add(myDataColumn)

        Dim iIndx As Int16, myDataRow As DataRow, strDteD As String, strDteREF As String

        For iIndx = 0 To 41
            myDataRow = dt.NewRow()
            strDteD = Format(DateAdd(DateInterval.Day, iIndx, StartDate), "d MMM")
            myDataRow("DateDisp") = strDteD
            myDataRow("Events") = IIf(DatesWEventsList.ContainsKey(strDteD), DatesWEventsList(strDteD), "")
            ' Compares month numbers only, giving 1 for days in SelDate's month and 0 for the
            ' leading and trailing days of neighbouring months.
            myDataRow("CurMonth") = IIf(Month(DateAdd(DateInterval.Day, iIndx, StartDate)) = Month(SelDate), 1, 0)
            ' Unlike DateDisp, this keeps the year, so it identifies the day exactly.
            strDteREF = Format(DateAdd(DateInterval.Day, iIndx, StartDate), "d MMM yyyy")
            myDataRow("DateRef") = strDteREF
            dt.Rows.Add(myDataRow)
        Next

    End Sub

    ''' <summary>
    ''' With no picked person it falls back to the current organisation role. Tasks are filtered by
    ''' the dropdown.
    ''' </summary>
    Private Sub LoadTasks(ByVal StartDate As Date, ByVal EndDate As Date)
        Dim iRoleID As Integer
        Dim dt As System.Data.DataTable = Nothing

        iRoleID = IIf(ictcPersonPicker.RoleID > 0, ictcPersonPicker.RoleID, draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickOrganisation))
        ' A filter value starting with "-" has the dash removed and goes in the other filter
        ' argument. For example, "-5" passes "5" there instead of "-5" in the first.
        If InStr(ddlTaskFilter.SelectedValue, "-") <> 1 Then
            CtcComms.GetTaskList2(StartDate, EndDate, iRoleID, ddlTaskFilter.SelectedValue, Nothing, Nothing, dt)
        Else
            CtcComms.GetTaskList2(StartDate, EndDate, iRoleID, Nothing, Mid(ddlTaskFilter.SelectedValue, 2), Nothing, dt)
        End If

        ' When no table comes back the grid is not rebound and keeps whatever it showed before.
        If Not dt Is Nothing Then
            dgTasks.DataSource = dt
            dgTasks.DataBind()
        End If
        ' The footer is shown only when the grid has no rows.
        dgTasks.ShowFooter = dgTasks.Items.Count < 1

    End Sub


    Private Sub CalMonthDates(ByRef StartOfMonth As Date, ByRef EndOfMonth As Date)
        ' The visible range comes from CtcComms for SelDate; every load path uses this same start
        ' and end.
        CtcComms.GetVisibleCalRange(SelDate, StartOfMonth, EndOfMonth)
    End Sub

    Private Sub SetControlsForDate(ByVal StartDate As Date, ByVal EndDate As Date)
        lblDate.Text = Format(SelDate, "MMM yyyy")
        ' The new event's default time is SelDate plus StartHour hours, URL-encoded into the
        ' popup's query string.
        litAddEvent.Text = IGWebAppSecure.Main.JSPopupWindowHTML("CalendarDetails.aspx?Date=" & System.Web.HttpUtility.UrlEncode(DateAdd(DateInterval.Hour, StartHour, SelDate)), "MyPopUpWindow", "Add Event", 700, 500, True, True, True, True)
        litAddTask.Text = IGWebAppSecure.Main.JSPopupWindowHTML("TaskDetails.aspx?Date=" & System.Web.HttpUtility.UrlEncode(DateAdd(DateInterval.Hour, StartHour, SelDate)), "MyPopUpWindow", "Add Task", 700, 500, True, True, True, True)
    End Sub

    Private Sub SetControlsForScope(ByVal RoleID As Integer)
        If RoleID > 0 Then
            ' GetPersonDetails writes the person's name into litScope.Text through a by-reference
            ' argument, then "'s" is appended.
            GetPersonDetails(GetPersonID(RoleID, Nothing), Nothing, Nothing, Nothing, Nothing, Nothing, litScope.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            litScope.Text &= "'s"
            lbnRevertToMyself.Visible = True
        Else
            litScope.Text = "My"
            lbnRevertToMyself.Visible = False
        End If
        ' Keeps the active RoleID in a hidden field, so the scope is available in the page's
        ' markup.
        hRID.Value = RoleID
    End Sub

#End Region

#Region " Tasks "
    Private Sub dgTasks_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgTasks.ItemDataBound
        ' Only data rows are changed; header and footer rows pass through untouched.
        If (e.Item.ItemType = ListItemType.AlternatingItem) Or (e.Item.ItemType = ListItemType.Item) Then
            e.Item.Cells(iColTskSubj).Text = IGWebAppSecure.Main.JSPopupWindowHTML("TaskDetails.aspx?CID=" & NZInt(e.Item.DataItem("ContactID"), 0), "t" & NZInt(e.Item.DataItem("ContactID"), 0), NZStr(e.Item.DataItem("Subject"), ""), 700, 500, True, True, True, True)
        End If
    End Sub

    Private Sub ddlTaskFilter_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlTaskFilter.SelectedIndexChanged
        Dim StartOfMonth As Date, EndOfMonth As Date
        CalMonthDates(StartOfMonth, EndOfMonth)
        LoadTasks(StartOfMonth, EndOfMonth)

        ' Saves the new filter to the cookie after reloading, so the next first load restores it.
        UserSettings(True)
    End Sub
#End Region

#Region " Scope "
    ''' <summary>
    ''' A scope change updates the header, then reloads both events and tasks for the newly picked
    ''' role.
    ''' </summary>
    Private Sub ictcPersonPicker_OnChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles ictcPersonPicker.OnChange
        SetControlsForScope(ictcPersonPicker.RoleID)

        Dim StartOfMonth As Date, EndOfMonth As Date
        CalMonthDates(StartOfMonth, EndOfMonth)
        LoadEvents(StartOfMonth, EndOfMonth)
        LoadTasks(StartOfMonth, EndOfMonth)
    End Sub

    Private Sub lbnRevertToMyself_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnRevertToMyself.Click
        ' Setting -1 returns the page to the current user's own calendar on the next load.
        ictcPersonPicker.RoleID = -1
        SetControlsForScope(ictcPersonPicker.RoleID)

        Dim StartOfMonth As Date, EndOfMonth As Date
        CalMonthDates(StartOfMonth, EndOfMonth)
        LoadEvents(StartOfMonth, EndOfMonth)
        LoadTasks(StartOfMonth, EndOfMonth)
    End Sub

#End Region

#Region " Print "

    ''' <summary>
    ''' Asks the print service to render the print page for the same role and month. If it returns a
    ''' job number above 0, that job is fetched; errors are reported in lblErrMsgs.
    ''' </summary>
    Private Sub rlbPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rlbPrint.Click
        Dim iRoleID As Integer
        iRoleID = IIf(ictcPersonPicker.RoleID > 0, ictcPersonPicker.RoleID, draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickOrganisation))

        Dim iJobID As Integer
        iJobID = BizCubeMain.PrintMain.RequestPrintHTML(draraVel.PrintAppProtocol & draraVel.PrintAppIP & draraVel.PrintAppName & "/draraVel/Calendar/CalendarMPrint.aspx?RID=" & iRoleID & "&Date=" & Format(SelDate, "d MMM yyyy"), BizCubeMain.PrintMain.PrtOrientation.Portriat, True, 100, True, lblErrMsgs.Text)
        If iJobID > 0 Then
            BizCubeMain.PrintMain.FetchPrintJob(iJobID, True, 500, 500, lblErrMsgs.Text)
        End If
    End Sub

#End Region
End Class
