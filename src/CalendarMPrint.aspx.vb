''' <summary>
''' Builds a printable month calendar of a user's scheduled events as a six-week grid bound to the
''' rptMonthView repeater. On first load, CalMonthDates picks the month from the Date query value
''' and gets the visible range, then LoadEvents fetches events for that range. LoadEvents expands
''' each event into one HTML snippet per day it covers and gathers them through WriteEvent in a
''' SortedList keyed by "d MMM". GenCalendarDT then turns that list into 42 rows. DateOfMonth is
''' shared state: CalMonthDates must set it before GenCalendarDT and the heading read it.
''' </summary>
Public Class CalendarMPrint
    Inherits System.Web.UI.Page

#Region "Web Form Designer Generated Code"

    Dim DteFmt As String = "d MMM yyyy"
    ''' <summary>
    ''' Time-of-day format for the period text that LoadEvents builds, such as "09:00 - 11:00".
    ''' </summary>
    Dim DteFmtDy As String = "HH:mm"
    Dim DteFmtSmeDy As String = "HH:mm"
    Dim DteFmtSmeYr As String = "d MMM"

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
    ''' The month being printed; read by the page heading and by GenCalendarDT to flag days of this
    ''' month.
    ''' </summary>
    Private DateOfMonth As Date

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        Dim StartDate, EndDate As Date
        ' Work runs on the first request only; a postback rebinds nothing.
        If Not IsPostBack Then
            CalMonthDates(StartDate, EndDate)
            LoadEvents(StartDate, EndDate)
            lblDate.Text += Format(DateOfMonth, "MMMM yyyy")
        End If
    End Sub
    Private Sub CalMonthDates(ByRef StartOfMonth As Date, ByRef EndOfMonth As Date)
        ' A missing or unparseable Date value falls back to today, so the page always has a month
        ' to show.
        If IsDate(Request.QueryString("Date")) Then
            DateOfMonth = CDate(Request.QueryString("Date"))
        Else
            DateOfMonth = Now
        End If
        CtcComms.GetVisibleCalRange(DateOfMonth, StartOfMonth, EndOfMonth)
    End Sub
    Private Sub LoadEvents(ByVal StartDate As Date, ByVal EndDate As Date)
        Dim I As Integer
        Dim DatesWEventsList As New SortedList()
        Dim dt As DataTable = Nothing
        Dim dtGrouped As DataTable
        Dim CurUserRole As Integer
        Dim RoleID As Integer
        Dim DateDelta As Integer
        Dim J As Integer
        Dim CurEventDate As Date
        Dim CurEndDate As Date
        Dim Period As String
        Dim CmpDate As Date
        Dim ErroMsg As String = ""
        Dim blnRptMode As Boolean = False

        ' A role below 1 ends loading early, so the repeater is never bound and only the month
        ' heading is written.
        CurUserRole = CtcComms.EnsureCurUserHasRole(ErroMsg)
        If CurUserRole < 1 Then
            Exit Sub
        End If
        RoleID = CurUserRole

        ' A positive RID value replaces the viewer's own role; a different role switches to report
        ' mode below.
        If NZInt(Request.QueryString("RID"), 0) > 0 Then
            RoleID = NZInt(Request.QueryString("RID"), 0)
        End If

        If RoleID <> CurUserRole Then
            'Report mode because different user id
            CtcComms.GetCompleteEventCRList2(StartDate, EndDate, RoleID, Nothing, "P", Nothing, Nothing, dt, CtcComms.SecurityModel.Manager, CtcComms.DateFilterType.Schedule_Management, "tblCtcContact.TargetDate, tblCtcContact.CreatedDate", 500, ErroMsg)
            blnRptMode = True
        Else
            'Individual mode
            'Get event data For this given Contact
            CtcComms.GetEventList2(StartDate, EndDate, RoleID, "P", Nothing, Nothing, dt, "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", 500, ErroMsg)
        End If

        'Get the name Of the Print user
        Dim PrintingPersonID As Integer = draraVel.GetPersonID(RoleID, Nothing)
        Dim sUsername As String = Nothing
        Call draraVel.GetPersonDetails(PrintingPersonID, sUsername, Nothing, Nothing, Nothing, Nothing, lblDate.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The fetched name is encoded here, before the fixed text is appended, so only the name is
        ' escaped.
        lblDate.Text = Server.HtmlEncode(lblDate.Text)
        lblDate.Text += "'s Schedule For "

        'Load events into a sorted list with Formatted Date As Key so easier to populate calendar
        If Not dt Is Nothing Then
            For I = 0 To dt.Rows.Count - 1
                CurEventDate = NZDate(dt.Rows(I)("TargetDate"), Date.MinValue)
                CurEndDate = NZDate(dt.Rows(I)("EndDate"), Date.MinValue)
                'Get number of days difference between targetdate and enddate
                DateDelta = DateDiff(DateInterval.Day, CDate(Format(CurEventDate, "d MMM yyyy")), CDate(Format(CurEndDate, "d MMM yyyy"))) ' e.g. 0 -- single day

                For J = 0 To DateDelta
                    CmpDate = DateAdd(DateInterval.Day, J, CurEventDate)
                    ' StartDate is inclusive and EndDate exclusive, so days of a multi-day event
                    ' outside the visible grid are dropped.
                    If CmpDate < EndDate And CmpDate >= StartDate Then
                        'Get the event period, if date delta <> 0, display whole day or with time until
                        If DateDelta > 0 Then
                            If J > 0 And J <> DateDelta Then
                                Period = "Whole day"
                            ElseIf J = DateDelta Then
                                Period = "until " & Format(CurEndDate, DteFmtDy)
                            Else
                                Period = Format(CurEventDate, DteFmtDy) & " onwards"
                            End If
                        Else
                            Period = Format(CurEventDate, DteFmtDy) & " - " & Format(CurEndDate, DteFmtDy)
                        End If

                        If blnRptMode Then
                            WriteEvent(DatesWEventsList, CmpDate, NZInt(dt.Rows(I)("ContactID"), 0), Period, NZStr(dt.Rows(I)("Subject"), ""), CType(NZInt(dt.Rows(I)("ZFlag"), 0), Short), True)
                        Else
                            WriteEvent(DatesWEventsList, CmpDate, NZInt(dt.Rows(I)("ContactID"), 0), Period, NZStr(dt.Rows(I)("Subject"), ""), 0, False)
                        End If
                    End If
                Next
            Next
        End If

        dtGrouped = Nothing
        GenCalendarDT(StartDate, EndDate, dtGrouped, DatesWEventsList)

        rptMonthView.DataSource = dtGrouped
        rptMonthView.DataBind()
    End Sub
    Private Sub WriteEvent(ByRef DatesWEventsList As SortedList, ByVal EventDate As Date, ByVal ContactID As Integer, ByVal Period As String, ByVal Subject As String, ByVal PrivateFlag As Short, ByVal ViewingOthersSchd As Boolean)
        Dim DateKey As String
        Dim CurEvent As String
        Dim PeriodDisp As String

        ' The key must match the "d MMM" text that GenCalendarDT builds for each grid day, or the
        ' events never reach the grid.
        DateKey = Format(EventDate, "d MMM")

        ' Report mode with PrivateFlag other than 1 shows a fixed Private marker instead of the
        ' subject; otherwise the subject is HTML-encoded. Period is not encoded; it is built from
        ' formatted dates and fixed text.
        If ViewingOthersSchd And PrivateFlag <> 1 Then
            PeriodDisp = Period
            Subject = " <SPAN class='privateEvent'>Private</SPAN>"
        Else
            PeriodDisp = Period
            Subject = Server.HtmlEncode(Subject)
        End If

        CurEvent = "<SPAN class='WkEvent'>" & PeriodDisp & " " & Subject & "</SPAN><BR>"

        ' Several events on one day are concatenated in row order, each ending with a line break.
        If DatesWEventsList.ContainsKey(DateKey) Then
            DatesWEventsList(DateKey) += CurEvent
        Else
            DatesWEventsList.Add(DateKey, CurEvent)
        End If
    End Sub
    ''' <summary>
    ''' Replaces dt with a new four-column table of exactly 42 rows (six weeks of seven days)
    ''' counted from StartDate.
    ''' </summary>
    Private Sub GenCalendarDT(ByVal StartDate As Date, ByVal EndDate As Date, ByRef dt As DataTable, ByVal DatesWEventsList As SortedList)
        dt = New DataTable()

        'DateDisp
        Dim dcDateDisp As New DataColumn
        dcDateDisp.DataType = GetType(System.String)
        dcDateDisp.ColumnName = "DateDisp"
        dt.Columns.Add(dcDateDisp)
        'Events
        Dim dcEvents As New DataColumn
        dcEvents.DataType = GetType(System.String)
        dcEvents.ColumnName = "Events"
        dt.Columns.Add(dcEvents)
        'Curmonth
        Dim dcCurMonth As New DataColumn
        dcCurMonth.DataType = GetType(System.Int32)
        dcCurMonth.ColumnName = "CurMonth"
        dt.Columns.Add(dcCurMonth)
        'DateRef
        Dim dcDateRef As New DataColumn
        dcDateRef.DataType = GetType(System.String)
        dcDateRef.ColumnName = "DateRef"
        dt.Columns.Add(dcDateRef)

        Dim I As Short
        For I = 0 To 41
            Dim dr As DataRow
            dr = dt.NewRow()
            Dim DteStr As String = Format(DateAdd(DateInterval.Day, I, StartDate), "d MMM")
            dr("DateDisp") = DteStr
            ' Days with no entry in the list get an empty Events string.
            dr("Events") = IIf(DatesWEventsList.ContainsKey(DteStr), DatesWEventsList(DteStr), "")
            ' Only the month number is compared with DateOfMonth; leading and trailing days from
            ' the neighbouring months get 0.
            dr("CurMonth") = IIf(Month(DateAdd(DateInterval.Day, I, StartDate)) = Month(DateOfMonth), 1, 0)
            ' DateRef keeps the year, which DateDisp leaves out.
            dr("DateRef") = Format(DateAdd(DateInterval.Day, I, StartDate), "d MMM yyyy")
            dt.Rows.Add(dr)
        Next
    End Sub
End Class
