Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Web.UI.WebControls

Public Class CalendarWPrint
    Inherits System.Web.UI.Page

    Dim DteFmt As String = "d MMM yyyy"
    Dim DteLinkFmt As String = "d MMM yyyy HH:mm"
    Dim DteFmtDy As String = "HH:mm"
    Dim DteFmtSmeDy As String = "HH:mm"
    Dim DteFmtSmeYr As String = "d MMM"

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            Dim StartOfWk As Date = Nothing
            Dim EndOfWk As Date = Nothing

            'set start and end dates
            CalWeekDates(StartOfWk, EndOfWk)

            'load events for specified date range
            LoadEvents(StartOfWk, EndOfWk)

            'set the date labels for the headings
            lblDate.Text &= Format(StartOfWk, IIf(Year(StartOfWk) = Year(EndOfWk), DteFmtSmeYr, DteFmt)) & " - " & Format(DateAdd(DateInterval.Day, -1, EndOfWk), DteFmt)
            litMonDate.Text = Format(StartOfWk, "d MMM")
            litTuesDate.Text = Format(DateAdd(DateInterval.Day, 1, StartOfWk), "d MMM")
            litWedDate.Text = Format(DateAdd(DateInterval.Day, 2, StartOfWk), "d MMM")
            litThursDate.Text = Format(DateAdd(DateInterval.Day, 3, StartOfWk), "d MMM")
            litFriDate.Text = Format(DateAdd(DateInterval.Day, 4, StartOfWk), "d MMM")
            litSatDate.Text = Format(DateAdd(DateInterval.Day, 5, StartOfWk), "d MMM")
            litSunDate.Text = Format(DateAdd(DateInterval.Day, 6, StartOfWk), "d MMM")

        End If

    End Sub
    'function to calc the monday and sunday of a given week
    Private Sub CalWeekDates(ByRef StartOfWk As Date, ByRef EndOfWk As Date)
        Dim AnotherDay As Date

        'if a date has been passed in the QueryString, use it or use today's date as defaul
        If IsDate(Request.QueryString("Date")) Then AnotherDay = Request.QueryString("Date") Else AnotherDay = Now()

        'find the monday of the week that this date lies in
        StartOfWk = DateAdd(DateInterval.Day, -(Weekday(AnotherDay, FirstDayOfWeek.Monday) - 1), AnotherDay)

        'the end date is 7 days away from the Monday
        EndOfWk = DateAdd(DateInterval.Day, 7, StartOfWk)

    End Sub

    Private Sub LoadEvents(ByVal StartDate As Date, ByVal EndDate As Date)

        Dim dtEvt As DataTable = Nothing
        Dim ViewingOthersSchd As Boolean
        Dim dtlen As Integer
        Dim dtcntr As Integer
        Dim evtcntr As Integer
        Dim dt1 As Date
        Dim dt2 As Date
        Dim evt As Date
        Dim evtper As String
        Dim SecRoleID As Integer

        Dim ErrMsg As String = ""
        Dim pSecRoleID As Integer = CtcComms.EnsureCurUserHasRole(ErrMsg)
        If pSecRoleID < 1 Then
            Exit Sub
        End If

        Dim LoggedRoleID As Integer = pSecRoleID
        If NZInt(Request.QueryString("RID"), 0) > 0 Then
            LoggedRoleID = NZInt(Request.QueryString("RID"), 0) ' E.g. manager permissions needed
        End If

        'check wether we need to get all the information about the event
        If LoggedRoleID <> pSecRoleID Then
            ErrMsg = ""
            CtcComms.GetCompleteEventCRList2(StartDate, EndDate, LoggedRoleID, Nothing, "P", Nothing, Nothing, dtEvt, CtcComms.SecurityModel.ExclusiveToMan_OrOwnerOrRecip, CtcComms.DateFilterType.Default, "tblCtcContact.TargetDate, tblCtcContact.CreatedDate", 500, ErrMsg)
            ViewingOthersSchd = True
        Else
            ErrMsg = ""
            CtcComms.GetEventList2(StartDate, EndDate, LoggedRoleID, "P", Nothing, Nothing, dtEvt, "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus", "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", 500, ErrMsg)
        End If

        'this person is the owner of the required diary
        SecRoleID = GetPersonID(LoggedRoleID, Nothing)
        Dim OwnerName As String = ""
        Call GetPersonDetails(SecRoleID, Nothing, Nothing, Nothing, Nothing, Nothing, OwnerName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        lblDate.Text = Server.HtmlEncode(OwnerName)
        lblDate.Text &= "'s Schedule For "

        'clear controls
        litMonSchd.Text = ""
        litTuesSchd.Text = ""
        litWedSchd.Text = ""
        litThursSchd.Text = ""
        litFriSchd.Text = ""
        litSatSchd.Text = ""
        litSunSchd.Text = ""

        If Not dtEvt Is Nothing Then
            'loop through data table making appropriate events
            For dtcntr = 0 To dtEvt.Rows.Count - 1

                dt1 = NZDate(dtEvt.Rows(dtcntr).Item("TargetDate"), Nothing)
                dt2 = NZDate(dtEvt.Rows(dtcntr).Item("EndDate"), Nothing)
                dtlen = DateDiff(DateInterval.Day, CDate(Format(dt1, "d MMM yyyy")), CDate(Format(dt2, "d MMM yyyy")))

                For evtcntr = 0 To dtlen
                    evt = DateAdd(DateInterval.Day, evtcntr, dt1)
                    If evt < EndDate And evt >= StartDate Then
                        If dtlen > 0 Then
                            If evtcntr > 0 And evtcntr <> dtlen Then
                                evtper = "Whole day"
                            ElseIf evtcntr = dtlen Then
                                evtper = "until " & Format(dt2, DteFmtDy)
                            Else
                                evtper = Format(dt1, DteFmtDy) & " onwards"
                            End If
                        Else
                            evtper = Format(dt1, DteFmtDy) & " - " & Format(dt2, DteFmtDy)
                        End If

                        'call the function to populate the cell
                        If ViewingOthersSchd = True Then
                            WriteEvent(evt, NZInt(dtEvt.Rows(dtcntr).Item("ContactID"), 0), evtper, NZStr(dtEvt.Rows(dtcntr).Item("Subject"), ""), NZInt(dtEvt.Rows(dtcntr).Item("ZFlag"), 0), True)
                        Else
                            WriteEvent(evt, NZInt(dtEvt.Rows(dtcntr).Item("ContactID"), 0), evtper, NZStr(dtEvt.Rows(dtcntr).Item("Subject"), ""), 0, False)
                        End If
                    End If
                Next

            Next

        End If

    End Sub

    Private Sub WriteEvent(ByVal EventDate As Date, ByVal ContactID As Integer, ByVal Period As String, ByVal Subject As String, ByVal PrivateFlag As Short, ByVal ViewingOthersSchd As Boolean)
        Dim cntrlName As Literal = Nothing
        Dim prd As String

        'if the event date is this week, make the event
        Select Case Weekday(EventDate, FirstDayOfWeek.Monday)
            Case 1 : cntrlName = litMonSchd
            Case 2 : cntrlName = litTuesSchd
            Case 3 : cntrlName = litWedSchd
            Case 4 : cntrlName = litThursSchd
            Case 5 : cntrlName = litFriSchd
            Case 6 : cntrlName = litSatSchd
            Case 7 : cntrlName = litSunSchd
        End Select

        Subject = Server.HtmlEncode(Subject)

        'check privacy of this event
        If ViewingOthersSchd = True And PrivateFlag <> 1 Then
            prd = Period
            Subject = " <SPAN class='privateEvent'>Private</SPAN>"
        Else
            prd = Period
        End If

        'write the event
        cntrlName.Text &= "<SPAN class='WkEvent'>" & prd & " " & Subject & "</SPAN><BR>"

    End Sub
End Class
