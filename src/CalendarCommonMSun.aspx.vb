' Renders a month grid of events for a common calendar, with weeks starting on Sunday. Page_Load
' reads the selected date, gets the visible range from CtcComms, and calls LoadEvents. LoadEvents
' fetches rows for the calendar's role, or for a person chosen in the picker, and WriteEvent turns
' each day an event touches into an HTML snippet. GenCalendarDT then lays the snippets into 42
' cells bound to rptMonthView. The picker, the revert link and the reload postbacks all repeat the
' same range-then-LoadEvents sequence, and SetControlsForScope keeps the scope label and the
' hidden role field in step.
Option Strict Off
Option Explicit On
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls
Imports BizCubeMain
Imports iProject
Imports iKnowledgeBase
Imports GlobalSearch.clsGSR
Imports GlobalSearch.clsGSC
Imports PetersDatePackage.DatePackage
Imports JsonFX.Json

Partial Class CalendarCommonMSun
    Inherits System.Web.UI.Page

    Private DteFmt As String = "d MMM yyyy"
    ''' <summary>
    ''' Time format used to build the period text on each event line, such as "09:00 onwards".
    ''' </summary>
    Private DteFmtDy As String = "HH:mm"
    Private DteFmtSmeDy As String = "HH:mm"
    Private DteFmtSmeYr As String = "d MMM"
    ''' <summary>
    ''' Index of the cell in a task grid row that gets replaced by a popup link to the task details.
    ''' </summary>
    Private iColTskSubj As Integer = 0
    ''' <summary>
    ''' Set at the start of every request from the query string, so every range, header and print
    ''' URL follows the Date parameter rather than any posted state.
    ''' </summary>
    Private SelDate As Date

