' Sends HTML email through the aspNetEmail component and can record each message against a role in
' the contact tables. _SendEmail5 sends a body given as a string. _SendEmailEmbed4 and
' _SendEmailEmbedViaImpersonation4 fetch the body from a URL, retrying while it comes back empty.
' All three hand off to _SendEmailSystemWebMail when SMTPAuth is 65535 and otherwise call
' Msg.Send. They read shared module state: DefaultEmailSettings, DebugLevel, LogDir and ConnStr.
' Errors are collected into the ByRef strResultMsg and written through ModuleLog rather than
' thrown.
Imports IGWebAppSecure

Partial Public Module draraVel

    ''' <summary>
    ''' Exchanges the two references only when both hold the same runtime type; otherwise both stay
    ''' unchanged. A Nothing argument makes GetType raise an error, which the handler logs, and
    ''' nothing is swapped.
    ''' </summary>
    Friend Sub Swap(ByRef A As Object, ByRef B As Object)

        On Error GoTo ErrorHandler
        If A.GetType Is B.GetType Then
            Dim C = A
            A = B
            B = C
        End If

        Exit Sub
ErrorHandler:
        ModuleLog("ErNo/Msg: " & Err.Number & "/" & Err.Description, SeverityLvl.ErrorLogOnly)
    End Sub

    'Obsolete
    Private Sub _SendMailInit2(ByRef SMTP_Server As String, ByRef UserID As String, ByRef Password As String, ByRef Auth As Integer, ByRef SMTPEmailAddr As String, ByRef POP_Server As String, ByRef POPb4SMTP As Boolean, ByRef Subject As String, ByVal SvcCfgIndex As Integer)
        ' Loads SMTP and POP settings for one service configuration from the lookup table into the
        ' ByRef arguments. It also refreshes the module-wide DebugLevel from AppSettings.
        ModuleLog("_SendMailInit2", SeverityLvl.ErrorLogOnly)
        ' The LIKE pattern only narrows rows to keys ending in the index. For index 1 it also
        ' returns keys ending in 11, and the exact upper-cased comparisons below discard those.
        Dim strSQL As String = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat LIKE 'SvcConfig' AND LookupKey Like '%" & SvcCfgIndex & "'", rsService As DataTable = New DataTable, RowField As DataRow
        Dim strDebugLevel As String = "SELECT Description FROM tblCtcLookup WHERE LookupCat='AppSettings' AND LookupKey='DebugLevel'"
        Dim strTemp As String
        DebugLevel = NZInt(ExecSQLScalar(strDebugLevel), 0)
        ExecSQLDR(strSQL, rsService)
        For Each RowField In rsService.Rows
            strTemp = UCase(NZStr(RowField.Item("LookupKey"), ""))
            If strTemp = "SMTPSVR" & SvcCfgIndex Then
                SMTP_Server = NZStr(RowField.Item("Description"), "")
            ElseIf strTemp = "SMTPUSER" & SvcCfgIndex Then
                UserID = NZStr(RowField.Item("Description"), "")
            ElseIf strTemp = "SMTPPWD" & SvcCfgIndex Then
                Password = NZStr(RowField.Item("Description"), "")
            ElseIf strTemp = "SMTPAUTH" & SvcCfgIndex Then
                ' SMTPAUTH is kept as an integer, 0 when blank or not numeric, so a later
                ' NZInt(SMTPAuth) > 0 test decides whether authentication is applied.
                Auth = NZInt(RowField.Item("Description"), 0)
            ElseIf strTemp = "MLSENDER" & SvcCfgIndex Then
                DefaultEmailSettings.SMTPEmailAddr = NZStr(RowField.Item("Description"), "")
            ElseIf strTemp = "POP3SVR" & SvcCfgIndex Then
                POP_Server = NZStr(RowField.Item("Description"), "")
            ElseIf strTemp = "POPB4SMTP" & SvcCfgIndex Then
                ' POP-before-SMTP is on only when the stored text converts to exactly 1; any other
                ' value, including blank, gives False.
                POPb4SMTP = (NZInt(RowField.Item("Description"), 0) = 1)
            ElseIf strTemp = "SUBJECTHEADER" & SvcCfgIndex Then
                Subject = NZStr(RowField.Item("Description"), "")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns True only when the send call reports success. The early licence exit and every error
    ''' path leave Result at False. MessageID is ByRef and is overwritten whenever a contact-info
    ''' row is created.
    ''' </summary>
    Private Function _SendEmail5(ByVal Subject As String, ByVal Message As String, ByVal FromEmail As String, _
    ByVal ToEmail As String, ByVal CcEmail As String, ByVal BccEmail As String, _
    ByVal SMTPSvr As String, ByVal SMTPUser As String, ByVal SMTPPwd As String, _
    ByVal SMTPPort As Integer, ByVal SMTPAuth As String, ByVal ReversePath As String, _
    ByVal POPSvr As String, ByVal LogToRoleID As Integer, ByRef MessageID As String, ByRef strResultMsg As String) As Boolean
        On Error GoTo ErrorHandler

        Dim Result As Boolean = False
        ' A body carrying the licence-expired text is never sent; the caller sees that text in
        ' strResultMsg and a False result.
        If InStr(Message, "System licence has expired", CompareMethod.Text) > 0 Then
            strResultMsg = "System licence has expired"
            Exit Function
        End If

        Dim Msg As aspNetEmail.EmailMessage = New aspNetEmail.EmailMessage
        Msg.TimeOut = 240000

        Dim FromArray() As String
        If Len(FromEmail) > 0 Then
            ' FromEmail is "address|display name". The display name is used only when the split
            ' gives exactly two parts and the second is non-empty.
            FromArray = Split(FromEmail, "|")
            If Len(ReversePath) > 0 Then
                ' A non-empty ReversePath replaces the address part of FromEmail, but the display
                ' name still comes from FromEmail.
                Msg.FromAddress = ReversePath
            Else
                Msg.FromAddress = FromArray(0)
            End If
            If FromArray.Length = 2 AndAlso Len(FromArray(1)) > 0 Then Msg.FromName = FromArray(1)
        Else
            Msg.FromAddress = DefaultEmailSettings.SMTPEmailAddr
        End If
        Msg.To = ToEmail
        Msg.Cc = CcEmail
        Msg.Bcc = BccEmail
        Msg.Subject = Subject
        Msg.BodyFormat = aspNetEmail.MailFormat.Html
        Msg.CharSetHeader = "utf-8"
        Msg.CharSet = "utf-8"
        Msg.ContentTransferEncoding = aspNetEmail.MailEncoding.Base64

        Msg.Server = SMTPSvr
        ' A negative SMTPPort leaves the component's default port in place; zero or more is
        ' applied as given.
        If SMTPPort >= 0 Then Msg.Port = SMTPPort

        If DefaultEmailSettings.SMTPSvrUseSSL Then
            Dim cSock As New AdvancedIntellect.Ssl.SslSocket
            Msg.LoadSslSocket(cSock, False)
        End If
        ' SMTPAuth arrives as a string and is compared to the SmtpAuthentication values. NTLM
        ' credentials go on Msg.Ntlm, every other scheme on Msg.Username and Msg.Password.
        If NZInt(SMTPAuth, 0) > 0 Then
            Msg.SmtpAuthentication = SMTPAuth
            Select Case SMTPAuth
                Case aspNetEmail.SmtpAuthentication.Ntlm
                    Msg.Ntlm.Username = SMTPUser
                    Msg.Ntlm.Password = SMTPPwd
                Case Else
                    Msg.Username = SMTPUser
                    Msg.Password = SMTPPwd
            End Select
        End If

        ' POP-before-SMTP reuses the SMTP user and password, so both servers must accept the same
        ' account.
        If Len(POPSvr) > 0 Then
            Dim Pop As aspNetEmail.PopBeforeSmtp = New aspNetEmail.PopBeforeSmtp(POPSvr)
            Pop.Username = SMTPUser
            Pop.Password = SMTPPwd
            Msg.PopBeforeSmtp = Pop
        End If

        ' A missing or non-positive role falls back to role 1, so the logging block below runs for
        ' every call.
        If NZInt(LogToRoleID, 0) <= 0 Then LogToRoleID = 1 'Log against iAdmin by default
        Dim strURLRef As String, strTemp As String, ContactID As Integer = 0, ContactInfoID As Integer = 0

        Dim HasMsgUrlRef As Boolean = InStr(Message, "#EmailURLRef") > 0
        If HasMsgUrlRef And LogToRoleID <= 0 Then ModuleLog("!!! Warning - you can only provide #EmailURLRef link (click to view in browser) if there is a RoleID provided", SeverityLvl.ErrorLogOnly)


        'Insert contact record if RoleID provided
        If LogToRoleID > 0 Then
            ' Creates the outgoing contact record and returns its identity in the same batch.
            ' Sender, subject and Bcc are truncated to 255, 250 and 255 characters before quoting.
            ' The record is marked as email, outbound, with status P.
            strTemp = "INSERT INTO tblCtcContact (ContactPerson,TargetDate,FromAddress,Subject,Message,Medium,RecCount,Direction,BCCAddress,OStatus,CreatedDate,ModifiedDate,LastContactedOn) VALUES (" & _
                    GetCurrentLoginID() & ",GETDATE()," & _
                    SQLQuotes(Left(FromEmail, 255), DBType.DBStringN) & "," & _
                    SQLQuotes(Left(Subject, 250), DBType.DBStringN) & "," & _
                    SQLQuotes(Message, DBType.DBStringN) & ",'Email',1,'O'," & _
                    SQLQuotes(Left(BccEmail, 255), DBType.DBStringN) & ",'P',GETDATE(),GETDATE(),GETDATE()); SELECT SCOPE_IDENTITY() AS ContactID"
            ContactID = NZInt(ExecSQLScalar(strTemp), 0)
            ' The contact-info row links the role to the contact. Its recipient text is To plus
            ' "|" and Cc when Cc exists, truncated to 150 characters. It starts in status F, and
            ' CleanUp updates it after the send.
            If ContactID > 0 Then
                strTemp = "INSERT INTO tblCtcContactInfo (RoleID,ContactID,ContactDate,Status,ContactedVia) VALUES (" & LogToRoleID & "," & _
                        ContactID & ",GETDATE(),'F'," & _
                        SQLQuotes(Left(ToEmail & IIf(Len(CcEmail) > 0, "|" & CcEmail, ""), 150), DBType.DBStringN) & "); SELECT SCOPE_IDENTITY() AS ContactInfoID"
                ContactInfoID = NZInt(ExecSQLScalar(strTemp), 0)
            End If

            If ContactInfoID > 0 Then
                ' The message id is the contact-info id zero-padded to 14 digits, followed by a
                ' fixed domain and AppName with slashes removed. For example, id 42 becomes
                ' "<00000000000042@…>".
                MessageID = "<" & Format(ContactInfoID, "00000000000000") & "@BizCube." & Replace(DefaultEmailSettings.AppName, "/", "") & ">"
                ' The view link carries the contact-info id and the code from
                ' GetContactInfoIDCode. It is passed with the full application address to
                ' _ProcessMsgURLRef only when the body contains the #EmailURLRef marker.
                strURLRef = "/draraVel/Contacts/Message.aspx?CIID=" & ContactInfoID & "&SC=" & GetContactInfoIDCode(ContactInfoID)
                If HasMsgUrlRef Then _ProcessMsgURLRef(Message, DefaultEmailSettings.AppProtocol & DefaultEmailSettings.AppIP & DefaultEmailSettings.AppName & strURLRef)
            Else 'Contact info record will not be created if there is no valid FromAdress and ToAddress
                strResultMsg &= "Warning - could not log to RoleID: " & LogToRoleID
            End If
        End If

        ' When no contact-info row supplied an id and the caller passed none, a GUID without
        ' hyphens, prefixed with G, becomes the id under the same domain form.
        If Len(MessageID) <= 0 Then MessageID = "<G" & Replace(System.Guid.NewGuid.ToString(), "-", "") & "@BizCube." & Replace(DefaultEmailSettings.AppName, "/", "") & ">"

        Msg.MessageId = MessageID
        Msg.Body = Message
        ' Component logging is on only when DebugLevel is above zero. It writes to one file per
        ' day under LogDir, named with the day, abbreviated month and year.
        Msg.Logging = (DebugLevel > 0)
        Msg.LogPath = LogDir & "\iCtcEmailLog_" & Format(Today, "d MMM yyyy") & ".txt"
        If NZInt(SMTPAuth, 0) = 65535 Then Result = _SendEmailSystemWebMail(Msg) Else Result = Msg.Send()

