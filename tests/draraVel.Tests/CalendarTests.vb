Public Class CalendarTests
    Private Const Day As String = "16 Dec 2026"

    ''' <summary>Saves a new event from CalendarDetails.aspx and returns its ContactID.</summary>
    Private Shared Function NewEvent(app As WebApp, subject As String, Optional start As String = Day & " 10:00", Optional [end] As String = Day & " 11:00") As Integer
        app.Get("CalendarDetails.aspx?Date=" & Uri.EscapeDataString(start))
        app.PostBack(New Dictionary(Of String, String) From {{"txtSubject", subject}, {"dtStart", start}, {"dtEnd", [end]}}, "btnSaveDetails")
        Dim dt = WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE Subject=@p0", subject)
        Return If(dt.Rows.Count = 1, CInt(dt.Rows(0)(0)), 0)
    End Function

    Private Shared Function NewTask(app As WebApp, subject As String) As String
        app.Get("TaskDetails.aspx?Date=" & Uri.EscapeDataString(Day))
        Return app.PostBack(New Dictionary(Of String, String) From {{"txtSubject", subject}, {"hfldDueDateFlag", "1"}, {"dtDueDate", Day & " 17:00"}, {"iddlStatus", "P"}}, "btnSaveDetails")
    End Function

    Private Shared Function Uniq(prefix As String) As String
        Return prefix & " " & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    <Fact>
    Public Sub K17_NewEventIsStoredWithItsAttendeeAndClosesThePopup()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Board meeting")
        Dim cid = NewEvent(app, subj)
        Assert.True(cid > 0)
        Assert.Contains("__doPostBack('ReloadSchd'", app.LastHtml)
        Dim row = WebApp.Query("SELECT Medium, OStatus, TargetDate, EndDate FROM tblCtcContact WHERE ContactID=@p0", cid).Rows(0)
        Assert.Equal("Calendar", row("Medium"))
        Assert.Equal("P", row("OStatus"))
        Assert.Equal(New DateTime(2026, 12, 16, 10, 0, 0), CDate(row("TargetDate")))
        Assert.Equal(1, WebApp.Query("SELECT RoleID FROM tblCtcContactInfo WHERE ContactID=@p0", cid).Rows.Count)
    End Sub

    <Fact>
    Public Sub K17_EventEndingBeforeItStartsIsRefused()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Backwards")
        Assert.Equal(0, NewEvent(app, subj, Day & " 11:00", Day & " 10:00"))
        Assert.Contains("The start date needs to be earlier than the end date", app.LastHtml)
    End Sub

    <Fact>
    Public Sub K17_EditChangesTheSubject()
        Dim app = New WebApp().Login()
        Dim cid = NewEvent(app, Uniq("Draft"))
        Dim html = app.Get("CalendarDetails.aspx?CID=" & cid)
        Dim renamed = Uniq("Final")
        app.PostBack(New Dictionary(Of String, String) From {{"txtSubject", renamed}}, "btnSaveDetails")
        Assert.Equal(renamed, WebApp.Query("SELECT Subject FROM tblCtcContact WHERE ContactID=@p0", cid).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub K18_DeleteCancelsTheEventAndItLeavesTheWeek()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Cancelled talk")
        Dim cid = NewEvent(app, subj)
        app.Get("CalendarDetails.aspx?CID=" & cid)
        app.PostBack(Nothing, "btnDeleteEvent")
        Assert.Equal("X", WebApp.Query("SELECT OStatus FROM tblCtcContact WHERE ContactID=@p0", cid).Rows(0)(0))
        Assert.DoesNotContain(subj, app.Get("CalendarW.aspx?Date=" & Uri.EscapeDataString(Day)))
    End Sub

    <Fact>
    Public Sub K10_K13_K12_K16_PersonalMonthWeekAndPrintPagesShowTheEvent()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Review")
        Dim cid = NewEvent(app, subj)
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
    Public Sub K02_K06_SharedCalendarOfARoleShowsItsEvents()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Shared")
        Dim cid = NewEvent(app, subj)
        Dim rid = CInt(WebApp.Query("SELECT RoleID FROM tblCtcContactInfo WHERE ContactID=@p0", cid).Rows(0)(0))
        Dim q = "?RID=" & rid & "&Date=" & Uri.EscapeDataString(Day)
        Assert.Contains(subj, app.Get("CalendarCommonM.aspx" & q))
        Assert.Contains(subj, app.Get("CalendarCommonMSun.aspx" & q))
        Assert.Contains(subj, app.Get("CalendarCommonW.aspx" & q))
    End Sub

    <Fact>
    Public Sub K23_K14_NewTaskIsStoredAndListedNextToTheWeek()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Write report")
        Assert.Contains("__doPostBack('ReloadTasks'", NewTask(app, subj))
        Dim row = WebApp.Query("SELECT Medium, OStatus, EndDate FROM tblCtcContact WHERE Subject=@p0", subj).Rows(0)
        Assert.Equal("Task", row("Medium"))
        Assert.Equal(New DateTime(2026, 12, 16, 17, 0, 0), CDate(row("EndDate")))
        Assert.Contains(subj, app.Get("CalendarW.aspx?Date=" & Uri.EscapeDataString(Day)))
    End Sub

    <Fact>
    Public Sub K23_TaskWithoutSubjectIsRefused()
        Dim app = New WebApp().Login()
        Assert.Contains("Please enter a subject", NewTask(app, ""))
    End Sub

    <Fact>
    Public Sub K24_DeleteCancelsTheTask()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Obsolete task")
        NewTask(app, subj)
        Dim cid = CInt(WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE Subject=@p0", subj).Rows(0)(0))
        app.Get("TaskDetails.aspx?CID=" & cid)
        app.PostBack(Nothing, "btnDeleteEvent")
        Assert.Equal("X", WebApp.Query("SELECT OStatus FROM tblCtcContact WHERE ContactID=@p0", cid).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub K27_CheckClashListsOverlappingEvents()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Clashing")
        Dim cid = NewEvent(app, subj, "17 Dec 2026 09:00", "17 Dec 2026 10:00")
        Dim rid = CInt(WebApp.Query("SELECT RoleID FROM tblCtcContactInfo WHERE ContactID=@p0", cid).Rows(0)(0))
        Dim html = app.Get("CheckClash.aspx?sdt=" & Uri.EscapeDataString("17 Dec 2026 09:30") & "&edt=" & Uri.EscapeDataString("17 Dec 2026 11:00") & "&rids=" & rid)
        Assert.Contains("Overlapping", html)
        Assert.Contains(subj, html)
    End Sub

    <Fact>
    Public Sub K37_K38_K39_BirthdayListIsRecalculatedAndPostExportMarksItProcessed()
        Dim name = Uniq("Bday")
        Dim pid = CInt(WebApp.Query("INSERT INTO tblCtcPersons (DisplayName, BirthdayDD, BirthdayMM) VALUES (@p0, 3, @p1); SELECT SCOPE_IDENTITY()", name, Today.Month).Rows(0)(0))
        WebApp.Query("INSERT INTO tblCtcRoles (PersonID, Address) VALUES (@p0, N'1 Main St'); SELECT 1", pid)
        Dim app = New WebApp().Login()
        app.Get("BirthdayGreetings.aspx")
        Assert.Contains("Birthday info recalculated!", app.PostBack(Nothing, "btnRecalc"))
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"chkPost", "on"}, {"chkPending", "on"}}, Nothing, "lbnRefresh")
        Assert.Contains(name, html)
        app.PostBack(New Dictionary(Of String, String) From {{"chkPost", "on"}, {"chkPending", "on"}}, "btnExportPost")
        Assert.Equal("Processed", WebApp.Query("SELECT Status FROM tblCtc_MiscBirthdayGreetings WHERE EntityID=@p0", pid).Rows(0)(0))
    End Sub
    <Fact>
    Public Sub K30_K31_SchedulerOpensForEmailAndTestSendLandsAsMail()
        Dim app = New WebApp().Login()
        Dim subj = Uniq("Sched test")
        Assert.Contains("Test Send Email", app.Get("EventScheduler.aspx?MS=Email"))
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"txtSubject", subj}, {"rtaEdit$txt", "Hello"}, {"txtTestRecipient", "cal-test@example.com"}, {"txtReplyAdd", "me@example.com"}}, "btnTest")
        Assert.Contains("is being sent successfully to cal-test@example.com", html)
        Assert.Contains(IO.Directory.GetFiles("/tmp/draraVel/mail", "*.eml"), Function(f) IO.File.ReadAllText(f).Contains(subj))
    End Sub
End Class