#Region " Windows Form Designer generated code "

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
        ' A missing or unreadable Date parameter falls back to today, which shows the current
        ' month.
        SelDate = BizCubeMain.modData.NZDate(Request.QueryString("Date"), Today)

        Dim ReloadMonth As Boolean

        ' On first load the picker role must be set before LoadEvents runs, because LoadEvents
        ' reads it to decide whose events to fetch.
        If Not IsPostBack Then
            Dim DateS As Date
            Dim DateE As Date

            InitPageControlValues()

            CalMonthDates_StartSun(DateS, DateE)
            LoadEvents(DateS, DateE)
            SetControlsForDate(DateS, DateE)
            SetControlsForScope(CtcComms.getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal")))
            ReloadMonth = True
        ElseIf (Request("__EventTarget") = "ReloadSchd") Then
            Dim DateS As Date
            Dim DateE As Date

            'Fetch calendar event for currently selected month
            CalMonthDates_StartSun(DateS, DateE)
            LoadEvents(DateS, DateE)
            ReloadMonth = True
        ElseIf (Request("__EventTarget") = "ReloadTasks") Then
            Dim DateS As Date
            Dim DateE As Date
            CalMonthDates_StartSun(DateS, DateE)
            LoadEvents(DateS, DateE)
        End If

    End Sub

    Private Sub InitPageControlValues()
        ictcPersonPicker.RoleID = BizCubeMain.modData.NZInt(Request.QueryString("RID"), -1)

        'Load the Calendar Settings for current user
        UserSettings()
    End Sub
    ''' <summary>
    ''' Makes sure a per-login options cookie exists with a far-off expiry, creating it when missing
    ''' or re-sending it when Save is set. Any error jumps to L1, so the result is False on failure
    ''' and True otherwise.
    ''' </summary>
    Private Function UserSettings(Optional ByVal Save As Boolean = False) As Boolean
        Dim NewCkyC As Boolean
        On Error GoTo L1

        Dim ckyC As System.Web.HttpCookie = Request.Cookies("CalOpts" & IGWebAppSecure.Main.GetCurrentLoginID)

        If Save = True Or ckyC Is Nothing Then
            If ckyC Is Nothing Then
                ckyC = New System.Web.HttpCookie("CalOpts" & IGWebAppSecure.Main.GetCurrentLoginID)
                NewCkyC = True

            End If

            ' The expiry is pushed fifty years ahead each time, so a saved cookie effectively
            ' never lapses; no values are written to it here.
            ckyC.Expires = Date.Now.AddYears(50)
            If NewCkyC Then
                Response.Cookies.Add(ckyC)
            Else
                Response.Cookies.Set(ckyC)
            End If
        End If

        Return True
L1:
        Return False
    End Function

    ''' <summary>
    ''' Fetches event rows for the visible range, turns each day an event touches into an HTML line
    ''' keyed by "d MMM", and binds the 42-cell grid. Whole-day lines go first in a cell, and timed
    ''' lines follow in the order the rows come back.
    ''' </summary>
    Private Sub LoadEvents(ByVal StartDate As Date, ByVal EndDate As Date)
        Dim DatesWEventsList As New SortedList   'Contain a list of Hashtables of Chronological Events for each Date
        Dim dt As DataTable = Nothing
        Dim DSout As DataTable
        Dim i As Integer
        Dim ShowAllTasks As Boolean
        Dim OwnerRoleID As Integer
        Dim ownerRID As Integer

        OwnerRoleID = CtcComms.getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal"))

        ' With no valid calendar role nothing is fetched and the repeater is not rebound.
        If OwnerRoleID < 1 Then
            Return
        End If

        ' A positive picker role means another person's schedule is being viewed; otherwise the
        ' calendar's own role is used.
        ownerRID = IIf(ictcPersonPicker.RoleID > 0, ictcPersonPicker.RoleID, OwnerRoleID)

        ' Another person's events come from a different list call that also returns ZFlag, which
        ' WriteEvent uses to decide what may be shown.
        If ownerRID <> OwnerRoleID Then
            CtcComms.GetCompleteEventCRList2(StartDate, EndDate, ownerRID, Nothing, "P", Nothing, Nothing, dt, CtcComms.SecurityModel.CommonCal, CtcComms.DateFilterType.Full, "tblCtcContact.TargetDate, tblCtcContact.CreatedDate", 500, lblErrMsgs.Text)
            ShowAllTasks = True
        Else
            CtcComms.GetEventList2(StartDate, EndDate, ownerRID, "P", Nothing, Nothing, dt, "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", 500, lblErrMsgs.Text)
        End If

        Dim DayPeriod As String
        Dim days As Integer
        Dim dStartDate As Date
        Dim dEndDate As Date
        Dim j As Integer
        Dim dtCheckDate As Date

        If Not dt Is Nothing Then
            For i = 0 To dt.Rows.Count - 1
                dStartDate = NZDate(dt.Rows(i)("TargetDate"), Date.MinValue)
                dEndDate = NZDate(dt.Rows(i)("EndDate"), Date.MinValue)

                ' Formatting to "d MMM yyyy" and parsing back strips the time, so days counts
                ' calendar days crossed. For example, 3 Mar 09:00 to 5 Mar 17:00 gives 2. A
                ' missing EndDate becomes Date.MinValue, days goes negative and the inner loop
                ' adds nothing for that row.
                days = CInt(DateDiff(DateInterval.Day, CDate(Format(dStartDate, "d MMM yyyy")), CDate(Format(dEndDate, "d MMM yyyy")), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))

                For j = 0 To days
                    dtCheckDate = DateAdd(DateInterval.Day, j, dStartDate)

                    ' Days falling outside the range, from StartDate up to but not including
                    ' EndDate, are skipped, so long events only fill visible cells.
                    If dtCheckDate < EndDate And dtCheckDate >= StartDate Then

                        ' Tracing the 3–5 Mar example: j=0 gives "09:00 onwards", j=1 gives "Whole
                        ' day", and j=2 gives "until 17:00".
                        If days > 0 Then
                            If j > 0 And j <> days Then
                                DayPeriod = "Whole day"
                            ElseIf j = days Then
                                DayPeriod = "until " & Format(dEndDate, DteFmtDy)
                            Else
                                DayPeriod = Format(dStartDate, DteFmtDy) & " onwards"

                            End If
                        Else
                            ' A single-day event counts as whole-day only when both times match
                            ' the configured full-day start and end to the minute; otherwise it
                            ' shows as "start - end".
                            If Format(dStartDate, "HH:mm") = Format(CtcComms.FullDayStartTime, "HH:mm") And Format(dEndDate, "HH:mm") = Format(CtcComms.FullDayEndTime, "HH:mm") Then
                                DayPeriod = "Whole day"
                            Else
                                DayPeriod = Format(dStartDate, DteFmtDy) & " - " & Format(dEndDate, DteFmtDy)
                            End If
                        End If

                        If ShowAllTasks Then
                            WriteEvent(DatesWEventsList, dtCheckDate, NZInt(dt.Rows(i)("ContactID"), 0), DayPeriod, NZStr(dt.Rows(i)("Subject"), ""), NZInt(dt.Rows(i)("ZFlag"), 0), True)
                        Else
                            WriteEvent(DatesWEventsList, dtCheckDate, NZInt(dt.Rows(i)("ContactID"), 0), DayPeriod, NZStr(dt.Rows(i)("Subject"), ""), 0, False)
                        End If
                    End If
                Next
            Next
        End If

        DSout = Nothing

        GenCalendarDT(StartDate, EndDate, DSout, DatesWEventsList)
        rptMonthView.DataSource = DSout
        rptMonthView.DataBind()

    End Sub

    ''' <summary>
    ''' Builds the HTML for one event on one day and adds it to the cell keyed by the yearless "d
    ''' MMM" date. The key is unique within a 42-day grid.
    ''' </summary>
    Private Sub WriteEvent(ByRef DatesWEventsList As SortedList, ByVal EventDate As Date, ByVal ContactID As Integer, ByVal Period As String, ByVal Subject As String, ByVal PrivateFlag As Int16, ByVal ViewingOthersSchd As Boolean)
        Dim srt As String = Format(EventDate, "d MMM")
        Dim EventDetail As String
        Dim JSa As String

        ' The subject is HTML-encoded before it is put into markup, since the snippet is bound
        ' into the page as raw HTML.
        Subject = HttpUtility.HtmlEncode(Subject)

        ' When viewing another person's schedule, only rows with a flag of 1 get a details link
        ' and their subject. Any other flag shows the period as plain text and replaces the
        ' subject with a Private marker.
        If ViewingOthersSchd Then
            If PrivateFlag = 1 Then
                JSa = IGWebAppSecure.Main.JSPopupWindowHTML("CalendarCommonDetails.aspx?CID=" & ContactID, "c" & ContactID, Period, 700, 500, True, True, False, True, "")
            Else
                JSa = Period
                Subject = " <SPAN class='privateEvent'>Private</SPAN>"
            End If
        Else
            JSa = IGWebAppSecure.Main.JSPopupWindowHTML("CalendarCommonDetails.aspx?CID=" & ContactID, "c" & ContactID, Period, 700, 500, True, True, False, True, "")
        End If

        EventDetail = "<SPAN class='WkEvent'>" & JSa & " " & Subject & "</SPAN><BR>"

        If DatesWEventsList.ContainsKey(srt) Then
            ' Whole-day lines are prepended so they sit above timed lines; the comparison ignores
            ' case.
            If StrComp(Period, "Whole day", CompareMethod.Text) = 0 Then
                DatesWEventsList.Item(srt) = EventDetail & DatesWEventsList.Item(srt)
            Else
                DatesWEventsList.Item(srt) = DatesWEventsList.Item(srt) & EventDetail
            End If
        Else
            DatesWEventsList.Add(srt, EventDetail)
        End If
    End Sub

    ''' <summary>
    ''' Builds one row per grid cell, 42 in all (six weeks), starting at StartDate. Each row has the
    ''' display date, the event HTML, a current-month flag and the full date.
    ''' </summary>
    Private Sub GenCalendarDT(ByVal StartDate As Date, ByVal EndDate As Date, ByRef dt As DataTable, ByVal DatesWEventsList As SortedList)
        dt = New DataTable
        Dim col As DataColumn
        Dim row As DataRow

        col = New DataColumn
        col.DataType = GetType(String)
        col.ColumnName = "DateDisp"
        dt.Columns.Add(col)

        col = New DataColumn
        col.DataType = GetType(String)
        col.ColumnName = "Events"
        dt.Columns.Add(col)

        col = New DataColumn
        col.DataType = GetType(Integer)
        col.ColumnName = "CurMonth"
        dt.Columns.Add(col)

        col = New DataColumn
        col.DataType = GetType(String)
        col.ColumnName = "DateRef"
        dt.Columns.Add(col)

        Dim i As Int16 = 0
        Dim DispDate As String

        Do
            row = dt.NewRow

            DispDate = Format(DateAdd(DateInterval.Day, i, StartDate), "d MMM")
            row("DateDisp") = DispDate
            row("Events") = IIf(DatesWEventsList.ContainsKey(DispDate), DatesWEventsList(DispDate), "")
            ' CurMonth is 1 when the cell's month number matches the selected month, which lets
            ' cells from adjacent months be styled apart; the year is not compared.
            row("CurMonth") = (IIf(Month(DateAdd(DateInterval.Day, i, StartDate)) = Month(SelDate), 1, 0))
            row("DateRef") = Format(DateAdd(DateInterval.Day, i, StartDate), "d MMM yyyy")

            dt.Rows.Add(row)
            i += 1
        Loop While i <= 41
    End Sub
    Private Sub CalMonthDates_StartMon(ByRef StartOfMonth As Date, ByRef EndOfMonth As Date) 'Return the first and last days of the visible calendar range
        CtcComms.GetVisibleCalRange(SelDate, StartOfMonth, EndOfMonth)
    End Sub
    ''' <summary>
    ''' The range comes from CtcComms and is used both for the event query and as the grid's first
    ''' cell.
    ''' </summary>
    Private Sub CalMonthDates_StartSun(ByRef StartOfMonth As Date, ByRef EndOfMonth As Date) 'Return the first and last days of the visible calendar range
        CtcComms.GetVisibleCalRange2(SelDate, StartOfMonth, EndOfMonth)
    End Sub
    Private Sub SetControlsForDate(ByVal StartDate As Date, ByVal EndDate As Date)
        lblDate.Text = Format(SelDate, "MMM yyyy")

        ' The add-event link opens the details page for the calendar's role, preset to the
        ' selected date plus the configured start hour.
        rblAddEvent.URL = "CalendarCommonDetails.aspx?RID=" & CtcComms.getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal")) & "&Date=" & HttpUtility.UrlEncode(CStr(DateAdd(DateInterval.Hour, CtcComms.StartHour, SelDate)))
    End Sub

    ''' <summary>
    ''' A positive role shows that person's name as the scope and offers the revert link; otherwise
    ''' the scope reads "My". The role is also kept in a hidden field.
    ''' </summary>
    Private Sub SetControlsForScope(ByVal RoleID As Integer)
        If RoleID > 0 Then
            ' litScope.Text is passed into the person lookup for the person behind this role.
            draraVel.GetPersonDetails(draraVel.GetPersonID(RoleID, Nothing), Nothing, Nothing, Nothing, Nothing, Nothing, litScope.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            lbnRevertToMyself.Visible = True
        Else
            litScope.Text = "My"
            lbnRevertToMyself.Visible = False
        End If

        hRID.Value = RoleID
    End Sub
    Private Sub dgTasks_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)

        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' Replaces the subject cell with a popup link to the task's details, using 0 when
            ' ContactID is null.
            CType(e.Item.Cells(iColTskSubj), TableCell).Text = IGWebAppSecure.Main.JSPopupWindowHTML("TaskDetails.aspx?CID=" & NZInt(e.Item.DataItem("ContactID"), 0), "t" & NZInt(e.Item.DataItem("ContactID"), 0), NZStr(e.Item.DataItem("Subject"), ""), 700, 500, True, True, True, True, "")
        End If
    End Sub

    Private Sub ddlTaskFilter_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim DateS As Date
        Dim DateE As Date

        CalMonthDates_StartSun(DateS, DateE)

        ' Saving re-sends the options cookie so the chosen filter settings outlive the session.
        UserSettings(True)
    End Sub

    Private Sub ictcPersonPicker_OnChange(sender As Object, e As EventArgs) Handles ictcPersonPicker.OnChange
        Dim DateS As Date
        Dim DateE As Date

        ' Falls back to the calendar's own role when the picker is cleared, which matches the
        ' choice LoadEvents makes.
        SetControlsForScope(IIf(ictcPersonPicker.RoleID > 0, ictcPersonPicker.RoleID, CtcComms.getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal"))))

        CalMonthDates_StartSun(DateS, DateE)
        LoadEvents(DateS, DateE)
    End Sub

    Private Sub lbnRevertToMyself_Click(sender As Object, e As EventArgs) Handles lbnRevertToMyself.Click
        Dim DateS As Date
        Dim DateE As Date

        ' A role of -1 makes LoadEvents fall back to the calendar's own role.
        ictcPersonPicker.RoleID = -1
        SetControlsForScope(CtcComms.getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal")))

        CalMonthDates_StartSun(DateS, DateE)
        LoadEvents(DateS, DateE)
    End Sub

    Private Sub rlbPrint_Click(sender As Object, e As EventArgs) Handles rlbPrint.Click
        Dim cRID As Integer = CtcComms.getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal"))
        ' Sends the print page URL for the same role and month to the print service; errors are
        ' written to lblErrMsgs.
        Dim JobID As Integer = BizCubeMain.PrintMain.RequestPrintHTML(PrintAppProtocol & PrintAppIP & PrintAppName & "/draraVel/Calendar/CalendarMPrint.aspx?RID=" & cRID & "&Date=" & Format(SelDate, "d MMM yyyy"), 7, True, 100, True, lblErrMsgs.Text)

        ' Only a positive job id is treated as a job that was created and can be fetched.
        If JobID > 0 Then
            BizCubeMain.PrintMain.FetchPrintJob(JobID, True, 500, 500, lblErrMsgs.Text, "")
        End If

    End Sub

End Class
