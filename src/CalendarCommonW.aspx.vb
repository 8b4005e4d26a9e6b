' Renders a one-week schedule page: the week runs Monday to Sunday around the Date query value
' (today if it is absent), and each day's events are written as HTML into one literal per weekday.
' Page_Load sets SelDate on every request. CalWeekDates then turns it into a Monday start and an
' exclusive next-Monday end, which LoadEvents and SetControlsForScopeAndDate both use. LoadEvents
' fetches rows for either the query-string calendar role or a person chosen in ictcPersonPicker,
' splits multi-day events across days and hands each day's piece to WriteEvent. The picker, revert
' and print handlers recompute the same week and refresh the header, add links and event text.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports IGWebAppSecure
Imports BizCubeMain

Public Class CalendarCommonW
    Inherits System.Web.UI.Page

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents RedirectLinkButton1 As IGWebAppSecure.RedirectLinkButton

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

	'CtcEvent,Contact,TargetDate format
	Private DteFmt As String = "d MMM yyyy"
	''' <summary>
	''' Includes the time so that the per-day add links in SetControlsForScopeAndDate carry the
	''' StartHour offset for prefill.
	''' </summary>
	Private DteLinkFmt As String = "d MMM yyyy HH:mm"
	'CtcEvent,Contact,TargetDate format
	Private DteFmtDy As String = "HH:mm"
	Private DteFmtSmeDy As String = "HH:mm"
	Private DteFmtSmeYr As String = "d MMM"
	''' <summary>
	''' Cell index that dgTasks_ItemDataBound overwrites with a popup link.
	''' </summary>
	Private iColTskSubj As Integer = 0
	''' <summary>
	''' Set at the start of every Page_Load, before postback event handlers run, so CalWeekDates and
	''' rlbPrint_Click can rely on it.
	''' </summary>
	Private SelDate As DateTime

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim bFullPageLoad As Boolean
        Dim StartDate As Date
        Dim EndDate As Date
        Dim StartDateT As Date
        Dim EndDateT As Date
        Dim StartDateTask As Date
        Dim EndDateTask As Date

        ' Postbacks reuse the same query string, so the displayed week stays fixed across
        ' postbacks.
        SelDate = NZDate(Request.QueryString("Date"), Today)

        If Not IsPostBack Then
            ' Runs before LoadEvents so that the picker's RoleID is already set when LoadEvents
            ' chooses whose events to fetch.
            InitPageControlValues()
            Call CalWeekDates(StartDate, EndDate)
            Call LoadEvents(StartDate, EndDate)
            SetControlsForScopeAndDate(StartDate, EndDate, getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal")))
            bFullPageLoad = True
        Else
            ' Both targets reload the same week's events without resetting the header or links;
            ' other postbacks leave the refresh to the event handlers below.
            If (Request("__EventTarget") = "ReloadSchd") Then
                Call CalWeekDates(StartDateT, EndDateT)
                Call LoadEvents(StartDateT, EndDateT)
                bFullPageLoad = True
            ElseIf (Request("__EventTarget") = "ReloadTasks") Then
                Call CalWeekDates(StartDateTask, EndDateTask)
                Call LoadEvents(StartDateTask, EndDateTask)
            End If
        End If

    End Sub

    Private Sub InitPageControlValues()
        ' A missing RID gives -1, which makes LoadEvents fall back to the calendar role rather
        ' than a picked person.
        ictcPersonPicker.RoleID = NZInt(Request.QueryString("RID"), -1)
        Call UserSettings(False)
    End Sub

    ''' <summary>
    ''' Ensures the per-login options cookie exists. It is created when missing, and when Save is
    ''' True it is rewritten with a fresh 50-year expiry. It returns False only if an error jumps to
    ''' L1.
    ''' </summary>
    Private Function UserSettings(Optional ByVal Save As Boolean = False) As Boolean
        Dim AddCookie As Boolean
        On Error GoTo L1

        Dim CalOptsCookie As HttpCookie = Nothing
        CalOptsCookie = Request.Cookies("CalOpts" & GetCurrentLoginID())

        If Save Or (CalOptsCookie Is Nothing) Then
            If CalOptsCookie Is Nothing Then
                CalOptsCookie = New HttpCookie("CalOpts" & GetCurrentLoginID())
                AddCookie = True
            End If

            CalOptsCookie.Expires = Date.Now.AddYears(50)
            If AddCookie Then
                ' A new cookie is added, while an existing one is replaced with Set so that the
                ' response does not carry two cookies with the same name.
                Response.Cookies.Add(CalOptsCookie)
            Else
                Response.Cookies.Set(CalOptsCookie)
            End If

        End If

        UserSettings = True
        Exit Function
