Imports System.Data
Imports System.IO
Imports System.Net

''' <summary>
''' End-to-end tests of the communications pages. Each test drives the site through WebApp sessions
''' (Login, then Get and PostBack), then checks the results in three places: database rows read with
''' WebApp.Query, the daily app log and service log, and the .eml files in the mail folder. Helper
''' functions create people, contact groups, queued e-mails and calendar entries, and each name gets
''' a Uid suffix so that rows from different tests and runs stay apart in one shared database. The
''' template wizards need a fixed order: Step1 recalculates the recipient list before btnNext,
''' btnExportAll or btnExclude is posted. Some tests poll the database until the separate comms
''' service has processed their queued rows.
''' </summary>
Public Class CommsTests

    ''' <summary>A person added on AddNewPerson.aspx with one role (the default role) holding the e-mail and mobile, optionally in contact groups; returns (PersonID, RoleID).</summary>
    Private Shared Function NewPerson(name As String, Optional email As String = Nothing, Optional mobile As String = Nothing, Optional tag As String = Nothing) As Tuple(Of Integer, Integer)
        ' Email and mobile can be Nothing and are posted as such. The tag, when given, is handed
        ' to AddPerson along with the form.
        Dim pid = New WebApp().Login().AddPerson(F("txtDisplayName", name, "txtFirstName", name, "txtPEmail", email, "txtPMobile", mobile), tag)
        ' The role id is read back from DefaultRoleID. Rows(0) throws IndexOutOfRangeException if
        ' no person row exists for the id.
        Return Tuple.Create(pid, CInt(WebApp.Query("SELECT DefaultRoleID FROM tblCtcPersons WHERE PersonID = @p0", pid).Rows(0)(0)))
    End Function

    ''' <summary>A new contact group made on EditTagName.aspx, as a user does; returns its name.</summary>
    Private Shared Function NewGroup(tag As String) As String
        Dim app = New WebApp().Login()
        ' The page is loaded first so that the following postback is made against it.
        app.Get("EditTagName.aspx")
        ' The display order is always posted as "3". The caller gets back the name it passed in,
        ' not anything read from the page.
        app.PostBack(F("txtTagName", tag, "txtDispOrder", "3"), "btnSave")
        Return tag
    End Function

    Private Shared Function Uid() As String
        ' The "N" format gives 32 hex digits with no dashes, and only the first 8 are kept, e.g.
        ' "3f2a9c01". Test M11_M16_EveryoneTemplate also parses this value as hex.
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Private Shared Function F(ParamArray kv() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        ' Arguments are read as key, value pairs. An odd count makes kv(i + 1) throw on the last
        ' key. A repeated key keeps its last value, and F() with no arguments gives an empty form.
        For i = 0 To kv.Length - 1 Step 2
            d(kv(i)) = kv(i + 1)
        Next
        Return d
    End Function

    ''' <summary>The contact info rows of the newest contact with this subject.</summary>
    Private Shared Function Sent(subject As String) As DataTable
        ' Returns one row per recipient for every contact with exactly this subject, ordered by
        ' ContactInfoID, so the earliest-queued recipient comes first.
        Return WebApp.Query("SELECT C.ContactID, C.Medium, C.Message, C.FromAddress, CI.ContactInfoID, CI.RoleID, CI.Status, CI.ContactedVia FROM tblCtcContact C INNER JOIN tblCtcContactInfo CI ON CI.ContactID = C.ContactID WHERE C.Subject = @p0 ORDER BY CI.ContactInfoID", subject)
    End Function

    ''' <summary>Raw request without following redirects: (status, body, Location).</summary>
    Private Shared Function Raw(method As String, path As String, Optional contentType As String = Nothing, Optional body As String = Nothing) As Tuple(Of Integer, String, String)
        ' Absolute URLs, such as a redirect link taken from page HTML, are used as they are.
        ' Anything else is resolved against BaseUrl.
        Dim req = CType(WebRequest.Create(If(path.StartsWith("http"), path, WebApp.BaseUrl & path)), HttpWebRequest)
        req.Method = method
        ' Redirects are not followed, so a 302 and its Location header reach the caller.
        req.AllowAutoRedirect = False
        ' A content type and body are sent only for requests that have a body, i.e. the webhook
        ' POSTs.
        If body IsNot Nothing Then
            req.ContentType = contentType
            Using w As New StreamWriter(req.GetRequestStream())
                w.Write(body)
            End Using
        End If
        Dim resp As HttpWebResponse
        ' HttpWebRequest throws WebException on 4xx and 5xx status codes.
        Try
            resp = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            ' The error response is used as a normal result, so a refusal such as 420 comes back
            ' as a status code. Failures with no response at all, such as a refused connection,
            ' still propagate.
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        Using resp
            Using r As New StreamReader(resp.GetResponseStream())
                ' Item3 is Nothing when the response has no Location header.
                Return Tuple.Create(CInt(resp.StatusCode), r.ReadToEnd(), resp.Headers("Location"))
            End Using
        End Using
    End Function

    ''' <summary>The public view link of a sent message, as Message.aspx logs it when a wrong code is given.</summary>
    Private Shared Function MessageLink(ciid As Integer) As String
        ' The response is discarded. The request is made only so that the page writes the real
        ' link into the log.
        Raw("GET", "Message.aspx?CIID=" & ciid & "&SC=wrong")
        ' The log file is named by today's date, so this only finds entries written on the same
        ' day the test runs.
        Dim log = File.ReadAllText("/tmp/draraVel/log/draraVel_" & Now.ToString("yyyyMMdd") & ".log")
        ' The last match is the most recently logged link for this CIID. If no match exists, Last
        ' throws InvalidOperationException.
        Return Regex.Matches(log, "Message\.aspx\?CIID=" & ciid & "&SC=\w+").Cast(Of Match)().Last().Value
    End Function

    ''' <summary>A "Send After" date the comms service has not reached yet.</summary>
    Private Shared ReadOnly Later As String = WebApp.DayText(0)

    <Fact>
    Public Sub M01_SendSmsToAPersonQueuesItForTheService()
        ' A mobile but no e-mail, so the SMS form has a number to fill in.
        Dim p = NewPerson("Sms " & Uid(), Nothing, "91230001")
        Dim subj = "SMS " & Uid()
        Dim app = New WebApp().Login()
        ' the person's communications list opens the new communication in a popup
        Dim html = app.Get("ContactInfo.aspx?PID=" & p.Item1)
        ' Pulls the popup URL out of btnNewContact's onclick window.open call, where the quotes
        ' are HTML-encoded as &#39;.
        app.Get(Regex.Match(html, "onclick=""window\.open\(&#39;([^&]+)&#39;[^>]*id=""btnNewContact""").Groups(1).Value)
        Assert.Contains("SingleContact.aspx?PID=" & p.Item1, app.LastUrl)
        ' Passing ddlType as the event target makes the page post back as if the drop-down had
        ' changed. The page switches to SMS mode and shows the role's mobile.
        Assert.Contains("91230001", app.PostBack(F("ddlType", "SMS"), Nothing, "ddlType"))
        ' The target date is Later, so the comms service has not reached the row and its status is
        ' still P when the test checks it.
        app.PostBack(F("ddlType", "SMS", "txtSubject", subj, "txtMsg", "Hello there", "txtTargetDate", Later, "txtTargetTime", "09:00"), "btnSend")
        Dim r = Sent(subj).Rows(0)
        ' Values are compared as arrays, with RoleID turned into a string so both sides have
        ' matching types.
        Assert.Equal({"SMS", "Hello there", "P", "91230001", CStr(p.Item2)}, {r("Medium"), r("Message"), r("Status"), r("ContactedVia"), CStr(r("RoleID"))})
    End Sub

    <Fact>
    Public Sub M01_WithoutSubjectOrValidReplyAddressNothingIsStored()
        Dim p = NewPerson("Mail " & Uid(), "m@example.com")
        Dim app = New WebApp().Login()
        app.Get("SingleContact.aspx?PID=" & p.Item1)
        ' Both validations fail in one postback: an empty subject and an invalid reply address.
        Dim html = app.PostBack(F("ddlType", "Email", "txtSubject", "", "txtReplyAdd", "not-an-address", "txtUrlMsg", "http://example.com/"), "btnSend")
        Assert.Contains("Subject is required.", html)
        Assert.Contains("Reply address is not a valid e-mail address.", html)
        ' Counts contact-info rows across every role of the person. Zero shows that the failed
        ' send stored nothing.
        Assert.Equal(0, WebApp.Query("SELECT COUNT(*) FROM tblCtcContactInfo CI INNER JOIN tblCtcRoles R ON R.RoleID = CI.RoleID WHERE R.PersonID = @p0", p.Item1).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub M02_EditAnEmailRecordKeepsTheChosenAddressAndCloseReleasesIt()
        Dim p = NewPerson("Mail " & Uid(), "edit@example.com")
        Dim subj = "Mail " & Uid()
        Dim app = New WebApp().Login()
        app.Get("SingleContact.aspx?PID=" & p.Item1)
        ' The message is queued for a date in the future, so the service leaves the row pending.
        app.PostBack(F("ddlType", "Email", "txtSubject", subj, "txtReplyAdd", "me@example.com", "txtUrlMsg", "http://example.com/a", "txtTargetDate", Later, "txtTargetTime", "09:00"), "btnSend")
        Dim ciid = CInt(Sent(subj).Rows(0)("ContactInfoID"))
        ' Opening an existing record by CIID shows the Update button.
        Assert.Contains("value=""Update""", app.Get("SingleContact.aspx?PID=" & p.Item1 & "&CIID=" & ciid))
        ' Opening the record for editing moves its status to E.
        Assert.Equal("E", Sent(subj).Rows(0)("Status"))
        ' ddlType is not posted. The page stays in e-mail mode from the earlier load, and the Send
        ' saves the changed subject and URL.
        app.PostBack(F("txtSubject", subj & " v2", "txtReplyAdd", "me@example.com", "txtUrlMsg", "http://example.com/b", "txtTargetDate", Later, "txtTargetTime", "09:00"), "btnSend")
        Dim r = Sent(subj & " v2").Rows(0)
        ' After the update, the recipient address is still the person's own and the status is back
        ' to P.
        Assert.Equal({"edit@example.com", "P"}, {r("ContactedVia"), r("Status")})
        ' Close posts no fields.
        app.PostBack(Nothing, "btnClose")
        ' Closing the record after the update leaves the status at P.
        Assert.Equal("P", Sent(subj & " v2").Rows(0)("Status"))
    End Sub

    <Fact>
    Public Sub M05_M27_PublicMessageLinkShowsTheTextAndCountsLinkClicks()
        Dim p = NewPerson("Link " & Uid(), Nothing, "91230002")
        Dim app = New WebApp().Login()
        app.Get("QuickSMS.aspx?RID=" & p.Item2)
        ' The message contains an anchor, which the public view later shows as a RedirectMe.aspx
        ' link.
        app.PostBack(F("txtMobile", "91230002", "txtMsg", "see <a href=""http://example.com/z"">here</a>"), "btnSend")
        ' MAX picks the newest contact-info row for the role, which is the message just sent.
        Dim ciid = CInt(WebApp.Query("SELECT MAX(ContactInfoID) FROM tblCtcContactInfo WHERE RoleID = @p0", p.Item2).Rows(0)(0))
        ' A fresh WebApp that has not logged in acts as an anonymous visitor. A wrong SC code gets
        ' the "not available" text.
        Assert.Contains("The message you are trying to access is not available.", New WebApp().Get("Message.aspx?CIID=" & ciid & "&SC=wrong"))
        Dim html = New WebApp().Get(MessageLink(ciid))
        Assert.Contains("here</a>", html)
        ' Takes the tracked link that the public view put in place of the message's original href.
        Dim redirect = Regex.Match(html, "href=""([^""]*RedirectMe\.aspx\?SC=\w+)""").Groups(1).Value
        ' Raw does not follow the redirect, so the 302 and its target can be checked.
        Dim res = Raw("GET", redirect)
        Assert.Equal(302, res.Item1)
        Assert.Equal("http://example.com/z", res.Item3)
        ' Following the link once records exactly one click for the role.
        Assert.Equal(1, WebApp.Query("SELECT COUNT(*) FROM tblCtcURLCountRoles WHERE RoleID = @p0", p.Item2).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub M06_HistoryListsTheCommunicationWithItsViewLink()
        Dim p = NewPerson("Hist " & Uid(), Nothing, "91230003")
        Dim subj = "Hist " & Uid()
        Dim app = New WebApp().Login()
        app.Get("SingleContact.aspx?PID=" & p.Item1)
        ' The type is switched to SMS first, as in M01, before the send form is posted.
        app.PostBack(F("ddlType", "SMS"), Nothing, "ddlType")
        app.PostBack(F("ddlType", "SMS", "txtSubject", subj, "txtMsg", "body"), "btnSend")
        ' The ID is kept as an Object and only concatenated into the expected link text.
        Dim ciid = Sent(subj).Rows(0)("ContactInfoID")
        Dim html = app.Get("draraVel/Contacts/ContactInfo.aspx?PID=" & p.Item1)
        Assert.Contains("Subject: " & subj & " (SMS)", html)
        ' In page HTML the query-string separator appears encoded as &amp;.
        Assert.Contains("SingleContact.aspx?PID=" & p.Item1 & "&amp;CIID=" & ciid, html)
        ' A person with no communications gets the empty-list message.
        Assert.Contains("No records found.", app.Get("ContactInfo.aspx?PID=" & NewPerson("Empty " & Uid()).Item1))
    End Sub

    ''' <summary>Step 1 of the template wizard (template 2: members of a contact group) for the tag.</summary>
    Private Shared Function Step1(app As WebApp, kind As String, tag As String) As String
        ' kind is "Email" or "SMS" and selects EmailMessaging.aspx or SMSMessaging.aspx.
        ' TemplateID 2 takes the contact-group name from Criteria_Text1.
        app.Get(kind & "Messaging.aspx?TemplateID=2")
        ' btnRecalc rebuilds the recipient list for the criteria. Other tests then read that list
        ' from tblCtc_MiscEmail or tblCtc_MiscSMS.
        Return app.PostBack(F("ddlTemplate", "2", "Criteria_Text1", tag), "btnRecalc")
    End Function

    <Fact>
    Public Sub M11_M13_M14_M15_TemplateEmailToAGroupIsQueuedPerRecipient()
        Dim tag = NewGroup("grp" & Uid())
        Dim a = NewPerson("Anna " & tag, "anna." & tag & "@example.com", Nothing, tag)
        NewPerson("Ben " & tag, "ben." & tag & "@example.com", Nothing, tag)
        ' This member has neither an e-mail nor a mobile, and the recalculated list is checked to
        ' leave them out.
        NewPerson("Nomail " & tag, Nothing, Nothing, tag)
        Dim app = New WebApp().Login()
        Dim html = Step1(app, "Email", tag)
        Assert.Contains("EmailMessaging info recalculated!", html)
        Assert.Contains("anna." & tag & "@example.com", html)
        Assert.DoesNotContain("Nomail " & tag, html)
        ' Moves to step 2 of the wizard with the same template and criteria.
        app.PostBack(F("ddlTemplate", "2", "Criteria_Text1", tag), "btnNext")
        Dim subj = "News " & tag
        ' The form is reused for the test send and both send clicks. The body contains a
        ' {{Person.PrintedName}} placeholder.
        Dim step2 = F("FromEmail", "news@example.com", "FromName", "News", "Subject", subj, "CommHistLog", "Hist " & tag, "MsgBody", "Dear {{Person.PrintedName}}", "TestEmail", "t." & tag & "@example.com")
        Assert.Contains("Test email sent to t." & tag & "@example.com!", app.PostBack(step2, "btnTestSend"))
        ' The test send stores the history label on template row 2.
        Assert.Equal("Hist " & tag, WebApp.Query("SELECT CommHistLog FROM tblCtc_MiscEmailTemplates WHERE EmailTemplateID = 2").Rows(0)(0))
        ' The test e-mail becomes its own contact under the same subject, so it is row 0 here and
        ' the mass send adds rows after it.
        Dim test = Sent(subj).Rows(0)
        Assert.Equal("t." & tag & "@example.com", test("ContactedVia"))
        ' The first btnSendEmail only shows the count and asks for confirmation. The count is 2,
        ' as the member without an e-mail is not counted.
        Assert.Contains("No of persons: 2", app.PostBack(step2, "btnSendEmail"))
        Try
            ' Posting the confirmation word "EMAIL" with the same button queues the mass send.
            Assert.Contains("Currently sending " & subj, app.PostBack(F("EmailConfirm", "EMAIL"), "btnSendEmail"))
            Dim rows = Sent(subj)
            ' Three rows: one for the test send and one each for the two recipients with an
            ' address.
            Assert.Equal(3, rows.Rows.Count)
            ' FromAddress stores the sender address and the display name joined by "|".
            Assert.Equal("news@example.com|News", rows.Rows(1)("FromAddress"))
            Assert.Contains(rows.Rows.Cast(Of DataRow), Function(r) CInt(r("RoleID")) = a.Item2 AndAlso CStr(r("ContactedVia")) = "anna." & tag & "@example.com")
        Finally ' the comms service sends them within 10 s; wait, so that step 1 is not blocked for other tests
            AwaitDelivery(subj)
        End Try
    End Sub

    <Fact>
    Public Sub M11_EmptyGroupWarnsAndNoTemplateAsksForOne()
        Dim app = New WebApp().Login()
        ' A group name that was never created gives no recipients and a warning.
        Assert.Contains("Warning - criteria did not result in any records!", Step1(app, "Email", "none" & Uid()))
        ' Opening the page without a TemplateID asks for a template.
        Assert.Contains("Please select a template before proceeding!", app.Get("EmailMessaging.aspx"))
    End Sub

    <Fact>
    Public Sub M11_M16_EveryoneTemplateReachesAQuickAddedPerson()
        ' The mobile is derived from the Uid so that each run gets its own number. For example, u
        ' = "0000000a" gives 10, padded to "0000010", then prefixed to "80000010"; the result is
        ' always 8 followed by seven digits.
        Dim u = Uid(), mobile = "8" & CStr(Convert.ToInt64(u, 16) Mod 10000000).PadLeft(7, "0"c)
        Dim app = New WebApp().Login()
        app.Get("BasicAddPerson.aspx")
        ' A successful quick add returns a script that calls parent.doCancel().
        Assert.Contains("parent.doCancel()", app.PostBack(F("txtLastName", "Quick" & u, "txtFirstName", "Al", "Sex", "rbtnMale", "txtPMobile", mobile, "txtPEmail", "q" & u & "@example.com"), "btnSave"))
        ' Template 1 takes no criteria field, and this test expects the person just added to
        ' appear in both recalculated lists.
        app.Get("EmailMessaging.aspx?TemplateID=1")
        Assert.Contains("EmailMessaging info recalculated!", app.PostBack(F("ddlTemplate", "1"), "btnRecalc"))
        ' FullName is stored with the last name first, then the first name.
        Assert.Equal("Quick" & u & " Al", WebApp.Query("SELECT FullName FROM tblCtc_MiscEmail WHERE EMAIL = @p0", "q" & u & "@example.com").Rows(0)(0))
        app.Get("SMSMessaging.aspx?TemplateID=1")
        Assert.Contains("SMSMessaging info recalculated!", app.PostBack(F("ddlTemplate", "1"), "btnRecalc"))
        Assert.Equal("Quick" & u & " Al", WebApp.Query("SELECT FullName FROM tblCtc_MiscSMS WHERE Mobile = @p0", mobile).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub M16_M18_M19_M20_TemplateSmsToAGroupIsQueuedPerMobile()
        Dim tag = NewGroup("sms" & Uid())
        NewPerson("Cara " & tag, Nothing, "81000001", tag)
        Dim d = NewPerson("Dan " & tag, Nothing, "82345678", tag)
        Dim app = New WebApp().Login()
        Assert.Contains("SMSMessaging info recalculated!", Step1(app, "SMS", tag))
        app.PostBack(F("ddlTemplate", "2", "Criteria_Text1", tag), "btnNext")
        Dim hist = "Hist " & tag
        ' A test SMS and a step-2 form for the group, with a {{Person.FullName}} placeholder in
        ' the body.
        Dim step2 = F("FromSMS", "draraVel", "CommHistLog", hist, "MsgBody", "Hi {{Person.FullName}}", "TestMobile", "89990000")
        Assert.Contains("Test SMS sent to 89990000!", app.PostBack(step2, "btnTestSend"))
        ' The test SMS is stored under the history label with "_Test" appended, not under the
        ' mass-send subject.
        Assert.Equal("89990000", Sent(hist & "_Test").Rows(0)("ContactedVia"))
        ' The first btnSendSMS shows the count; "SMS" in SMSConfirm then queues the send.
        Assert.Contains("No of persons: 2", app.PostBack(step2, "btnSendSMS"))
        Try
            Assert.Contains("Currently sending " & hist, app.PostBack(F("SMSConfirm", "SMS"), "btnSendSMS"))
            Dim rows = Sent(hist)
            ' Only the two recipients share the history label as subject, because the test SMS was
            ' stored under a different one.
            Assert.Equal(2, rows.Rows.Count)
            Assert.Contains(rows.Rows.Cast(Of DataRow), Function(r) CStr(r("ContactedVia")) = "82345678")
        Finally
            AwaitDelivery(hist)
        End Try
    End Sub

    ''' <summary>Waits (up to 30 s) until the comms service has sent every queued row of the subject.</summary>
    Private Shared Sub AwaitDelivery(subj As String)
        ' 30 tries one second apart. When time runs out it returns without failing, and the
        ' caller's own assertions decide the outcome.
        For i = 1 To 30
            ' Counts rows of the subject still at status P; zero means every queued row has been
            ' handled.
            If CInt(WebApp.Query("SELECT COUNT(*) FROM tblCtcContactInfo WHERE Status = 'P' AND ContactID IN (SELECT ContactID FROM tblCtcContact WHERE Subject = @p0)", subj).Rows(0)(0)) = 0 Then Return
            Threading.Thread.Sleep(1000)
        Next
    End Sub

    ''' <summary>
    ''' The path runs five folders up from the test assembly's folder into .run. The ".." segments
    ''' are resolved when the file is opened.
    ''' </summary>
    Private Shared ReadOnly ServiceLog As String = Path.Combine(IO.Path.GetDirectoryName(GetType(WebApp).Assembly.Location), "../../../../../.run/commsservice.log")

    ''' <summary>The row's status once the comms service has handled it (it waits up to 15 s while the row is pending).</summary>
    Private Shared Function Handled(ciid As Integer) As String
        ' 60 polls at 250 ms each give the 15 s limit. A row that is still pending after that is
        ' reported as "P".
        For i = 1 To 60
            Dim st = CStr(WebApp.Query("SELECT Status FROM tblCtcContactInfo WHERE ContactInfoID = @p0", ciid).Rows(0)(0))
            If st <> "P" Then Return st
            Threading.Thread.Sleep(250)
        Next
        Return "P"
    End Function

    ''' <summary>Finds the contacts by name in the search bar (SearchBasic) and saves them onto (btnSaveSL) or removes them from (btnRemoveSL) the shortlist.</summary>
    Private Shared Sub Shortlist(app As WebApp, name As String, button As String)
        ' bp names the page that receives the search results.
        app.Get("SearchBasic.aspx?bp=SearchResult.aspx")
        ' The value of ddlSearch1 lists the name fields searched. Any person whose name contains
        ' the text is matched.
        app.PostBack(F("ddlSearch1", "tlk|DisplayName|FirstName|MiddleName|LastName|OtherName", "txtSearch1", name, "rblSearchOptions", "1"), "btnSearch")
        ' The button acts on the whole result set, so every match is saved or removed together.
        app.PostBack(Nothing, button)
    End Sub

    <Fact>
    Public Sub M21_SmsSchedulerSendsToTheShortlist()
        ' The Uid in the name makes the search in Shortlist find only this person.
        Dim name = "Short " & Uid(), p = NewPerson(name, Nothing, "83456789")
        Dim subj = "SL " & Uid()
        Dim app = New WebApp().Login()
        ' The shortlist is saved for this test and removed again at the end, so later shortlist
        ' sends do not reach this person.
        Shortlist(app, name, "btnSaveSL")
        app.Get("SMSScheduler.aspx")
        Dim html = app.PostBack(F("rblType", "rbnshortlist", "txtSubject", subj, "txtmsg", "to the shortlist"), "btnSend")
        Assert.Contains("Your request is being processed.", html)
        ' Single requires exactly one row for this role and number under the subject.
        Dim row = Sent(subj).Rows.Cast(Of DataRow).Single(Function(r) CInt(r("RoleID")) = p.Item2 AndAlso CStr(r("ContactedVia")) = "83456789")
        ' Waits until the service has processed the SMS and expects status C.
        Assert.Equal("C", Handled(CInt(row("ContactInfoID"))))
        ' The service logs each SMS it sends with its number and text.
        Assert.Matches("SMS to 83456789 from .*: to the shortlist", File.ReadAllText(ServiceLog))
        Shortlist(app, name, "btnRemoveSL")
    End Sub

    <Fact>
    Public Sub M21_SmsSchedulerWithoutAChosenGroupReachesNoOneAndKeepsThePlusInTheSubject()
        Dim u = Uid(), subj = "Q+A " & u
        Dim app = New WebApp().Login()
        app.Get("SMSScheduler.aspx")
        ' Event target rblType$1 switches the scheduler to group mode before the send is posted.
        app.PostBack(F("rblType", "rbngroup"), Nothing, "rblType$1")
        ' A group is typed into the autocomplete box but never picked, so no group id is posted.
        ' The "+" in the subject checks that it is stored unchanged.
        app.PostBack(F("rblType", "rbngroup", "grtbGroups$actb", "typed " & u, "cbxGroupMembers", "on", "txtSubject", subj, "txtmsg", "nobody " & u), "btnSend")
        ' The contact is found by its unique message. The subquery counts its recipient rows.
        Dim c = WebApp.Query("SELECT C.Subject, (SELECT COUNT(*) FROM tblCtcContactInfo CI WHERE CI.ContactID = C.ContactID) FROM tblCtcContact C WHERE C.Message = @p0", "nobody " & u).Rows(0)
        Assert.Equal(subj, c(0))
        ' With no group chosen, the contact is saved but has no recipients.
        Assert.Equal(0, CInt(c(1)))
    End Sub

    <Fact>
    Public Sub M22_SmsSchedulerTestSendGoesToEachTypedNumber()
        Dim subj = "TS " & Uid()
        Dim app = New WebApp().Login()
        app.Get("SMSScheduler.aspx")
        ' Numbers are comma-separated, and each one gets its own row.
        Assert.Contains("alert('Message Sent')", app.PostBack(F("txtSubject", subj, "txtmsg", "test", "txtTestSend", "81230000,81230001"), "btnTestSend"))
        ' Rows come back in ContactInfoID order, which matches the order the numbers were typed.
        Assert.Equal({"81230000", "81230001"}, Sent(subj).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ContactedVia"))).ToArray())
        app.Get("SMSScheduler.aspx")
        ' The page is reloaded, then an empty number list is refused with an alert.
        Assert.Contains("alert('Please key in a valid mobile number')", app.PostBack(F("txtSubject", subj, "txtmsg", "test", "txtTestSend", ""), "btnTestSend"))
    End Sub

    <Fact>
    Public Sub M24_M31_QuickSmsQueuesTheMessageAndWakesTheSmsService()
        ' The mobile is stored with a space and a dash; QuickSMS shows it stripped to
        ' "+6591234000".
        Dim p = NewPerson("Quick " & Uid(), Nothing, "+65 9123-4000")
        Dim app = New WebApp().Login()
        Assert.Contains("value=""+6591234000""", app.Get("draraVel/Contacts/QuickSMS.aspx?RID=" & p.Item2))
        Dim msg = "quick " & Uid()
        ' The message text is unique, so the query below finds exactly this contact.
        Assert.Contains("Message is queued for sending.", app.PostBack(F("txtMobile", "+6591234000", "txtMsg", msg), "btnSend"))
        Dim r = WebApp.Query("SELECT CI.ContactInfoID, CI.ContactedVia, CI.RoleID FROM tblCtcContact C INNER JOIN tblCtcContactInfo CI ON CI.ContactID = C.ContactID WHERE C.Message = @p0", msg).Rows(0)
        Assert.Equal({"+6591234000", CStr(p.Item2)}, {r(1), CStr(r(2))})
        ' Handled waits for the SMS service to set status C.
        Assert.Equal("C", Handled(CInt(r(0))))
        ' The service log shows that the queued message woke the SMS service.
        Assert.Contains("SMSSvcConfig1 WAKE", File.ReadAllText(ServiceLog))
        Assert.Contains("SMS to +6591234000 from ", File.ReadAllText(ServiceLog))
        app.Get("QuickSMS.aspx?RID=" & p.Item2)
        ' An empty message is refused.
        Assert.Contains("Message is required.", app.PostBack(F("txtMobile", "+6591234000", "txtMsg", ""), "btnSend"))
    End Sub

    <Fact>
    Public Sub M25_QuickSmsSavesTheTypedMobileOntoTheRole()
        Dim p = NewPerson("Mob " & Uid(), Nothing, "81112222")
        Dim app = New WebApp().Login()
        app.Get("QuickSMS.aspx?RID=" & p.Item2)
        ' lbnUpdate saves the typed number onto the role. The reply contains hRefresh.
        Assert.Contains("hRefresh", app.PostBack(F("txtMobile", "87776666"), Nothing, "lbnUpdate"))
        Assert.Equal("87776666", WebApp.Query("SELECT Mobile FROM tblCtcRoles WHERE RoleID = @p0", p.Item2).Rows(0)(0))
        ' When the page is opened by mobile number instead of role, there is no role to update, so
        ' the link is absent.
        Assert.DoesNotContain("lbnUpdate", app.Get("QuickSMS.aspx?Mobile=81112222"))
    End Sub

    <Fact>
    Public Sub M26_RecipientListShowsTheTaggedPeopleFilteredByASecondTag()
        Dim tag = NewGroup("rl" & Uid())
        NewPerson("Eve " & tag, Nothing, Nothing, tag)
        ' The second group's name is the first with "x" added; only Fay is put into it, below.
        Dim fay = NewPerson("Fay " & tag, Nothing, Nothing, tag), second = NewGroup(tag & "x")
        Dim app = New WebApp().Login()
        ' TagBox finds the checkbox for the second group in the popup HTML, and posting "on" ticks
        ' it.
        app.PostBack(F(WebApp.TagBox(app.Get("NewTag.aspx?RoleID=" & fay.Item2), second), "on"), "btnAddTag") ' the role's Add Group popup
        Dim html = app.Get("Page_RecipientList.aspx?tn=" & tag)
        Assert.Contains("Eve " & tag, html)
        Assert.Contains("Fay " & tag, html)
        ' Finds the postback target of the View link in the row whose name cell directly follows
        ' that link.
        Dim view = Regex.Match(html, "__doPostBack\(&#39;([^&]*lbnDispName)&#39;,&#39;&#39;\)"">View</a></td><td>Eve " & tag).Groups(1).Value
        Assert.Contains("Eve " & tag & " Details", app.PostBack(F(), Nothing, view)) ' a row's View link opens the person's summary
        ' ftn and fc=NOT IN keep only the tagged people who are not also in the second group,
        ' which leaves Eve out of Fay's pair.
        html = app.Get("Page_RecipientList.aspx?tn=" & tag & "&ftn=" & tag & "x&fc=NOT%20IN")
        Assert.Contains("Eve " & tag, html)
        Assert.DoesNotContain("Fay " & tag, html)
    End Sub

    ''' <summary>An e-mail to a new person queued on SingleContact.aspx for a later date: its ContactInfoID.</summary>
    Private Shared Function QueuedEmail() As Integer
        ' The e-mail is queued for a later date, so the comms service does not touch the row
        ' before a webhook or pixel changes it.
        Dim p = NewPerson("Hook " & Uid(), "hook@example.com"), subj = "hook " & Uid()
        Dim app = New WebApp().Login()
        app.Get("SingleContact.aspx?PID=" & p.Item1)
        app.PostBack(F("ddlType", "Email", "txtSubject", subj, "txtReplyAdd", "me@example.com", "txtUrlMsg", "http://example.com/", "txtTargetDate", Later, "txtTargetTime", "09:00"), "btnSend")
        Return CInt(Sent(subj).Rows(0)("ContactInfoID"))
    End Function

    <Fact>
    Public Sub M28_MandrillEventsAreAppliedAndAWrongKeyIsRefused()
        Dim ciid = QueuedEmail()
        ' A single hard-bounce event. Its metadata carries the CIID that ties it to the queued
        ' row.
        Dim ev = "[{""event"":""hard_bounce"",""_id"":""m" & ciid & """,""ts"":1700000000,""msg"":{""email"":""hook@example.com"",""subject"":""hook"",""sender"":""a@example.com"",""state"":""bounced"",""metadata"":{""CIID"":""" & ciid & """,""EmailTo"":""hook@example.com""}}}]"
        ' The key is sent in the query string, and the events go as the form-encoded
        ' mandrill_events field.
        Dim res = Raw("POST", "Email_Mandrill.ashx?Key=draravel-mandrill-key", "application/x-www-form-urlencoded", "mandrill_events=" & Uri.EscapeDataString(ev))
        Assert.Equal({"200", "OK"}, {CStr(res.Item1), res.Item2})
        ' A hard bounce marks the recipient row F.
        Assert.Equal("F", WebApp.Query("SELECT Status FROM tblCtcContactInfo WHERE ContactInfoID = @p0", ciid).Rows(0)(0))
        ' The event is also logged once, with its source and type.
        Assert.Equal(1, WebApp.Query("SELECT COUNT(*) FROM tblCtcEmailEvents WHERE Source = 'Mandrill' AND ContactInfoID = @p0 AND EventType = 'hard_bounce'", ciid).Rows(0)(0))
        ' A missing key and a wrong key are both answered with status 420.
        Assert.Equal(420, Raw("POST", "Email_Mandrill.ashx", "application/x-www-form-urlencoded", "mandrill_events=" & Uri.EscapeDataString(ev)).Item1)
        Assert.Equal(420, Raw("POST", "Email_Mandrill.ashx?Key=wrong", "application/x-www-form-urlencoded", "mandrill_events=" & Uri.EscapeDataString(ev)).Item1)
    End Sub

    <Fact>
    Public Sub M29_SendGridDeliveredEventCompletesTheRecipient()
        Dim ciid = QueuedEmail()
        ' The SendGrid body is a raw JSON array, with CIID as a field of the event itself.
        Dim ev = "[{""event"":""delivered"",""email"":""hook@example.com"",""timestamp"":1700000001,""smtp-id"":""<x@y>"",""sg_message_id"":""sg" & ciid & """,""CIID"":""" & ciid & """,""EmailTo"":""hook@example.com""}]"
        Assert.Equal("OK", Raw("POST", "Email_SendGrid.ashx?Key=draravel-sendgrid-key", "application/json", ev).Item2)
        ' A delivered event completes the row (status C).
        Assert.Equal("C", WebApp.Query("SELECT Status FROM tblCtcContactInfo WHERE ContactInfoID = @p0", ciid).Rows(0)(0))
        Assert.Equal(420, Raw("POST", "Email_SendGrid.ashx?Key=wrong", "application/json", ev).Item1)
    End Sub

    <Fact>
    Public Sub M32_OpenPixelIsAGifAndCountsTheOpen()
        Dim ciid = QueuedEmail()
        ' The pixel request needs no login.
        Dim res = Raw("GET", "Img.ashx?CIID=" & ciid & "&Ref=news")
        Assert.Equal(200, res.Item1)
        ' The body is read as text, and it starts with the GIF89a signature.
        Assert.StartsWith("GIF89a", res.Item2)
        ' The row is newly queued, so one request brings OpenCount to 1.
        Assert.Equal(1, WebApp.Query("SELECT OpenCount FROM tblCtcContactInfo WHERE ContactInfoID = @p0", ciid).Rows(0)(0))
    End Sub
    <Fact>
    Public Sub M23_FormEmailMailsTheFilledTemplate()
        Dim u = Uid()
        Dim app = New WebApp().Login()
        app.Get("FormEmail.aspx")
        ' The father's name carries the Uid so that the right mail file can be picked out below.
        Dim form = F("txtfathername", "Tom " & u, "txtmothername", "Ann", "txtbabyname", "Zoe", "txtdob", "1 Dec 2026", "txtorderbirth", "2",
                     "txtdeliveryaddr", "KK Hospital", "txtcontact", "91234567", "txtpredob", "3 Dec 2026")
        Assert.Contains("Form submitted successfully!", app.PostBack(form, "Submit"))
        ' Reads every .eml file, keeps those with the birth-registration subject, and decodes the
        ' part after the first blank line as base64 UTF-8. Single requires exactly one whose body
        ' holds this run's father name.
        Dim mail = Directory.GetFiles("/tmp/draraVel/mail", "*.eml").Select(Function(x) File.ReadAllText(x)).Where(Function(t) t.Contains("Subject: Birth registration")).
            Select(Function(t) Tuple.Create(t, Text.Encoding.UTF8.GetString(Convert.FromBase64String(t.Substring(t.IndexOf(vbCrLf & vbCrLf)).Trim())))).Single(Function(m) m.Item2.Contains("Tom " & u))
        Assert.Contains("To: admin@draravel.local", mail.Item1)
        Assert.Contains("Birth registration submitted by admin", mail.Item2)
        ' The body lists the form fields in order, separated by <br>.
        Assert.Contains("Father: Tom " & u & "<br>Mother: Ann<br>Baby: Zoe<br>Date of birth: 1 Dec 2026<br>Order of birth: 2<br>Delivery address: KK Hospital<br>Contact: 91234567<br>Expected date of birth: 3 Dec 2026", mail.Item2)
    End Sub

    ''' <summary>A new calendar category (no page makes one) and one calendar entry under it on the date, saved on CalendarDetails.aspx with the person picked as attendee (none: the admin's own); returns the category id.</summary>
    Private Shared Function Achievement(who As Tuple(Of String, Integer), subject As String, on_ As Date, Optional cat As Integer = 0) As Integer
        ' With cat = 0, a category row is inserted directly, with @p0 used for both Category and
        ' TabCaption. SCOPE_IDENTITY returns its new id, and that id is passed back so later calls
        ' can reuse the category.
        If cat = 0 Then cat = CInt(WebApp.Query("INSERT INTO tblCtcCategories (Scope, Category, TabCaption, RelativeURL, SortOrder) VALUES ('E', @p0, @p0, '', 9); SELECT CAST(SCOPE_IDENTITY() AS int)", "Cat " & Uid()).Rows(0)(0))
        ' The day is formatted like "5 Jan 2099", the format the calendar form fields take.
        Dim app = New WebApp().Login(), day = on_.ToString("d MMM yyyy")
        app.Get("CalendarDetails.aspx?Date=" & Uri.EscapeDataString(day & " 10:00"))
        ' Posting the autocomplete text with its hidden id picks the person as attendee. With who
        ' Nothing this step is skipped.
        If who IsNot Nothing Then app.PostBack(F("txtNewRecipient$actb", who.Item1, "txtNewRecipient$actb$hfld", CStr(who.Item2)), Nothing, "txtNewRecipient$actb")
        ' Every entry gets the same remarks. The "&" is later shown HTML-encoded.
        app.PostBack(F("txtSubject", subject, "txtRemarks", "Done & dusted", "dtStart", day & " 10:00", "dtEnd", day & " 11:00", "iddlCategory", CStr(cat)), "btnSaveDetails")
        Return cat
    End Function

    <Fact>
    Public Sub M07_AchievementsListShowsAllThenFiltersByDate()
        Dim name = "Ach " & Uid(), p = NewPerson(name), who = Tuple.Create(name, p.Item2)
        ' The two entries fall on either side of the filter start used below.
        Dim cat = Achievement(who, "Old prize", #1/10/2020#)
        Achievement(who, "New prize", #6/1/2026#, cat)
        Dim app = New WebApp().Login()
        Dim html = app.Get("ContactInfo2.aspx?PID=" & p.Item1 & "&Cat=" & cat)
        Assert.Contains("Old prize", html)
        Assert.Contains("New prize", html)
        ' Remarks are shown HTML-encoded inside a dataTextBox div.
        Assert.Contains("<div class='dataTextBox'>Done &amp; dusted</div>", html)
        ' Only a start is given, so the end is left open.
        html = app.PostBack(F("dtbStart", "1 Jan 2026", "dtbEnd", ""), "btnFilter")
        Assert.Contains("New prize", html)
        Assert.DoesNotContain("Old prize", html)
        ' Clearing both dates shows every entry again.
        Assert.Contains("Old prize", app.PostBack(F("dtbStart", "", "dtbEnd", ""), "btnFilter"))
    End Sub

    <Fact>
    Public Sub M08_MyAchievementsListsTheLoginsOwnEntriesAndSearchesText()
        Dim u = Uid()
        ' No attendee, so the entries belong to the logged-in admin, the same login
        ' ContactInfo3.aspx lists.
        Dim cat = Achievement(Nothing, "Marathon " & u, Today)
        Achievement(Nothing, "Chess " & u, Today, cat)
        Dim app = New WebApp().Login()
        Dim html = app.Get("ContactInfo3.aspx?Cat=" & cat)
        Assert.Contains("Marathon " & u, html)
        Assert.Contains("<div class='dataTextBox'>Done &amp; dusted</div>", html)
        ' The text search narrows the list to entries whose text matches.
        html = app.PostBack(F("txtSearch", "Chess"), "btnFilter")
        Assert.Contains("Chess " & u, html)
        Assert.DoesNotContain("Marathon " & u, html)
        Assert.Contains("Marathon " & u, app.PostBack(Nothing, "btnShowAll"))
    End Sub

    <Fact>
    Public Sub M09_CommsHomeListsCompletedAndUpcomingMassSends()
        Dim u = Uid()
        NewPerson("Ann " & u, "ann." & u & "@example.com")
        NewPerson("Bob " & u, "bob." & u & "@example.com")
        Dim app = New WebApp().Login()
        ' Searching by the Uid matches both new people, so both are put on the shortlist.
        Shortlist(app, u, "btnSaveSL")
        ' a mass e-mail to the shortlist sent today (the comms service delivers it) and one scheduled for 2099
        For Each c In {Tuple.Create("Done " & u, Today.ToString("d MMM yyyy")), Tuple.Create("Later " & u, "5 Jan 2099")}
            app.Get("EventScheduler.aspx?MS=Email")
            ' The same form is used for both sends, differing only in subject and target date.
            ' ddlTagNames sends to the shortlist.
            Dim form = F("grpWhen", "rbnMS", "grpSpecial", "rbnFSD", "grpURL", "rbnKBURL", "txtSubject", c.Item1, "rtaEdit$txt", "Hello", "txtReplyAdd", "me@example.com", "ddlTagNames", "Shortlist", "txtTargetDate", c.Item2, "txtTargetTime", "00:00")
            ' The editor's own save button stores the body before btnSend is posted with the same
            ' fields.
            app.PostBack(form, "rtaEdit$btnSave")
            Assert.Contains("Your request is being processed", app.PostBack(form, "btnSend"))
        Next
        ' Both sends are already queued, so the shortlist can be cleared.
        Shortlist(app, u, "btnRemoveSL")
        ' Only the send dated today is awaited. The other stays queued and is listed as upcoming.
        AwaitDelivery("Done " & u)
        Dim html = app.Get("CommsHome.aspx")
        Assert.Contains("Email Done " & u & " (", html)
        Assert.Contains("Email Later " & u & " (", html)
        ' The link posts back, and the session ends up on SMSMessaging.aspx.
        app.PostBack(Nothing, Nothing, "rlbnNewSMS")
        Assert.Contains("SMSMessaging.aspx", app.LastUrl)
        app.Get("CommsHome.aspx")
        ' The postal link leads to LabelsPrinting.aspx, which offers the shortlist as a choice.
        Assert.Contains("<option value=""Shortlist"">Shortlist</option>", app.PostBack(Nothing, Nothing, "rlbnNewPost"))
        Assert.Contains("LabelsPrinting.aspx", app.LastUrl)
    End Sub

    ''' <summary>An .xlsx upload with the sheet "Exclude" (the name the page imports) holding ID and one column value.</summary>
    Private Shared Function ExcludeSheet(col As String, value As String) As Byte()
        ' Both the workbook and the stream are disposed at the end of the block.
        Using wb As New ClosedXML.Excel.XLWorkbook(), ms As New MemoryStream()
            Dim ws = wb.Worksheets.Add("Exclude")
            ' Row 1 is the header: "ID" and the chosen column name. Row 2 holds ID "0" and the
            ' value. SetValue stores the value as it is given.
            ws.Cell(1, 1).Value = "ID" : ws.Cell(1, 2).Value = col : ws.Cell(2, 1).Value = "0" : ws.Cell(2, 2).SetValue(value)
            wb.SaveAs(ms)
            ' The bytes are a complete .xlsx, ready to post as the upload.
            Return ms.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub M12_ExportListsTheRecipientsAndAnUploadedFileExcludesOne()
        Dim tag = NewGroup("exc" & Uid())
        NewPerson("Anna " & tag, "anna." & tag & "@example.com", Nothing, tag)
        NewPerson("Ben " & tag, "ben." & tag & "@example.com", Nothing, tag)
        Dim app = New WebApp().Login()
        Step1(app, "Email", tag)
        ' btnExportAll answers with the recipient list as CSV, not a page.
        Dim csv = app.PostBack(F("ddlTemplate", "2", "Criteria_Text1", tag), "btnExportAll")
        Assert.Contains("anna." & tag & "@example.com", csv)
        Assert.Contains("ben." & tag & "@example.com", csv)
        ' The page is reloaded so that the upload postback is made against a fresh form.
        app.Get("EmailMessaging.aspx?TemplateID=2")
        ' The workbook is posted in the FU file field under the name out.xlsx.
        Dim html = app.PostBackFile(F("ddlTemplate", "2", "Criteria_Text1", tag), "btnExclude", "FU", "out.xlsx", ExcludeSheet("EMAIL", "ben." & tag & "@example.com"))
        Assert.Contains("Excluded 1 records!", html)
        ' The whole table is read back, so only the one remaining recipient may be in it.
        Assert.Equal({"anna." & tag & "@example.com"}, WebApp.Query("SELECT EMAIL FROM tblCtc_MiscEmail").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
    End Sub

    <Fact>
    Public Sub M17_SmsExportListsTheMobilesAndAnUploadedFileExcludesOne()
        Dim tag = NewGroup("exs" & Uid())
        NewPerson("Cara " & tag, Nothing, "81000011", tag)
        NewPerson("Dan " & tag, Nothing, "82000022", tag)
        Dim app = New WebApp().Login()
        Step1(app, "SMS", tag)
        Dim csv = app.PostBack(F("ddlTemplate", "2", "Criteria_Text1", tag), "btnExportAll")
        Assert.Contains("81000011", csv)
        Assert.Contains("82000022", csv)
        app.Get("SMSMessaging.aspx?TemplateID=2")
        Dim html = app.PostBackFile(F("ddlTemplate", "2", "Criteria_Text1", tag), "btnExclude", "FU", "out.xlsx", ExcludeSheet("Mobile", "82000022"))
        Assert.Contains("Excluded 1 records!", html)
        ' As in the e-mail case, only the remaining mobile may be left in the table.
        Assert.Equal({"81000011"}, WebApp.Query("SELECT Mobile FROM tblCtc_MiscSMS").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
    End Sub

    <Fact>
    Public Sub M11_M16_RecipientListPagesForwardAndBack()
        Dim tag = NewGroup("pg" & Uid())
        ' Twelve members, named P01 to P12, with mobiles 81001001 to 81001012, so the recipient
        ' list runs past its first page.
        For i = 1 To 12
            NewPerson(String.Format("P{0:00} {1}", i, tag), "p" & i & "." & tag & "@example.com", "8100" & (1000 + i), tag)
        Next
        For Each kind In {"Email", "SMS"}
            Dim app = New WebApp().Login()
            Assert.Contains("P01 " & tag, Step1(app, kind, tag))
            ' The NextPage event target moves to a later page that shows P12 but not P01.
            Dim html = app.PostBack(F("ddlTemplate", "2", "Criteria_Text1", tag), Nothing, "NextPage")
            Assert.Contains("P12 " & tag, html)
            Assert.DoesNotContain("P01 " & tag, html)
            ' PrevPage goes back to the page with P01.
            Assert.Contains("P01 " & tag, app.PostBack(F("ddlTemplate", "2", "Criteria_Text1", tag), Nothing, "PrevPage"))
        Next
    End Sub

    <Fact>
    Public Sub M30_WakeEmailServiceReachesTheServiceOnItsConfiguredPort()
        ' Counts the wake entries the service has logged from the loopback address.
        Dim wakes = Function() Regex.Matches(File.ReadAllText(ServiceLog), " SvcConfig1 WAKE from 127\.0\.0\.1").Count
        Dim before = wakes()
        ' The JSON call wakes the e-mail service, and RetVal -1 is returned.
        Assert.Contains("""RetVal"":-1", New WebApp().Login().Json("wakeemailservice", ""))
        ' Gives the service a moment to write its log line before counting again.
        Threading.Thread.Sleep(300)
        Assert.True(wakes() > before)
    End Sub

    ''' <summary>The __doPostBack target of the command link in the grid row holding the text; "" when no row holds it.</summary>
    Private Shared Function RowCmd(html As String, text As String, cmd As String) As String
        ' Splits the HTML into <tr>...</tr> blocks, using a tempered token so that no match runs
        ' past a row's end. It then takes the first row that contains the text.
        Dim row = Regex.Matches(html, "<tr[^>]*>(?:(?!</tr>)[\s\S])*</tr>").Cast(Of Match)().FirstOrDefault(Function(m) m.Value.Contains(text))
        ' Takes the __doPostBack target of the link whose text is cmd, such as Edit, Update or
        ' Delete.
        Return If(row Is Nothing, "", Regex.Match(row.Value, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">" & cmd & "<").Groups(1).Value)
    End Function

    <Fact>
    Public Sub M03_FollowUpRemindersAreAddedEditedDeletedAndSavedOnSend()
        Dim p = NewPerson("Rem " & Uid(), Nothing, "91230009")
        Dim who = NewPerson("Colleague " & Uid())
        Dim subj = "Remind " & Uid()
        Dim app = New WebApp().Login()
        app.Get("SingleContact.aspx?PID=" & p.Item1)
        app.PostBack(F("ddlType", "SMS"), Nothing, "ddlType")
        ' Adds one reminder for the colleague, picked by the hidden role id, four days ahead, and
        ' returns the page HTML.
        Dim add = Function(msg As String) app.PostBack(F("ddlType", "SMS", "txtRoleID$hfld", CStr(who.Item2), "txtRoleID$txtDisplay", "Colleague", "txtReminderDate", WebApp.DayText(4), "txtReminderTime", "09:00", "ddlRemindVia", "Email", "txtReminderMessage", msg), "btnNewReminder")
        ' A reminder without a picked person is refused.
        Assert.Contains("Please pick a person to add to reminder.", app.PostBack(F("ddlType", "SMS", "txtReminderDate", WebApp.DayText(4)), "btnNewReminder"))
        add("Call back")
        Dim html = add("Drop me")
        ' Deletes the second reminder through its row's Delete link.
        html = app.PostBack(F("ddlType", "SMS"), Nothing, RowCmd(html, "Drop me", "Delete"))
        Assert.DoesNotContain("Drop me", html)
        ' Edit puts the row into edit mode, so its Update link appears.
        html = app.PostBack(F("ddlType", "SMS"), Nothing, RowCmd(html, "Call back", "Edit"))
        ' The Update target begins with the grid row's prefix, e.g. "dgReminders$ctl02". The edit
        ' fields are named under that prefix.
        Dim row = Regex.Match(RowCmd(html, "Call back", "Update"), "^dgReminders\$ctl\d+").Value
        html = app.PostBack(F("ddlType", "SMS", row & "$txtRemindDate", WebApp.DayText(5), row & "$txtRemindTime", "10:30", row & "$ddlVia", "SMS", row & "$txtReminderMsg", "Call back soon"), Nothing, RowCmd(html, "Call back", "Update"))
        ' The grid shows the edited date and time.
        Assert.Contains(WebApp.DayText(5) & " 10:30", html)
        app.PostBack(F("ddlType", "SMS", "txtSubject", subj, "txtMsg", "Hello"), "btnSend")
        app.PostBack(F("ddlType", "SMS", "txtSubject", subj, "txtMsg", "Hello"), "btnSend")   ' a second Send updates the saved reminder
        ' The reminder is saved as its own contact with "Re: " in front of the subject. OContactID
        ' points to the original contact.
        Dim r = WebApp.Query("SELECT C.Medium, C.Message, C.TargetDate, CI.RoleID, C.OContactID FROM tblCtcContact C INNER JOIN tblCtcContactInfo CI ON CI.ContactID = C.ContactID WHERE C.Subject = @p0", "Re: " & subj)
        ' The second Send updated the reminder rather than adding another, so there is one row.
        Assert.Equal(1, r.Rows.Count)
        ' Checks that the saved reminder kept the edited medium, text, date and time and the
        ' colleague's role, and points back to the sent message.
        Assert.Equal({"SMS", "Call back soon", WebApp.DayAt(5, 10, 30).ToString("yyyy-MM-dd HH:mm"), CStr(who.Item2), CStr(Sent(subj).Rows(0)("ContactID"))},
                     {r.Rows(0)(0), r.Rows(0)(1), CDate(r.Rows(0)(2)).ToString("yyyy-MM-dd HH:mm"), CStr(r.Rows(0)(3)), CStr(r.Rows(0)(4))})
    End Sub

    <Fact>
    Public Sub M03_ARefusedUpdateIsShownAndWritesNoReminder()
        Dim p = NewPerson("Rem " & Uid(), "rem@example.com")
        Dim who = NewPerson("Colleague " & Uid())
        Dim subj = "Locked " & Uid()
        Dim app = New WebApp().Login()
        app.Get("SingleContact.aspx?PID=" & p.Item1)
        Dim mail = F("ddlType", "Email", "txtSubject", subj, "txtReplyAdd", "me@example.com", "txtUrlMsg", "http://example.com/", "txtTargetDate", Later, "txtTargetTime", "09:00")
        ' The administrator queues the e-mail that the second login then tries to change.
        app.PostBack(mail, "btnSend")
        Dim user = "ed" & Uid()
        ' NewLogin creates a login for this user name. The next line logs in with the password it
        ' expects.
        GroupsTests.NewLogin(user)
        Dim other = New WebApp().Login(user, "pw12345")   ' may not edit the administrator's record
        ' The second login opens the administrator's record by its CIID.
        other.Get("SingleContact.aspx?PID=" & p.Item1 & "&CIID=" & CInt(Sent(subj).Rows(0)("ContactInfoID")))
        ' A reminder is added in the page. The test then checks that the refused update does not
        ' save it.
        other.PostBack(F("txtRoleID$hfld", CStr(who.Item2), "txtRoleID$txtDisplay", "Colleague", "txtReminderDate", WebApp.DayText(4), "txtReminderTime", "09:00", "ddlRemindVia", "Email", "txtReminderMessage", "Call back"), "btnNewReminder")
        ' The changed subject is how the test would find a reminder contact if one were written.
        mail("txtSubject") = subj & " changed"
        Assert.Contains("You do not have sufficient permission to update this communication record.", other.PostBack(mail, "btnSend"))
        ' No "Re:" contact exists for the changed subject, so the refusal wrote nothing.
        Assert.Equal(0, WebApp.Query("SELECT COUNT(*) FROM tblCtcContact WHERE Subject = @p0", "Re: " & subj & " changed").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub M04_PolledLockKeepsAnotherLoginsCheckoutOffTheRecord()
        Dim app = New WebApp().Login()
        ' Creates a calendar entry for tomorrow, then inserts a checkout row under another id to
        ' make it look held by a different login.
        Dim ev = Function()
                     Dim subj = "Locked " & Uid()
                     app.Get("CalendarDetails.aspx?Date=" & Uri.EscapeDataString(WebApp.DayText(1) & " 10:00"))
                     app.PostBack(F("txtSubject", subj, "dtStart", WebApp.DayText(1) & " 10:00", "dtEnd", WebApp.DayText(1) & " 11:00"), "btnSaveDetails")
                     Dim id = CInt(WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE Subject = @p0", subj).Rows(0)(0))
                     ' The trailing SELECT gives the batch a result set for Query to return.
                     WebApp.Query("INSERT INTO tblCtcTempContact (ContactID, CheckoutID) VALUES (@p0, 999999); SELECT 1", id) ' held by another login
                     Return id
                 End Function
        ' Two records, both held by the other login. Only the first is polled below.
        Dim polled = ev(), lapsed = ev()
        ' Requests the lock page for one record before opening it.
        app.Get("frmCtcLock.aspx?CID=" & polled)
        ' The polled record shows the lock message.
        Assert.Contains("has been locked by", app.Get("CalendarDetails.aspx?CID=" & polled))
        Dim html = app.Get("CalendarDetails.aspx?CID=" & lapsed)
        ' The unpolled record opens for this login without the lock message.
        Assert.DoesNotContain("has been locked by", html)
        Assert.Contains("RefreshLock(300000, " & lapsed & ")", html)
        Assert.Contains("'frmCtcLock.aspx?CID=' + cid", html)
    End Sub

    <Fact>
    Public Sub M10_AddMainHostsTheQuickAddFrameAndItsDuplicateSwitch()
        Dim app = New WebApp().Login()
        Dim html = app.Get("commsMain.aspx")
        ' The quick-add frame loads BasicAddPerson.aspx.
        Assert.Matches("<iframe id=""Mytest_frame"" src=""/draraVel/BasicAddPerson.aspx""", html)
        ' showDuplicates swaps the same frame over to the duplicate check.
        Assert.Contains("function showDuplicates(){document.getElementById('Mytest_frame').src='/draraVel/BasicDuplicateCheck.aspx';}", html)
        Assert.Contains("name=""txtLastName""", app.Get("BasicAddPerson.aspx"))
    End Sub

    <Fact>
    Public Sub M12_UploadWithOtherColumnsIsRefusedAndExcludesNobody()
        Dim tag = NewGroup("exw" & Uid())
        NewPerson("Eve " & tag, "eve." & tag & "@example.com", Nothing, tag)
        Dim app = New WebApp().Login()
        Step1(app, "Email", tag)
        ' The column is headed "Mail" rather than "EMAIL", so the file does not have the expected
        ' columns.
        Dim html = app.PostBackFile(F("ddlTemplate", "2", "Criteria_Text1", tag), "btnExclude", "FU", "out.xlsx", ExcludeSheet("Mail", "eve." & tag & "@example.com"))
        ' The message names the expected columns, ID and EMAIL.
        Assert.Contains("Columns in the file are not in expected format: ID|EMAIL<", html)
        Assert.DoesNotContain("Excluded", html)
        ' The recipient is still on the list.
        Assert.Equal(1, WebApp.Query("SELECT COUNT(*) FROM tblCtc_MiscEmail WHERE EMAIL = @p0", "eve." & tag & "@example.com").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub M11_M15_QueuedMassEmailIsDeliveredAndTheNextSendCanBeMade()
        Dim tag = NewGroup("dlv" & Uid())
        NewPerson("Fay " & tag, "fay." & tag & "@example.com", Nothing, tag)
        Dim app = New WebApp().Login()
        ' The second round checks that after the first delivery the wizard accepts a new send.
        For Each round In {"one", "two"}
            Dim subj = "Round " & round & " " & tag
            Assert.Contains("EmailMessaging info recalculated!", Step1(app, "Email", tag))
            app.PostBack(F("ddlTemplate", "2", "Criteria_Text1", tag), "btnNext")
            ' The first btnSendEmail asks for the confirmation word.
            app.PostBack(F("FromEmail", "news@example.com", "FromName", "News", "Subject", subj, "CommHistLog", "Hist " & tag, "MsgBody", "<p>Hello " & round & "</p>", "TestEmail", "t@example.com"), "btnSendEmail")
            ' Only in round one is a wrong word posted, and the page repeats what to type.
            If round = "one" Then Assert.Contains("To send, enter 'EMAIL' into the box", app.PostBack(F("EmailConfirm", "MAIL"), "btnSendEmail"))
            Assert.Contains("Currently sending " & subj, app.PostBack(F("EmailConfirm", "EMAIL"), "btnSendEmail"))
            Dim html = ""
            For i = 1 To 30 ' the comms service looks for queued messages every 10 seconds
                Threading.Thread.Sleep(1000)
                html = app.Get("EmailMessaging.aspx?TemplateID=2")
                ' The page drops "Currently sending" once the service has processed the queue.
                If Not html.Contains("Currently sending") Then Exit For
            Next
            Assert.DoesNotContain("Currently sending", html)
            ' The group has one member with an e-mail, so row 0 is that recipient.
            Assert.Equal("C", Sent(subj).Rows(0)("Status"))
            ' The Uid in the subject leaves exactly one mail file per round.
            Dim eml = Directory.GetFiles("/tmp/draraVel/mail", "*.eml").Select(Function(x) File.ReadAllText(x)).Single(Function(t) t.Contains("Subject: " & subj))
            Assert.Contains("To: fay." & tag & "@example.com", eml)
            ' Quotes around the display name are optional.
            Assert.Matches("From: ""?News""? <news@example\.com>", eml)
            ' The base64 body after the first blank line decodes to text ending with the posted
            ' HTML.
            Assert.EndsWith("<p>Hello " & round & "</p>", Text.Encoding.UTF8.GetString(Convert.FromBase64String(eml.Substring(eml.IndexOf(vbCrLf & vbCrLf)).Trim())))
        Next
    End Sub
End Class