' Reached both after a normal send and from the error handler, so the contact-info row always
' receives the outcome. Success sets status C. Failure leaves status F. Both store the first 255
' characters of strResultMsg as remarks.
CleanUp:
        If ContactInfoID > 0 Then
            If Result Then
                ExecSQLNonQuery("UPDATE tblCtcContactInfo SET Status='C', Remarks=" & SQLQuotes(Left(strResultMsg, 255), DBType.DBStringN) & " WHERE ContactInfoID=" & ContactInfoID)
            Else
                ExecSQLNonQuery("UPDATE tblCtcContactInfo SET Remarks=" & SQLQuotes(Left(strResultMsg, 255), DBType.DBStringN) & " WHERE ContactInfoID=" & ContactInfoID)
            End If
        End If
        Msg = Nothing
        Return Result

ErrorHandler:
        Dim strErrMsg As String = "(_SendEmail5) Error " & Err.Number & "<BR>During send: " & Err.Description
        ' Walks the whole inner-exception chain so nested transport errors appear in the result,
        ' each on its own <BR> line.
        Dim InnerEx As Exception = Err.GetException().InnerException
        Do While InnerEx IsNot Nothing
            strErrMsg &= "<BR>More Details: " & InnerEx.Message
            InnerEx = InnerEx.InnerException
        Loop
        strResultMsg &= strErrMsg
        ModuleLog(strErrMsg, SeverityLvl.ErrorLogOnly)
        GoTo CleanUp
    End Function

    ''' <summary>
    ''' Builds the message body by downloading strURL with its images embedded singly, then sends
    ''' it. It returns True only after a successful send. The licence-expired and empty-body
    ''' outcomes return False with a reason in strResultMsg.
    ''' </summary>
    Private Function _SendEmailEmbed4(ByVal MessageID As String, ByVal Subject As String, ByVal strURL As String, _
    ByVal FromEmail As String, ByVal ToEmail As String, ByVal BccEmail As String, _
    ByVal SMTPSvr As String, ByVal SMTPUser As String, ByVal SMTPPwd As String, _
    ByVal SMTPAuth As String, ByVal ReversePath As String, ByVal POPSvr As String, _
    ByRef strResultMsg As String) As Boolean
        On Error GoTo ErrorHandler

        Dim Msg As aspNetEmail.EmailMessage = Nothing
        Dim LoopCount As Integer = 0, strTemp As String
        Dim CertPolicy As SureTrustedPolicy = Nothing

        ' Each attempt builds a fresh message, because AppendBodyFromUrl adds to the body. The
        ' loop repeats while the body is empty and IsInfiniteLoop, called with LoopCount,
        ' strResultMsg and a limit of 3, does not stop it.
        Do
            If Msg IsNot Nothing Then Msg = Nothing
            Msg = New aspNetEmail.EmailMessage
            Msg.TimeOut = 120000
            Msg.Server = SMTPSvr
            Dim FromArray() As String = Split(FromEmail, "|")
            If Len(ReversePath) > 0 Then
                Msg.FromAddress = ReversePath
            Else
                Msg.FromAddress = FromArray(0)
            End If
            If FromArray.Length = 2 AndAlso Len(FromArray(1)) > 0 Then Msg.FromName = FromArray(1)
            Msg.To = ToEmail
            Msg.Bcc = BccEmail
            Msg.Subject = Subject
            Msg.CharSetHeader = "utf-8"
            ModuleLog(strURL, SeverityLvl.DebugInfo)
            Msg.AppendBodyFromUrl(strURL, True, False, False, , True, aspNetEmail.EmbedImageOption.SingleImageEmbed)
            ModuleLog("Tries " & LoopCount + 1 & ", [" & Msg.Body & "]", SeverityLvl.DebugInfo)
        Loop While Len(Msg.Body) <= 0 And Not IsInfiniteLoop(LoopCount, strResultMsg, 3)

        If InStr(Msg.Body, "System licence has expired", CompareMethod.Text) > 0 Then
            strResultMsg = "System licence has expired"
        ElseIf LoopCount >= 3 And Len(Msg.Body) = 0 Then
            strResultMsg = "Empty Body"
        Else
            ' Authentication, POP-before-SMTP, message id, logging and the 65535 routing match
            ' _SendEmail5. No SSL socket or port is set on this path.
            If NZInt(SMTPAuth, 0) > 0 Then
                Msg.SmtpAuthentication = SMTPAuth
                Select Case SMTPAuth
                    Case aspNetEmail.SmtpAuthentication.Ntlm
                        Msg.Ntlm.Username = SMTPUser
                        Msg.Ntlm.Password = SMTPPwd
                    Case Else
                        Msg.Username = SMTPUser
                        Msg.Password = SMTPPwd
                End Select
            End If

            If Len(POPSvr) > 0 Then
                Dim Pop As aspNetEmail.PopBeforeSmtp = New aspNetEmail.PopBeforeSmtp(POPSvr)
                Pop.Username = SMTPUser
                Pop.Password = SMTPPwd
                Msg.PopBeforeSmtp = Pop
            End If

            Msg.MessageId = MessageID
            Msg.Logging = (DebugLevel > 0)
            Msg.LogPath = LogDir & "\iCtcEmailLog_" & Format(Today, "d MMM yyyy") & ".txt"
            If NZInt(SMTPAuth, 0) = 65535 Then
                ModuleLog("_SendEmailSystemWebMail - SMTPAuth: " & SMTPAuth, SeverityLvl.DebugInfo)
                _SendEmailEmbed4 = _SendEmailSystemWebMail(Msg)
            Else
                ModuleLog("Msg.Send() - SMTPAuth: " & SMTPAuth, SeverityLvl.DebugInfo)
                _SendEmailEmbed4 = Msg.Send()
            End If
            ModuleLog("After send (_SendEmailEmbed4)", SeverityLvl.DebugInfo)
        End If

CleanUp:
        CertPolicy = Nothing
        Msg = Nothing
        Exit Function

ErrorHandler:
        ' strTemp is still unassigned on entry, so the first concatenation starts from an empty
        ' string.
        strTemp = strTemp & "(_SendEmailEmbed4) Error " & Err.Number & "<BR>During send: " & Err.Description
        Dim InnerEx As Exception = Err.GetException().InnerException
        Do While InnerEx IsNot Nothing
            strTemp &= "<BR>More Details: " & InnerEx.Message
            InnerEx = InnerEx.InnerException
        Loop
        strResultMsg &= strTemp
        ModuleLog(strTemp, SeverityLvl.ErrorLogOnly)
        GoTo CleanUp
    End Function

    ''' <summary>
    ''' Same as _SendEmailEmbed4, except the body comes from the application's impersonation page.
    ''' That page signs in as ImpersonateID and shows strRelURL. A non-positive ImpersonateID stops
    ''' before any work and returns False.
    ''' </summary>
    Private Function _SendEmailEmbedViaImpersonation4(ByVal ImpersonateID As Integer, ByVal MessageID As String, ByVal Subject As String, _
                                                     ByVal strAppPath As String, ByVal strRelURL As String, _
                                                     ByVal FromEmail As String, ByVal ToEmail As String, ByVal BccEmail As String, _
                                                     ByVal SMTPSvr As String, ByVal SMTPUser As String, ByVal SMTPPwd As String, _
                                                     ByVal SMTPAuth As String, ByVal ReversePath As String, ByVal POPSvr As String, _
                                                     ByRef strResultMsg As String) As Boolean
        On Error GoTo ErrorHandler

        If ImpersonateID <= 0 Then
            strResultMsg &= "ImpersonateID Required"
            Exit Function
        End If

        Dim Msg As aspNetEmail.EmailMessage = Nothing
        Dim LoopCount As Integer = 0, strTemp As String, CertPolicy As SureTrustedPolicy = Nothing
        Dim strURL As String
        Do
            If Msg IsNot Nothing Then Msg = Nothing
            ModuleLog("Before send (_SendEmailEmbedViaImpersonation4)", SeverityLvl.DebugInfo)
            Msg = New aspNetEmail.EmailMessage
            Msg.TimeOut = 120000
            Msg.Server = SMTPSvr
            Dim FromArray() As String = Split(FromEmail, "|")
            If Len(ReversePath) > 0 Then
                Msg.FromAddress = ReversePath
            Else
                Msg.FromAddress = FromArray(0)
            End If
            If FromArray.Length = 2 AndAlso Len(FromArray(1)) > 0 Then Msg.FromName = FromArray(1)
            Msg.To = ToEmail
            Msg.Bcc = BccEmail
            Msg.Subject = Subject
            Msg.CharSetHeader = "utf-8"
            ' A new key from GenExtImpersonationKey, with 120 passed as its third argument, is
            ' generated for every attempt, so each retry fetches with its own key.
            strURL = strAppPath & "/Security/Impersonate.aspx?ImpKey=" & GenExtImpersonationKey(ConnStr, ImpersonateID, 120, strRelURL)
            ' The log line replaces the key with [hidden] and shows only the target relative URL.
            ModuleLog(strAppPath & "/Security/Impersonate.aspx?ImpKey=[hidden] (" & strRelURL & ")", SeverityLvl.DebugInfo)
            Msg.AppendBodyFromUrl(strURL, True, False, False, , True, aspNetEmail.EmbedImageOption.SingleImageEmbed)
            ModuleLog("Tries " & LoopCount + 1 & ", [" & Msg.Body & "]", SeverityLvl.DebugInfo)
        Loop While Len(Msg.Body) <= 0 And Not IsInfiniteLoop(LoopCount, strResultMsg, 3)

        If InStr(Msg.Body, "System licence has expired", CompareMethod.Text) > 0 Then
            strResultMsg = "System licence has expired"
        ElseIf LoopCount >= 3 And Len(Msg.Body) = 0 Then
            strResultMsg = "Empty Body"
        Else
            If NZInt(SMTPAuth, 0) > 0 Then
                Msg.SmtpAuthentication = SMTPAuth
                Select Case SMTPAuth
                    Case aspNetEmail.SmtpAuthentication.Ntlm
                        Msg.Ntlm.Username = SMTPUser
                        Msg.Ntlm.Password = SMTPPwd
                    Case Else
                        Msg.Username = SMTPUser
                        Msg.Password = SMTPPwd
                End Select
            End If

            If Len(POPSvr) > 0 Then
                Dim Pop As aspNetEmail.PopBeforeSmtp = New aspNetEmail.PopBeforeSmtp(POPSvr)
                Pop.Username = SMTPUser
                Pop.Password = SMTPPwd
                Msg.PopBeforeSmtp = Pop
            End If

            Msg.MessageId = MessageID
            Msg.Logging = (DebugLevel > 0)
            Msg.LogPath = LogDir & "\iCtcEmailLog_" & Format(Today, "d MMM yyyy") & ".txt"
            If NZInt(SMTPAuth, 0) = 65535 Then
                ModuleLog("_SendEmailSystemWebMail - SMTPAuth: " & SMTPAuth, SeverityLvl.DebugInfo)
                _SendEmailEmbedViaImpersonation4 = _SendEmailSystemWebMail(Msg)
            Else
                ModuleLog("Msg.Send() - SMTPAuth: " & SMTPAuth, SeverityLvl.DebugInfo)
                _SendEmailEmbedViaImpersonation4 = Msg.Send()
            End If
            ModuleLog("After send (_SendEmailEmbedViaImpersonation4)", SeverityLvl.DebugInfo)
        End If

