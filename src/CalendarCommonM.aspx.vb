' Renders a six-week month calendar of events for a role: either the base role resolved from the
' RID and Cal query values, or another person chosen in ictcPersonPicker. Page_Load reads the
' selected date into SelDate and asks CalMonthDates_StartMon for the visible range. LoadEvents
' then fetches events, spreads each across the days it covers into a SortedList of HTML keyed by
' "d MMM", and hands that list to GenCalendarDT, which turns it into 42 rows bound to
' rptMonthView. SetControlsForScope and SetControlsForDate fill the header, scope name and add
' link, while the picker and revert handlers recompute the range and reload. SelDate must be set
' before any of these run, and Page_Load sets it on every request.
Option Explicit On
Imports System.Web
Imports System.Web.UI.WebControls
Imports IGWebAppSecure
Imports BizCubeMain.PrintMain

Public Class CalendarCommonM
    Inherits System.Web.UI.Page

#Region "Vars"

    ''' <summary>
    ''' Formatting to this date-only pattern and parsing back with CDate drops the time part, so
    ''' LoadEvents counts calendar days rather than 24-hour spans.
    ''' </summary>
    Dim DteFmt As String = "d MMM yyyy"
    ''' <summary>
    ''' Time-of-day pattern used for the period text, such as "09:00 onwards", "until 17:30" or
    ''' "09:00 - 10:00".
    ''' </summary>
    Dim DteFmtDy As String = "HH:mm"
    Dim DteFmtSmeDy As String = "HH:mm"
    Dim DteFmtSmeYr As String = "d MMM"

    ''' <summary>
    ''' Index of the cell in a task grid row that dgTasks_ItemDataBound replaces with a popup link.
    ''' </summary>
    Dim iColTskSubj As Integer = 0

    ''' <summary>
    ''' Filled from the Date query value on every request, falling back to today; the visible range,
    ''' header label, CurMonth flag, add link and print URL all derive from it.
    ''' </summary>
    Dim SelDate As Date
#End Region


    Private Sub Page_Init(sender As Object, e As EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Protected WithEvents ddlTaskFilter2 As System.Web.UI.WebControls.DropDownList

    Private designerPlaceholderDeclaration As System.Object

#End Region


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim calStartDate, calEndDate, Date3, Date4, Date5, Date6 As Date

        SelDate = NZDate(Request.QueryString("Date"), Today)

        If Not IsPostBack Then
            InitPageControlValues()

            ' calStartDate and calEndDate are ByRef outputs holding the visible range, and the
            ' same pair feeds both LoadEvents and SetControlsForDate.
            CalMonthDates_StartMon(calStartDate, calEndDate)
            LoadEvents(calStartDate, calEndDate)
            SetControlsForDate(calStartDate, calEndDate)

            SetControlsForScope(getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal")))
        Else
            ' Postbacks raised from client script with these event targets rebind the grid; both
            ' targets reload the same events for the current range, and any other postback leaves
            ' rebinding to the control event handlers.
            If Request("__EventTarget") = "ReloadSchd" Then
                CalMonthDates_StartMon(Date3, Date4)
                LoadEvents(Date3, Date4)
            ElseIf Request("__EventTarget") = "ReloadTasks" Then
                CalMonthDates_StartMon(Date5, Date6)
                LoadEvents(Date5, Date6)
            End If
        End If

    End Sub


#Region "Initialization and controls"

    Private Sub InitPageControlValues()
        ' A missing RID gives -1, which LoadEvents treats as no other person and so falls back to
        ' the base role.
        ictcPersonPicker.RoleID = NZInt(Request.QueryString("RID"), -1)

        UserSettings()
    End Sub


    ''' <summary>
    ''' Makes sure a per-login "CalOpts" cookie exists, writing it on a first visit or when Save is
    ''' True, with a fifty-year expiry; Add is used for a newly made cookie and Set for an existing
    ''' one. Returns True, or False if any step raises an error and the On Error jump to L1 is
    ''' taken.
    ''' </summary>
    Private Function UserSettings(Optional ByVal Save As Boolean = False) As Boolean
        On Error GoTo L1
        Dim iCookie As HttpCookie = Request.Cookies("CalOpts" & GetCurrentLoginID)
        Dim NewCookie As Boolean

        If (Save) Or (iCookie Is Nothing) Then

            ' Create new Cookie per User
            If iCookie Is Nothing Then
                iCookie = New HttpCookie("CalOpts" & GetCurrentLoginID)
                NewCookie = True
            End If

            ' Set values
            iCookie.Expires = DateTime.Now.AddYears(50)

            ' Write Cookie 
            If NewCookie Then
                Response.Cookies.Add(iCookie)
            Else
                Response.Cookies.Set(iCookie)
            End If
        End If

        ' Returning here keeps the code under L1 reachable only through the error jump.
        Return True
L1:
        iCookie = Nothing
        Return False
    End Function

#End Region


    ' Load and Order data
    Private Sub LoadEvents(ByVal StartDate As Date, ByVal EndDate As Date)
        Dim SortedTaskList As New SortedList
        Dim EventList As DataTable = Nothing
        Dim CalNDayCount As Integer
        Dim Loop1, Loop2 As Integer
        Dim StrDisp As String
        Dim DayOfEvent As Date
        Dim DateStart, DateEnd As Date
        Dim RoleID As Integer

        'Get base roleid
        RoleID = getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal"))
        ' A base role below 1 exits before anything is bound, so rptMonthView is not rebound on
        ' this request.
        If RoleID < 1 Then Exit Sub

        ' Specific RoleID being looked at, or own.
        Dim iPersonRoleID As Integer = IIf(ictcPersonPicker.RoleID > 0, ictcPersonPicker.RoleID, RoleID)

        Dim ViewOthersSchd As Boolean

        ' When the picker names a role other than the base one, events come from
        ' GetCompleteEventCRList2 with a full security check and their ZFlag is passed on to
        ' WriteEvent; otherwise the user's own events come from GetEventList2.
        If iPersonRoleID <> RoleID Then
            ' Get the others schedule now.
            GetCompleteEventCRList2(StartDate, EndDate, iPersonRoleID, Nothing, "P", Nothing, Nothing, EventList, SecurityModel.FullCheck, DateFilterType.WhereStarts, "tblCtcContact.TargetDate, tblCtcContact.CreatedDate", 500, Me.lblErrMsgs.Text)
            ViewOthersSchd = True
        Else
            GetEventList2(StartDate, EndDate, iPersonRoleID, "P", Nothing, Nothing, EventList, "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", 500, lblErrMsgs.Text)
        End If


        ' Create array of dates with its respective event/s
        If EventList Is Nothing Then GoTo SkipLoadEvent

        For Loop1 = 0 To EventList.Rows.Count - 1

            'Calculate number of days in the event.
            DateStart = NZDate(EventList.Rows(Loop1)("TargetDate"), Date.MinValue)
            DateEnd = NZDate(EventList.Rows(Loop1)("EndDate"), Date.MinValue)
            ' Difference between the date parts only: an event from 3 Mar 22:00 to 5 Mar 09:00
            ' gives 2, so it is drawn on three days. A missing EndDate becomes Date.MinValue,
            ' which makes the count negative, so the inner loop never runs and the event is not
            ' shown.
            CalNDayCount = DateDiff(DateInterval.Day, CDate(Format(DateStart, DteFmt)), CDate(Format(DateEnd, DteFmt)))

            For Loop2 = 0 To CalNDayCount
                'Add a day and check if it falls in view
                DayOfEvent = DateAdd(DateInterval.Day, Loop2, DateStart)

                ' StartDate is inclusive and EndDate exclusive; days of a multi-day event that
                ' fall outside the visible range are dropped while the rest still show.
                If DayOfEvent < EndDate And DayOfEvent >= StartDate Then
                    ' For the example above, the first day reads "22:00 onwards", the middle day
                    ' "Whole day" and the last day "until 09:00". A single-day event is "Whole
                    ' day" only when both of its times match FullDayStartTime and FullDayEndTime;
                    ' otherwise it shows a start-end range.
                    If CalNDayCount > 0 Then
                        If Loop2 > 0 And Not Loop2 = CalNDayCount Then
                            StrDisp = "Whole day"
                        ElseIf Loop2 = CalNDayCount Then
                            StrDisp = "until " & Format(DateEnd, DteFmtDy)
                        Else
                            StrDisp = Format(DateStart, DteFmtDy) & " onwards"
                        End If
                    Else
                        If Format(DateStart, "HH:mm") = Format(FullDayStartTime, "HH:mm") And Format(DateEnd, "HH:mm") = Format(FullDayEndTime, "HH:mm") Then
                            StrDisp = "Whole day"
                        Else
                            StrDisp = Format(DateStart, DteFmtDy) & " - " & Format(DateEnd, DteFmtDy)
                        End If
                    End If

                    ' Own events pass Nothing for the flag, which becomes 0 but is ignored because
                    ' ViewingOthersSchd is False.
                    If ViewOthersSchd Then
                        WriteEvent(SortedTaskList, DayOfEvent, NZInt(EventList.Rows(Loop1)("ContactID"), 0), StrDisp, NZStr(EventList.Rows(Loop1)("Subject"), ""), NZInt(EventList.Rows(Loop1)("ZFlag"), 0), True)
                    Else
                        WriteEvent(SortedTaskList, DayOfEvent, NZInt(EventList.Rows(Loop1)("ContactID"), 0), StrDisp, NZStr(EventList.Rows(Loop1)("Subject"), ""), Nothing, False)
                    End If

                End If

            Next
        Next

SkipLoadEvent:

        ' Create calendar DT
        Dim CalDTable As DataTable = Nothing
        GenCalendarDT(StartDate, EndDate, CalDTable, SortedTaskList)

        ' Draw calendar based on dates created
        rptMonthView.DataSource = CalDTable
        rptMonthView.DataBind()

    End Sub

    Private Sub WriteEvent(ByRef DatesWEventsList As SortedList, ByVal EventDate As Date, ByVal ContactID As Integer, ByVal Period As String, ByVal Subject As String, ByVal PrivateFlag As Short, ByVal ViewingOthersSchd As Boolean)
        ' The key has no year; the grid spans 42 days, so no two shown days share a day and month,
        ' and GenCalendarDT looks days up with the same "d MMM" format.
        Dim StrKey As String = Format(EventDate, "d MMM")
        Dim StrEvntTxt, StrTime As String

        If ViewingOthersSchd Then
            ' For another person's schedule, only rows with ZFlag 1 get a detail link and their
            ' subject; any other value shows just the period and a Private marker.
            If PrivateFlag = 1 Then
                StrTime = JSPopupWindowHTML("CalendarCommonDetails.aspx?CID=" & ContactID, "c" & ContactID, Period, 700, 500, True, True, False, True, "")
                Subject = HttpUtility.HtmlEncode(Subject)
            Else
                StrTime = Period
                Subject = " <SPAN class='privateEvent'>Private</SPAN>"
            End If
        Else
            StrTime = JSPopupWindowHTML("CalendarCommonDetails.aspx?CID=" & ContactID, "c" & ContactID, Period, 700, 500, True, True, False, True, "")
            ' The subject is HTML-encoded because the stored entry is markup that the repeater
            ' writes into the page.
            Subject = HttpUtility.HtmlEncode(Subject)
        End If


        StrEvntTxt = "<SPAN class='WkEvent'>" & StrTime & " " & Subject & "</SPAN><BR>"
        ' Whole-day entries go in front of a day's existing text and others are appended.
        ' Whole-day items therefore list first, with later ones above earlier ones, and timed
        ' items follow in the order the query returned them.
        If DatesWEventsList.ContainsKey(StrKey) Then
            If StrComp(Period, "Whole day", CompareMethod.Text) = 0 Then
                DatesWEventsList.Item(StrKey) = StrEvntTxt & DatesWEventsList.Item(StrKey)
            Else
                DatesWEventsList.Item(StrKey) = DatesWEventsList.Item(StrKey) & StrEvntTxt
            End If
        Else
            DatesWEventsList.Add(StrKey, StrEvntTxt)
        End If

    End Sub

    ''' <summary>
    ''' Builds the data source for rptMonthView: one row per day for 42 consecutive days (six weeks
    ''' of seven) starting at StartDate, whatever EndDate is. dt is replaced with a new table.
    ''' </summary>
    Private Sub GenCalendarDT(ByVal StartDate As Date, ByVal EndDate As Date, ByRef dt As DataTable, ByVal DatesWEventsList As SortedList)

        Dim dr As DataRow
        Dim dc As DataColumn, StrKey As String
        Dim LoopA As Short

        'create all columns
        dt = New DataTable
        dc = New DataColumn
        dc.DataType = GetType(String)
        dc.ColumnName = "DateDisp"
        dt.Columns.Add(dc)

        dc = New DataColumn
        dc.DataType = GetType(String)
        dc.ColumnName = "Events"
        dt.Columns.Add(dc)

        dc = New DataColumn
        dc.DataType = GetType(Integer)
        dc.ColumnName = "CurMonth"
        dt.Columns.Add(dc)

        dc = New DataColumn
        dc.DataType = GetType(String)
        dc.ColumnName = "DateRef"
        dt.Columns.Add(dc)

        For LoopA = 0 To 41

            dr = dt.NewRow()

            'Date element used to format and check sortedlist
            StrKey = Format(DateAdd(DateInterval.Day, LoopA, StartDate), "d MMM")

            dr.Item("DateDisp") = StrKey
            ' Days with no entry in the list get an empty string rather than DBNull.
            dr.Item("Events") = IIf(DatesWEventsList.ContainsKey(StrKey), DatesWEventsList(StrKey), "")

            ' 1 marks days in SelDate's month and 0 the spill-over days before and after it; only
            ' the month number is compared.
            dr.Item("CurMonth") = IIf(Month(DateAdd(DateInterval.Day, LoopA, StartDate)) = Month(SelDate), 1, 0)

            ' Full date including the year, unlike the yearless DateDisp.
            dr.Item("DateRef") = Format(DateAdd(DateInterval.Day, LoopA, StartDate), "d MMM yyyy")

            dt.Rows.Add(dr)

        Next

    End Sub


    Private Sub CalMonthDates_StartMon(ByRef StartOfMonth As Date, ByRef EndOfMonth As Date)
        ' Both outputs come from GetVisibleCalRange for SelDate; CalMonthDates_StartSun does the
        ' same through GetVisibleCalRange2.
        GetVisibleCalRange(Me.SelDate, StartOfMonth, EndOfMonth)
    End Sub

    Private Sub CalMonthDates_StartSun(ByRef StartOfMonth As Date, ByRef EndOfMonth As Date)
        GetVisibleCalRange2(Me.SelDate, StartOfMonth, EndOfMonth)
    End Sub

    ''' <summary>
    ''' Sets the month label and points the add-event link at the details page, passing the base
    ''' role and SelDate shifted by StartHour hours, URL-encoded.
    ''' </summary>
    Private Sub SetControlsForDate(ByVal StartDate As Date, ByVal EndDate As Date)
        'labels
        lblDate.Text = Format(SelDate, "MMM yyyy")

        'Setting Add Link
        rblAddEvent.URL = "CalendarCommonDetails.aspx?RID=" & getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal")) & "&Date=" & HttpUtility.UrlEncode(DateAdd(DateInterval.Hour, StartHour, SelDate))
    End Sub

    Private Sub SetControlsForScope(ByVal RoleID As Integer)
        Dim PersonID As Integer

        ' A positive role shows that person's name in litScope and offers the revert button;
        ' otherwise the scope reads "My".
        If RoleID > 0 Then

            'get PersonID
            PersonID = GetPersonID(RoleID, Nothing)

            'Disp Person Name and show lbnRevertToMyself
            GetPersonDetails(PersonID, Nothing, Nothing, Nothing, Nothing, Nothing, litScope.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            lbnRevertToMyself.Visible = True
        Else
            litScope.Text = "My"
            lbnRevertToMyself.Visible = False
        End If

        ' The role used for the scope is kept in the hidden field hRID.
        hRID.Value = RoleID

    End Sub

    Private Sub dgTasks_ItemDataBound(sender As Object, e As DataGridItemEventArgs)
        Dim itemType As ListItemType, objCell As TableCell

        itemType = e.Item.ItemType
        ' Only data rows are changed: their subject cell becomes a TaskDetails popup link keyed by
        ' ContactID, and header and footer rows are left alone.
        If itemType = ListItemType.AlternatingItem Or itemType = ListItemType.Item Then
            objCell = e.Item.Cells(iColTskSubj)
            objCell.Text = JSPopupWindowHTML("TaskDetails.aspx?CID=" & NZInt(e.Item.DataItem("ContactID"), 0), "t" & NZInt(e.Item.DataItem("ContactID"), 0), NZStr(e.Item.DataItem("Subject"), ""), 700, 500, True, True, True, True, "")
        End If

    End Sub


    Private Sub ddlTaskFilter_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim CalStartDate, CalEndDate As Date
        CalMonthDates_StartMon(CalEndDate, CalStartDate)
        ' Rewrites the per-login cookie through UserSettings(True).
        UserSettings(True)
    End Sub

    Private Sub ictcPersonPicker_OnChange(sender As Object, e As EventArgs) Handles ictcPersonPicker.OnChange
        Dim CalStartDate, CalEndDate As Date
        ' The scope follows the picked role when it is positive, else the base role, which matches
        ' the choice LoadEvents makes.
        SetControlsForScope(IIf(ictcPersonPicker.RoleID > 0, ictcPersonPicker.RoleID, getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal"))))
        ' The variable named CalEndDate receives the range start and is passed to LoadEvents as
        ' its start, so the pair stays in the right order.
        CalMonthDates_StartMon(CalEndDate, CalStartDate)
        LoadEvents(CalEndDate, CalStartDate)
    End Sub

    Private Sub lbnRevertToMyself_Click(sender As Object, e As EventArgs) Handles lbnRevertToMyself.Click
        Dim CalStartDate, CalEndDate As Date
        ' -1 makes both LoadEvents and the scope fall back to the base role.
        ictcPersonPicker.RoleID = -1
        SetControlsForScope(getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal")))
        CalMonthDates_StartMon(CalEndDate, CalStartDate)
        LoadEvents(CalEndDate, CalStartDate)
    End Sub

    Private Sub rlbPrint_Click(sender As Object, e As EventArgs) Handles rlbPrint.Click

        Dim iRoleID As Integer = getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal"))
        Dim iPrintJobID As Integer
        ' Request job
        iPrintJobID = RequestPrintHTML(PrintAppProtocol & PrintAppIP & PrintAppName & "/draraVel/Calendar/CalendarMPrint.aspx?RID=" & iRoleID & "&Date=" & Format(SelDate, "d MMM yyyy"), 7, True, , , Me.lblErrMsgs.Text)

        ' The print page URL carries the base role and SelDate; only a positive job ID returned by
        ' RequestPrintHTML is fetched.
        If iPrintJobID > 0 Then
            ' Fetch print job
            FetchPrintJob(iPrintJobID, , , , Me.lblErrMsgs.Text)
        End If

    End Sub
End Class
