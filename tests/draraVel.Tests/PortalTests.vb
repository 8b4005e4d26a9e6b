Imports System.Net
Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>Portal jobs P01–P09: sign-up, verification notice, login, account retrieval, logins, own profile.</summary>
Public Class PortalTests

    Private Shared Function U() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Decoded bodies of the mails in the pickup folder addressed to Address (waits a little for them).</summary>
    Private Shared Function MailTo(address As String, Optional count As Integer = 1) As List(Of String)
        ' Polls up to 20 times, 250 ms apart, so it waits about five seconds at most. If fewer
        ' than count mails turn up it returns what it found, and the caller's Single() or Count
        ' check then fails.
        Dim found As New List(Of String)
        For i = 1 To 20
            ' Every pass rescans the whole folder, so the list is emptied first or a mail found on
            ' an earlier pass would be counted twice.
            found.Clear()
            ' Mails from earlier tests stay in the folder, which is why every address the tests
            ' use carries a unique tag.
            For Each f In Directory.GetFiles("/tmp/draraVel/mail", "*.eml")
                Dim t = File.ReadAllText(f)
                ' Multiline lets ^ match the To header on any line, the escape keeps the dots in
                ' the address literal, and ".*" allows a display name before the address.
                If Not Regex.IsMatch(t, "^To: .*" & Regex.Escape(address), RegexOptions.Multiline Or RegexOptions.IgnoreCase) Then Continue For
                ' The first blank line ends the headers. The remaining pieces are joined with no
                ' separator, so blank lines inside the body are lost, which is enough for the
                ' Contains and regex checks.
                Dim parts = Regex.Split(t, "\r?\n\r?\n")
                Dim body = String.Join("", parts.Skip(1)).Trim()
                ' Base64 bodies are wrapped over several lines, so all whitespace is removed
                ' before decoding. The header is looked for anywhere in the file, not only in the
                ' header block.
                If t.Contains("Content-Transfer-Encoding: base64") Then body = Encoding.UTF8.GetString(Convert.FromBase64String(Regex.Replace(body, "\s", "")))
                found.Add(body)
            Next
            If found.Count >= count Then Exit For
            Threading.Thread.Sleep(250)
        Next
        Return found
    End Function

    ''' <summary>
    ''' Takes the lazily matched text up to the first &lt;/span&gt; after the element with that id,
    ''' with Singleline so the text may span lines, and decodes entities so it compares with plain
    ''' strings. If no element matches, the failed match's group value is an empty string, which P07
    ''' relies on when it checks for an empty label.
    ''' </summary>
    Private Shared Function Span(html As String, id As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(html, "id=""" & id & """[^>]*>(.*?)</span>", RegexOptions.Singleline).Groups(1).Value)
    End Function

    ''' <summary>A person with a personal role (e-mail Email, ID no Key), added on AddNewPerson.aspx, and, through LoginDetails as admin, a login (first tried with the username Taken, when given).</summary>
    Private Shared Function NewPersonWithLogin(tag As String, Optional status As String = "A", Optional taken As String = Nothing) As Integer
        ' Person creation and login setup both need the admin session. AddPerson hands back the
        ' new PersonID, which the tests then look up in the database.
        Dim w = New WebApp().Login()
        ' Every value is built from the tag: ID number "K"+tag and e-mail "pl"+tag+"@ex.com". The
        ' retrieval and profile tests search for or expect exactly these values.
        Dim pid = w.AddPerson(New Dictionary(Of String, String) From {{"txtID", "K" & tag}, {"txtFirstName", "Pat"}, {"txtLastName", "Lo" & tag}, {"txtDisplayName", "Pat Lo" & tag},
            {"txtPEmail", "pl" & tag & "@ex.com"}, {"txtPCity", "Here"}})
        w.Get("LoginDetails.aspx?PID=" & pid)
        ' When a taken username is given, it is posted first and must be refused before the real
        ' save. This tests the duplicate check on create without leaving a login behind.
        If taken IsNot Nothing Then
            w.PostBack(New Dictionary(Of String, String) From {{"txtUsername2", taken}, {"txtPwd2", "pw12345"}, {"txtCfmPwd2", "pw12345"}, {"ddlStatus", status}}, "btnSave")
            Assert.Equal("Username already in use.", Span(w.LastHtml, "lblError"))
        End If
        ' The login that every caller relies on: username "pl"+tag, password pw12345 and the
        ' requested status.
        w.PostBack(New Dictionary(Of String, String) From {{"txtUsername2", "pl" & tag}, {"txtPwd2", "pw12345"}, {"txtCfmPwd2", "pw12345"}, {"ddlStatus", status}}, "btnSave")
        Assert.Contains("Login account create successfully.", w.LastHtml)
        Return pid
    End Function

    ''' <summary>
    ''' Both password fields match, so the form passes validation as it stands. Tests change one
    ''' entry to reach an error path. The title and first name come back later in the welcome mail
    ''' check.
    ''' </summary>
    Private Shared Function SignupForm(email As String, tag As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"Email", email}, {"Password", "secret1"}, {"txtRetypePassword", "secret1"}, {"ddlTitle", "Ms"},
            {"txtFirstName", "Sam"}, {"txtLastName", "Lee" & tag}, {"txtNRIC", "S" & tag}, {"ddlBirthdayDD", "3"}, {"ddlBirthdayMM", "4"}, {"txtBirthdayYY", "1990"}}
    End Function

    <Fact>
    Public Sub P09_PortalLoginSignsInAndAGetSignsOut()
        Dim w As New WebApp()
        w.Get("PortalLogin.aspx")
        ' A wrong password must keep the user on the login page with the status message. Login()
        ' then has to succeed from the same client.
        w.PostBack(New Dictionary(Of String, String) From {{"txtID", "admin"}, {"txtPwd", "wrong"}}, "btnLogin")
        Assert.Equal("Invalid username or password.", Span(w.LastHtml, "lblStatus"))
        w.Login()
        Assert.EndsWith("/MedicHome.aspx", w.LastUrl)   ' signed in; MedicHome.aspx is not in src
        ' The profile page is only reachable while signed in, which sets up the sign-out check
        ' further on.
        w.Get("Profile.2.aspx")
        Assert.EndsWith("/Profile.2.aspx", w.LastUrl)
        w.Get("PortalLogin.aspx")                         ' a GET while signed in signs out
        w.Get("Profile.2.aspx")
        Assert.EndsWith("/PortalLogin.aspx", w.LastUrl)
    End Sub

    <Fact>
    Public Sub P06_SignupReservesLoginStoresFormAndMailsVerificationLink()
        Dim t = U(), email = "su" & t & "@ex.com"
        Dim w As New WebApp()
        w.Get("Signup2.aspx")
        ' A valid sign-up moves straight to the verification notice page.
        w.PostBack(SignupForm(email, t), "btnSignup")
        Assert.EndsWith("/Signup2VerificationNotice.aspx", w.LastUrl)
        ' The inner join on LoginID needs both a login row and a temporary sign-up row; Rows(0)
        ' throws if either is missing. The login is reserved as "V" while the sign-up row stays
        ' "Pending".
        Dim row = WebApp.Query("SELECT L.Status, S.Status AS SStatus, S.Title, S.LastName, S.NRIC, S.BirthdayYY FROM tblSecLogins L INNER JOIN tblSecTmpSignup S ON S.LoginID = L.LoginID WHERE L.Username = @p0", email).Rows(0)
        Assert.Equal("V", row("Status"))
        Assert.Equal("Pending", row("SStatus"))
        Assert.Equal("Lee" & t, row("LastName"))
        Assert.Equal("S" & t, row("NRIC"))
        ' ToString lets the year compare as text whatever type the column returns.
        Assert.Equal("1990", row("BirthdayYY").ToString())
        ' Single() requires exactly one mail to the tagged address, so the sign-up must not send
        ' more than one.
        Dim mail = MailTo(email).Single()
        ' The v value may be any run of characters up to a quote or ampersand; only the link's
        ' shape is checked.
        Assert.Matches("/Portal/Signup3Verification\.aspx\?v=[^""&]+", mail)
    End Sub

    <Fact>
    Public Sub P06_SignupRejectsMismatchedPasswordsAndTakenEmail()
        Dim t = U()
        Dim w As New WebApp()
        w.Get("Signup2.aspx")
        Dim f = SignupForm("mm" & t & "@ex.com", t)
        ' Only the retype field changes, so the password mismatch is the sole reason for the
        ' refusal.
        f("txtRetypePassword") = "other11"
        w.PostBack(f, "btnSignup")
        Assert.Contains("The passwords do not match.", w.LastHtml)
        ' The same client posts the address of an existing account and must get the registered
        ' message.
        w.PostBack(SignupForm("admin@draravel.local", t), "btnSignup")
        Assert.StartsWith("Your email address is already registered with us.", Span(w.LastHtml, "lblMessage"))
        ' The LIKE on the tag covers the mismatched attempt's username, so it proves that neither
        ' refused attempt reserved a login.
        Assert.Equal(0, WebApp.Query("SELECT LoginID FROM tblSecLogins WHERE Username LIKE @p0", "%" & t & "%").Rows.Count)
    End Sub

    <Fact>
    Public Sub P07_TypingTheEmailChecksItWithoutReserving()
        Dim t = U(), email = "pv" & t & "@ex.com"
        Dim w As New WebApp()
        w.Get("Signup2.aspx")
        ' Posted with no button and with "Email" as the third argument, the way an auto-postback
        ' from the field arrives. The address is only checked: the label stays empty and no login
        ' row is created.
        w.PostBack(New Dictionary(Of String, String) From {{"Email", email}}, Nothing, "Email")
        Assert.Equal("", Span(w.LastHtml, "lblMessage"))
        Assert.Equal(0, WebApp.Query("SELECT LoginID FROM tblSecLogins WHERE Username = @p0", email).Rows.Count)
        w.PostBack(New Dictionary(Of String, String) From {{"Email", "admin@draravel.local"}}, Nothing, "Email")
        Assert.StartsWith("Your email address is already registered with us.", Span(w.LastHtml, "lblMessage"))
        ' A second client signs the address up, so the first client's page state is left alone.
        ' Its next check must then report the pending record.
        Dim other As New WebApp()
        other.Get("Signup2.aspx")
        other.PostBack(SignupForm(email, t), "btnSignup")
        w.PostBack(New Dictionary(Of String, String) From {{"Email", email}}, Nothing, "Email")
        Assert.StartsWith("This record is already pending verification.", Span(w.LastHtml, "lblMessage"))
    End Sub

    <Fact>
    Public Sub P08_NoticePageResendsTheVerificationMail()
        Dim t = U(), email = "rs" & t & "@ex.com"
        Dim w As New WebApp()
        w.Get("Signup2.aspx")
        w.PostBack(SignupForm(email, t), "btnSignup")
        ' After the sign-up, w is on the notice page, and its resend button posts back with no
        ' form fields.
        w.PostBack(Nothing, Nothing, "btnResend")
        Assert.Contains("Verification resent to " & email, w.LastHtml)
        ' Two mails are expected: the original and the resent one.
        Assert.Equal(2, MailTo(email, 2).Count)
        Dim fresh As New WebApp()
        ' A new client with no sign-up in its session is sent back to the sign-up form.
        fresh.Get("Signup2VerificationNotice.aspx")
        Assert.EndsWith("/Signup2.aspx", fresh.LastUrl)
    End Sub

    <Fact>
    Public Sub P02_P03_LoginDetailsCreatesThenChangesTheLogin()
        Dim t = U()
        ' Passing "admin" as taken also tests that an existing username is refused on create.
        Dim pid = NewPersonWithLogin(t, "A", "admin")
        ' The person row links to the login it was given. The display name was copied onto that
        ' login, and the new credentials sign in.
        Dim lid = CInt(WebApp.Query("SELECT LoginID FROM tblCtcPersons WHERE PersonID = @p0", pid).Rows(0)(0))
        Assert.Equal("Pat Lo" & t, WebApp.Query("SELECT DispName FROM tblSecLogins WHERE LoginID = @p0", lid).Rows(0)(0))
        Assert.EndsWith("/MedicHome.aspx", New WebApp().Login("pl" & t, "pw12345").LastUrl)

        Dim w = New WebApp().Login()
        w.Get("LoginDetails.aspx?PID=" & pid)
        Assert.Contains("value=""pl" & t & """", w.LastHtml)
        ' Ticking cbxUsername asks for the username to change. An existing username must be
        ' refused here as well.
        w.PostBack(New Dictionary(Of String, String) From {{"cbxUsername", "on"}, {"txtUsername2", "admin"}, {"txtPwd2", "pw99999"}, {"txtCfmPwd2", "pw99999"}, {"ddlStatus", "A"}}, "btnSave")
        Assert.Equal("Username already in use.", Span(w.LastHtml, "lblError"))
        ' The rename is saved together with a new password and status "D".
        w.PostBack(New Dictionary(Of String, String) From {{"cbxUsername", "on"}, {"txtUsername2", "pn" & t}, {"txtPwd2", "pw99999"}, {"txtCfmPwd2", "pw99999"}, {"ddlStatus", "D"}}, "btnSave")
        Assert.Contains("Login account update successfully.", w.LastHtml)
        Dim row = WebApp.Query("SELECT Username, Status FROM tblSecLogins WHERE LoginID = @p0", lid).Rows(0)
        Assert.Equal("pn" & t, row("Username"))
        Assert.Equal("D", row("Status"))
        ' "not active" rather than the invalid-login message shows that the new username and
        ' password were accepted and only the status blocked the sign-in.
        Dim u2 = New WebApp().Login("pn" & t, "pw99999")
        Assert.Equal("This login is not active.", Span(u2.LastHtml, "lblStatus"))
    End Sub

    <Fact>
    Public Sub P04_RetrievalMailsUsernameAndResetLink()
        Dim t = U()
        NewPersonWithLogin(t)
        Dim w As New WebApp()
        w.Get("draraVel/Contacts/EmailRetrieval.aspx")
        Assert.Contains("Enter the e-mail address or ID number", Span(w.LastHtml, "lblMsg"))
        ' With neither box ticked, the page refuses to search, even for a valid ID number.
        w.PostBack(New Dictionary(Of String, String) From {{"txtSearch", "K" & t}}, "btnSearch")
        Assert.Equal("Please tick either one of the above fields.", Span(w.LastHtml, "lblErrMsgs"))
        ' An ID number that does not match any tagged person gives the no-match message.
        w.PostBack(New Dictionary(Of String, String) From {{"chkUserName", "on"}, {"txtSearch", "K1"}}, "btnSearch")
        Assert.Equal("No matching record found.", Span(w.LastHtml, "lblErrMsgs"))
        ' With both boxes ticked, two mails go to the address on file: one with the username and
        ' one with the reset link. MailTo waits for both.
        w.PostBack(New Dictionary(Of String, String) From {{"chkUserName", "on"}, {"chkPwd", "on"}, {"txtSearch", "K" & t}}, "btnSearch")
        Assert.Equal("Your request has been successfully sent to the email address on file.", Span(w.LastHtml, "lblErrMsgs"))
        Dim mails = MailTo("pl" & t & "@ex.com", 2)
        Assert.Contains(mails, Function(m) m.Contains("Your draraVel username is: pl" & t))
        ' The reset link sets a new password, which then signs in.
        w.Get(Regex.Match(String.Join(" ", mails), "https?://[^\s""'<>]*PwdRetrieval\.aspx\?RKey=\w+").Value)
        ' PostBack with no button posts the reset form's two password fields, and the returned
        ' HTML must confirm the change.
        Assert.Contains("Your password has been changed.", w.PostBack(New Dictionary(Of String, String) From {{"pwd", "New" & t}, {"pwd2", "New" & t}}))
        Assert.EndsWith("MedicHome.aspx", New WebApp().Login("pl" & t, "New" & t).LastUrl)
    End Sub

    <Fact>
    Public Sub P05_HopeRetrievalMailsTheUsername()
        Dim t = U()
        NewPersonWithLogin(t)
        Dim w As New WebApp()
        w.Get("EmailRetrieval.2.aspx")
        ' This page searches by e-mail address with only the username box ticked, so exactly one
        ' mail must follow.
        w.PostBack(New Dictionary(Of String, String) From {{"chkUserName", "on"}, {"txtSearch", "pl" & t & "@ex.com"}}, "btnSearch")
        Assert.Equal("Your request has been successfully sent to your registered email.", Span(w.LastHtml, "lblErrMsgs"))
        Assert.Contains("write to membership@", Span(w.LastHtml, "lbldisplay"))
        Assert.Contains("Your draraVel username is: pl" & t, MailTo("pl" & t & "@ex.com").Single())
    End Sub

    <Fact>
    Public Sub P01_OwnProfileShowsAndSavesMyDetails()
        Dim t = U()
        Dim pid = NewPersonWithLogin(t)
        Dim w = New WebApp().Login("pl" & t, "pw12345")
        w.Get("Profile.2.aspx")
        ' The profile form must be filled with the person's own address and last name.
        Assert.Contains("value=""pl" & t & "@ex.com""", w.LastHtml)
        Assert.Contains("value=""Lo" & t & """", w.LastHtml)
        Dim f As New Dictionary(Of String, String) From {{"txtEmail", "bad"}, {"txtIC", "K" & t}, {"ddlTitle", "Dr"}, {"txtFirstName", "Pat"}, {"txtLastName", "Lo" & t},
            {"txtCity", "There"}, {"txtPostalCode", "123456"}, {"txtMobile", "91234567"}, {"ddlBirthdayDD", "5"}, {"ddlBirthdayMM", "6"}, {"txtBirthdayYY", "1980"}}
        ' An invalid address must block the save even though every other field is valid.
        w.PostBack(f, "btnSubmit")
        Assert.Contains("Please enter a valid e-mail address.", w.LastHtml)
        ' The address is corrected and a new password is added, so a second submit saves
        ' everything.
        f("txtEmail") = "new" & t & "@ex.com" : f("txtPassword") = "newpw123" : f("txtRePassword") = "newpw123"
        w.PostBack(f, "btnSubmit")
        ' Title and birth year are stored on the person row, while city and e-mail are stored on
        ' its role row.
        Dim p = WebApp.Query("SELECT Title, BirthdayDD, BirthdayYY FROM tblCtcPersons WHERE PersonID = @p0", pid).Rows(0)
        Assert.Equal("Dr", p("Title"))
        Assert.Equal("1980", p("BirthdayYY").ToString())
        Dim r = WebApp.Query("SELECT City, PostalCode, Mobile, Email1 FROM tblCtcRoles WHERE PersonID = @p0", pid).Rows(0)
        Assert.Equal("There", r("City"))
        Assert.Equal("new" & t & "@ex.com", r("Email1"))
        ' Signing in with the new address and the new password must work after the save.
        Assert.EndsWith("/MedicHome.aspx", New WebApp().Login("new" & t & "@ex.com", "newpw123").LastUrl)
    End Sub

    <Fact>
    Public Sub P06_FollowingTheVerificationLinkActivatesTheLoginAndSendsTheWelcomeMail()
        Dim t = U(), email = "vf" & t & "@ex.com"
        Dim w As New WebApp()
        w.Get("Signup2.aspx")
        w.PostBack(SignupForm(email, t), "btnSignup")
        ' The mail holds the link with &amp; entities, so it is decoded before use.
        Dim link = WebUtility.HtmlDecode(Regex.Match(MailTo(email).Single(), "http://[^""<\s]+/Portal/Signup3Verification\.aspx\?v=[^""<\s]+").Value)
        Dim v As New WebApp()
        ' Cutting at "/Portal/" and skipping its slash turns the absolute link into a relative
        ' path for the client. The appended "x" spoils the v value, which must then be refused.
        v.Get(link.Substring(link.IndexOf("/Portal/") + 1) & "x")
        Assert.Equal("This verification link is not valid or has expired.", Span(v.LastHtml, "lblMessage"))
        ' The intact link opens in a fresh client, so verifying does not depend on the sign-up
        ' session.
        v.Get(link.Substring(link.IndexOf("/Portal/") + 1))
        Assert.StartsWith("Thank you, your account is verified.", Span(v.LastHtml, "lblMessage"))
        ' Joining login, sign-up, person and role returns one row per role of the new person.
        Dim row = WebApp.Query("SELECT L.Status, S.Status AS SStatus, P.DisplayName, P.LastName, R.Email1, P.DefaultRoleID, R.RoleID FROM tblSecLogins L INNER JOIN tblSecTmpSignup S ON S.LoginID = L.LoginID" &
                               " INNER JOIN tblCtcPersons P ON P.LoginID = L.LoginID INNER JOIN tblCtcRoles R ON R.PersonID = P.PersonID WHERE L.Username = @p0", email).Rows
        ' Exactly one row means verification created one person with one role, and that role is
        ' the person's default.
        Assert.Equal(1, row.Count)
        Assert.Equal("A", row(0)("Status"))
        Assert.Equal("Completed", row(0)("SStatus"))
        Assert.Equal("Lee" & t, row(0)("LastName"))
        Assert.Equal(email, row(0)("Email1"))
        Assert.Equal(row(0)("RoleID"), row(0)("DefaultRoleID"))
        ' The welcome mail is the second mail to the address, after the verification mail, and
        ' must greet the person by title and first name.
        Assert.Contains(MailTo(email, 2), Function(m) m.Contains("Welcome to draraVel") AndAlso m.Contains("Ms Sam"))
        ' Following the same link again must be refused, so a link can only be used once.
        v.Get(link.Substring(link.IndexOf("/Portal/") + 1))
        Assert.Equal("This verification link is not valid or has expired.", Span(v.LastHtml, "lblMessage"))
        v.Get("PortalLogin.aspx")
        ' The password given at sign-up now signs in.
        v.PostBack(New Dictionary(Of String, String) From {{"txtID", email}, {"txtPwd", "secret1"}}, "btnLogin")
        Assert.EndsWith("/MedicHome.aspx", v.LastUrl)
    End Sub

    <Fact>
    Public Sub P06_CancelLinkCancelsThePendingSignup()
        Dim t = U(), email = "vc" & t & "@ex.com"
        Dim w As New WebApp()
        w.Get("Signup2.aspx")
        w.PostBack(SignupForm(email, t), "btnSignup")
        ' The ampersand before v may or may not be entity-encoded in the mail. Decoding makes the
        ' match the same either way, and Substring(1) drops the leading slash to give a relative
        ' path.
        Dim link = WebUtility.HtmlDecode(Regex.Match(MailTo(email).Single(), "/Portal/Signup3Verification\.aspx\?Cancel=1&(amp;)?v=[^""<\s]+").Value)
        w.Get(link.Substring(1))
        Assert.Equal("Your sign-up has been cancelled.", Span(w.LastHtml, "lblMessage"))
        ' The sign-up row joined to its login must now be "Cancelled".
        Assert.Equal("Cancelled", WebApp.Query("SELECT S.Status FROM tblSecTmpSignup S INNER JOIN tblSecLogins L ON L.LoginID = S.LoginID WHERE L.Username = @p0", email).Rows(0)(0))
    End Sub

End Class