CleanUp:
        CertPolicy = Nothing
        Msg = Nothing
        Exit Function

ErrorHandler:
        strTemp = strTemp & "(_SendEmailEmbedViaImpersonation4) Error " & Err.Number & "<BR>During send: " & Err.Description
        Dim InnerEx As Exception = Err.GetException().InnerException
        Do While InnerEx IsNot Nothing
            strTemp &= "<BR>More Details: " & InnerEx.Message
            InnerEx = InnerEx.InnerException
        Loop
        strResultMsg &= strTemp
        ' Errors here are logged at DebugInfo, not ErrorLogOnly, so they reach the log only under
        ' debug-level logging.
        ModuleLog(strTemp, SeverityLvl.DebugInfo)
        GoTo CleanUp
    End Function

    ''' <summary>
    ''' Sends an already built aspNetEmail message through System.Net.Mail.SmtpClient instead of the
    ''' component. Only the server, sender, To, subject and body are carried over. Cc, Bcc, port,
    ''' message id and POP settings are not copied.
    ''' </summary>
    Private Function _SendEmailSystemWebMail(ByRef Msg As aspNetEmail.EmailMessage) As Boolean
        ModuleLog("_SendEmailSystemWebMail - From:" & Msg.From & "; FromAddress:" & Msg.FromAddress & "; FromName:" & Msg.FromName, SeverityLvl.DebugInfo)

        Dim Result As Boolean
        Dim SmtpMail As System.Net.Mail.SmtpClient
        Dim MyNetworkCredential As System.Net.NetworkCredential
        Dim strFrom As String
        Dim strPwd As String
        Dim strDomain As String

        Dim strServer = Msg.Server
        ' Credentials come from the NTLM block when the message uses NTLM and from the plain
        ' username and password otherwise. The domain is empty outside NTLM.
        strFrom = (IIf(Msg.SmtpAuthentication <> aspNetEmail.SmtpAuthentication.Ntlm, Msg.Username, Msg.Ntlm.Username))
        strPwd = (IIf(Msg.SmtpAuthentication <> aspNetEmail.SmtpAuthentication.Ntlm, Msg.Password, Msg.Ntlm.Password))
        strDomain = (IIf(Msg.SmtpAuthentication <> aspNetEmail.SmtpAuthentication.Ntlm, "", Msg.Ntlm.Domain))

        SmtpMail = New System.Net.Mail.SmtpClient(strServer)
        MyNetworkCredential = New System.Net.NetworkCredential(strFrom, strPwd, strDomain)
        ' A display name produces "Name <address>"; without one the bare address is used.
        Dim FromAddress As String = IIf(Len(Msg.FromName) > 0, Msg.FromName & " <" & Msg.FromAddress & ">", Msg.FromAddress)
        ' Errors from building the client, credential or message occur before the Try and go to
        ' the caller, whose On Error handler logs them.
        Dim SysMailMsg As Net.Mail.MailMessage = New Net.Mail.MailMessage(FromAddress, Msg.To, Msg.Subject, Msg.Body)

        Try
            SysMailMsg.Priority = Net.Mail.MailPriority.Normal
            SysMailMsg.IsBodyHtml = True

            SmtpMail.UseDefaultCredentials = False
            SmtpMail.Credentials = MyNetworkCredential
            SmtpMail.Send(SysMailMsg)

            Result = True
            ModuleLog("Send successful: " & Msg.MessageId, SeverityLvl.DebugInfo)
        Catch ex As Exception
            Result = False
            ModuleLog("Error in _SendEmailSystemWebMail, Message:" & ex.Message & vbCrLf & "Stack:" & ex.StackTrace, SeverityLvl.DebugInfo)
        Finally
            ' The Finally block releases the message and client whether or not the send succeeded.
            SysMailMsg.Dispose()
            SmtpMail.Dispose()
            SmtpMail = Nothing
        End Try
        Return Result
    End Function

    Friend Sub SaveEmailBody(ByVal message As String, ByVal filename As String)
        ' This function writes to the disc the value of the variable 'message'.  
        ' It writes to the file specified in the variable 'filename'.  
        ' If this file does not exist it creates it. 
        On Error GoTo err_save
        Dim writer As System.IO.TextWriter
        ' AppendText adds to any existing file instead of overwriting it, so repeated calls with
        ' one filename accumulate bodies.
        writer = System.IO.File.AppendText(filename)
        writer.Write(message)
        writer.Close()
' Reached after a normal write and by Resume after an error. If AppendText failed, writer is
' Nothing and the Dispose is skipped.
exit_save:
        If writer IsNot Nothing Then writer.Dispose()
        writer = Nothing
        Exit Sub
err_save:
        ModuleLog("Err SaveEmailBody No/Desc - " & Err.Number & "/" & Err.Description, SeverityLvl.DebugInfo)
        Resume exit_save
    End Sub

End Module
