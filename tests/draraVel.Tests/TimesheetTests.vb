Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports Xunit

''' <summary>Timesheet jobs T07–T15: log one day's entries, report them on screen, export them.</summary>
Public Class TimesheetTests

    ''' <summary>
    ''' Eight hex characters from a new GUID. Tests append them to subjects so that each run's rows
    ''' can be found by subject in a shared database without matching rows from earlier runs.
    ''' </summary>
    Private Shared Function U() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>The __doPostBack targets of the page's links, in order.</summary>
    Private Shared Function Links(html As String) As List(Of String)
        ' The target sits between HTML-encoded quotes (&#39;), and [^&]+ stops at the next
        ' ampersand, so only the first argument of each __doPostBack call is captured, in page
        ' order.
        Return Regex.Matches(html, "__doPostBack\(&#39;([^&]+)&#39;").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    ''' <summary>The links of the grid row showing Subject: Edit, Delete.</summary>
    Private Shared Function RowLinks(html As String, subject As String) As List(Of String)
        ' Cuts the page at the first place the subject is followed by "</span>", so the first
        ' links after it are that row's: index 0 Edit, index 1 Delete. A subject that is not on
        ' the page makes IndexOf return -1, and Substring then throws.
        Return Links(html.Substring(html.IndexOf(subject & "</span>")))
    End Function

    ''' <summary>Fills the grid's edit row (whatever its prefix) and clicks its Save link.</summary>
    Private Shared Sub SaveEditRow(w As WebApp, fields As Dictionary(Of String, String))
        ' The edit row's controls are named dgTimesheet$ctlNN$..., with NN depending on which row
        ' is in edit mode, so the prefix is read from the tmStart input instead of being fixed.
        Dim prefix = Regex.Match(w.LastHtml, "name=""(dgTimesheet\$ctl\d+\$)tmStart""").Groups(1).Value
        ' Each short key becomes the full control name, e.g. "tmStart" becomes
        ' "dgTimesheet$ctl02$tmStart".
        Dim f = fields.ToDictionary(Function(kv) prefix & kv.Key, Function(kv) kv.Value)
        ' The Save link is the first postback target that starts with the same row prefix; First
        ' throws if the page has no such link.
        w.PostBack(f, Nothing, Links(w.LastHtml).First(Function(l) l.StartsWith(prefix)))
    End Sub

    ''' <summary>Logs an entry for the admin on the day shown (today, or Days earlier via btnPrev), optionally on a project.</summary>
    Private Shared Function LogEntry(w As WebApp, subject As String, fromTime As String, toTime As String, Optional days As Integer = 0, Optional project As String = "") As Integer
        w.Get("Timesheet_Log.aspx")
        ' Each btnPrev postback moves the shown day back by one. With days = 0 the loop does not
        ' run and the entry goes on today.
        For i = 1 To days
            w.PostBack(Nothing, "btnPrev")
        Next
        ' The category is always "2", which the report test relies on when it filters by category
        ' 3. An empty project leaves the project picker blank.
        SaveEditRow(w, New Dictionary(Of String, String) From {{"tmStart", fromTime}, {"tmEnd", toTime}, {"txtTitle", subject}, {"txtDetails", "Details " & subject}, {"ddlCategory", "2"}, {"txtProjectPicker", project}})
        ' The new ContactID is found by subject alone, so subjects must be unique per run. Rows(0)
        ' throws if nothing was stored.
        Return CInt(WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE Subject = @p0", subject).Rows(0)(0))
    End Function

    <Fact>
    Public Sub T07_LogEditAndDeleteADaysEntry()
        Dim t = U()
        Dim w = New WebApp().Login()
        w.Get("Timesheet_Log.aspx")
        ' An empty From time must be rejected with the validation message and nothing saved.
        SaveEditRow(w, New Dictionary(Of String, String) From {{"tmStart", ""}, {"tmEnd", "10:00"}, {"txtTitle", "X" & t}})
        Assert.Contains("'From' and 'To' time is required", w.LastHtml)

        Dim cid = LogEntry(w, "W" & t, "11:00", "09:30")          ' given the wrong way round: swapped
        Dim row = WebApp.Query("SELECT TargetDate, EndDate, Category, Medium, OStatus FROM tblCtcContact WHERE ContactID = @p0", cid).Rows(0)
        ' The times 11:00 and 09:30 end up ordered: TargetDate holds the start, today plus 9.5
        ' hours (09:30), and EndDate holds 11:00.
        Assert.Equal(Today.AddHours(9.5), CDate(row("TargetDate")))
        Assert.Equal(Today.AddHours(11), CDate(row("EndDate")))
        Assert.Equal("Calendar", row("Medium"))
        ' The entry gets exactly one linked info row, for role 1 with status 'P'.
        Assert.Equal(1, WebApp.Query("SELECT 1 FROM tblCtcContactInfo WHERE ContactID = @p0 AND RoleID = 1 AND Status = 'P'", cid).Rows.Count)
        Assert.Contains("09:30 - 11:00", w.LastHtml)

        ' Index 0 of the row's links is Edit.
        Dim edit = RowLinks(w.LastHtml, "W" & t)(0)
        w.PostBack(Nothing, Nothing, edit)
        Assert.Contains("value=""W" & t & """", w.LastHtml)          ' the edit row shows the entry
        ' The prefix is looked up again because the edit row is now the existing entry's row, not
        ' the new-entry row.
        SaveEditRow(w, New Dictionary(Of String, String) From {{"tmStart", "13:00"}, {"tmEnd", "14:15"}, {"txtTitle", "E" & t}, {"txtDetails", "changed"}, {"ddlCategory", "3"}})
        row = WebApp.Query("SELECT Subject, EndDate, Category FROM tblCtcContact WHERE ContactID = @p0", cid).Rows(0)
        Assert.Equal("E" & t, row("Subject"))
        ' 14.25 hours after midnight is 14:15.
        Assert.Equal(Today.AddHours(14.25), CDate(row("EndDate")))
        Assert.Equal(3, CInt(row("Category")))

        w.PostBack(Nothing, Nothing, RowLinks(w.LastHtml, "E" & t)(1))   ' Delete
        ' The contact row stays in the table after Delete; only its OStatus leaves 'P', and the
        ' grid stops showing it.
        Assert.NotEqual("P", WebApp.Query("SELECT OStatus FROM tblCtcContact WHERE ContactID = @p0", cid).Rows(0)(0))
        Assert.DoesNotContain("E" & t, w.LastHtml)
    End Sub

    <Fact>
    Public Sub T07_EditingASecondEntryOpensThatEntryAndKeepsTheFirst()
        Dim t = U()
        Dim w = New WebApp().Login()
        ' Two entries on the same day with different times, so both rows are in the grid at once.
        LogEntry(w, "F" & t, "05:00", "05:10")
        LogEntry(w, "G" & t, "05:20", "05:30")
        w.PostBack(Nothing, Nothing, RowLinks(w.LastHtml, "F" & t)(0))   ' Edit
        w.PostBack(Nothing, Nothing, RowLinks(w.LastHtml, "G" & t)(0))   ' Edit another without cancelling
        ' Only G is in an input box (edit mode), while F is still shown as plain text in its span.
        Assert.Contains("value=""G" & t & """", w.LastHtml)
        Assert.Contains("F" & t & "</span>", w.LastHtml)
    End Sub

    <Fact>
    Public Sub T08_LogWithCompanyTakesTheTitleFromTheDetails()
        Dim t = U()
        Dim w = New WebApp().Login()
        w.Get("Timesheet_Log2.aspx")
        Assert.Contains(">NA</option>", w.LastHtml)                    ' admin has no organisation role
        ' The title is left empty with company 1 chosen; the stored subject must come from the
        ' details text.
        SaveEditRow(w, New Dictionary(Of String, String) From {{"tmStart", "08:00"}, {"tmEnd", "08:45"}, {"ddlCompany", "1"}, {"txtTitle", ""}, {"txtDetails", "Visit " & t}, {"ddlCategory", "1"}})
        ' The row is found by its Message (the details text), since the subject is the value under
        ' test.
        Dim row = WebApp.Query("SELECT C.Subject, CI.RoleID FROM tblCtcContact C INNER JOIN tblCtcContactInfo CI ON CI.ContactID = C.ContactID WHERE C.Message = @p0", "Visit " & t).Rows(0)
        Assert.Equal("Visit " & t, row("Subject"))
        Assert.Equal(1, CInt(row("RoleID")))
        Assert.Contains("Visit " & t, w.LastHtml)
    End Sub

    Private Shared Sub ShowReport(w As WebApp, page As String)
        w.Get(page)
        ' Filter "%" means any category, and the range runs from yesterday to today, so both
        ' today's entries and those logged one day back fall inside it.
        w.PostBack(New Dictionary(Of String, String) From {{"iddlFilterBy", "%"}, {"dtStartDate", Today.AddDays(-1).ToString("yyyy-MM-dd")}, {"dtEndDate", Today.ToString("yyyy-MM-dd")}}, "btnShow")
    End Sub

    <Theory>
    <InlineData("TimesheetReport.aspx")>
    <InlineData("TimesheetReport2.aspx")>
    Public Sub T09_T10_T11_T12_T13_ReportShowsTwoDaysAndExportsThemAsXls(page As String)
        Dim t = U()
        Dim w = New WebApp().Login()
        LogEntry(w, "A" & t, "09:00", "10:30")
        LogEntry(w, "B" & t, "14:00", "14:20", 1)
        ShowReport(w, page)
        Assert.Contains("A" & t, w.LastHtml)
        Assert.Contains("B" & t, w.LastHtml)
        ' After the subject come the details, two cells of any text, the user, the hours
        ' (09:00–10:30 = 1.5) and the whole hours, rounded up to 2, which may have a leading
        ' space.
        Assert.Matches("A" & t & "</td><td>Details A" & t & "</td><td>[^<]+</td><td>[^<]+</td><td>Administrator</td><td>1\.5</td><td> ?2</td>", w.LastHtml)
        ' 14:00–14:20 is 20 minutes, shown as 0.3 hours and rounded up to 1 whole hour.
        Assert.Matches("B" & t & "</td>.*?<td>0\.3</td><td> ?1</td>", w.LastHtml)
        ' a category filter leaves out the other categories
        w.PostBack(New Dictionary(Of String, String) From {{"iddlFilterBy", "3"}}, "btnShow")
        ' Entry A was logged with category 2 by LogEntry, so filter 3 drops it.
        Assert.DoesNotContain("A" & t, w.LastHtml)

        ' The report is shown again with the "%" filter so that the export covers both entries.
        ShowReport(w, page)
        w.PostBack(Nothing, Nothing, "lbnExportToExcel")
        ' The export postback ends on TimesheetReportExport.aspx after the redirect, which Send
        ' follows automatically.
        Assert.EndsWith("/TimesheetReportExport.aspx", w.LastUrl)
        Assert.Contains("A" & t, w.LastHtml)
        Assert.Contains("B" & t, w.LastHtml)
        w.Get("TimesheetReportExport.aspx")                          ' the stored report is used once
        ' A second plain GET of the export page finds no stored report and shows neither entry.
        Assert.DoesNotContain("A" & t, w.LastHtml)
    End Sub

    <Fact>
    Public Sub T09_AnyCategoryAlsoListsEntriesWithoutOne()
        Dim t = U()
        Dim w = New WebApp().Login()
        Dim cid = LogEntry(w, "N" & t, "07:00", "07:30")
        ' The category is cleared straight in the database, since the log page always sets one.
        WebApp.Query("UPDATE tblCtcContact SET Category = NULL WHERE ContactID = @p0", cid)
        ShowReport(w, "TimesheetReport.aspx")
        ' The "%" filter must still list an entry whose category is NULL.
        Assert.Contains("N" & t, w.LastHtml)
    End Sub

    <Fact>
    Public Sub T14_T15_RmsReportTotalsAndExportsXlsx()
        Dim t = U()
        Dim w = New WebApp().Login()
        LogEntry(w, "R" & t, "09:00", "10:30", 0, Project)
        ' The local today is a yyyy-MM-dd string; VB names are case-insensitive, so it hides the
        ' Today property for the rest of this method.
        Dim p = Project, today = Now.ToString("yyyy-MM-dd")
        w.Get("Timesheet_Report_RMS.aspx")
        w.PostBack(New Dictionary(Of String, String) From {{"iddlFilterBy", "%"}, {"txtProjectPicker", p}, {"dtStartDate", today}, {"dtEndDate", today}}, "btnShow")
        Assert.Contains("R" & t, w.LastHtml)
        ' 09:00–10:30 totals 1.50 hours, rounded up to 2 whole hours.
        Assert.Contains("Total Duration: 1.50 Hrs / Part Thereof: 2 Hrs", w.LastHtml)
        ' The same filter fields are sent again with the export link, so the export covers the
        ' same project and day.
        w.PostBack(New Dictionary(Of String, String) From {{"iddlFilterBy", "%"}, {"txtProjectPicker", p}, {"dtStartDate", today}, {"dtEndDate", today}}, Nothing, "lbnExportToExcel")
        ' The response is read as a zip archive (an .xlsx package). The text of every entry under
        ' xl/ is joined so that the subject and project name are found in whichever sheet or
        ' string table holds them.
        Using zip As New ZipArchive(New MemoryStream(w.LastBytes))
            Dim text = String.Join("", zip.Entries.Where(Function(e) e.FullName.StartsWith("xl/")).Select(Function(e) New StreamReader(e.Open()).ReadToEnd()))
            Assert.Contains("R" & t, text)
            ' "First project" is the seeded project's name, also asserted in the print test.
            Assert.Contains("First project", text)
        End Using
    End Sub

    <Fact>
    Public Sub T14_RmsReportWithoutAnEndDateListsTheEntriesFromTheStart()
        Dim t = U()
        Dim w = New WebApp().Login()
        LogEntry(w, "S" & t, "16:00", "16:15")
        w.Get("Timesheet_Report_RMS.aspx")
        ' An empty end date must still list entries from the start date, here today's entry.
        w.PostBack(New Dictionary(Of String, String) From {{"iddlFilterBy", "%"}, {"dtStartDate", Now.ToString("yyyy-MM-dd")}, {"dtEndDate", ""}}, "btnShow")
        Assert.Contains("S" & t, w.LastHtml)
    End Sub

    ''' <summary>The seed's project (09_seed.sql): the admin may see it and is its contact (Attendee).</summary>
    Private Const Project As String = "PJ001", Attendee As String = "Administrator"

    ''' <summary>Records a meeting of the project from PjtContact.aspx; returns its ContactID (0 when none was stored).</summary>
    Private Shared Function NewMeeting(w As WebApp, p As String, subject As String) As Integer
        w.Get("Projects/PjtContact.aspx?PJID=" & p & "&M=Mtg")
        ' The meeting is set four days after tomorrow at 09:30, which DayAt(4, 9, 30) later
        ' rebuilds.
        w.PostBack(New Dictionary(Of String, String) From {{"txtSubject", subject}, {"txtTargetDate", WebApp.DayText(4)}, {"txtTargetTime", "09:30"}}, "btnSend")
        Dim dt = WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE ProjectID=@p0 AND Subject=@p1", p, subject)
        ' Any row count other than exactly one gives 0: none stored, or a duplicate subject.
        Return If(dt.Rows.Count = 1, CInt(dt.Rows(0)(0)), 0)
    End Function

    <Fact>
    Public Sub T01_T04_MeetingIsSavedWithTheProjectsAttendeesAndListed()
        Dim w = New WebApp().Login()
        Dim p = Project, subj = "Kickoff " & U()
        Dim cid = NewMeeting(w, p, subj)
        Assert.Contains(Attendee, w.LastHtml)
        Assert.True(cid > 0)
        Dim row = WebApp.Query("SELECT Medium, TargetDate FROM tblCtcContact WHERE ContactID=@p0", cid).Rows(0)
        Assert.Equal("Mtg", row("Medium"))
        Assert.Equal(WebApp.DayAt(4, 9, 30), CDate(row("TargetDate")))
        ' The attendee is linked through the role view by display name, with status 'C'.
        Assert.Equal(1, WebApp.Query("SELECT 1 FROM tblCtcContactInfo CI INNER JOIN vwCtcPRoles R ON R.RoleID=CI.RoleID WHERE CI.ContactID=@p0 AND R.DisplayName=@p1 AND CI.Status='C'", cid, Attendee).Rows.Count)
        ' edit: the stored meeting opens with its subject and saves a new one
        w.Get("Projects/PjtContact.aspx?PJID=" & p & "&CID=" & cid & "&M=Mtg")
        Assert.Contains("value=""" & subj & """", w.LastHtml)
        ' Only the new subject is sent, together with the page's hidden fields. The same ContactID
        ' must then carry the new subject.
        w.PostBack(New Dictionary(Of String, String) From {{"txtSubject", subj & " v2"}}, "btnSend")
        Assert.Equal(subj & " v2", WebApp.Query("SELECT Subject FROM tblCtcContact WHERE ContactID=@p0", cid).Rows(0)(0))
        Assert.Contains(subj & " v2", w.Get("Projects/ProjectContactInfo.aspx?PJID=" & p & "&Medium=Mtg"))
        ' The Mtg listing shows the meeting, and the TASK listing of the same project shows no
        ' records.
        Assert.Contains("No records found.", w.Get("Projects/ProjectContactInfo.aspx?PJID=" & p & "&Medium=TASK"))
    End Sub

    <Fact>
    Public Sub T01_MeetingWithoutSubjectIsNotSaved()
        Dim w = New WebApp().Login()
        Dim p = Project
        ' An empty subject must store nothing, so NewMeeting returns 0.
        Assert.Equal(0, NewMeeting(w, p, ""))
        Assert.Contains("Subject is required.", w.LastHtml)
    End Sub

    <Fact>
    Public Sub T02_T03_ReminderIsSavedForTheAttendeeAndThePrintOpens()
        Dim w = New WebApp().Login()
        Dim p = Project, subj = "Review " & U()
        Dim cid = NewMeeting(w, p, subj)
        ' The attendee's RoleID as text, used for the picker's hidden field and compared with the
        ' stored reminder.
        Dim rid = WebApp.Query("SELECT RoleID FROM vwCtcPRoles WHERE DisplayName=@p0", Attendee).Rows(0)(0).ToString()
        w.Get("Projects/PjtContact.aspx?PJID=" & p & "&CID=" & cid & "&M=Mtg")
        ' A reminder without a picked person must be refused with a message.
        w.PostBack(New Dictionary(Of String, String) From {{"txtReminderDate", WebApp.DayText(3)}, {"txtReminderTime", "08:00"}}, "btnNewReminder")
        Assert.Contains("Please pick a person to add to reminder.", w.LastHtml)
        ' The picker is filled through its hidden id field and its display text, as the page's
        ' script would fill it.
        w.PostBack(New Dictionary(Of String, String) From {{"txtRoleID$hfld", rid}, {"txtRoleID$txtDisplay", Attendee}, {"txtReminderDate", WebApp.DayText(3)}, {"txtReminderTime", "08:00"}, {"ddlRemindVia", "Email"}, {"txtReminderMessage", "Bring slides"}}, "btnNewReminder")
        Assert.Contains("Bring slides", w.LastHtml)
        w.PostBack(Nothing, "btnSend")
        ' The reminder is stored as its own contact row whose OContactID points at the meeting.
        Dim r = WebApp.Query("SELECT C.Subject, C.Medium, C.TargetDate, CI.RoleID FROM tblCtcContact C INNER JOIN tblCtcContactInfo CI ON CI.ContactID=C.ContactID WHERE C.OContactID=@p0", cid).Rows
        Assert.Equal(1, r.Count)
        Assert.Equal("Re: " & subj, r(0)("Subject"))
        Assert.Equal("Email", r(0)("Medium"))
        ' DayAt(3, 8) rebuilds the 08:00 time on the date given by DayText(3).
        Assert.Equal(WebApp.DayAt(3, 8), CDate(r(0)("TargetDate")))
        Assert.Equal(rid, r(0)("RoleID").ToString())
        ' T03: Print hands the ProjectContactView page to the print job and sends it back ready to print
        w.PostBack(Nothing, "btnPrint")
        Assert.Contains("window.print()", w.LastHtml)
        ' In the HTML the query string's & is encoded as &amp;.
        Assert.Contains("ProjectContactView.aspx?PJID=" & p & "&amp;CID=" & cid, w.LastHtml)
    End Sub

    <Fact>
    Public Sub T02_SavingTwiceKeepsOneReminder()
        Dim w = New WebApp().Login()
        Dim cid = NewMeeting(w, Project, "Twice " & U())
        Dim rid = WebApp.Query("SELECT RoleID FROM vwCtcPRoles WHERE DisplayName=@p0", Attendee).Rows(0)(0).ToString()
        w.Get("Projects/PjtContact.aspx?PJID=" & Project & "&CID=" & cid & "&M=Mtg")
        w.PostBack(New Dictionary(Of String, String) From {{"txtRoleID$hfld", rid}, {"txtRoleID$txtDisplay", Attendee}, {"txtReminderDate", WebApp.DayText(3)}, {"txtReminderTime", "08:00"}, {"ddlRemindVia", "Email"}}, "btnNewReminder")
        w.PostBack(Nothing, "btnSend")
        w.PostBack(Nothing, "btnSend")
        ' Two btnSend clicks must leave one reminder for the meeting, not two.
        Assert.Equal(1, WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE OContactID=@p0", cid).Rows.Count)
    End Sub

    ''' <summary>Saves an event of the project from the listing's New Event page, Days from today at 10:00.</summary>
    Private Shared Sub NewProjectEvent(w As WebApp, p As String, subject As String, days As Integer)
        ' Unlike DayText, this date counts from today, so a negative days value gives a past date.
        Dim d = Today.AddDays(days).ToString("d MMM yyyy", Globalization.CultureInfo.InvariantCulture)
        w.Get("Calendar/CalendarDetails.aspx?PJID=" & p)
        w.PostBack(New Dictionary(Of String, String) From {{"txtSubject", subject}, {"dtStart", d & " 10:00"}, {"dtEnd", d & " 11:00"}}, "btnSaveDetails")
    End Sub

    <Fact>
    Public Sub T05_ProjectEventsAreListedAndSortByTheClickedColumn()
        Dim w = New WebApp().Login()
        Dim p = Project, t = U()
        NewProjectEvent(w, p, "Zeta " & t, 3)
        NewProjectEvent(w, p, "Alpha " & t, 4)
        NewProjectEvent(w, p, "Past " & t, -3)
        w.Get("Projects/ProjectContactListing.aspx?PJID=" & p & "&Medium=Calendar")
        Dim html = w.PostBack(New Dictionary(Of String, String) From {{"ddlShow", "5"}}, "btnRefresh")
        ' Listed by date, Zeta (3 days ahead) comes before Alpha (4 days ahead).
        Assert.True(html.IndexOf("Zeta " & t) < html.IndexOf("Alpha " & t))
        ' Clicking this column header sorts by it, putting Alpha before Zeta; the check that
        ' Alpha's index is greater than 0 makes sure Alpha is present.
        html = w.PostBack(Nothing, Nothing, "dgContactStatus$ctl00$ctl00")
        Assert.True(html.IndexOf("Alpha " & t) > 0 AndAlso html.IndexOf("Alpha " & t) < html.IndexOf("Zeta " & t))
        ' A second click on the same header reverses the order.
        html = w.PostBack(Nothing, Nothing, "dgContactStatus$ctl00$ctl00")
        Assert.True(html.IndexOf("Zeta " & t) < html.IndexOf("Alpha " & t))
        ' Upcoming Events: the events that end after now
        html = w.PostBack(New Dictionary(Of String, String) From {{"ddlShow", "2"}}, "btnRefresh")
        Assert.Contains("Zeta " & t, html)
        Assert.Contains("Alpha " & t, html)
        ' The past event (three days back) has already ended, so Upcoming Events leaves it out.
        Assert.DoesNotContain("Past " & t, html)
    End Sub

    <Fact>
    Public Sub T03_T06_PrintMergesTheMeetingIntoTheMeetingTemplate()
        Dim w = New WebApp().Login()
        Dim p = Project, subj = "Plan " & U()
        Dim cid = NewMeeting(w, p, subj)
        w.Get("Projects/PjtContact.aspx?PJID=" & p & "&CID=" & cid & "&M=Mtg")
        w.PostBack(Nothing, "btnPrint")
        Assert.Contains("window.print()", w.LastHtml)
        ' The printed template carries the meeting's subject in its heading and the project's name
        ' and code.
        Assert.Contains("Meeting: " & subj & "</h2>", w.LastHtml)
        Assert.Contains("Project: First project (" & p & ")", w.LastHtml)
    End Sub

    <Fact>
    Public Sub T06_MeetingViewNeedsProjectPermission()
        Dim p = Project
        Dim q = "Projects/ProjectContactView.aspx?PJID=" & p & "&CID=1&M=Mtg&fn=&iid=0"
        ' A new WebApp without Login has no session cookie, so the view must refuse it, while the
        ' signed-in admin gets the page.
        Assert.Contains("You do not have sufficient permission", New WebApp().Get(q))
        Assert.DoesNotContain("You do not have sufficient permission", New WebApp().Login().Get(q))
    End Sub

End Class
