' Handles a sign-up form: on submit it validates the page, checks that the email, optional ID and
' username are free, reserves a login in pending-verification status, stores the request in a
' temporary signup table, sends a verification email and redirects to the notice page. CheckValid
' does the checks and, when asked, the reservation. DoSignup writes the temporary row and deletes
' both rows if a later step fails. The session value VerifyLoginID carries the reserved login to
' the notice page, and CheckValid also sets it when it finds an existing pending signup for the
' same username.
Imports System.Web.UI.WebControls

Public Class Signup
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' Lists are filled only on first load, so postbacks don't refill them.
        If Not IsPostBack Then
            InitPage()
        End If
        ' Cleared on every load so a message shows only for the request that set it.
        lblMessage.Text = ""
    End Sub

    Private Sub InitPage() 'Before Page display

        PG_PopulateListItems(Me.Controls) 'Populate selection lists (DropList, CheckBoxList, RadioList)
    End Sub
    Protected Sub btnSignup_Click(sender As Object, e As System.EventArgs) Handles btnSignup.Click
        DoSignup()
    End Sub
    ''' <summary>
    ''' Returns True when the entry may proceed, otherwise sets ErrMsg and returns False; checks run
    ''' in order: email blank, email in use, ID in use, username blank, username taken. The ByRef
    ''' outputs hand the trimmed values back to the caller. With ReserveLoginID True it also creates
    ''' the login and returns whether a positive LoginID came back.
    ''' </summary>
    Private Function CheckValid(ByRef ErrMsg As String, Optional ReserveLoginID As Boolean = False, Optional ByRef LoginID As Integer = 0, Optional ByRef NameUsed As String = "", Optional ByRef EmailUsed As String = "", Optional ByRef IDUsed As String = "", Optional ByRef UsernameUsed As String = "", Optional ByRef PasswordUsed As String = "") As Boolean
        ' Username and ID fields are optional on the form; without a Username field the email
        ' doubles as the username, which also picks the email-worded error texts.
        Dim UsernameField As TextBox = Me.Page.FindControl("Username")
        Dim IDField As TextBox = Me.Page.FindControl("ID")
        Dim NameField As TextBox = Nothing
        Dim SQL As String
        Dim iRoleID As Integer
        Dim UsernameByEmail As Boolean
        EmailUsed = Trim(Me.Email.Text)
        If UsernameField IsNot Nothing Then
            UsernameUsed = Trim(UsernameField.Text)
            UsernameByEmail = False
        Else
            UsernameUsed = EmailUsed
            UsernameByEmail = True
        End If
        If Len(EmailUsed) <= 0 Then
            ErrMsg = EmailBlank
            Return False
        End If
        'Check in use?
        SQL = "SELECT TOP 1 RoleID FROM tblCtcRoles WHERE Email1=" & SQLQuotes(EmailUsed, DBType.DBStringN) & " OR Email2=" & SQLQuotes(EmailUsed, DBType.DBStringN)
        ' A match in either email column counts as in use; a null result becomes 0.
        iRoleID = NZInt(ExecSQLScalar(SQL), 0)
        If iRoleID > 0 Then
            ErrMsg = EmailInUse
            Return False
        End If
        If IDField IsNot Nothing Then
            IDUsed = Trim(IDField.Text)
            If Len(IDUsed) > 0 Then
                SQL = "SELECT TOP 1 PersonID FROM tblCtcPersons WHERE EntityKey=" & SQLQuotes(IDUsed, DBType.DBStringN)
                iRoleID = NZInt(ExecSQLScalar(SQL), 0)
                If iRoleID > 0 Then
                    ErrMsg = IDInUse
                    Return False
                End If
            End If
        End If
        If Len(UsernameUsed) <= 0 Then
            ErrMsg = IIf(UsernameByEmail, EmailBlank, UsernameBlank)
            Return False
        End If
        ' For a taken username, a login still in status V with an unexpired temporary signup row
        ' is treated as this person's pending signup: its ID goes to LoginID and the session, and
        ' a pending message replaces the in-use one.
        If Not IGWebAppSecure.Main.IsValidUsername(UsernameUsed) Then
            'Check if by same email address, still within expiry of tblTmpSignup and status V then we resend and keep them there
            SQL = "SELECT S.LoginID FROM tblSecLogins S INNER JOIN tblSecTmpSignup T ON S.LoginID=T.LoginID WHERE S.Status='V' AND T.ExpiryDate>=GETDATE() AND S.Username=" & SQLQuotes(UsernameUsed, DBType.DBStringN)
            LoginID = NZInt(ExecSQLScalar(SQL), 0)
            If LoginID > 0 Then
                'This is pending verification
                Session("VerifyLoginID") = LoginID
                ErrMsg = PendingVerification
                Return False
            End If
            ErrMsg = IIf(UsernameByEmail, EmailInUse, UsernameInUse)
            Return False
        End If
        If ReserveLoginID Then
            ' The stored name falls back through the DisplayName, Name and FirstName controls,
            ' then the email.
            NameField = Me.Page.FindControl("DisplayName")
            If NameField IsNot Nothing Then
                NameUsed = Trim(NameField.Text)
            Else
                NameField = Me.Page.FindControl("Name")
                If NameField IsNot Nothing Then
                    NameUsed = Trim(NameField.Text)
                Else
                    NameField = Me.Page.FindControl("FirstName")
                    If NameField IsNot Nothing Then
                        NameUsed = Trim(NameField.Text)
                    Else
                        NameUsed = EmailUsed
                    End If
                End If
            End If
            NameField = Nothing 'Reset
            NameField = Me.Page.FindControl("Password")
            If NameField IsNot Nothing Then
                PasswordUsed = Trim(NameField.Text)
            End If
            ' With no Password field or a blank entry, an 8-character random password is generated
            ' so the login can still be created.
            If Len(PasswordUsed) <= 0 Then
                PasswordUsed = IGWebAppSecure.Main.GenRandomPassword(8)
            End If
            ModuleLog("Signup.aspx Reserving Username:" & UsernameUsed & " Name:" & NameUsed, SeverityLvl.DebugInfo)
            ' AddNewUser may fill ErrMsg; the result of the whole check is whether it returned a
            ' positive ID.
            LoginID = IGWebAppSecure.Main.AddNewUser(UsernameUsed, NameUsed, "V", PasswordUsed, "", ErrMsg) 'Create Login as Pending Verification (V)
            ModuleLog("Signup.aspx LoginID Reserved:" & CStr(LoginID) & IIf(Len(ErrMsg) > 0, "Err: " & ErrMsg, ""), SeverityLvl.DebugInfo)
            Return (LoginID > 0)
        End If
        Return True
    End Function
    Private Function DoSignup() As Boolean
        DoSignup = False
        ' Reset so an ID from an earlier attempt isn't carried to the notice page.
        Session("VerifyLoginID") = 0
        Me.Page.Validate()
        vsThisPage.ShowSummary = Not (Me.Page.IsValid)

        'Make some checks first before we send out the email

        If Not Me.Page.IsValid Then
            Exit Function
        End If
        Dim UsernameUsed As String = ""
        Dim NameUsed As String = ""
        Dim EmailUsed As String = ""
        Dim IDUsed As String = ""
        Dim SQL As String
        Dim LoginID As Integer = 0
        Dim PasswordUsed As String = ""
        With Me
            ' lblMessage.Text is passed ByRef, so VB copies any error text back into the label.
            If Not .CheckValid(lblMessage.Text, True, LoginID, NameUsed, EmailUsed, IDUsed, UsernameUsed, PasswordUsed) Then
                Exit Function
            End If
            Dim EncPassword As String = ""
            ' Without SavePassword an empty string is stored in place of the encrypted password.
            If SavePassword Then
                EncPassword = EncryptAES(PasswordUsed)
            End If
            If LoginID > 0 Then
                SQL = PG_GetInsertSQL(Me.Controls, "", "tblSecTmpSignup", "LoginID,NameUsed,EmailUsed,IDUsed,PasswordUsed,ReqIPAddr", CStr(LoginID) & "," & SQLQuotes(NameUsed, DBType.DBStringN) & "," & SQLQuotes(EmailUsed, DBType.DBStringN) & "," & SQLQuotes(IDUsed, DBType.DBStringN) & "," & SQLQuotes(EncPassword, DBType.DBStringN) & "," & SQLQuotes(Request.UserHostAddress, DBType.DBStringN))
                ' An empty SQL string skips the insert and leads to the cleanup below.
                If Len(SQL) > 0 Then
                    If ExecSQLNonQuery(SQL) > 0 Then
                        If SendVerificationEmail(LoginID, , lblMessage.Text) Then
                            Session("VerifyLoginID") = LoginID 'Only used by Signup2Notice code, so put another check in there before using
                            Response.Redirect("Signup2VerificationNotice.aspx")
                            DoSignup = True
                        End If
                    End If
                End If
                ' If the insert or the email fails after reservation, the temporary row and then
                ' the reserved login are deleted, so the username becomes free again.
                If Not DoSignup Then
                    ExecSQLNonQuery("DELETE FROM tblSecTmpSignup WHERE LoginID=" & CStr(LoginID))
                    ExecSQLNonQuery("DELETE FROM tblSecLogins WHERE LoginID=" & CStr(LoginID))
                End If
            End If
            If Not DoSignup Then
                ModuleLog("Signup failed!", SeverityLvl.DebugInfo)
            End If
            If Len(lblMessage.Text) > 0 Then
                ModuleLog("Signup.aspx Err: " & lblMessage.Text, SeverityLvl.DebugInfo)
            End If
        End With
    End Function

    Protected Sub Email_TextChanged(sender As Object, e As EventArgs) Handles Email.TextChanged
        ' Only checks, without reserving, so an in-use message shows as soon as the email changes;
        ' it can still set VerifyLoginID for a pending signup.
        Me.CheckValid(lblMessage.Text)
    End Sub

End Class
