''' <summary>
''' Drives the calendar, task, reminder, scheduler, birthday and sync pages end to end through
''' WebApp, the way a browser would, and then checks the stored rows with WebApp.Query. The helpers
''' build posted forms and read answers back: NewEvent and NewTask open an editor and press its save
''' button, Typed adds what a page's onchange scripts would fill in, and Shown and OptionValue pull
''' values out of returned HTML. Soap and SyncEvent call the web service directly with the same
''' session cookies. PostBack works from the page the WebApp last loaded, so tests fetch a page
''' before posting and restore LastHtml and LastUrl to return to an editor. Uniq gives every subject
''' and name a random suffix, so a lookup by Subject or name finds only the row this run created.
''' </summary>
Public Class CalendarTests
    ''' <summary>
    ''' Date text for day offset 0, shared by all tests; events are placed at Day plus a time such
    ''' as "10:00", and the stored dates are compared with WebApp.DayAt(0, hour).
    ''' </summary>
    Private Shared ReadOnly Day As String = WebApp.DayText(0)

    ''' <summary>Saves a new event from CalendarDetails.aspx and returns its ContactID.</summary>
    Private Shared Function NewEvent(app As WebApp, subject As String, Optional start As String = Nothing, Optional [end] As String = Nothing) As Integer
        ' Defaults to 10:00–11:00 on Day; callers pass their own start and end to make a backwards
        ' event or one on another day.
        start = If(start, Day & " 10:00") : [end] = If([end], Day & " 11:00")
        ' The editor must be loaded before the postback; the date text holds a space and a colon,
        ' so it is escaped for the query string.
        app.Get("CalendarDetails.aspx?Date=" & Uri.EscapeDataString(start))
        app.PostBack(New Dictionary(Of String, String) From {{"txtSubject", subject}, {"dtStart", start}, {"dtEnd", [end]}}, "btnSaveDetails")
        ' The result is 0 unless exactly one row has this subject, so a save the page refuses
        ' yields 0; because Uniq subjects are unique, a successful save yields its ContactID.
        Dim dt = WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE Subject=@p0", subject)
        Return If(dt.Rows.Count = 1, CInt(dt.Rows(0)(0)), 0)
    End Function

    ''' <summary>
    ''' Returns the HTML after saving, so callers can look for a validation message or the reload
    ''' script. If(due, …) replaces only Nothing, so passing "" really posts an empty due date.
    ''' </summary>
    Private Shared Function NewTask(app As WebApp, subject As String, Optional due As String = Nothing) As String
        due = If(due, Day & " 17:00")
        ' The begin date is always 09:00 on Day. Typed also adds any fields the boxes' onchange
        ' scripts would set.
        Dim f = Typed(app.Get("TaskDetails.aspx?Date=" & Uri.EscapeDataString(Day)), "dtToBeginOnDate", Day & " 09:00", "dtDueDate", due)
        ' Subject and status are set after Typed, so they win over any value a script put there.
        f("txtSubject") = subject : f("iddlStatus") = "P"
        Return app.PostBack(f, "btnSaveDetails")
    End Function

    ''' <summary>What a browser posts after the user types into the page's boxes (pairs of name, text): each box's text and what its onchange script sets.</summary>
    Private Shared Function Typed(html As String, ParamArray boxAndText() As String) As Dictionary(Of String, String)
        ' Arguments come in name/text pairs; with an odd count the last boxAndText(i + 1) is out
        ' of range and throws.
        Dim f As New Dictionary(Of String, String)
        For i = 0 To boxAndText.Length - 1 Step 2
            f(boxAndText(i)) = boxAndText(i + 1)
            ' Finds the <input> tag whose name is exactly this box, then its onchange attribute.
            ' When either is missing, the value is "" and the box adds only its own text.
            Dim onchange = Regex.Match(Regex.Match(html, "<input[^>]*name=""" & Regex.Escape(boxAndText(i)) & """[^>]*>").Value, "onchange=""([^""]*)""").Groups(1).Value
            ' The attribute is HTML-encoded in the page, so it is decoded before matching each
            ' document.getElementById('id').value = '…' assignment. Each match becomes a posted
            ' field and overwrites an earlier value with the same id, including typed text.
            For Each m As Match In Regex.Matches(Net.WebUtility.HtmlDecode(onchange), "document\.getElementById\('(\w+)'\)\.value = '([^']*)'")
                f(m.Groups(1).Value) = m.Groups(2).Value
            Next
        Next
        Return f
    End Function

    ''' <summary>The text a page shows in its input box of this name.</summary>
    Private Shared Function Shown(html As String, name As String) As String
        ' Relies on value coming right before name in the tag. A failed match gives "", so a
        ' missing box reads as empty rather than throwing.
        Return Net.WebUtility.HtmlDecode(Regex.Match(html, "value=""([^""]*)"" name=""" & Regex.Escape(name) & """").Groups(1).Value)
    End Function

    ''' <summary>The value of the option showing this text in the page's list of this name.</summary>
    Private Shared Function OptionValue(html As String, list As String, text As String) As String
        ' Singleline lets .*? cross line breaks, and the lazy match stops at the first </select>,
        ' which keeps the search inside this one list.
        Dim sel = Regex.Match(html, "<select name=""" & Regex.Escape(list) & """.*?</select>", RegexOptions.Singleline).Value
        ' The option's text must follow its value attribute directly after ">". The text is
        ' escaped, so characters such as "." match literally; no such option gives "".
        Return Net.WebUtility.HtmlDecode(Regex.Match(sel, "value=""([^""]*)"">" & Regex.Escape(text) & "<").Groups(1).Value)
    End Function

    ''' <summary>The address a link of the last page opens in a popup window (window.open) for the page named.</summary>
    Private Shared Function PopupUrl(app As WebApp, page As String) As String
        ' In the page the window.open argument is HTML-encoded, with quotes as &#39;. [^&]* keeps
        ' the capture from running past the closing entity, so only the link's text up to the
        ' first & is taken.
        Dim url = Regex.Match(app.LastHtml, "window\.open\(&#39;([^&]*" & Regex.Escape(page) & "[^&]*)&#39;").Groups(1).Value
        ' Fails the test at once if the last page has no such popup link, rather than later with a
        ' bad URL.
        Assert.NotEqual("", url)
        ' Resolves the usually relative link against the address of the page that holds it, as a
        ' browser would.
        Return New Uri(New Uri(app.LastUrl), url).ToString()
    End Function

    ''' <summary>Adds a person on AddNewPerson.aspx, as a user does (with the given further fields); returns the person's role.</summary>
    Private Shared Function NewColleague(app As WebApp, name As String, Optional more As Dictionary(Of String, String) = Nothing) As Integer
        ' Display and last name are both the given name, which lets later pickers and printed
        ' headings be matched by that name.
        Dim f As New Dictionary(Of String, String) From {{"txtDisplayName", name}, {"txtLastName", name}}
        If more IsNot Nothing Then
            ' Extra fields are added or overwrite these defaults key by key.
            For Each kv In more : f(kv.Key) = kv.Value : Next
        End If
        ' AddPerson's result is used as the PersonID. MIN picks the lowest RoleID if the person
        ' has several roles; with no role the value is DBNull and CInt throws.
        Return CInt(WebApp.Query("SELECT MIN(RoleID) FROM tblCtcRoles WHERE PersonID = @p0", app.AddPerson(f)).Rows(0)(0))
    End Function

    ''' <summary>Picks the person in the open editor's attendee box (the picker posts back with the picked role).</summary>
    Private Shared Function AddAttendee(app As WebApp, name As String, rid As Integer) As String
        ' Posts the typed name plus the hidden field with the role ID, naming the picker itself as
        ' the postback target and no button, as its autocomplete does. Returns the editor HTML
        ' with the attendee added.
        Return app.PostBack(New Dictionary(Of String, String) From {{"txtNewRecipient$actb", name}, {"txtNewRecipient$actb$hfld", rid.ToString()}}, Nothing, "txtNewRecipient$actb")
    End Function

    ''' <summary>
    ''' Appends the first 8 hex digits of a new GUID, e.g. "Review 3f2a9c1d". SchedFields and the
    ''' mail check use the last 8 characters of the subject as this suffix.
    ''' </summary>
    Private Shared Function Uniq(prefix As String) As String
        Return prefix & " " & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    <Fact>
    Public Sub K17_NewEventIsStoredWithItsAttendeeAndClosesThePopup()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Board meeting")
        Dim cid = NewEvent(app, subj)
        Assert.True(cid > 0)
        ' After a save, the popup's reply holds a script that posts ReloadSchd back to the
        ' calendar. This is the sign that the popup hands back and closes.
        Assert.Contains("__doPostBack('ReloadSchd'", app.LastHtml)
        Dim row = WebApp.Query("SELECT Medium, OStatus, TargetDate, EndDate FROM tblCtcContact WHERE ContactID=@p0", cid).Rows(0)
        Assert.Equal("Calendar", row("Medium"))
        Assert.Equal("P", row("OStatus"))
        ' The stored start is DayAt(0, 10), the default 10:00 that NewEvent posted.
        Assert.Equal(WebApp.DayAt(0, 10), CDate(row("TargetDate")))
        ' With no attendee picked, the creator alone is linked, so there is exactly one
        ' ContactInfo row.
        Assert.Equal(1, WebApp.Query("SELECT RoleID FROM tblCtcContactInfo WHERE ContactID=@p0", cid).Rows.Count)
    End Sub

    <Fact>
    Public Sub K17_EventEndingBeforeItStartsIsRefused()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Backwards")
        ' Start 11:00 after end 10:00 must not be saved, so NewEvent finds no row and returns 0.
        Assert.Equal(0, NewEvent(app, subj, Day & " 11:00", Day & " 10:00"))
        Assert.Contains("The start date needs to be earlier than the end date", app.LastHtml)
    End Sub

    <Fact>
    Public Sub K17_EditChangesTheSubject()
        Dim app = New WebApp().Login()
        Dim cid = NewEvent(app, Uniq("Draft"))
        ' Opening the editor with CID makes the following save update this event instead of making
        ' a new one.
        Dim html = app.Get("CalendarDetails.aspx?CID=" & cid)
        Dim renamed = Uniq("Final")
        ' The dictionary holds only the subject; whatever else the editor posts comes from
        ' WebApp.PostBack.
        app.PostBack(New Dictionary(Of String, String) From {{"txtSubject", renamed}}, "btnSaveDetails")
        Assert.Equal(renamed, WebApp.Query("SELECT Subject FROM tblCtcContact WHERE ContactID=@p0", cid).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub K18_DeleteCancelsTheEventAndItLeavesTheWeek()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Cancelled talk")
        Dim cid = NewEvent(app, subj)
        app.Get("CalendarDetails.aspx?CID=" & cid)
        ' Delete keeps the row and marks it "X". The week view no longer lists it.
        app.PostBack(Nothing, "btnDeleteEvent")
        Assert.Equal("X", WebApp.Query("SELECT OStatus FROM tblCtcContact WHERE ContactID=@p0", cid).Rows(0)(0))
        Assert.DoesNotContain(subj, app.Get("CalendarW.aspx?Date=" & Uri.EscapeDataString(Day)))
    End Sub

    <Fact>
    Public Sub K10_K13_K12_K16_PersonalMonthWeekAndPrintPagesShowTheEvent()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Review")
        Dim cid = NewEvent(app, subj)
        ' The RoleID of the event's only attendee, the creator; the print pages take it as RID.
        Dim rid = CInt(WebApp.Query("SELECT RoleID FROM tblCtcContactInfo WHERE ContactID=@p0", cid).Rows(0)(0))
        Dim d = Uri.EscapeDataString(Day)
        Assert.Contains(subj, app.Get("CalendarM.aspx?Date=" & d))
        Assert.Contains("CalendarDetails.aspx?CID=" & cid, app.LastHtml)
        Assert.Contains(subj, app.Get("CalendarW.aspx?Date=" & d))
        Assert.Contains(subj, app.Get("CalendarMPrint.aspx?RID=" & rid & "&Date=" & d))
        Assert.Contains(subj, app.Get("CalendarWPrint.aspx?RID=" & rid & "&Date=" & d))
        Assert.Contains("Schedule For", app.LastHtml)
    End Sub

    <Fact>
    Public Sub K10_K12_K27_AColleaguesCalendarPrintAndClashPagesShowTheColleaguesEvent()
        Dim app = New WebApp().Login()
        Dim name = Uniq("Carol")
        Dim carol = NewColleague(app, name)
        Dim subj = Uniq("Site visit")
        app.Get("CalendarDetails.aspx?Date=" & Uri.EscapeDataString(Day & " 10:00"))
        AddAttendee(app, name, carol)
        app.PostBack(New Dictionary(Of String, String) From {{"txtSubject", subj}, {"dtStart", Day & " 10:00"}, {"dtEnd", Day & " 11:00"}}, "btnSaveDetails")
        app.Get("CalendarM.aspx?Date=" & Uri.EscapeDataString(Day))
        ' Picking a colleague in the month view's person picker posts back and shows that
        ' colleague's month, which holds the event they attend.
        Assert.Contains(subj, app.PostBack(New Dictionary(Of String, String) From {{"ictcPersonPicker$actb", name}, {"ictcPersonPicker$actb$hfld", carol.ToString()}}, Nothing, "ictcPersonPicker$actb"))
        Dim print = app.PostBack(Nothing, Nothing, "rlbPrint")   ' the print page of the picked colleague's month
        Assert.Contains(name & "'s Schedule For", print)
        Assert.Contains(subj, print)
        ' 10:30–12:00 overlaps the event's 10:00–11:00, so the clash page lists it.
        Assert.Contains(subj, app.Get("CheckClash.aspx?sdt=" & Uri.EscapeDataString(Day & " 10:30") & "&edt=" & Uri.EscapeDataString(Day & " 12:00") & "&rids=" & carol))
        ' 13:00–14:00 starts after the event ends, so it is not listed.
        Assert.DoesNotContain(subj, app.Get("CheckClash.aspx?sdt=" & Uri.EscapeDataString(Day & " 13:00") & "&edt=" & Uri.EscapeDataString(Day & " 14:00") & "&rids=" & carol))
    End Sub

    <Fact>
    Public Sub K02_K06_SharedCalendarOfARoleShowsItsEvents()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Shared")
        Dim cid = NewEvent(app, subj)
        Dim rid = CInt(WebApp.Query("SELECT RoleID FROM tblCtcContactInfo WHERE ContactID=@p0", cid).Rows(0)(0))
        Dim q = "?RID=" & rid & "&Date=" & Uri.EscapeDataString(Day)
        Assert.Contains(subj, app.Get("CalendarCommonM.aspx" & q))
        Assert.Contains(subj, app.Get("CalendarCommonMSun.aspx" & q))
        Assert.Contains(subj, app.Get("CalendarCommonW.aspx" & q))
        ' a colleague's shared calendar with oneself picked shows one's own events
        app.Get("CalendarCommonM.aspx?RID=" & NewColleague(app, Uniq("Room")) & "&Date=" & Uri.EscapeDataString(Day))
        ' Picks oneself by role ID in the colleague's shared calendar; the event then shows again.
        Assert.Contains(subj, app.PostBack(New Dictionary(Of String, String) From {{"ictcPersonPicker$actb", "Administrator"}, {"ictcPersonPicker$actb$hfld", rid.ToString()}}, Nothing, "ictcPersonPicker$actb"))
    End Sub

    <Fact>
    Public Sub K17_AnAttendeesEditUpdatesTheEventAndKeepsItsCreator()
        ' Spaces are removed because these strings are used as login names.
        Dim ann = Uniq("ann").Replace(" ", ""), ben = Uniq("ben").Replace(" ", "")
        GroupsTests.NewLogin(ann)
        Dim benRole = GroupsTests.NewLogin(ben)
        ' Logs in as Ann with the password the tests use for new logins.
        Dim app = New WebApp().Login(ann, "pw12345")
        Dim subj = Uniq("Plan")
        app.Get("CalendarDetails.aspx?Date=" & Uri.EscapeDataString(Day & " 10:00"))
        AddAttendee(app, ben, benRole)
        ' only Ann, who makes it, may edit it; Ben is an attendee
        app.PostBack(New Dictionary(Of String, String) From {{"txtSubject", subj}, {"dtStart", Day & " 10:00"}, {"dtEnd", Day & " 11:00"}, {"dgSecurity$ctl02$txtTarget", "c{" & ann & "}"}}, "btnSaveDetails")
        Dim cid = CInt(WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE Subject=@p0", subj).Rows(0)(0))
        Dim attendee = New WebApp().Login(ben, "pw12345")
        attendee.Get("CalendarDetails.aspx?CID=" & cid)
        attendee.PostBack(New Dictionary(Of String, String) From {{"txtSubject", subj & " moved"}}, "btnSaveDetails")
        ' Only one row matches subj% (the old and new subject both start with subj). So Ben's save
        ' edited Ann's event rather than storing a copy.
        Assert.Equal({cid}, WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE Subject LIKE @p0", subj & "%").Rows.Cast(Of Data.DataRow).Select(Function(r) CInt(r(0))).ToArray())
        Assert.Equal(subj & " moved", WebApp.Query("SELECT Subject FROM tblCtcContact WHERE ContactID=@p0", cid).Rows(0)(0))
        ' The security target posted by Ann survives the attendee's edit unchanged.
        Assert.Equal("c{" & ann & "}", WebApp.Query("SELECT Target FROM tblCtcContactSecurity WHERE ContactID=@p0 AND Permission=2", cid).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub K23_K14_NewTaskIsStoredAndListedNextToTheWeek()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Write report")
        ' An empty due date is refused before anything is stored, so the later lookup by this
        ' subject finds only the task saved next.
        Assert.Contains("Please specify a due date", NewTask(app, subj, ""))
        ' A saved task answers with a script that posts ReloadTasks, the task-list counterpart of
        ' ReloadSchd.
        Assert.Contains("__doPostBack('ReloadTasks'", NewTask(app, subj))
        Dim row = WebApp.Query("SELECT Medium, OStatus, TargetDate, EndDate FROM tblCtcContact WHERE Subject=@p0", subj).Rows(0)
        Assert.Equal("Task", row("Medium"))
        ' TargetDate holds the 09:00 begin date that NewTask posts, and EndDate holds the 17:00
        ' due date.
        Assert.Equal(WebApp.DayAt(0, 9), CDate(row("TargetDate")))
        Assert.Equal(WebApp.DayAt(0, 17), CDate(row("EndDate")))
        Assert.Contains(subj, app.Get("CalendarW.aspx?Date=" & Uri.EscapeDataString(Day)))
    End Sub

    <Fact>
    Public Sub K23_TaskWithoutSubjectIsRefused()
        Dim app = New WebApp().Login()
        ' An empty subject is refused with its own message.
        Assert.Contains("Please enter a subject", NewTask(app, ""))
    End Sub

    <Fact>
    Public Sub K24_DeleteCancelsTheTask()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Obsolete task")
        NewTask(app, subj)
        Dim cid = CInt(WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE Subject=@p0", subj).Rows(0)(0))
        app.Get("TaskDetails.aspx?CID=" & cid)
        ' Tasks use the same delete button as events and are marked "X" the same way.
        app.PostBack(Nothing, "btnDeleteEvent")
        Assert.Equal("X", WebApp.Query("SELECT OStatus FROM tblCtcContact WHERE ContactID=@p0", cid).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub K27_CheckClashListsOverlappingEvents()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Clashing")
        ' An event on day offset 1, 09:00–10:00, keeps this check apart from the events on Day.
        Dim cid = NewEvent(app, subj, WebApp.DayText(1) & " 09:00", WebApp.DayText(1) & " 10:00")
        Dim rid = CInt(WebApp.Query("SELECT RoleID FROM tblCtcContactInfo WHERE ContactID=@p0", cid).Rows(0)(0))
        ' 09:30–11:00 overlaps the event's last half hour, so the page must list it under
        ' Overlapping.
        Dim html = app.Get("CheckClash.aspx?sdt=" & Uri.EscapeDataString(WebApp.DayText(1) & " 09:30") & "&edt=" & Uri.EscapeDataString(WebApp.DayText(1) & " 11:00") & "&rids=" & rid)
        Assert.Contains("Overlapping", html)
        Assert.Contains(subj, html)
    End Sub

    <Fact>
    Public Sub K37_K38_K39_BirthdayListIsRecalculatedAndPostExportMarksItProcessed()
        Dim name = Uniq("Bday")
        Dim app = New WebApp().Login()
        ' The birthday falls on the 3rd of the current month, and a postal address is given so the
        ' person can be chosen for post.
        Dim rid = NewColleague(app, name, New Dictionary(Of String, String) From {{"ddlBirthdayDD", "3"}, {"ddlBirthdayMM", Today.Month.ToString()}, {"txtPAddress", "1 Main St"}})
        Dim pid = CInt(WebApp.Query("SELECT PersonID FROM tblCtcRoles WHERE RoleID=@p0", rid).Rows(0)(0))
        app.Get("BirthdayGreetings.aspx")
        ' Recalculation must run before the new person can appear in the list.
        Assert.Contains("Birthday info recalculated!", app.PostBack(Nothing, "btnRecalc"))
        ' Refreshing with the post and pending boxes checked lists the new colleague.
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"chkPost", "on"}, {"chkPending", "on"}}, Nothing, "lbnRefresh")
        Assert.Contains(name, html)
        ' The post export marks the greeting row Processed; the row is found by PersonID in
        ' EntityID.
        app.PostBack(New Dictionary(Of String, String) From {{"chkPost", "on"}, {"chkPending", "on"}}, "btnExportPost")
        Assert.Equal("Processed", WebApp.Query("SELECT Status FROM tblCtc_MiscBirthdayGreetings WHERE EntityID=@p0", pid).Rows(0)(0))
        ' The page is fetched again so the next postback has the form to post from.
        app.Get("BirthdayGreetings.aspx")
        Dim xlsx = app.PostBack(Nothing, "btnExportAll")
        ' An xlsx file is a zip archive: it begins with "PK" and holds the worksheet's entry name.
        Assert.StartsWith("PK", xlsx)
        Assert.Contains("xl/worksheets/sheet1.xml", xlsx)
    End Sub
    <Fact>
    Public Sub K30_K31_SchedulerOpensForEmailAndTestSendLandsAsMail()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Sched test")
        ' MS=Email opens the scheduler in email mode, which offers a test send.
        Assert.Contains("Test Send Email", app.Get("EventScheduler.aspx?MS=Email"))
        Dim f = SchedFields(subj)
        f("txtTestRecipient") = "cal-test@example.com"
        ' The editor's own save is posted first so the body is kept before the test send.
        app.PostBack(f, "rtaEdit$btnSave")
        Dim html = app.PostBack(f, "btnTest")
        Assert.Contains("is being sent successfully to cal-test@example.com", html)
        ' Exactly one saved mail may contain this subject; Single throws when none or several do.
        Dim mail = IO.Directory.GetFiles("/tmp/draraVel/mail", "*.eml").Select(Function(x) IO.File.ReadAllText(x)).Single(Function(t) t.Contains(subj))
        ' The body starts after the first blank line that ends the headers (+4 skips CRLF CRLF).
        ' It is base64, and once decoded it must contain the greeting with the 8-character suffix.
        Assert.Contains("Hello " & subj.Substring(subj.Length - 8), Text.Encoding.UTF8.GetString(Convert.FromBase64String(mail.Substring(mail.IndexOf(vbCrLf & vbCrLf) + 4).Trim())))
    End Sub

    ''' <summary>The scheduler's fields as a browser posts them: the checked radio of each group, a message body.</summary>
    Private Shared Function SchedFields(subject As String) As Dictionary(Of String, String)
        ' Radio groups post under the group name with the checked button's value. The body greets
        ' with the subject's last 8 characters, the Uniq suffix, so a sent mail can be matched to
        ' this test.
        Return New Dictionary(Of String, String) From {{"grpWhen", "rbnMS"}, {"grpSpecial", "rbnFSD"}, {"grpURL", "rbnKBURL"}, {"txtSubject", subject},
            {"rtaEdit$txt", "Hello " & subject.Substring(subject.Length - 8)}, {"txtReplyAdd", "me@example.com"}, {"ddlTagNames", "Contact Admin"}}
    End Function

    Private Shared Function RoleOf(cid As Integer) As Integer
        ' The lowest RoleID linked to the event; for an event with no picked attendees, that is
        ' the creator's role.
        Return CInt(WebApp.Query("SELECT MIN(RoleID) FROM tblCtcContactInfo WHERE ContactID=@p0", cid).Rows(0)(0))
    End Function

    <Fact>
    Public Sub K01_DayGridOfASharedCalendarShowsTheDaysEventLinkedToTheCommonEditor()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Day grid")
        Dim cid = NewEvent(app, subj)
        Dim html = app.Get("CalendarCommon.aspx?RID=" & RoleOf(cid) & "&Date=" & Uri.EscapeDataString(Day))
        ' The day grid shows the time range before the subject and links to the shared editor, not
        ' the personal one.
        Assert.Contains("10:00-11:00 " & subj, html)
        Assert.Contains("CalendarCommonDetails.aspx?CID=" & cid, html)
        ' The same calendar a day later must not show it.
        Assert.DoesNotContain(subj, app.Get("CalendarCommon.aspx?RID=" & RoleOf(cid) & "&Date=" & Uri.EscapeDataString(WebApp.DayText(1))))
    End Sub

    <Fact>
    Public Sub K06_CommonDetailsAddsTheEventToTheSharedCalendarsRole()
        Dim app = New WebApp().Login()
        Dim rid = NewColleague(app, Uniq("Room"))
        Dim subj = Uniq("Room booking")
        ' The shared editor is opened for the colleague's role, so the saved event belongs to that
        ' role's calendar.
        app.Get("CalendarCommonDetails.aspx?RID=" & rid & "&Date=" & Uri.EscapeDataString(Day & " 14:00"))
        Assert.Contains("__doPostBack('ReloadSchd'", app.PostBack(New Dictionary(Of String, String) From {{"txtSubject", subj}, {"dtStart", Day & " 14:00"}, {"dtEnd", Day & " 15:00"}}, "btnSaveDetails"))
        Assert.Contains(subj, app.Get("CalendarCommonW.aspx?RID=" & rid & "&Date=" & Uri.EscapeDataString(Day)))
    End Sub

    <Fact>
    Public Sub K32_K33_RegistrationWindowAndRepeatTypeAreStoredAndShownAgain()
        Dim app = New WebApp().Login()
        app.Get("CalendarDetails.aspx?Date=" & Uri.EscapeDataString(Day & " 10:00"))
        ' The repeat list names the weekday of the start date.
        Assert.Contains(">Weekly on " & WebApp.DayAt(0, 0).DayOfWeek.ToString() & "<", app.LastHtml)
        Dim subj = Uniq("Course")
        ' Registration runs from 15 days before Day to 2 days before, and repeat type "2" is
        ' chosen.
        app.PostBack(New Dictionary(Of String, String) From {{"txtSubject", subj}, {"dtStart", Day & " 10:00"}, {"dtEnd", Day & " 11:00"}, {"dtValidFrom", WebApp.DayText(-15) & " 00:00"}, {"dtValidUntil", WebApp.DayText(-2) & " 00:00"}, {"ddlERepType", "2"}}, "btnSaveDetails")
        Dim cid = CInt(WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE Subject=@p0", subj).Rows(0)(0))
        ' ValidTo holds the until date at midnight, DayAt(-2, 0).
        Assert.Equal(WebApp.DayAt(-2, 0), CDate(WebApp.Query("SELECT ValidTo FROM tblCtcEventReg WHERE ContactID=@p0", cid).Rows(0)(0)))
        Assert.Equal("2", WebApp.Query("SELECT RepeatType FROM tblCtcContactRepeats WHERE RepeatContactID=@p0", cid).Rows(0)(0).ToString())
        Dim html = app.Get("CalendarDetails.aspx?CID=" & cid)
        ' Reopening shows the stored from date and the selected repeat type.
        Assert.Contains("value=""" & WebApp.DayText(-15) & " 00:00"" name=""dtValidFrom""", html)
        Assert.Contains("selected=""selected"" value=""2""", html)
        ' Moving the from date to day +4 puts it after the until date (day -2), so the save is
        ' refused.
        html = app.PostBack(New Dictionary(Of String, String) From {{"dtValidFrom", WebApp.DayText(4) & " 00:00"}}, "btnSaveDetails")
        Assert.Contains("The valid from date needs to be earlier than the valid until date", html)
    End Sub

    <Fact>
    Public Sub K10_MonthTaskListShowsTheTasksOfTheChosenStatus()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Month task")
        NewTask(app, subj)
        app.Get("CalendarM.aspx?Date=" & Uri.EscapeDataString(Day))
        ' The new task, saved with status "P", appears under the "-X" filter but not under "C".
        Assert.Contains(subj, app.PostBack(New Dictionary(Of String, String) From {{"ddlTaskFilter", "-X"}}, Nothing, "ddlTaskFilter"))
        Assert.DoesNotContain(subj, app.PostBack(New Dictionary(Of String, String) From {{"ddlTaskFilter", "C"}}, Nothing, "ddlTaskFilter"))
    End Sub

    <Fact>
    Public Sub K03_K05_K07_K09_K11_K15_PrintSendsTheSchedulePageWithTheEvents()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Printed")
        Dim q = "?RID=" & RoleOf(NewEvent(app, subj)) & "&Date=" & Uri.EscapeDataString(Day)
        ' All six views take the same RID and Date, and each answers the rlbPrint postback with
        ' the print page.
        For Each page In {"CalendarCommonM.aspx" & q, "CalendarCommonMSun.aspx" & q, "CalendarCommonW.aspx" & q, "CalendarCommonWSun.aspx" & q, "CalendarM.aspx" & q, "CalendarW.aspx" & q}
            app.Get(page)
            Dim html = app.PostBack(Nothing, Nothing, "rlbPrint")
            Assert.Contains("window.print()", html)
            ' The default login is Administrator, so every print page is titled with that name.
            Assert.Contains("Administrator's Schedule For", html)
            Assert.Contains(subj, html)
        Next
    End Sub

    <Fact>
    Public Sub K19_K22_AttendeeAndReminderAreAddedToTheEvent()
        Dim app = New WebApp().Login()
        Dim name = Uniq("Bob")
        Dim bob = NewColleague(app, name)
        Dim subj = Uniq("Planning")
        app.Get("CalendarDetails.aspx?Date=" & Uri.EscapeDataString(Day & " 10:00"))
        Dim editor = AddAttendee(app, name, bob)
        Dim editorUrl = app.LastUrl
        ' The popup shares the editor's cookies so it runs in the same session.
        Dim popup As New WebApp With {.Cookies = app.Cookies}
        popup.Get(PopupUrl(app, "Calendar_AddReminders.aspx"))
        ' the popup's script takes the event's start (hDate) from the editor that opened it
        Dim f As New Dictionary(Of String, String) From {{"txtTimeMeasure", "2"}, {"iddUnits", "10080"}, {"iddlMethod", "Email"}, {"iddlRecipient", "Everyone"}, {"txtReminderMsg", "slides"}, {"hDate", Shown(editor, "dtStart")}}
        ' With the larger unit value, the page refuses the reminder as lying in the past.
        Assert.Contains("Sorry, reminders cannot be in the past", popup.PostBack(f, "btnAddRemind"))
        ' 2 × 60 = 120, which is stored as "Everyone|120" and puts the reminder at 10:00 − 120
        ' minutes = 08:00.
        f("iddUnits") = "60"
        Assert.Contains("ReloadReminders", popup.PostBack(f, "btnAddRemind"))
        ' The editor's page is restored so that ReloadReminders and the save post to the editor,
        ' not to the popup.
        app.LastHtml = editor : app.LastUrl = editorUrl
        app.PostBack(Nothing, Nothing, "ReloadReminders")
        app.PostBack(New Dictionary(Of String, String) From {{"txtSubject", subj}, {"dtStart", Day & " 10:00"}, {"dtEnd", Day & " 11:00"}}, "btnSaveDetails")
        Dim cid = CInt(WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE Subject=@p0", subj).Rows(0)(0))
        ' The creator and Bob are both attendees.
        Assert.Equal(2, WebApp.Query("SELECT RoleID FROM tblCtcContactInfo WHERE ContactID=@p0", cid).Rows.Count)
        ' The reminder is its own row, linked to the event through OContactID.
        Dim r = WebApp.Query("SELECT ContactID, Misc, TargetDate FROM tblCtcContact WHERE OContactID=@p0", cid).Rows(0)
        Assert.Equal("Everyone|120", r("Misc"))
        Assert.Equal(2, WebApp.Query("SELECT RoleID FROM tblCtcContactInfo WHERE ContactID=@p0", r("ContactID")).Rows.Count)   ' the reminder goes to every attendee
        Assert.Equal(WebApp.DayAt(0, 8), CDate(r("TargetDate")))
        ' The event is saved again unchanged, then deleted.
        app.Get("CalendarDetails.aspx?CID=" & cid) : app.PostBack(Nothing, "btnSaveDetails")
        app.Get("CalendarDetails.aspx?CID=" & cid) : app.PostBack(Nothing, "btnDeleteEvent")
        ' After the re-save and the delete, exactly one reminder row is still linked to the event.
        Assert.Equal(1, WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE OContactID=@p0", cid).Rows.Count)
    End Sub

    <Fact>
    Public Sub K19_FollowUpOpensTheEventOneIntervalLaterAsANewEvent()
        Dim app = New WebApp().Login()
        Dim cid = NewEvent(app, Uniq("Weekly review"))
        app.Get("CalendarDetails.aspx?CID=" & cid)
        ' The follow-up postback answers with a script call FollowUp('cid','interval').
        Dim m = Regex.Match(app.PostBack(New Dictionary(Of String, String) From {{"rdolstFollowupInterval", "7"}}, "btnFollowUp"), "FollowUp\('(\d+)','(\d+)'\)")
        Assert.Equal(cid.ToString() & "/7", m.Groups(1).Value & "/" & m.Groups(2).Value)
        ' the page's FollowUp opens location.pathname?FCID=..&intvl=..
        Dim html = app.Get(New Uri(app.LastUrl).AbsolutePath & "?FCID=" & m.Groups(1).Value & "&intvl=" & m.Groups(2).Value)
        ' The new editor's start is the old start moved 7 days, at the same 10:00.
        Assert.Equal(WebApp.DayText(7) & " 10:00", Shown(html, "dtStart"))
        Dim subj = Uniq("Review follow-up")
        ' Posts back the dates the page shows, as a user who changes only the subject would.
        app.PostBack(New Dictionary(Of String, String) From {{"txtSubject", subj}, {"dtStart", Shown(html, "dtStart")}, {"dtEnd", Shown(html, "dtEnd")}}, "btnSaveDetails")
        Dim row = WebApp.Query("SELECT TargetDate, EndDate FROM tblCtcContact WHERE Subject=@p0", subj).Rows(0)
        Assert.Equal(WebApp.DayAt(7, 10), CDate(row("TargetDate")))
        Assert.Equal(WebApp.DayAt(7, 11), CDate(row("EndDate")))
    End Sub

    <Fact>
    Public Sub K19_CategoryModulePageIsOpenedAndTheEditComesBackWithIt()
        Dim cat = Uniq("Course")
        ' A category with scope E whose page is the event editor itself; SCOPE_IDENTITY returns
        ' its new ID.
        Dim catId = CInt(WebApp.Query("INSERT INTO tblCtcCategories (Scope, Category, TabCaption, RelativeURL, SortOrder) VALUES (N'E', @p0, @p0, N'/CalendarDetails.aspx', 9); SELECT SCOPE_IDENTITY()", cat).Rows(0)(0))
        Dim app = New WebApp().Login()
        Dim subj = Uniq("With module")
        app.Get("CalendarDetails.aspx?Date=" & Uri.EscapeDataString(Day & " 10:00"))
        Dim f As New Dictionary(Of String, String) From {{"txtSubject", subj}, {"iddlCategory", catId.ToString()}, {"dtStart", Day & " 10:00"}, {"dtEnd", Day & " 11:00"}}
        ' LoadCatMod opens the category's page, and the subject typed so far comes back in it.
        Assert.Contains("value=""" & subj & """ name=""txtSubject""", app.PostBack(f, Nothing, "LoadCatMod"))
        ' The module page is the editor, reached with the date and a TCID parameter.
        Assert.StartsWith(WebApp.BaseUrl & "CalendarDetails.aspx?Date=", app.LastUrl)
        Assert.Contains("&TCID=", app.LastUrl)
        app.PostBack(f, "btnSaveDetails")
        Assert.Equal(catId.ToString(), WebApp.Query("SELECT Category FROM tblCtcContact WHERE Subject=@p0", subj).Rows(0)(0).ToString())
    End Sub

    <Fact>
    Public Sub K25_TaskCategoryPageIsOpenedAndTheEditComesBackWithIt()
        Dim cat = Uniq("Chore")
        ' A task category with scope T whose page is the task editor.
        Dim catId = CInt(WebApp.Query("INSERT INTO tblCtcCategories (Scope, Category, TabCaption, RelativeURL, SortOrder) VALUES (N'T', @p0, @p0, N'/TaskDetails.aspx', 9); SELECT SCOPE_IDENTITY()", cat).Rows(0)(0))
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Task module")
        Dim f = Typed(app.Get("TaskDetails.aspx?Date=" & Uri.EscapeDataString(Day)), "dtDueDate", Day & " 17:00")
        f("txtSubject") = subj : f("iddlCategory") = catId.ToString() : f("iddlStatus") = "P"
        Dim html = app.PostBack(f, Nothing, "LoadCatMod")
        Assert.Contains("value=""" & subj & """ name=""txtSubject""", html)
        Assert.Contains("&TCID=", app.LastUrl)
        Assert.Equal(Day & " 17:00", Shown(html, "dtDueDate"))   ' the due date comes back unchanged
        ' Saves with the values the returned page shows, so the stored due date is the one that
        ' came back.
        app.PostBack(New Dictionary(Of String, String) From {{"txtSubject", subj}, {"iddlCategory", catId.ToString()}, {"iddlStatus", "P"}, {"dtToBeginOnDate", Shown(html, "dtToBeginOnDate")}, {"dtDueDate", Shown(html, "dtDueDate")}}, "btnSaveDetails")
        Dim row = WebApp.Query("SELECT Category, EndDate FROM tblCtcContact WHERE Subject=@p0", subj).Rows(0)
        Assert.Equal(catId.ToString(), row("Category").ToString())
        Assert.Equal(WebApp.DayAt(0, 17), CDate(row("EndDate")))
    End Sub

    <Fact>
    Public Sub K25_K26_TaskReminderNeedsAMessageAndIsStoredAtItsTime()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Chase invoice")
        Dim editor = app.Get("TaskDetails.aspx?Date=" & Uri.EscapeDataString(Day))
        Dim editorUrl = app.LastUrl
        Dim popup As New WebApp With {.Cookies = app.Cookies}
        popup.Get(PopupUrl(app, "Task_AddReminders.aspx"))
        ' A reminder at 09:00 on Day; the empty message is refused first.
        Dim f As New Dictionary(Of String, String) From {{"dtRemindDate", Day & " 09:00"}, {"iddlMethod", "Email"}, {"iddlRecipient", "Myself"}, {"txtReminderMsg", ""}}
        Assert.Contains("Sorry, please enter your reminder message", popup.PostBack(f, "btnAddRemind"))
        f("txtReminderMsg") = "call them"
        ' Adding the reminder answers with ReloadReminders for the editor that opened the popup.
        Assert.Contains("ReloadReminders", popup.PostBack(f, "btnAddRemind"))
        app.LastHtml = editor : app.LastUrl = editorUrl
        app.PostBack(Nothing, Nothing, "ReloadReminders")
        ' The form is built from the editor HTML loaded before the popup, as the browser would
        ' still hold it.
        Dim t = Typed(editor, "dtDueDate", Day & " 17:00")
        t("txtSubject") = subj : t("iddlStatus") = "P"
        app.PostBack(t, "btnSaveDetails")
        Dim cid = CInt(WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE Subject=@p0", subj).Rows(0)(0))
        ' The reminder row stores the method as Medium and the recipient choice as Misc.
        Dim r = WebApp.Query("SELECT Medium, Misc, TargetDate, Message FROM tblCtcContact WHERE OContactID=@p0", cid).Rows(0)
        Assert.Equal("Email", r("Medium"))
        Assert.Equal("Myself", r("Misc"))
        Assert.Equal(WebApp.DayAt(0, 9), CDate(r("TargetDate")))
        ' the sync service's edit of the reminder keeps it on its task
        Dim rc = CInt(WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE OContactID=@p0", cid).Rows(0)(0))
        ' The sync service must report the change as an update (Action U).
        Assert.Contains("<Action>U</Action>", SyncEvent(app, rc & "|7", "Reminder", "call them today", WebApp.DayAt(0, 9), WebApp.DayAt(0, 9)))
        ' After the sync edit, the reminder still points to its task.
        Assert.Equal(cid.ToString(), WebApp.Query("SELECT OContactID FROM tblCtcContact WHERE ContactID=@p0", rc).Rows(0)(0).ToString())
    End Sub

    <Fact>
    Public Sub K25_TaskReminderWithoutADateIsRefused()
        Dim app = New WebApp().Login()
        app.Get("TaskDetails.aspx?Date=" & Uri.EscapeDataString(Day))
        Dim popup As New WebApp With {.Cookies = app.Cookies}
        popup.Get(PopupUrl(app, "Task_AddReminders.aspx"))
        ' An empty reminder date is refused with its own message.
        Dim f As New Dictionary(Of String, String) From {{"dtRemindDate", ""}, {"iddlMethod", "Email"}, {"iddlRecipient", "Myself"}, {"txtReminderMsg", "call them"}}
        Assert.Contains("Sorry, please enter the reminder date", popup.PostBack(f, "btnAddRemind"))
    End Sub

    <Fact>
    Public Sub K30_OneOffMassEmailIsQueuedForTheTagGroupAtItsTime()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Newsletter")
        app.Get("EventScheduler.aspx?MS=Email")
        Dim f = SchedFields(subj)
        ' The send is set for 09:00 four days ahead, with a reply address the page must refuse.
        f("txtTargetDate") = WebApp.DayText(4) : f("txtTargetTime") = "09:00" : f("txtReplyAdd") = "me at example.com"
        app.PostBack(f, "rtaEdit$btnSave")
        Assert.Contains("Please enter a valid reply e-mail address", app.PostBack(f, "btnSend"))
        ' A refused send stores no row for this subject.
        Assert.Equal(0, WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE Subject=@p0", subj).Rows.Count)
        f("txtReplyAdd") = "me@example.com"
        Assert.Contains("Your request is being processed", app.PostBack(f, "btnSend"))
        ' The queued mass mail targets the tag group through RoleTag and keeps the chosen time.
        Dim r = WebApp.Query("SELECT Medium, OStatus, TargetDate, RoleTag FROM tblCtcContact WHERE Subject=@p0", subj).Rows(0)
        Assert.Equal("Email", r("Medium"))
        Assert.Equal("P", r("OStatus"))
        Assert.Equal("Contact Admin", r("RoleTag"))
        Assert.Equal(WebApp.DayAt(4, 9), CDate(r("TargetDate")))
    End Sub

    <Fact>
    Public Sub K30_K31_SmsNeedsItsMessageIsTestSentAndQueuedForTheTagGroup()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Sms note")
        ' A random mobile number, so the test-send row found by ContactedVia belongs to this run.
        Dim mobile = "9" & New Random().Next(1000000, 9999999).ToString()
        Assert.Contains("Test Send SMS", app.Get("EventScheduler.aspx?MS=SMS"))
        Dim f As New Dictionary(Of String, String) From {{"grpWhen", "rbnMS"}, {"grpSpecial", "rbnFSD"}, {"grpURL", "rbnKBURL"}, {"txtSubject", subj}, {"txtMsg", ""},
            {"ddlTagNames", "Contact Admin"}, {"txtTargetDate", WebApp.DayText(4)}, {"txtTargetTime", "09:00"}, {"txtTestRecipient", mobile}}
        ' An SMS test send with an empty message is refused.
        Assert.Contains("Please enter the message", app.PostBack(f, "btnTest"))
        f("txtMsg") = "Meet at 9 " & subj
        Assert.Contains("is being sent successfully to " & mobile, app.PostBack(f, "btnTest"))
        ' The test send is stored as an SMS row linked to the mobile number, with the message as
        ' typed.
        Assert.Equal(f("txtMsg"), WebApp.Query("SELECT C.Message FROM tblCtcContact C INNER JOIN tblCtcContactInfo CI ON CI.ContactID = C.ContactID WHERE C.Medium = 'SMS' AND CI.ContactedVia=@p0", mobile).Rows(0)(0))
        Assert.Contains("Your request is being processed", app.PostBack(f, "btnSend"))
        Dim r = WebApp.Query("SELECT Medium, Message, TargetDate, RoleTag FROM tblCtcContact WHERE Subject=@p0", subj).Rows(0)
        Assert.Equal("SMS", r("Medium"))
        Assert.Equal(f("txtMsg"), r("Message"))
        Assert.Equal("Contact Admin", r("RoleTag"))
        Assert.Equal(WebApp.DayAt(4, 9), CDate(r("TargetDate")))
    End Sub

    <Fact>
    Public Sub K28_K29_K30_RecurringMessageIsListedAndCancelled()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Monthly note")
        app.Get("EventScheduler.aspx?MS=Email")
        Dim f = SchedFields(subj)
        ' rbnEV makes the message recurring with repeat type "M"; the empty start date must be
        ' refused.
        f("grpWhen") = "rbnEV" : f("ddlERepType") = "M" : f("txtDateFrom") = "" : f("txtTimeFrom") = "09:00"
        app.PostBack(f, "rtaEdit$btnSave")
        Assert.Contains("Valid From date is required", app.PostBack(f, "btnSend"))
        ' Today in "d MMM yyyy", the form the page accepts here.
        f("txtDateFrom") = Today.ToString("d MMM yyyy")
        Assert.Contains("Recurring Message Listing", app.PostBack(f, "btnSend"))
        Dim cid = CInt(WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE Subject=@p0", subj).Rows(0)(0))
        ' The repeat type is stored in the message's special-dates row.
        Assert.Equal("M", WebApp.Query("SELECT RepeatType FROM tblCtcSpecialDates WHERE ContactID=@p0", cid).Rows(0)(0))
        Dim html = app.Get("EventListing.aspx")
        Assert.Contains(subj, html)
        ' The medium filter posts the option value behind the text "Email", read from the listing
        ' page.
        Assert.Contains(subj, app.PostBack(New Dictionary(Of String, String) From {{"ddlMedium", OptionValue(html, "ddlMedium", "Email")}}, "btnRefresh"))
        Assert.Contains("Medium: Email", app.LastHtml)
        ' Filtering by SMS hides this email message.
        Assert.DoesNotContain(subj, app.PostBack(New Dictionary(Of String, String) From {{"ddlMedium", OptionValue(html, "ddlMedium", "SMS")}}, "btnRefresh"))
        html = app.Get("EventListing.aspx")
        ' The HTML is cut at the subject so the first dgEventsStatus postback found is the one in
        ' this message's row.
        Dim row = html.Substring(html.IndexOf(subj))
        ' The postback target appears HTML-encoded inside __doPostBack(&#39;…&#39;).
        Dim target = Regex.Match(row, "__doPostBack\(&#39;(dgEventsStatus[^&]*)&#39;").Groups(1).Value
        Assert.Contains("Message cancelled successfully.", app.PostBack(Nothing, Nothing, target))
        Assert.Equal("X", WebApp.Query("SELECT OStatus FROM tblCtcContact WHERE ContactID=@p0", cid).Rows(0)(0))
    End Sub

    ''' <summary>Calls a web method of CtcMain.asmx over SOAP 1.1 in the signed-in session; returns the response envelope.</summary>
    Private Shared Function Soap(app As WebApp, method As String, body As String) As String
        ' Ns is the service's XML namespace. It forms both the SOAPAction and the method element's
        ' namespace.
        Const Ns As String = "http://www.vendor.example/Calendar/CtcMain"
        Dim req = CType(Net.WebRequest.Create(WebApp.BaseUrl & "draraVel/Calendar/CtcMain.asmx"), Net.HttpWebRequest)
        ' The session's cookie container is reused, so the call runs as the signed-in user.
        req.Method = "POST" : req.CookieContainer = app.Cookies : req.ContentType = "text/xml; charset=utf-8"
        ' SOAP 1.1 takes the action as the quoted namespace and method name.
        req.Headers("SOAPAction") = """" & Ns & "/" & method & """"
        ' The caller's body goes inside the method element, so child elements without their own
        ' prefix fall into the service namespace.
        Dim bytes = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><" & method & " xmlns=""" & Ns & """>" & body & "</" & method & "></soap:Body></soap:Envelope>")
        Using s = req.GetRequestStream() : s.Write(bytes, 0, bytes.Length) : End Using
        ' GetResponse throws a WebException on an error status, such as a SOAP fault, so a failed
        ' call fails the test.
        Using resp = req.GetResponse(), r As New IO.StreamReader(resp.GetResponseStream())
            Return r.ReadToEnd()
        End Using
    End Function

    ''' <summary>Sends one changed row (Action U) to CtcMain.asmx UpdateMyEventList as the sync client does; returns the response envelope.</summary>
    Private Shared Function SyncEvent(app As WebApp, rowID As String, subject As String, message As String, start As DateTime, [end] As DateTime) As String
        ' A one-table DataSet shaped like the sync client's rows: action, row ID, subject, message
        ' and two dates.
        Dim ds As New Data.DataSet()
        Dim t = ds.Tables.Add("Table1")
        For Each c In {"Action", "RowID", "Subject", "Message"} : t.Columns.Add(c) : Next
        t.Columns.Add("StartDate", GetType(DateTime)) : t.Columns.Add("EndDate", GetType(DateTime))
        t.Rows.Add("U", rowID, subject, message, start, [end])
        ' AcceptChanges leaves the row unchanged before the DiffGram is written, so it carries no
        ' pending-change marks.
        ds.AcceptChanges()
        Dim schema As New IO.StringWriter(), rows As New IO.StringWriter()
        ' The schema comes first, then the DiffGram data, as a serialized DataSet argument carries
        ' them.
        ds.WriteXmlSchema(schema) : ds.WriteXml(rows, Data.XmlWriteMode.DiffGram)
        ' The XML declarations are removed because both parts go inside the envelope. NewDataSet
        ' gets an empty default namespace so it is not taken into the service namespace of the
        ' method element.
        Dim dsXml = Regex.Replace(schema.ToString() & rows.ToString(), "<\?xml[^>]*\?>", "").Replace("<NewDataSet>", "<NewDataSet xmlns="""">")
        ' The server modified date is midnight of the day before Day, in sortable "s" format.
        Return Soap(app, "UpdateMyEventList", "<DSUpdates>" & dsXml & "</DSUpdates><SetServerModifiedDate>" & WebApp.DayAt(-1, 0).ToString("s") & "</SetServerModifiedDate>")
    End Function

    <Fact>
    Public Sub K34_K35_K36_SyncServiceGivesCategoriesTakesAnEventAndReturnsIt()
        Dim app = New WebApp().Login()
        ' The master categories must include Meeting.
        Assert.Contains("<Category>Meeting</Category>", Soap(app, "GetMasterCategories", ""))
        Dim subj = Uniq("From phone")
        ' The row ID marks a row the server has not stored yet; the event runs 09:00–10:00 on day
        ' offset 2.
        Dim result = SyncEvent(app, "0|56", subj, "synced", WebApp.DayAt(2, 9), WebApp.DayAt(2, 10))
        Assert.Contains("<Action>U</Action>", result)
        Dim cid = CInt(WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE Subject=@p0", subj).Rows(0)(0))
        ' The response carries the ContactID the server gave the new event.
        Assert.Contains("<ContactID>" & cid & "</ContactID>", result)
        ' Asks for events from day offset 2 with a very early modified date, so the event just
        ' synced qualifies.
        Dim pulled = Soap(app, "GetMyEventListModified", "<FromDate>" & WebApp.DayAt(2, 0).ToString("s") & "</FromDate><ModifiedDate>2000-01-01T00:00:00</ModifiedDate><OStatus>P</OStatus><ExcludeOStatus></ExcludeOStatus>")
        Assert.Contains("<Subject>" & subj & "</Subject>", pulled)
    End Sub

    <Fact>
    Public Sub K20_K21_RmsEventPacksItsThreeFieldsAndIsCancelled()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("RMS visit")
        app.Get("CalendarDetails_RMS.aspx?Date=" & Uri.EscapeDataString(Day & " 10:00"))
        ' The RMS editor offers a yearly repeat named by month and day, formatted in the invariant
        ' culture.
        Assert.Contains(">Yearly on " & WebApp.DayAt(0, 0).ToString("MMM d", Globalization.CultureInfo.InvariantCulture) & "<", app.LastHtml)
        app.PostBack(New Dictionary(Of String, String) From {{"txtSubject", subj}, {"dtStart", Day & " 10:00"}, {"dtEnd", Day & " 11:00"}, {"txtRemarks", "rem"}, {"txtDescription", "desc"}, {"txtTransCnt", "3"}}, "btnSaveDetails")
        Dim cid = CInt(WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE Subject=@p0", subj).Rows(0)(0))
        ' Remarks, description and count are packed into one Message, joined by "•".
        Assert.Equal("rem•desc•3", WebApp.Query("SELECT Message FROM tblCtcContact WHERE ContactID=@p0", cid).Rows(0)(0))
        app.Get("CalendarDetails_RMS.aspx?CID=" & cid)
        ' The RMS editor deletes the same way: the row stays and is marked "X".
        app.PostBack(Nothing, "btnDeleteEvent")
        Assert.Equal("X", WebApp.Query("SELECT OStatus FROM tblCtcContact WHERE ContactID=@p0", cid).Rows(0)(0))
    End Sub
End Class
