''' <summary>
''' Renders a Monday-to-Sunday week of calendar events for a role, with one literal per weekday.
''' Page_Load reads the selected date into SelDate. CalWeekDates turns that date into a half-open
''' week range, and LoadEvents fetches the event rows for that range and splits each event into
''' per-day entries. WriteEvent adds each entry as HTML to the matching weekday literal.
''' SetControlsForScopeAndDate fills the scope label, the date heading and the per-day add links,
''' and the picker, revert and print handlers recompute the same range before acting.
''' </summary>
Public Class CalendarCommonWSun
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Format for full dates in the week heading; the start date uses DteFmtSmeYr instead when both
    ''' ends fall in the same year.
    ''' </summary>
    Dim DteFmt As String = "d MMM yyyy"
    ''' <summary>
    ''' Date-and-time format put into each day's add link, so the link carries the StartHour offset
    ''' added in SetControlsForScopeAndDate.
    ''' </summary>
    Dim DteLinkFmt As String = "d MMM yyyy HH:mm"
    ''' <summary>
    ''' Time-of-day format for the start and end times shown beside each event entry.
    ''' </summary>
    Dim DteFmtDy As String = "HH:mm"
    Dim DteFmtSmeDy As String = "HH:mm"
    Dim DteFmtSmeYr As String = "d MMM"

    ''' <summary>
    ''' Index of the task grid cell whose text dgTasks_ItemDataBound replaces with a popup link.
    ''' </summary>
    Dim iColTskSubj As Integer = 0

    ''' <summary>
    ''' Set from the query string at the start of every Page_Load; ASP.NET raises Load before
    ''' postback control events, so the handlers below see it already set.
    ''' </summary>
    Dim SelDate As Date
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Today is passed as the fallback value when the query string gives no usable date.
        SelDate = NZDate(Request.QueryString("Date"), Today)


        ' The first request restores the picker and cookie, then draws the week and its headings;
        ' on postback only the two named script targets reload the events, and headings and links
        ' are left as they are.
        If Not IsPostBack Then
            InitPageControlValues()


            Dim StartDate As Date, EndDate As Date


            CalWeekDates(StartDate, EndDate)

            LoadEvents(StartDate, EndDate)

            SetControlsForScopeAndDate(StartDate, EndDate, getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal")))

        Else
            ' __EventTarget is the form field filled by ASP.NET's __doPostBack, so client script
            ' can ask for a reload by posting with this target name.
            If Request("__EventTarget") = "ReloadSchd" Then
                Dim StartDate As Date, EndDate As Date


                CalWeekDates(StartDate, EndDate)

                LoadEvents(StartDate, EndDate)


            ElseIf Request("__EventTarget") = "ReloadTasks" Then
                ' ReloadTasks runs the same week reload as ReloadSchd.
                Dim StartDate As Date, EndDate As Date


                CalWeekDates(StartDate, EndDate)

                LoadEvents(StartDate, EndDate)

            End If
        End If
    End Sub

#Region "Load Methods"
    Private Sub InitPageControlValues()


        ' A missing RID gives -1, which LoadEvents treats as no picked person because it only uses
        ' the picker's role when it is above zero.
        ictcPersonPicker.RoleID = NZInt(Request.QueryString("RID"), -1)

        UserSettings()

    End Sub
    ''' <summary>
    ''' Makes sure an options cookie named "CalOpts" plus the login ID exists; when Save is True or
    ''' the cookie is missing, it gets a 50-year expiry and is written to the response. Returns
    ''' False if any step raises an error, otherwise True.
    ''' </summary>
    Private Function UserSettings(Optional ByVal Save As Boolean = False) As Boolean

        'The default for scope is always [current logged in user]

        On Error GoTo PROC_ERR

        Dim NewCookie As HttpCookie = Request.Cookies("CalOpts" & GetCurrentLoginID())
        Dim bAddCookie As Boolean
        ' An existing cookie is only rewritten when Save is True; otherwise the request cookie is
        ' left untouched.
        If Save Or (NewCookie Is Nothing) Then
            If NewCookie Is Nothing Then
                NewCookie = New HttpCookie("CalOpts" & GetCurrentLoginID())
                bAddCookie = True
            End If

            NewCookie.Expires = DateTime.Now.AddYears(50)

            'Add cookie
            'NewCookie is reference to same cookie as above
            If bAddCookie Then
                ' Add is used for a new cookie, and Set for one that came with the request, since
                ' Set replaces any same-named cookie in the response collection.
                Response.Cookies.Add(NewCookie)
            Else
                Response.Cookies.Set(NewCookie)
            End If
        End If

        UserSettings = True

PROC_EXIT:
        NewCookie = Nothing
        Exit Function

' Any error in the steps above lands here, and the function reports False instead of throwing.
PROC_ERR:
        UserSettings = False
        GoTo PROC_EXIT
    End Function

#End Region

#Region "Control populating / display etc "
    Private Sub LoadEvents(ByVal StartDate As Date, ByVal EndDate As Date)

        Dim dtblCR As DataTable = Nothing

        Dim EventRoleID As Integer = getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal"))
        ' With no valid calendar role nothing is fetched, and the literals keep whatever text they
        ' already had.
        If EventRoleID < 1 Then
            Exit Sub
        End If
        ' A role chosen in the person picker overrides the calendar's own role.
        Dim RoleID As Integer = IIf(ictcPersonPicker.RoleID > 0, ictcPersonPicker.RoleID, EventRoleID)

        Dim ViewingOthersSchd As Boolean
        Dim MCnt As Integer
        Dim DayOfEvent As Date
        Dim MDStart As Date
        Dim MDEnd As Date
        Dim idc As Integer


        ' Another role's schedule is read through GetCompleteEventCRList2, whose rows supply the
        ' ZFlag column that WriteEvent uses for privacy; the calendar's own role goes through
        ' GetEventList2.
        If RoleID <> EventRoleID Then
            GetCompleteEventCRList2(StartDate, EndDate, RoleID, Nothing, "P", Nothing, Nothing, dtblCR, CtcComms.SecurityModel.Role, _
                               CtcComms.DateFilterType.TargetDate, "tblCtcContact.TargetDate, tblCtcContact.CreatedDate", 500, lblErrMsgs.Text)
            ViewingOthersSchd = True
        Else
            GetEventList2(StartDate, EndDate, RoleID, "P", Nothing, Nothing, dtblCR, "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", 500, lblErrMsgs.Text)
        End If

        ' The literals are cleared before the loop because WriteEvent only prepends or appends to
        ' their existing text.
        litMonSchd.Text = ""
        litTuesSchd.Text = ""
        litWedSchd.Text = ""
        litThursSchd.Text = ""
        litFriSchd.Text = ""
        litSatSchd.Text = ""
        litSunSchd.Text = ""

        If Not dtblCR Is Nothing Then
            For intRow1 As Integer = 0 To dtblCR.Rows.Count - 1
                MDStart = NZDate(dtblCR.Rows(intRow1)("TargetDate"), Date.MinValue)
                ' A missing EndDate becomes Date.MinValue, which makes MCnt negative, so the inner
                ' loop never runs and the event is not shown.
                MDEnd = NZDate(dtblCR.Rows(intRow1)("EndDate"), Date.MinValue)

                ' Counts calendar days by comparing date-only values, ignoring times. For example,
                ' a start on day 0 at 14:00 and an end on day 2 at 10:00 give MCnt 2, so idc 0
                ' shows "14:00 onwards", idc 1 shows "Whole day" and idc 2 shows "until 10:00".
                MCnt = DateDiff(DateInterval.Day, CDate(Format(MDStart, "d MMM yyyy")), CDate(Format(MDEnd, "d MMM yyyy")))

                For idc = 0 To MCnt
                    DayOfEvent = DateAdd(DateInterval.Day, idc, MDStart)
                    ' Days of a multi-day event outside the displayed week are skipped, so an
                    ' event spanning weeks shows only its visible days.
                    If DayOfEvent < EndDate And DayOfEvent >= StartDate Then
                        Dim Prd As String
                        If MCnt > 0 Then
                            If idc > 0 And idc <> MCnt Then
                                Prd = "Whole day"
                            ElseIf idc = MCnt Then
                                'Final day of muti-day event..don't display day number, but display "until [time of end]"
                                Prd = "until " & Format(MDEnd, DteFmtDy)
                            Else
                                Prd = Format(MDStart, DteFmtDy) & " onwards"
                            End If
                        Else
                            ' A single-day event whose times match FullDayStartTime and
                            ' FullDayEndTime to the minute is labelled "Whole day"; any other
                            ' single-day event shows "start - end".
                            If Format(MDStart, "HH:mm") = Format(FullDayStartTime, "HH:mm") And Format(MDEnd, "HH:mm") = Format(FullDayEndTime, "HH:mm") Then
                                Prd = "Whole day"
                            Else
                                Prd = Format(MDStart, DteFmtDy) & " - " & Format(MDEnd, DteFmtDy)
                            End If
                        End If

                        ' Only rows fetched for another role carry a ZFlag; own entries always
                        ' pass 0 and False.
                        If ViewingOthersSchd Then
                            Call WriteEvent(DayOfEvent, NZInt(dtblCR.Rows(intRow1)("ContactID"), 0), Prd, NZStr(dtblCR.Rows(intRow1)("Subject"), ""), CShort(NZInt(dtblCR.Rows(intRow1)("ZFlag"), 0)), True)
                        Else
                            Call WriteEvent(DayOfEvent, NZInt(dtblCR.Rows(intRow1)("ContactID"), 0), Prd, NZStr(dtblCR.Rows(intRow1)("Subject"), ""), 0, False)
                        End If
                    End If
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Weekday with Monday as the first day returns 1 to 7, so every date maps to exactly one of
    ''' the seven literals.
    ''' </summary>
    Private Sub WriteEvent(ByVal EventDate As Date, ByVal ContactID As Integer, ByVal Period As String, ByVal Subject As String, ByVal PrivateFlag As Int16, ByVal ViewingOthersSchd As Boolean)

        Dim litNew As Web.UI.WebControls.Literal = Nothing

        Select Case Weekday(EventDate, FirstDayOfWeek.Monday)
            Case 1 '"Monday"
                litNew = Me.litMonSchd
            Case 2 '"Tuesday"
                litNew = Me.litTuesSchd
            Case 3 '"Wednesday"
                litNew = Me.litWedSchd
            Case 4 '"Thursday"
                litNew = Me.litThursSchd
            Case 5 '"Friday"
                litNew = Me.litFriSchd
            Case 6 '"Saturday"
                litNew = Me.litSatSchd
            Case 7 '"Sunday"
                litNew = Me.litSunSchd
        End Select

        ' The private-event replacement below is set after this encoding, so its markup reaches
        ' the page unencoded.
        Subject = System.Web.HttpUtility.HtmlEncode(Subject)

        Dim JSLink As String
        ' For another role's schedule, a ZFlag of 1 gives a popup link to the details page; any
        ' other value shows only the period text and replaces the subject with a Private label.
        If ViewingOthersSchd = True Then
            If PrivateFlag = 1 Then
                JSLink = JSPopupWindowHTML("CalendarCommonDetails.aspx?CID=" & ContactID, "c" & ContactID, Period, 700, 500, True, True, True, True, "")
            Else
                JSLink = Period
                Subject = " <SPAN class='privateEvent'>Private</SPAN>"
            End If
        Else
            JSLink = JSPopupWindowHTML("CalendarCommonDetails.aspx?CID=" & ContactID, "c" & ContactID, Period, 700, 500, True, True, True, True, "")
        End If

        ' "Whole day" entries are prepended so they sit above timed entries in the day cell; other
        ' entries are appended in fetch order.
        If StrComp(Period, "Whole day", CompareMethod.Text) = 0 Then
            litNew.Text = "<SPAN class='WkEvent'>" & JSLink & " " & Subject & "</SPAN><BR>" & litNew.Text
        Else
            litNew.Text = litNew.Text & "<SPAN class='WkEvent'>" & JSLink & " " & Subject & "</SPAN><BR>"
        End If

    End Sub
#End Region

#Region "Method functions - Calendar"
    ''' <summary>
    ''' Weekday with Monday first returns 1 for Monday through 7 for Sunday. For a Wednesday (3) the
    ''' offset is -3 + 1 = -2 days, which gives Monday; EndOfWk is the following Monday and is used
    ''' as an exclusive end.
    ''' </summary>
    Private Sub CalWeekDates(ByRef StartOfWk As Date, ByRef EndOfWk As Date)

        StartOfWk = DateAdd(DateInterval.Day, 0 - (Weekday(SelDate, FirstDayOfWeek.Monday)) + 1, SelDate)
        EndOfWk = DateAdd(DateInterval.Day, 7, StartOfWk)

    End Sub

    ''' <summary>
    ''' A RoleID above zero means another person's schedule: their name goes into the scope label
    ''' and the revert link is shown.
    ''' </summary>
    Private Sub SetControlsForScopeAndDate(ByVal StartDate As Date, ByVal EndDate As Date, ByVal RoleID As Integer)

        'Determine if we are viewing our own schedules or someone elses
        If RoleID > 0 Then
            'We are viewing someone elses schedule
            GetPersonDetails(GetPersonID(RoleID, Nothing), Nothing, Nothing, Nothing, Nothing, Nothing, litScope.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            lbnRevertToMyself.Visible = True
        Else
            'We are viewing our own schedule
            litScope.Text = "My"
            'Hyperlink to revert to self
            lbnRevertToMyself.Visible = False
        End If

        hRID.Value = RoleID

        ' StartDate is shifted by StartHour hours so the day links below carry that time; the
        ' heading shows only the date part.
        StartDate = DateAdd(DateInterval.Hour, StartHour, StartDate)

        ' EndDate is exclusive, so one day is taken off to show the Sunday. A week inside one year
        ' shows "d MMM - d MMM yyyy"; a week crossing into a new year shows the full format on
        ' both sides.
        lblDate.Text = Format(StartDate, IIf(Year(StartDate) = Year(EndDate), DteFmtSmeYr, DteFmt)) & " - " & _
                       Format(DateAdd(DateInterval.Day, -1, EndDate), DteFmt)

        ' The general add link uses SelDate plus StartHour rather than the week's Monday.
        rblAddEvent.URL = "CalendarCommonDetails.aspx?Date=" & System.Web.HttpUtility.UrlEncode(DateAdd(DateInterval.Hour, StartHour, SelDate)) & "&RID=" & RoleID

        litMonDate.Text = Format(StartDate, "d MMM")
        rlbMonAdd.URL = "CalendarCommonDetails.aspx?Date=" & System.Web.HttpUtility.UrlEncode(Format(StartDate, DteLinkFmt)) & "&RID=" & RoleID

        litTuesDate.Text = Format(DateAdd(DateInterval.Day, 1, StartDate), "d MMM")
        rlbTuesAdd.URL = "CalendarCommonDetails.aspx?Date=" & System.Web.HttpUtility.UrlEncode(Format(DateAdd(DateInterval.Day, 1, StartDate), DteLinkFmt)) & "&RID=" & RoleID

        litWedDate.Text = Format(DateAdd(DateInterval.Day, 2, StartDate), "d MMM")
        rlbWedAdd.URL = "CalendarCommonDetails.aspx?Date=" & System.Web.HttpUtility.UrlEncode(Format(DateAdd(DateInterval.Day, 2, StartDate), DteLinkFmt)) & "&RID=" & RoleID

        litThursDate.Text = Format(DateAdd(DateInterval.Day, 3, StartDate), "d MMM")
        rlbThursAdd.URL = "CalendarCommonDetails.aspx?Date=" & System.Web.HttpUtility.UrlEncode(Format(DateAdd(DateInterval.Day, 3, StartDate), DteLinkFmt)) & "&RID=" & RoleID

        litFriDate.Text = Format(DateAdd(DateInterval.Day, 4, StartDate), "d MMM")
        rlbFriAdd.URL = "CalendarCommonDetails.aspx?Date=" & System.Web.HttpUtility.UrlEncode(Format(DateAdd(DateInterval.Day, 4, StartDate), DteLinkFmt)) & "&RID=" & RoleID

        litSatDate.Text = Format(DateAdd(DateInterval.Day, 5, StartDate), "d MMM")
        rlbSatAdd.URL = "CalendarCommonDetails.aspx?Date=" & System.Web.HttpUtility.UrlEncode(Format(DateAdd(DateInterval.Day, 5, StartDate), DteLinkFmt)) & "&RID=" & RoleID

        litSunDate.Text = Format(DateAdd(DateInterval.Day, 6, StartDate), "d MMM")
        rlbSunAdd.URL = "CalendarCommonDetails.aspx?Date=" & System.Web.HttpUtility.UrlEncode(Format(DateAdd(DateInterval.Day, 6, StartDate), DteLinkFmt)) & "&RID=" & RoleID

    End Sub

    ''' <summary>
    ''' For data rows only, not headers or footers, replaces the subject cell with a popup link to
    ''' the task details page, using "t" plus the contact ID as the window name.
    ''' </summary>
    Private Sub dgTasks_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)

        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            With e.Item.Cells(iColTskSubj)
                .Text = JSPopupWindowHTML("TaskDetails.aspx?CID=" & NZInt(e.Item.DataItem("ContactID"), 0), _
                                          "t" & NZInt(e.Item.DataItem("ContactID"), 0), NZStr(e.Item.DataItem("Subject"), ""), 700, 500, True, True, True, True, "")
            End With
        End If

    End Sub
#End Region

#Region "Event methods"

    ''' <summary>
    ''' Recomputes the week from SelDate and sets the scope to the picked role, or to the calendar's
    ''' own role when none is picked, then reloads the events.
    ''' </summary>
    Private Sub ictcPersonPicker_OnChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles ictcPersonPicker.OnChange

        Dim EndDate As Date
        Dim StartDate As Date
        CalWeekDates(StartDate, EndDate)

        SetControlsForScopeAndDate(StartDate, EndDate, IIf(ictcPersonPicker.RoleID > 0, ictcPersonPicker.RoleID, getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal"))))
        LoadEvents(StartDate, EndDate)

    End Sub

    Private Sub lbnRevertToMyself_Click(sender As Object, e As EventArgs) Handles lbnRevertToMyself.Click
        ' Setting the picker to -1 makes LoadEvents fall back to the calendar's own role.
        ictcPersonPicker.RoleID = -1

        Dim EndDate As Date
        Dim StartDate As Date
        CalWeekDates(StartDate, EndDate)

        SetControlsForScopeAndDate(StartDate, EndDate, getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal")))
        LoadEvents(StartDate, EndDate)

    End Sub

    ''' <summary>
    ''' Rewrites the options cookie through UserSettings with Save set to True.
    ''' </summary>
    Private Sub lbnTaskFilter_Click(sender As Object, e As EventArgs)

        Dim EndDate As Date
        Dim StartDate As Date
        CalWeekDates(StartDate, EndDate)

        UserSettings(True)


    End Sub

    ''' <summary>
    ''' Asks the print service to render the weekly print page for the query-string role and
    ''' SelDate, not the picker's role. The job is fetched only when a positive request ID comes
    ''' back.
    ''' </summary>
    Private Sub rlbPrint_Click(sender As Object, e As EventArgs) Handles rlbPrint.Click
        Dim LRoleID As Integer = getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), 0), Request.QueryString("Cal"))

        Dim intReqID As Integer = BizCubeMain.PrintMain.RequestPrintHTML(PrintAppProtocol & PrintAppIP & PrintAppName & "/draraVel/Calendar/CalendarWPrint.aspx?RID=" & LRoleID & "&Date=" & Format(SelDate, "d MMM yyyy"), 7, False, 100, True, lblErrMsgs.Text)


        If intReqID > 0 Then

            Call BizCubeMain.PrintMain.FetchPrintJob(intReqID, True, 500, 500, lblErrMsgs.Text)
        End If

    End Sub

#End Region

#Region " Web Form Designer generated code "

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'Required method for Designer support - do not modify
    'the contents of this method with the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    End Sub

#End Region
End Class
