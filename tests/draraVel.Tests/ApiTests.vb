Imports System.IO
Imports System.Net

''' <summary>JSON.ashx commands, the SOAP service draraVelAPI.asmx and the small handlers (jobs A01-A42).</summary>
Public Class ApiTests
    ''' <summary>
    ''' JSON.ashx answers mark success with RetVal -1. The tests search the raw reply text for this
    ''' fragment instead of parsing it, so the server must write it with exactly this spacing and
    ''' quoting for every Contains(Ok, ...) check to pass.
    ''' </summary>
    Private Const Ok As String = """RetVal"":-1"

    Private Shared Function U() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Signs up a new person through registernewlogin; returns the PersonID.</summary>
    Private Shared Function Register(app As WebApp, email As String, Optional extra As String = "") As Integer
        ' The extra JSON is spliced in just before the closing brace, so it must begin with a
        ' comma, as A17's ",""Password"":..." does. After asserting success, the PersonID comes
        ' from the first tblCtcRoles row with that Email1; Rows(0) throws when signup made no
        ' role.
        Assert.Contains(Ok, app.Json("registernewlogin", "{""Email1"":""" & email & """,""DisplayName"":""P " & email & """,""FirstName"":""F" & email & """,""LastName"":""L""" & extra & "}"))
        Return CInt(WebApp.Query("SELECT PersonID FROM tblCtcRoles WHERE Email1=@p0", email).Rows(0)(0))
    End Function

    ''' <summary>The decoded text of the mail with this subject sent to the address (it lands as .eml in the pickup folder).</summary>
    Private Shared Function MailTo(address As String, subject As String) As String
        ' Scans every .eml file in the mail pickup folder. The first file whose text holds both
        ' the "To:" and "Subject:" lines wins. Directory order is not fixed, so a reliable match
        ' depends on the address being unique.
        For Each f In Directory.GetFiles("/tmp/draraVel/mail", "*.eml")
            Dim t = File.ReadAllText(f)
            If t.Contains("To: " & address) AndAlso t.Contains("Subject: " & subject) Then
                ' The body starts after the first blank line; +4 skips the CR LF CR LF that ends
                ' the headers.
                Dim body = t.Substring(t.IndexOf(vbCrLf & vbCrLf) + 4).Trim()
                ' When the message mentions base64 anywhere, the trimmed body is decoded as one
                ' base64 block and read as UTF-8, so callers can search the plain text.
                If t.Contains("base64") Then body = Text.Encoding.UTF8.GetString(Convert.FromBase64String(body))
                ' Headers and the decoded body are joined by a line feed, so callers can look for
                ' "To:" lines and body text in one string.
                Return t.Substring(0, t.IndexOf(vbCrLf & vbCrLf)) & vbLf & body
            End If
        Next
        ' No match gives Nothing, and the caller's Assert.Contains on it then fails.
        Return Nothing
    End Function

    ''' <summary>A SOAP 1.1 call of a draraVelAPI.asmx web method, in the app's session.</summary>
    Private Shared Function Soap(app As WebApp, method As String, inner As String) As String
        ' The SOAPAction header and the method element's xmlns are both built from this namespace,
        ' so it has to equal the namespace draraVelAPI.asmx declares.
        Const NS As String = "http://webservices.example/draraVel/draraVelAPI"
        Dim req = CType(WebRequest.Create(WebApp.BaseUrl & "draraVelAPI.asmx"), HttpWebRequest)
        ' Sharing the app's cookie container runs the call in that WebApp's session, e.g. the
        ' admin sign-in made by Login().
        req.Method = "POST" : req.CookieContainer = app.Cookies
        req.ContentType = "text/xml; charset=utf-8"
        ' SOAP 1.1 requires the action to be quoted; here it is the namespace, a slash and the
        ' method name.
        req.Headers.Add("SOAPAction", """" & NS & "/" & method & """")
        ' The inner XML is placed unescaped inside the method element, so callers must pass
        ' XML-safe parameter markup.
        Dim b = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><" & method & " xmlns=""" & NS & """>" & inner & "</" & method & "></soap:Body></soap:Envelope>")
        Using s = req.GetRequestStream() : s.Write(b, 0, b.Length) : End Using
        ' GetResponse throws a WebException for an error status such as a SOAP fault's 500. The
        ' test then fails with that exception rather than an assertion.
        Using r = req.GetResponse(), sr As New StreamReader(r.GetResponseStream())
            Return sr.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Uses a bare WebClient with no cookies, so the endpoint is called with nobody signed in. It
    ''' posts the body as is with the given content type and returns the reply text.
    ''' </summary>
    Private Shared Function Post(path As String, contentType As String, body As String) As String
        Using c As New WebClient()
            c.Headers(HttpRequestHeader.ContentType) = contentType
            Return c.UploadString(WebApp.BaseUrl & path, body)
        End Using
    End Function

    <Fact>
    Public Sub A40_InitModuleReloadsTheSettings()
        ' An anonymous GET must answer exactly "OK", not just contain it.
        Assert.Equal("OK", New WebApp().Get("InitModule.ashx"))
    End Sub

    <Fact>
    Public Sub A01_A02_GroupAndContactTabsCarryTheirKey()
        Dim app = New WebApp().Login()
        ' Each group tab URL carries the GroupID it was asked for.
        Dim g = app.Json("getgrouptabs", "{""GroupID"":1}")
        Assert.Contains(Ok, g) : Assert.Contains("/draraVel/Groups/GroupRoles.aspx?GroupID=1", g)
        ' PID 1 is the seeded administrator; RID 0 and GID 0 mean no role or group is given.
        Dim c = app.Json("getcontacttabs", "{""PID"":1,""RID"":0,""GID"":0}")
        Assert.Contains("""DispName"":""Administrator""", c)
        Assert.Contains("/draraVel/Contacts/LoginDetails.aspx?PID=1", c)
        ' the picker's view button opens ContactViewer.htm?RID=<the picked role>: the viewer lists that role's person's tabs
        Dim email = "viewer" & U() & "@x.test", pid = Register(New WebApp(), email)
        ' Register returns the PersonID, so the new person's RoleID is read separately from the
        ' same Email1 row.
        Dim rid = CInt(WebApp.Query("SELECT RoleID FROM tblCtcRoles WHERE Email1=@p0", email).Rows(0)(0))
        ' The regex reads the viewer path from TestPicker.aspx's window.open script, where &#39;
        ' is the HTML-encoded apostrophe. Group 1 captures the path up to "RID=", so the test
        ' follows the same URL the picker's view button builds. If that markup changes, the
        ' capture is "" and the viewer call fails.
        Dim view = Regex.Match(app.Get("TestPicker.aspx"), "window\.open\(&#39;/draraVel/(draraVel/Contacts/ContactViewer\.htm\?RID=)&#39;\+escape\(actb_draraVelPickerACTB1_actb\.GetValue\(\)\)").Groups(1).Value
        ' The role's ID is appended to the captured path, just as the button appends the picked
        ' value.
        Dim v = app.ViewerJson(view & rid)
        Assert.Contains("""DispName"":""P " & email & """", v)
        Assert.Contains("/draraVel/Contacts/PersonDetails.aspx?PID=" & pid & """", v)
    End Sub

    <Fact>
    Public Sub A03_A04_A05_GroupRolePermissionsRolesAndSearch()
        Dim app = New WebApp().Login()
        ' As the signed-in admin on group 1, adding a group role is allowed and Admin heads the
        ' assignable roles.
        Dim p = app.Json("getgrouprolepermissions", "{""GroupID"":1}")
        Assert.Contains("""CanAddGroupRole"":true", p) : Assert.Contains("""AllowedRoleAssgn"":[""Admin""", p)
        ' Each group role comes as a pair of role name and tag name, and the tag is the
        ' organisation name followed by the role in parentheses. A21 and A38 check the same
        ' naming.
        Assert.Contains("[""Member"",""ORG1 (Member)""]", app.Json("getgrouproles", "{""GroupID"":1}"))
        ' The search body is a bare JSON string, not an object. Both the draraVel and ORG1 Admin
        ' tags match "Adm".
        Assert.Contains("""draraVel (Admin)"",""ORG1 (Admin)""", app.Json("searchgrouproles", """Adm"""))
    End Sub

    <Fact>
    Public Sub A06_SignUpCreatesPersonLoginTagAndWelcomeMail()
        Dim app As New WebApp(), email = "su" & U() & "@ex.test"
        Dim pid = Register(app, email)
        ' The login's Username is the signup email itself, and a new login starts with status "A".
        Dim login = WebApp.Query("SELECT L.LoginID, L.Status FROM tblSecLogins L INNER JOIN tblCtcPersons P ON P.LoginID=L.LoginID WHERE P.PersonID=@p0 AND L.Username=@p1", pid, email)
        Assert.Equal("A", login.Rows(0)("Status"))
        ' Signup tags the new role with Portal Members exactly once.
        Assert.Equal(1, WebApp.Query("SELECT COUNT(*) FROM tblCtcRoleTags T INNER JOIN tblCtcRoles R ON R.RoleID=T.RoleID WHERE R.PersonID=@p0 AND T.TagName='Portal Members'", pid).Rows(0)(0))
        Dim mail = MailTo(email, "Welcome to draraVel")
        Assert.Contains("Your login: " & email, mail)
        ' the same address again is refused with the existing login
        Assert.Contains("Email already exists", app.Json("registernewlogin", "{""Email1"":""" & email & """,""DisplayName"":""x""}"))
    End Sub

    <Fact>
    Public Sub A06_SignUpOfAListedAddressKeepsThePersonAndAnswersOnce()
        Dim app As New WebApp(), email = "sl" & U() & "@ex.test"
        Assert.Contains("""success""", app.Json("subscribemailinglist", "{""Email1"":""" & email & """,""DisplayName"":""ML"",""FirstName"":""Kim""}"))
        ' Signing up that listed address succeeds, and the reply begins directly with the success
        ' object.
        Assert.StartsWith("{""d"":{""RetVal"":-1,""RetMsg"":""Signup Success", app.Json("registernewlogin", "{""Email1"":""" & email & """,""DisplayName"":""Bo Tan"",""FirstName"":""Bo""}"))
        ' The person made by the subscription is reused: its FirstName stays the subscription's
        ' value, not the one sent at signup.
        Assert.Equal("Kim", WebApp.Query("SELECT P.FirstName FROM tblCtcPersons P INNER JOIN tblCtcRoles R ON R.PersonID=P.PersonID WHERE R.Email1=@p0", email).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub A07_SmsSignUpQueuesTheCredentialsBySms()
        Dim app As New WebApp(), user = "sms" & U()
        ' The username is "sms" plus eight characters, 11 in all, so Mobile is "9" & 11 & "1234" =
        ' "9111234". The {{Username}} and {{Password}} placeholders in Message are filled before
        ' the SMS is queued.
        Dim r = app.Json("registernewloginsms", "{""Username"":""" & user & """,""Email1"":""" & user & "@ex.test"",""DisplayName"":""S " & user & """,""Mobile"":""9" & user.Length & "1234"",""Message"":""Hi {{Username}}/{{Password}}""}")
        Assert.Contains("confirmation SMS", r)
        ' The LIKE pattern fixes the username and lets any password follow the slash. Exactly one
        ' queued SMS proves the message was sent once.
        Dim m = WebApp.Query("SELECT Message FROM tblCtcContact WHERE Medium='SMS' AND Message LIKE @p0", "Hi " & user & "/%")
        Assert.Equal(1, m.Rows.Count)
        ' A second signup with the same username is refused, even without an email.
        Assert.Contains("A similar username already exists", app.Json("registernewloginsms", "{""Username"":""" & user & """,""DisplayName"":""x""}"))
    End Sub

    <Fact>
    Public Sub A08_CheckForExistingLogin()
        Dim app As New WebApp()
        ' The seeded admin username counts as an existing email. A fresh address gets RetVal -1,
        ' and an empty one gets a prompt to fill it in.
        Assert.Contains("Email already exists", app.Json("checkforexistinglogin", "{""UserName"":""admin""}"))
        Assert.Contains(Ok, app.Json("checkforexistinglogin", "{""UserName"":""n" & U() & "@ex.test""}"))
        Assert.Contains("Please fill in Email Address", app.Json("checkforexistinglogin", "{""UserName"":""""}"))
    End Sub

    <Fact>
    Public Sub A09_A10_MyDetailsAndAContactsDetails()
        Dim app = New WebApp().Login()
        ' An empty body is enough, because the session identifies the login.
        Assert.Contains("admin@draravel.local", app.Json("getcurrentlogindetails", ""))
        Dim email = "gd" & U() & "@ex.test", pid = Register(app, email)
        Assert.Contains(email, app.Json("getentitydetails", "{""PersonID"":" & pid & "}"))
        ' Asking for an organisation with a person's ID finds nothing, and PersonID 0 is reported
        ' as an unknown contact.
        Assert.Contains("Record not found", app.Json("getentitydetails", "{""PersonID"":" & pid & ",""PickerType"":""PickOrganisation""}"))
        Assert.Contains("Contact not found", app.Json("getentitydetails", "{""PersonID"":0}"))
    End Sub

    <Fact>
    Public Sub A12_A13_A20_UpdateMyProfileAContactAndFromAFieldList()
        Dim app = New WebApp().Login(), tag = U()
        ' The signed-in admin is PersonID 1, so a self-update writes that person's Remarks.
        Assert.Contains("""Updated""", app.Json("updatecurrentlogindetails", "{""Remarks"":""self " & tag & """}"))
        Assert.Equal("self " & tag, WebApp.Query("SELECT Remarks FROM tblCtcPersons WHERE PersonID=1").Rows(0)(0))
        Dim pid = Register(app, "up" & tag & "@ex.test")
        Assert.Contains("""Updated""", app.Json("updateentitydetails", "{""PersonID"":" & pid & ",""FirstName"":""Ann" & tag & """,""City"":""Oslo""}"))
        ' This command takes a list of FieldName/FieldData pairs. The PersonID is itself one of
        ' the pairs, and every value is sent as a string.
        Assert.Contains("""Updated""", app.Json("updatepersondetails", "[{""FieldName"":""PersonID"",""FieldData"":""" & pid & """},{""FieldName"":""LastName"",""FieldData"":""Lee""},{""FieldName"":""Tel1"",""FieldData"":""6100""}]"))
        Dim row = WebApp.Query("SELECT P.FirstName, P.LastName, R.City, R.Tel1 FROM tblCtcPersons P INNER JOIN tblCtcRoles R ON R.PersonID=P.PersonID WHERE P.PersonID=@p0", pid).Rows(0)
        Assert.Equal("Ann" & tag, row("FirstName")) : Assert.Equal("Lee", row("LastName"))
        Assert.Equal("Oslo", row("City")) : Assert.Equal("6100", row("Tel1"))
    End Sub

    <Fact>
    Public Sub A14_A15_A23_A24_CustomFieldsListSaveAndRead()
        Dim app = New WebApp().Login(), pid = Register(app, "cf" & U() & "@ex.test")
        ' The field list includes "Membership Type" with the type value 6.
        Assert.Contains("""Membership Type"",6", app.Json("loadfields", "{""PID"":" & pid & "}"))
        ' An unknown field in the list is skipped without failing the update, as the absence of
        ' NoSuchField below confirms.
        Assert.Contains("""Updated""", app.Json("insertupdateotherdetails", "{""PersonID"":" & pid & ",""OtherDetails"":[""Notes:hello"",""NoSuchField:x""]}"))
        ' changing the value updates the field's one row
        Assert.Contains("""Updated""", app.Json("insertupdateotherdetails", "{""PersonID"":" & pid & ",""OtherDetails"":[""Notes:bye""]}"))
        ' Saving role data twice for the same field keeps only the latest value, so S1 must be
        ' gone after S2 is saved.
        Assert.Contains("Role data updated", app.Json("insupdroledata", "{""PID"":" & pid & ",""RoleDataDetails"":[{""FieldName"":""NRIC"",""FieldData"":""S1""}]}"))
        Assert.Contains("Role data updated", app.Json("insupdroledata", "{""PID"":" & pid & ",""RoleDataDetails"":[{""FieldName"":""NRIC"",""FieldData"":""S2""}]}"))
        Dim r = app.Json("getentityotherdetails", "{""PersonID"":" & pid & "}")
        ' The absence of "hello" shows the second insertupdateotherdetails replaced the Notes
        ' value instead of adding a row.
        Assert.Contains("""Notes"",""bye""", r) : Assert.Contains("""NRIC"",""S2""", r)
        Assert.DoesNotContain("NoSuchField", r) : Assert.DoesNotContain("""S1""", r) : Assert.DoesNotContain("hello", r)
    End Sub

    <Fact>
    Public Sub A25_DemographicColumnsOnlyFromTheFixedList()
        Dim app = New WebApp().Login(), pid = Register(app, "dm" & U() & "@ex.test")
        ' The lowercase field names race and exclusion are mapped onto the person columns Race and
        ' ExclusionList.
        Assert.Contains("Entity other data updated", app.Json("insupdentityotherdata", "{""PID"":" & pid & ",""RoleDataDetails"":[{""FieldName"":""race"",""FieldData"":""R1""},{""FieldName"":""exclusion"",""FieldData"":""E1""}]}"))
        Dim p = WebApp.Query("SELECT Race, ExclusionList FROM tblCtcPersons WHERE PersonID=@p0", pid).Rows(0)
        Assert.Equal("R1", p("Race")) : Assert.Equal("E1", p("ExclusionList"))
        ' A list holding only unknown names updates nothing and says so.
        Assert.Contains("No recognized fields for update.", app.Json("insupdentityotherdata", "{""PID"":" & pid & ",""RoleDataDetails"":[{""FieldName"":""shoe"",""FieldData"":""x""}]}"))
    End Sub

    <Fact>
    Public Sub A16_QuickContactSearch()
        Dim app = New WebApp().Login(), tag = U()
        Register(app, "qs" & tag & "@ex.test")
        ' The tag appears in the registered email, so a search on the tag alone finds the new
        ' contact.
        Dim r = app.Json("getcontactlist", "{""SearchText"":""" & tag & """,""NoOfRows"":5}")
        Assert.Contains(Ok, r) : Assert.Contains("""qs" & tag & "@ex.test""", r)
        ' A non-numeric NoOfRows gives the generic error reply rather than an empty list.
        Assert.Contains("An error has occurred", app.Json("getcontactlist", "{""SearchText"":""" & tag & """,""NoOfRows"":""many""}"))
    End Sub

    <Fact>
    Public Sub A17_ResetPasswordMailsTheResetLink()
        Dim app As New WebApp(), email = "rp" & U() & "@ex.test"
        ' A password is passed through Register's extra JSON, starting with a comma.
        Register(app, email, ",""Password"":""pw" & U() & """")
        Assert.Contains("password sent", app.Json("resetpassword", "{""Email"":""" & email & """}"))
        Dim mail = MailTo(email, "Reset your draraVel password")
        ' The reset mail greets by the DisplayName Register set, "P " followed by the email.
        Assert.Contains("Dear P " & email, mail)
        ' The link holds a word-character reset key followed by Cancel=1.
        Assert.Matches("RKey=\w+&Cancel=1", mail)
        ' an unknown address is told so
        Assert.Contains("Unable to send password", app.Json("resetpassword", "{""Email"":""none" & U() & "@ex.test""}"))
    End Sub

    <Fact>
    Public Sub A18_A19_SubscribeThenUnsubscribe()
        Dim app As New WebApp(), email = "ml" & U() & "@ex.test"
        Assert.Contains("""success""", app.Json("subscribemailinglist", "{""Email1"":""" & email & """,""DisplayName"":""ML""}"))
        Assert.Contains("""success""", app.Json("unsubscribemailinglist", "{""Email"":""" & email & """}"))
        Dim tags = WebApp.Query("SELECT T.TagName FROM tblCtcRoleTags T INNER JOIN tblCtcRoles R ON R.RoleID=T.RoleID WHERE R.Email1=@p0 ORDER BY T.TagName", email)
        ' Unsubscribing keeps the Mailing List tag and adds Unsubscribed. The query orders the
        ' tags by name, so the array order is fixed.
        Assert.Equal({"Mailing List", "Unsubscribed"}, tags.Rows.Cast(Of Data.DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' an address already unsubscribed is answered as done
        Assert.Contains("""success""", app.Json("unsubscribemailinglist", "{""Email"":""" & email & """}"))
    End Sub

    <Fact>
    Public Sub A21_CreateGroupRoleWithSecurityGroup()
        Dim app = New WebApp().Login(), role = "R" & U()
        ' The new role's tag on group 1 is "ORG1 (" & role & ")". With NewSecGroup set, a security
        ' group of the given name is created too.
        Assert.Contains("Group role created successfully.", app.Json("creategrouprole2", "{""GroupID"":1,""RoleName"":""" & role & """,""NewSecGroup"":true,""SecGroupName"":""SG " & role & """}"))
        Assert.Equal(1, WebApp.Query("SELECT COUNT(*) FROM tblCtcGroupRoles WHERE GroupID=1 AND TagName=@p0", "ORG1 (" & role & ")").Rows(0)(0))
        ' The tag and the security group are linked through a row of tblCtcTagNamesSecurityMod.
        Assert.Equal(1, WebApp.Query("SELECT COUNT(*) FROM tblCtcTagNamesSecurityMod M INNER JOIN tblSecGroups G ON G.SecGroupID=M.SecGroupID WHERE M.TagName=@p0 AND G.SecGroupName=@p1", "ORG1 (" & role & ")", "SG " & role).Rows(0)(0))
        ' A different role name that asks for the same security group name is refused.
        Assert.Contains("already exists a same security group", app.Json("creategrouprole2", "{""GroupID"":1,""RoleName"":""X" & role & """,""NewSecGroup"":true,""SecGroupName"":""SG " & role & """}"))
    End Sub

    <Fact>
    Public Sub A22_AddressFromPostalCode()
        ' No sign-in is needed. The address parts come back as JSON embedded inside a string,
        ' which is why the expected quotes are backslash-escaped.
        Dim r = New WebApp().Json("getaddressfrompostalcode", "{""Country"":""Singapore"",""PostalCode"":""018956""}")
        Assert.Contains(Ok, r) : Assert.Contains("\""AddrP1\"":\""10\""", r) : Assert.Contains("\""AddrP2\"":\""Bayfront Avenue\""", r) : Assert.Contains("\""AddrP3\"":\""Marina Bay Sands\""", r)
    End Sub

    <Fact>
    Public Sub A26_CommunicationLogAgainstAProject()
        Dim app = New WebApp().Login(), pj = "PJ001", t = U()
        ' Success here is an empty reply, not a RetVal object.
        Assert.Equal("", app.Json("createcommlog", "{""Medium"":""Tel"",""Content"":""Called " & t & """,""ProjectID"":""" & pj & """}"))
        Dim c = WebApp.Query("SELECT C.Subject, C.Message, I.RoleID FROM tblCtcContact C INNER JOIN tblCtcContactInfo I ON I.ContactID=C.ContactID WHERE C.ProjectID=@p0 AND C.Message=@p1", pj, "Called " & t).Rows(0)
        ' The Subject is "Communication via " followed by the medium, and the contact info row is
        ' recorded against RoleID 1.
        Assert.Equal("Communication via Tel", c("Subject")) : Assert.Equal("Called " & t, c("Message")) : Assert.Equal(1, c("RoleID"))
    End Sub

    <Fact>
    Public Sub A27_A28_A29_A30_PhotoInfoWakeServicesAndGroupCache()
        Dim app = New WebApp().Login()
        ' For person 1 the photo info's RetData is the string "-1".
        Assert.Contains("""RetData"":""-1""", app.Json("getentityphotoinfo", "{""PersonID"":1}"))
        Assert.Contains(Ok, app.Json("wakeemailservice", ""))
        Assert.Contains(Ok, app.Json("wakesmsservice", ""))
        Assert.Contains(Ok, app.Json("cleargroupcache", "{""GroupID"":1}"))
        ' GroupID 0 is rejected with a message instead of a success.
        Assert.Contains("Unable to clear cache for GroupID", app.Json("cleargroupcache", "{""GroupID"":0}"))
    End Sub

    <Fact>
    Public Sub A32_A33_A34_A35_SoapCreatePersonRoleTagAndField()
        Dim app = New WebApp().Login(), n = "Soap" & U()
        ' The new PersonID is parsed from the result element. The empty strError element fills the
        ' error parameter. If the element is missing, the capture is "" and CInt throws.
        Dim pid = CInt(Regex.Match(Soap(app, "WSCreatePersonContact", "<FirstName>" & n & "</FirstName><LastName>Api</LastName><DisplayName>" & n & " Api</DisplayName><TemplateID>Default</TemplateID><strError/>"), "<WSCreatePersonContactResult>(\d+)<").Groups(1).Value)
        Assert.True(pid > 0)
        ' The role is created for that PersonID, and its RoleID is read from the result the same
        ' way.
        Dim rid = CInt(Regex.Match(Soap(app, "WSCreateRoleContact", "<iPersonID>" & pid & "</iPersonID><Organisation>Org " & n & "</Organisation><Email1>" & n & "@org.test</Email1><strError/>"), "<WSCreateRoleContactResult>(\d+)<").Groups(1).Value)
        Assert.Equal(pid, WebApp.Query("SELECT PersonID FROM tblCtcRoles WHERE RoleID=@p0", rid).Rows(0)(0))
        ' The pattern accepts only a positive integer result, so 0 or a negative reply fails each
        ' of these calls.
        Assert.Matches("Result>[1-9]\d*<", Soap(app, "WSCreateNewTag", "<TagName>T" & n & "</TagName>"))
        ' The new field is created with FieldType 4.
        Assert.Matches("Result>[1-9]\d*<", Soap(app, "WSCreateNewField", "<FieldName>F" & n & "</FieldName><FieldType>4</FieldType>"))
        Assert.Matches("Result>[1-9]\d*<", Soap(app, "WSAddRoleTags", "<RoleID>" & rid & "</RoleID><TagName>T" & n & "</TagName>"))
        Assert.Matches("Result>[1-9]\d*<", Soap(app, "WSAddRoleData", "<RoleID>" & rid & "</RoleID><FieldName>F" & n & "</FieldName><FieldData>v1</FieldData>"))
        Assert.Equal("v1", WebApp.Query("SELECT FieldData FROM tblCtcRoleData WHERE RoleID=@p0 AND FieldName=@p1", rid, "F" & n).Rows(0)(0))
        Assert.Equal(1, WebApp.Query("SELECT COUNT(*) FROM tblCtcRoleTags WHERE RoleID=@p0 AND TagName=@p1", rid, "T" & n).Rows(0)(0))
        ' the duplicate check finds the new contact (False = not good for insert) and lists it
        Assert.Contains("<WSIsPotentialDuplicateResult>false<", Soap(app, "WSIsPotentialDuplicate", "<FirstName>" & n & "</FirstName><LastName>Api</LastName><DisplayName>" & n & " Api</DisplayName>"))
        ' The method takes a DataSet parameter, so DS carries an empty DataSet schema and an empty
        ' diffgram for the service to read. The reply must list the new person.
        Dim ds = Soap(app, "WSGetPotentialDuplicate", "<DS><xs:schema id=""NewDataSet"" xmlns="""" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:msdata=""urn:schemas-microsoft-com:xml-msdata""><xs:element name=""NewDataSet"" msdata:IsDataSet=""true""><xs:complexType><xs:choice minOccurs=""0"" maxOccurs=""unbounded""/></xs:complexType></xs:element></xs:schema><diffgr:diffgram xmlns:msdata=""urn:schemas-microsoft-com:xml-msdata"" xmlns:diffgr=""urn:schemas-microsoft-com:xml-diffgram-v1""/></DS>")
        Assert.Contains("<PersonID>" & pid & "</PersonID>", ds)
    End Sub

    <Fact>
    Public Sub A36_DownloadTheSavedEmlOfACommunication()
        Dim app As New WebApp(), email = "eml" & U() & "@ex.test"
        Register(app, email)
        ' Registering sends a welcome mail. First throws if no .eml file addressed to the new
        ' person exists.
        Dim f = Directory.GetFiles("/tmp/draraVel/mail", "*.eml").First(Function(x) File.ReadAllText(x).Contains("To: " & email))
        Dim cid = WebApp.Query("SELECT C.ContactID FROM tblCtcContact C INNER JOIN tblCtcContactInfo I ON I.ContactID=C.ContactID WHERE I.ContactedVia=@p0", email).Rows(0)(0)
        ' Pointing the contact's URL at the saved file is what the handler reads to find the mail.
        WebApp.Query("UPDATE tblCtcContact SET URL=@p0 WHERE ContactID=@p1", f, cid) ' as the mail service records the saved .eml
        Assert.Equal("No file found.", app.Get("GetCommsEmail.ashx?ContactID=" & cid)) ' nobody signed in
        ' Once the same WebApp is signed in, the handler returns the saved mail's text.
        Assert.Contains("To: " & email, app.Login().Get("GetCommsEmail.ashx?ContactID=" & cid))
        ' ContactID 0 matches no contact and gets the same answer as an anonymous request.
        Assert.Equal("No file found.", app.Get("GetCommsEmail.ashx?ContactID=0"))
    End Sub

    <Fact>
    Public Sub A37_GroupRolePickerTypeAhead()
        Dim app As New WebApp(), email = "gp" & U() & "@ex.test"
        Dim pid = Register(app, email)
        ' The call is anonymous. The type-ahead text is the display name Register set, and
        ' NumberOfItems is 0.
        Dim r = Post("GroupRolePicker.asmx/GetPersonalRoleActive", "application/json; charset=utf-8", "{""context"":{""Text"":""P " & email & """,""NumberOfItems"":0}}")
        Dim rid = WebApp.Query("SELECT RoleID FROM tblCtcRoles WHERE PersonID=@p0", pid).Rows(0)(0)
        ' Each suggestion's Value is the RoleID written as a string.
        Assert.Contains("""Value"":""" & rid & """", r)
        ' GetDescription takes a numeric RoleID and answers with the role's display name.
        Assert.Contains("P " & email, Post("GroupRolePicker.asmx/GetDescription", "application/json; charset=utf-8", "{""RoleID"":" & rid & "}"))
    End Sub

    <Fact>
    Public Sub A38_AddRoleToAGroupPopup()
        Dim app = New WebApp().Login(), role = "Pop" & U()
        ' The popup for group 1 is loaded before the postbacks to it.
        app.Get("AddRoles.aspx?GID=1")
        Assert.Contains("You have successfully created a role", app.PostBack(New Dictionary(Of String, String) From {{"txtRoleName", role}}, "btnAdd"))
        ' The role's tag is built from group 1's organisation name, as in A21.
        Assert.Equal("ORG1 (" & role & ")", WebApp.Query("SELECT TagName FROM tblCtcGroupRoles WHERE GroupID=1 AND RoleName=@p0", role).Rows(0)(0))
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"txtRoleName", ""}}, "btnAdd")
        ' An empty role name produces no alert script in the reply.
        Assert.DoesNotContain("alert(", html)
    End Sub

    <Fact>
    Public Sub A31_A39_A42_EmptyPagesAndDispatcherServe()
        Dim app As New WebApp()
        ' These pages render a form even with nobody signed in.
        Assert.Contains("<form", app.Get("CGProfile.aspx"))
        Assert.Contains("<form", app.Get("Test1.aspx"))
        ' Any Action value gets an empty reply from the session handler.
        Assert.Equal("", app.Get("JSONSessionRW.ashx?Action=any"))
    End Sub
End Class