L1:
        UserSettings = False
    End Function

    ''' <summary>
    ''' Rebuilds all seven day literals for the window [StartDate, EndDate). The event text depends
    ''' on whether the viewed role is the calendar role itself or someone picked in
    ''' ictcPersonPicker.
    ''' </summary>
    Private Sub LoadEvents(ByVal StartDate As Date, ByVal EndDate As Date)
        Dim i, c, Lx As Integer
        Dim d0, d1 As Date
        Dim suffix As String
        Dim cd As Date
        Dim DteErrMsgs As Label
        Dim ShowPeriod As Boolean
		Dim CalProgID As Integer
		Dim VwID As Integer

		Dim EvList As SortedList = New SortedList()
        Dim EvData As DataTable = Nothing

		CalProgID = getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal"))

		' Without a valid calendar role, the method returns before fetching data and before the
		' day literals are cleared.
		If CalProgID < 1 Then
			Exit Sub
		End If

        'get contact list for the in-line month display
        'only admin can see others calendars/tasks hence if ViewStr is empty, AllRoles is true, and contact check is disabled
		VwID = CInt(IIf(ictcPersonPicker.RoleID > 0, ictcPersonPicker.RoleID, CalProgID))
		' Viewing another person uses the fuller list and sets ShowPeriod, so each row's ZFlag
		' reaches WriteEvent. The own calendar passes flag 0 and always links.
		If Not VwID = CalProgID Then
			GetCompleteEventCRList2(StartDate, EndDate, VwID,
				Nothing, "P", Nothing, Nothing, EvData, SecurityModel.FullActivityList,
				DateFilterType.EventDate, "tblCtcContact.TargetDate, tblCtcContact.CreatedDate", 500, lblErrMsgs.Text)
			ShowPeriod = True
		Else
			GetEventList2(StartDate, EndDate, VwID, "P", Nothing, Nothing, EvData,
				"tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus",
				"ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)",
				500, lblErrMsgs.Text)
		End If

		'Clear literals
		litMonSchd.Text = ""
        litTuesSchd.Text = ""
        litWedSchd.Text = ""
        litThursSchd.Text = ""
        litFriSchd.Text = ""
        litSatSchd.Text = ""
        litSunSchd.Text = ""

        If Not EvData Is Nothing Then
            'Convert list into Row,Col can't use a for each....i must be fast (i=Row)
			For i = 0 To EvData.Rows.Count - 1
                'Get Contact data from data list
                d0 = NZDate(EvData.Rows(i)("TargetDate"), #12:00:00 AM#)
                d1 = NZDate(EvData.Rows(i)("EndDate"), #12:00:00 AM#)
				' Formatting to a date-only string and converting back drops the time, so Lx
				' counts calendar days spanned. For example, 23:30 to 00:30 the next day gives Lx
				' = 1. If EndDate's day is before TargetDate's day, Lx is negative and the row
				' writes nothing.
				Lx = CInt(DateDiff(Microsoft.VisualBasic.DateInterval.Day, CType(Format(d0, "d MMM yyyy"), Date), CType(Format(d1, "d MMM yyyy"), Date)))

				For c = 0 To Lx
                    'd0=2:pm(14:00), d1=4:45(16:45). diff = 2:45  d0=date1, dif=diff
                    '           d1+diff= 8:45pm(23:45). NB d1+diff in next day but increment same day
                    cd = DateAdd(Microsoft.VisualBasic.DateInterval.Day, c, d0)
                    'process a particular day from c>0 then add offset
					If cd < EndDate And cd >= StartDate Then
                        ' Worked example: d0 is Mon 14:00 and d1 is Wed 16:45, so Lx = 2. Monday
                        ' gets "14:00 onwards", Tuesday gets "Whole day" and Wednesday gets "until
                        ' 16:45".
                        If Lx > 0 Then
                            If c > 0 And (c <> Lx) Then
                                suffix = "Whole day"
                            Else
                                If c = Lx Then
                                    suffix = "until " & Format(d1, DteFmtDy)
                                Else
                                    suffix = Format(d0, DteFmtDy) & " onwards"
                                End If
                            End If
                        Else
                            ' A single-day event is labelled "Whole day" only when both times
                            ' exactly match the configured full-day start and end times.
                            If Format(d0, "HH:mm") = Format(FullDayStartTime, "HH:mm") And Format(d1, "HH:mm") = Format(FullDayEndTime, "HH:mm") Then
                                suffix = "Whole day"
                            Else
                                suffix = Format(d0, DteFmtDy) & " - " & Format(d1, DteFmtDy)
                            End If
                        End If

                        If ShowPeriod Then
                            Call WriteEvent(cd, NZInt(EvData.Rows(i)("ContactID"), 0), suffix, NZStr(EvData.Rows(i)("Subject"), ""), CShort(NZInt(EvData.Rows(i)("ZFlag"), 0)), True)
                        Else
                            Call WriteEvent(cd, NZInt(EvData.Rows(i)("ContactID"), 0), suffix, NZStr(EvData.Rows(i)("Subject"), ""), 0, False)
                        End If
                    End If
                Next
			Next
        End If

    End Sub

    ''' <summary>
    ''' Appends one event line to the literal for EventDate's weekday. The Subject is HTML-encoded
    ''' before it is concatenated into markup.
    ''' </summary>
    Private Sub WriteEvent(ByVal EventDate As Date, ByVal ContactID As Integer, ByVal Period As String, ByVal Subject As String, ByVal PrivateFlag As Short, ByVal ViewingOthersSchd As Boolean)
        '15/04/2009 -added PrivateFlag
        Dim dowTxt As Literal = Nothing
        ' With Monday as the first day, Weekday returns 1 for Monday through 7 for Sunday,
        ' matching the literal order.
        Select Case Weekday(EventDate, Microsoft.VisualBasic.FirstDayOfWeek.Monday)
            Case 1
                dowTxt = litMonSchd
            Case 2
                dowTxt = litTuesSchd
            Case 3
                dowTxt = litWedSchd
            Case 4
                dowTxt = litThursSchd
            Case 5
                dowTxt = litFriSchd
            Case 6
                dowTxt = litSatSchd
            Case 7
                dowTxt = litSunSchd
        End Select

		Dim pstr As String

		Subject = HttpUtility.HtmlEncode(Subject)

		If ViewingOthersSchd Then
			' When viewing someone else, only flag 1 gets a details link with the subject. Any
			' other value shows the period as plain text and replaces the subject with a "Private"
			' marker.
			If PrivateFlag = 1 Then
                pstr = JSPopupWindowHTML("CalendarCommonDetails.aspx?CID=" & ContactID, "c" & ContactID, Period, 700, 500, True, True, True, True, "")
            Else
                pstr = Period
                Subject = " <SPAN class='privateEvent'>Private</SPAN>"
            End If
        Else
            pstr = JSPopupWindowHTML("CalendarCommonDetails.aspx?CID=" & ContactID, "c" & ContactID, Period, 700, 500, True, True, True, True, "")
        End If

        ' "Whole day" lines are prepended so they sit above timed lines. Timed lines keep the
        ' order of the fetched rows.
        If StrComp(Period, "Whole day", CompareMethod.Text) = 0 Then
            dowTxt.Text = "<SPAN class='WkEvent'>" & pstr & " " & Subject & "</SPAN><BR>" & dowTxt.Text
        Else
            dowTxt.Text = dowTxt.Text & "<SPAN class='WkEvent'>" & pstr & " " & Subject & "</SPAN><BR>"
        End If

    End Sub

    Private Sub CalWeekDates(ByRef StartOfWk As Date, ByRef EndOfWk As Date)
        ' Example: a Thursday gives Weekday 4, so 3 days are subtracted to reach Monday, and
        ' EndOfWk is the following Monday. Any time part of SelDate is carried along.
        StartOfWk = DateAdd(Microsoft.VisualBasic.DateInterval.Day, -Weekday(SelDate, Microsoft.VisualBasic.FirstDayOfWeek.Monday) + 1, SelDate)
        EndOfWk = DateAdd(Microsoft.VisualBasic.DateInterval.Day, 7, StartOfWk)
    End Sub


    ''' <summary>
    ''' Sets the scope caption, revert-button visibility, hidden role, date range header and
    ''' add-event links for RoleID. It does not touch the event literals.
    ''' </summary>
    Private Sub SetControlsForScopeAndDate(ByVal StartDate As Date, ByVal EndDate As Date, ByVal RoleID As Integer)
        'If RoleID>0 then we view someone elses tasks and schedule
		If RoleID > 0 Then
			Dim PID As Integer
			Dim FName As String = Nothing
			Dim MName As String = Nothing
			Dim Surname As String = Nothing
			Dim OpName As String = Nothing, Role As String = Nothing, Desc As String = Nothing
			Dim StaffID As String = Nothing, PrimaryAddressID As String = Nothing, PrimaryPhoneID As String = Nothing, IManager As String = Nothing
			Dim NM As String = Nothing, SiteURL As String = Nothing, MngrID As String = Nothing, MngrRoleID As String = Nothing, MngrFullName As String = Nothing, Department As String = Nothing

			PID = GetPersonID(RoleID, Nothing)
			' Fills litScope.Text directly through one of GetPersonDetails' output arguments. The
			' other outputs are not used here.
			GetPersonDetails(PID, Nothing, FName, MName, Surname, OpName, litScope.Text, Role, StaffID, PrimaryAddressID, PrimaryPhoneID, IManager, NM, SiteURL, MngrID, MngrRoleID, MngrFullName, Department)
			lbnRevertToMyself.Visible = True
		Else
			litScope.Text = "My"
			lbnRevertToMyself.Visible = False
		End If

        ' Stores the role shown in the header in hRID.
        hRID.Value = CStr(RoleID)

        'Add start time beginning of day
        StartDate = DateAdd(Microsoft.VisualBasic.DateInterval.Hour, StartHour, StartDate)
        ' The end shown is EndDate minus one day (Sunday), because EndDate is exclusive. The start
        ' omits its year when the start year matches EndDate's year.
        lblDate.Text = Format(StartDate, CStr(IIf(Year(StartDate) = Year(EndDate), DteFmtSmeYr, DteFmt))) & _
          " - " & Format(DateAdd(Microsoft.VisualBasic.DateInterval.Day, -1, EndDate), DteFmt)

        'Add event date to 'Schedule' add link (for prefill) ; RID > task user
        rblAddEvent.URL = "CalendarCommonDetails.aspx?Date=" & HttpUtility.UrlEncode(CStr(DateAdd(Microsoft.VisualBasic.DateInterval.Hour, StartHour, SelDate))) & "&RID=" & RoleID

        litMonDate.Text = Format(StartDate, "d MMM")
        rlbMonAdd.URL = "CalendarCommonDetails.aspx?Date=" & HttpUtility.UrlEncode(Format(StartDate, DteLinkFmt)) & "&RID=" & RoleID
        litTuesDate.Text = Format(DateAdd(Microsoft.VisualBasic.DateInterval.Day, 1, StartDate), "d MMM")
		rlbTuesAdd.URL = "CalendarCommonDetails.aspx?Date=" & HttpUtility.UrlEncode(Format(DateAdd(Microsoft.VisualBasic.DateInterval.Day, 1, StartDate), DteLinkFmt)) & "&RID=" & RoleID
		litWedDate.Text = Format(DateAdd(Microsoft.VisualBasic.DateInterval.Day, 2, StartDate), "d MMM")
		rlbWedAdd.URL = "CalendarCommonDetails.aspx?Date=" & HttpUtility.UrlEncode(Format(DateAdd(Microsoft.VisualBasic.DateInterval.Day, 2, StartDate), DteLinkFmt)) & "&RID=" & RoleID
		litThursDate.Text = Format(DateAdd(Microsoft.VisualBasic.DateInterval.Day, 3, StartDate), "d MMM")
		rlbThursAdd.URL = "CalendarCommonDetails.aspx?Date=" & HttpUtility.UrlEncode(Format(DateAdd(Microsoft.VisualBasic.DateInterval.Day, 3, StartDate), DteLinkFmt)) & "&RID=" & RoleID
		litFriDate.Text = Format(DateAdd(Microsoft.VisualBasic.DateInterval.Day, 4, StartDate), "d MMM")
		rlbFriAdd.URL = "CalendarCommonDetails.aspx?Date=" & HttpUtility.UrlEncode(Format(DateAdd(Microsoft.VisualBasic.DateInterval.Day, 4, StartDate), DteLinkFmt)) & "&RID=" & RoleID
		litSatDate.Text = Format(DateAdd(Microsoft.VisualBasic.DateInterval.Day, 5, StartDate), "d MMM")
		rlbSatAdd.URL = "CalendarCommonDetails.aspx?Date=" & HttpUtility.UrlEncode(Format(DateAdd(Microsoft.VisualBasic.DateInterval.Day, 5, StartDate), DteLinkFmt)) & "&RID=" & RoleID
		litSunDate.Text = Format(DateAdd(Microsoft.VisualBasic.DateInterval.Day, 6, StartDate), "d MMM")
		rlbSunAdd.URL = "CalendarCommonDetails.aspx?Date=" & HttpUtility.UrlEncode(Format(DateAdd(Microsoft.VisualBasic.DateInterval.Day, 6, StartDate), DteLinkFmt)) & "&RID=" & RoleID

    End Sub

	''' <summary>
	''' For data rows only (header and footer rows skipped), replaces the subject cell with a popup
	''' link to the task's details keyed by ContactID.
	''' </summary>
	Private Sub dgTasks_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)

		If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
			Dim cell As TableCell = e.Item.Cells(iColTskSubj)
			cell.Text = JSPopupWindowHTML("TaskDetails.aspx?CID=" & NZInt(e.Item.DataItem("ContactID"), 0), "t" & NZInt(e.Item.DataItem("ContactID"), 0), NZStr(e.Item.DataItem("Subject"), ""), 700, 500, True, True, True, True, "")

		End If

	End Sub

    Private Sub ictcPersonPicker_OnChange(sender As Object, e As EventArgs) Handles ictcPersonPicker.OnChange
        Dim StartDate As Date
        Dim EndDate As Date

        CalWeekDates(StartDate, EndDate)
        ' The scope header and add links follow the picked person whose events LoadEvents fetches.
        SetControlsForScopeAndDate(StartDate, EndDate, IIf(ictcPersonPicker.RoleID > 0, ictcPersonPicker.RoleID, getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal"))))
        LoadEvents(StartDate, EndDate)
    End Sub

    Private Sub lbnRevertToMyself_Click(sender As Object, e As EventArgs) Handles lbnRevertToMyself.Click
        Dim StartDate As Date
        Dim EndDate As Date

        ' Resetting to -1 makes LoadEvents use the calendar role again, so the refresh below shows
        ' the calendar's own events.
        ictcPersonPicker.RoleID = -1
        CalWeekDates(StartDate, EndDate)
        SetControlsForScopeAndDate(StartDate, EndDate, getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal")))
        LoadEvents(StartDate, EndDate)
    End Sub

    Private Sub lbnTaskFilter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim StartDate As Date
        Dim EndDate As Date

        CalWeekDates(StartDate, EndDate)
        ' Rewrites the options cookie with a renewed expiry. The computed week dates are not
        ' passed on.
        Call UserSettings(True)
    End Sub

	Private Sub rlbPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rlbPrint.Click
		Dim RID As Integer = getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal"))
		Dim JobID As Integer

		' Asks the print service to render the print page for the same role and the week
		' containing SelDate. A job ID above 0 means a job was created to fetch; any error text
		' goes to lblErrMsgs.
		JobID = PrintMain.RequestPrintHTML(PrintAppProtocol & PrintAppIP & PrintAppName & "/draraVel/Calendar/CalendarWPrint.aspx?RID=" & RID & "&Date=" & Format(SelDate, "d MMM yyyy"), 7, False, 100, True, lblErrMsgs.Text)
		If JobID > 0 Then
			Call PrintMain.FetchPrintJob(JobID, True, 500, 500, lblErrMsgs.Text, "")
		End If

	End Sub

End Class
