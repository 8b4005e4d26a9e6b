Imports System.Data
Imports IGWebAppSecure.Main

''' <summary>
''' Shared helpers for the signup flow. A verification email and a welcome email are each built from
''' an HTML template under Templates, filled from the tblSecTmpSignup row for a LoginID, and sent
''' from the configured Signup address.
''' </summary>
Module PortalMain
    Friend SavePassword As Boolean = True
    ''' <summary>
    ''' These values are read once, on first use of the module, from tblCtcLookup rows in the Signup
    ''' category. A missing row or NULL becomes an empty string, and an empty subject later makes
    ''' both send methods fail with the template error.
    ''' </summary>
    Friend SignupProcessFromEmail As String = NZStr(ExecSQLScalar("SELECT Description FROM tblCtcLookup WHERE LookupCat='Signup' AND LookupKey='FromAddress'"), "")
    Friend VerificationSubject As String = NZStr(ExecSQLScalar("SELECT Description FROM tblCtcLookup WHERE LookupCat='Signup' AND LookupKey='VerificationEmailSubject'"), "")
    Friend SignupSuccessSubject As String = NZStr(ExecSQLScalar("SELECT Description FROM tblCtcLookup WHERE LookupCat='Signup' AND LookupKey='SuccessEmailSubject'"), "")

    Friend UnknownError As String = "I'm sorry, an unexpected error has occurred and has been logged. Please try again."
    Friend UsernameBlank As String = "Please specify a Username for signup."
    Friend EmailBlank As String = "Please specify an Email for signup."
    Friend UsernameInUse As String = "This username is already registered with us. Please try again with another username."
    Friend EmailInUse As String = "Your email address is already registered with us. If you have already signed up with us, please <a href='../draravel/contacts/EmailRetrieval.aspx'>click here</a> to reset/retrieve your account or use another email."
    Friend IDInUse As String = "Your ID is already registered with us. If you have already signed up with us, please <a href='../draravel/contacts/EmailRetrieval.aspx'>click here</a> to reset/retrieve your account or use another email."
    Friend PendingVerification As String = "This record is already pending verification. Please check your email for the verification message or <a href='Signup2VerificationNotice.aspx'>click here</a> to proceed to the notification page, where you can request a resend of the verification message."
    Friend YourPassword As String = "To help manage your profile and communication preferences, you can login online with your email address and the following password <b>««Password»»</b>. You can also change your password on the profile page after logging in."

    ''' <summary>
    ''' Both AES helpers build their cipher from the SignupEncKey app setting, so stored
    ''' PasswordUsed values and issued verification codes are decrypted with whatever key is
    ''' configured at that moment.
    ''' </summary>
    Private EncKey As String = ConfigurationManager.AppSettings("SignupEncKey")
    Friend Function EncryptAES(Data As String) As String
        Dim AES As New RijndaelEnhanced(EncKey)
        Return AES.Encrypt(Data)
    End Function
    Friend Function DecryptAES(Data As String) As String
        Dim AES As New RijndaelEnhanced(EncKey)
        Return AES.Decrypt(Data)
    End Function

    ''' <summary>
    ''' Returns True only when a pending, unexpired signup row exists, the template builds a
    ''' non-empty subject and body, SendEmail5 returns True and ErrMsg is still empty. EmailSentTo
    ''' is filled from the row even when a later step fails.
    ''' </summary>
    Friend Function SendVerificationEmail(LoginID As Integer, Optional ByRef EmailSentTo As String = "", Optional ByRef ErrMsg As String = "") As Boolean
        Dim RST As DataTable = Nothing
        ' Only the first matching row is used. A missing row, an expired row or a status other
        ' than Pending all end in the lookup error.
        If ExecSQLDR("SELECT NameUsed,EmailUsed,IDUsed,PasswordUsed FROM tblSecTmpSignup WHERE Status='Pending' AND ExpiryDate>=GETDATE() AND LoginID=" & LoginID, RST) > 0 Then
            Dim MsgBody As String = ""
            Dim MsgSubject As String = VerificationSubject
            EmailSentTo = NZStr(RST.Rows(0).Item("EmailUsed"), "")
            If GetVerificationMessage(LoginID, NZStr(RST.Rows(0).Item("NameUsed"), ""), EmailSentTo, NZStr(RST.Rows(0).Item("IDUsed"), ""), NZStr(RST.Rows(0).Item("PasswordUsed"), ""), MsgSubject, MsgBody, ErrMsg) Then
                If Len(MsgBody) > 0 And Len(MsgSubject) > 0 Then
                    ' A True result from SendEmail5 with a non-empty ErrMsg still counts as
                    ' failure.
                    If SendEmail5(MsgSubject, MsgBody, SignupProcessFromEmail, EmailSentTo, "", SignupProcessFromEmail, -1, ErrMsg) Then
                        If Len(ErrMsg) = 0 Then
                            Return True
                        Else
                            Return False
                        End If
                    End If
                Else
                    ErrMsg = "Error retrieving message template."
                    Return False
                End If
            End If
        Else
            ErrMsg = "Could not locate verification record to send verification email."
            Return False
        End If
        ' Reached when GetVerificationMessage or SendEmail5 returns False; ErrMsg then holds
        ' whatever that call set.
        Return False
    End Function
    Private Function GetVerificationMessage(LoginID As Integer, NameUsed As String, EmailUsed As String, IDUsed As String, PasswordUsed As String, ByRef MsgSubject As String, ByRef MsgBody As String, ByRef ErrMsg As String) As Boolean
        Dim MailTemplate As String = String.Empty
        Dim reader As IO.StreamReader = Nothing
        Dim RS As DataTable = Nothing
        MsgBody = ""
        Try
            ' The template path starts at the physical application root of the current request, so
            ' this must run inside a request. A missing or empty file gives the template error
            ' rather than an exception.
            MailTemplate = Web.HttpContext.Current.Request.PhysicalApplicationPath & "Templates\EmailVerifyAccount.htm"
            If IO.File.Exists(MailTemplate) Then
                reader = New IO.StreamReader(MailTemplate)
                Using reader
                    MsgBody = reader.ReadToEnd
                End Using
            End If
            If Len(MsgBody) = 0 Then
                ModuleLog("GetVerificationMessage()> Cannot find email template file/file is empty, path> " & MailTemplate, SeverityLvl.DebugInfo, False)
                ErrMsg = "Error retrieving message template."
                Return False
            Else
                ' The verification code is the LoginID encrypted with EncryptAES, with the Integer
                ' converted to its string form (42 becomes "42"). It is then URL-encoded for the
                ' query string. The confirm and cancel links differ only by Cancel=1, while the
                ' ««VerifyCode»» token receives the unencoded code.
                Dim verifyCode As String = EncryptAES(LoginID)
                Dim verifyCodeUrl As String = Web.HttpUtility.UrlEncode(verifyCode)
                Dim verifylink As String = GetReqFullAppPath() & "/Portal/Signup3Verification.aspx?v=" & verifyCodeUrl
                Dim verifylinkcancel As String = GetReqFullAppPath() & "/Portal/Signup3Verification.aspx?Cancel=1&v=" & verifyCodeUrl

                Dim password As String = ""
                ' PasswordUsed is stored encrypted and is decrypted only when present, so an empty
                ' value puts an empty string in place of the password token.
                If Len(PasswordUsed) > 0 Then password = DecryptAES(PasswordUsed)

                MsgBody = Replace(MsgBody, "««Name»»", NameUsed)
                MsgBody = Replace(MsgBody, "««Email»»", EmailUsed)
                MsgBody = Replace(MsgBody, "««ID»»", IDUsed)
                MsgBody = Replace(MsgBody, "««Password»»", password)
                MsgBody = Replace(MsgBody, "««VerifyLink»»", verifylink)
                MsgBody = Replace(MsgBody, "««VerifyLinkCancel»»", verifylinkcancel)
                MsgBody = Replace(MsgBody, "««VerifyCode»»", verifyCode)
                ' The subject supports only the Name, Email and ID tokens; any other token in the
                ' subject text is sent unchanged.
                MsgSubject = Replace(MsgSubject, "««Name»»", NameUsed)
                MsgSubject = Replace(MsgSubject, "««Email»»", EmailUsed)
                MsgSubject = Replace(MsgSubject, "««ID»»", IDUsed)
                Return True
            End If
        Catch ex As Exception
            ModuleLog("GetVerificationMessage()> ex.Message> " & ex.Message, SeverityLvl.ErrorLogOnly, False)
            ErrMsg = UnknownError
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Follows the same flow as SendVerificationEmail but uses the welcome template. The lookup has
    ''' no Status or ExpiryDate filter, so it still finds the row after it has stopped being
    ''' Pending.
    ''' </summary>
    Friend Function SendSignupSuccessEmail(LoginID As Integer, ByRef EmailSentTo As String, ByRef ErrMsg As String) As Boolean
        Dim RST As DataTable = Nothing
        If ExecSQLDR("SELECT NameUsed,EmailUsed,IDUsed,PasswordUsed FROM tblSecTmpSignup WHERE LoginID=" & LoginID, RST) > 0 Then
            Dim MsgBody As String = ""
            Dim MsgSubject As String = SignupSuccessSubject
            EmailSentTo = NZStr(RST.Rows(0).Item("EmailUsed"), "")
            If GetSignupSuccessMessage(LoginID, NZStr(RST.Rows(0).Item("NameUsed"), ""), EmailSentTo, NZStr(RST.Rows(0).Item("IDUsed"), ""), NZStr(RST.Rows(0).Item("PasswordUsed"), ""), MsgSubject, MsgBody, ErrMsg) Then
                If Len(MsgBody) > 0 And Len(MsgSubject) > 0 Then
                    If SendEmail5(MsgSubject, MsgBody, SignupProcessFromEmail, EmailSentTo, "", SignupProcessFromEmail, -1, ErrMsg) Then
                        If Len(ErrMsg) = 0 Then
                            Return True
                        Else
                            Return False
                        End If
                    End If
                Else
                    ErrMsg = "Error retrieving message template."
                    Return False
                End If
            End If
        Else
            ErrMsg = "Could not locate record to send signup confirmation email."
            Return False
        End If
        Return False
    End Function
    Private Function GetSignupSuccessMessage(LoginID As Integer, NameUsed As String, EmailUsed As String, IDUsed As String, PasswordUsed As String, ByRef MsgSubject As String, ByRef MsgBody As String, ByRef ErrMsg As String) As Boolean
        Dim MailTemplate As String = String.Empty
        Dim reader As IO.StreamReader = Nothing
        Dim RST As DataTable = Nothing
        Dim RST2 As DataTable = Nothing
        ' This second query on the same row supplies Title and FirstName. It runs before the Try,
        ' so any exception it raises reaches the caller instead of becoming UnknownError.
        ExecSQLDR("SELECT Title,FirstName FROM tblSecTmpSignup WHERE  LoginID=" & LoginID, RST2)
        MsgBody = ""
        Try
            MailTemplate = Web.HttpContext.Current.Request.PhysicalApplicationPath & "Templates\EmailWelcome.htm"
            If IO.File.Exists(MailTemplate) Then
                reader = New IO.StreamReader(MailTemplate)
                Using reader
                    MsgBody = reader.ReadToEnd
                End Using
            End If
            If Len(MsgBody) = 0 Then
                ModuleLog("GetSignupSuccessMessage()> Cannot find email template file/file is empty, path> " & MailTemplate, SeverityLvl.ErrorLogOnly, False)
                ErrMsg = "Error retrieving message template."
                Return False
            Else
                Dim password As String = ""
                If Len(PasswordUsed) > 0 Then password = DecryptAES(PasswordUsed)
                ' When the query returns no row, the Title and FirstName tokens stay literally in
                ' the body.
                If RST2.Rows.Count > 0 Then
                    MsgBody = Replace(MsgBody, "««Title»»", NZStr(RST2.Rows(0).Item("Title"), ""))
                    MsgBody = Replace(MsgBody, "««FirstName»»", NZStr(RST2.Rows(0).Item("FirstName"), ""))
                End If

                ' No verify links or verify code are substituted here, so any such tokens in the
                ' welcome template stay as written.
                MsgBody = Replace(MsgBody, "««Name»»", NameUsed)
                MsgBody = Replace(MsgBody, "««Email»»", EmailUsed)
                MsgBody = Replace(MsgBody, "««ID»»", IDUsed)
                MsgBody = Replace(MsgBody, "««Password»»", password)
                MsgSubject = Replace(MsgSubject, "««Name»»", NameUsed)
                MsgSubject = Replace(MsgSubject, "««Email»»", EmailUsed)
                MsgSubject = Replace(MsgSubject, "««ID»»", IDUsed)
                Return True
            End If
        Catch ex As Exception
            ModuleLog("GetSignupSuccessMessage()> ex.Message> " & ex.Message, SeverityLvl.ErrorLogOnly, False)
            ErrMsg = UnknownError
            Return False
        End Try
    End Function

End Module
