' Public entry points for the BizCubeMain web application, almost all of them thin pass-throughs
' to the underscore-prefixed routines of the same name, with some logic of their own. The
' role-based operations first check the current login's permission on the person behind the role.
' The email helpers build a message body from template files, literal content or a fetched web
' page, then hand everything to _SendEmail5, either with caller-supplied SMTP settings or with the
' shared DefaultEmailSettings. Fetched pages pass through _ProcessMsgURLRef, which turns link
' markers into a real href pointing back at the source page. The follow-up helpers write rows to
' tblCtcContactFollowup with SQL assembled in code.
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports ceTe.DynamicPDF
Imports aspNetEmail
Imports BizCubeMain.modMain
Imports EmailSettings
Imports SMSSettings

Partial Public Module draraVel

    ''' <summary>
    ''' Looks up the person behind RoleID and asks CanAccessPerson whether the current login (0 when
    ''' NZInt finds none) holds View permission. On refusal it appends an HTML line to strError and
    ''' returns False, which becomes 0 in this Integer result, so callers can test for zero.
    ''' </summary>
    Public Function SyncOrganisationAddress(RoleID As Integer, Optional ByRef strError As String = Nothing) As Integer
        If CanAccessPerson(NZInt(IGWebAppSecure.Main.GetCurrentLoginID, 0), GetPersonID(RoleID, Nothing), Permission.View) Then
            Return _SyncOrganisationAddress(RoleID, strError)
        Else
            strError = strError & "You do not have sufficient permission to use this record.<br>"
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same gate as SyncOrganisationAddress, but deletion needs Permission.Security rather than
    ''' View. The refusal text ends in "&lt;br&gt;" so that several errors collected in one strError
    ''' render as separate lines on a page.
    ''' </summary>
    Public Function DeleteRoleContact(RoleID As Integer, Optional ByRef strError As String = Nothing) As Integer
        If CanAccessPerson(NZInt(IGWebAppSecure.Main.GetCurrentLoginID, 0), GetPersonID(RoleID, Nothing), Permission.Security) Then
            Return _DeleteRoleContact(RoleID, strError)
        Else
            strError = strError & "You do not have sufficient permission to delete this record.<br>"
            Return False
        End If
    End Function

    'Checks validity of RoleID and PersonID
    Public Function CheckID(ID As String) As Boolean
        ' Forwards the string unchanged; no conversion or trimming happens here.
        Return _CheckID(ID)
    End Function

    Friend Function GetStrWhere(ByVal strArr() As String, ByVal strMatch As String, Optional ByVal CondMatch As draraVelPickerTextBox.Matching = draraVelPickerTextBox.Matching.LikeMatch, Optional ByVal AddWildCard As Boolean = True, Optional ByVal ReverseMatching As Boolean = False, Optional ByVal MatchType As DBType = DBType.DBStringN, Optional ByVal CastField As Boolean = False) As String
        ' Keeps the defaults of the underlying builder in one place: LIKE matching with a wildcard
        ' added, normal direction, Unicode string type and no cast. Callers override only what
        ' they need.
        Return _GetStrWhere(strArr, strMatch, CondMatch, AddWildCard, ReverseMatching, MatchType, CastField)
    End Function

    'Stop Infinite Loop.
    Public Function IsInfiniteLoop(ByRef iCounter As Integer, Optional ByRef strError As String = "", Optional ByVal iTries As Integer = 10) As Boolean
        ' iCounter and strError are ByRef, so the counter kept by the caller's loop is updated
        ' between calls and any message comes back the same way. iTries defaults to 10.
        Return _IsInfiniteLoop(iCounter, strError, iTries)
    End Function

    Public Function ScriptQuotes(ByVal value As String) As String
        ' Its result is inlined between single quotes in the alert script that JSAlert builds.
        Return _ScriptQuotes(value)
    End Function

    ''' <summary>
    ''' Registers a client-side alert under a fresh key on every call. RegisterClientScriptBlock
    ''' ignores a second block with the same type and key, so reusing one key would silently drop
    ''' later alerts on the same page.
    ''' </summary>
    Friend Sub JSAlert(pg As System.Web.UI.Page, ByVal strMsg As String)
        Dim strID As String = pg.Session("InvScriptID")
        ' A missing session value comes back as Nothing, which VB treats as equal to "" here, so
        ' the first alert of a session starts a new key from the login ID.
        If strID = "" Then
            strID = "LID" & CStr(IGWebAppSecure.Main.GetCurrentLoginID()) & "-000"
        Else
            ' Drops the last three characters and puts back their value plus one, padded to three
            ' digits. For example, "LID42-000" becomes "LID42-001", and "LID42-009" becomes
            ' "LID42-010".
            strID = Left(strID, Len(strID) - 3) & Format(NZInt(Right(strID, 3), 0) + 1, "000")
        End If

        pg.ClientScript.RegisterClientScriptBlock(pg.GetType, strID, "alert('" & ScriptQuotes(strMsg) & "')", True)
        ' Stored only after registering, so the next call in this session increments from the key
        ' just used.
        pg.Session("InvScriptID") = strID
    End Sub


    'FrameWork Comms
    Public Sub DefaultServiceSMS_Wake()
        ' These four members only forward to the shared DefaultSMSSvc and DefaultEmailSvc objects,
        ' which must already exist when they are called.
        DefaultSMSSvc.WakeService()
    End Sub

    Public Sub DefaultServiceEmail_Wake()
        DefaultEmailSvc.WakeService()
    End Sub

    Public Function DefaultServiceSMS_IsAlive() As Boolean
        Return DefaultSMSSvc.ServiceIsAlive
    End Function

    Public Function DefaultServiceEmail_IsAlive() As Boolean
        Return DefaultEmailSvc.ServiceIsAlive
    End Function

    Public Sub SendMailInit2(ByRef SMTP_Server As String, ByRef UserID As String, ByRef Password As String, ByRef Auth As Integer, ByRef SMTPEmailAddr As String, ByRef POP_Server As String, ByRef POPb4SMTP As Boolean, ByRef Subject As String, Optional ByVal SvcCfgIndex As Integer = 1)
        ' Every setting parameter is ByRef, so _SendMailInit2 can write configuration values back
        ' into the caller's variables. SvcCfgIndex picks the configuration and defaults to 1.
        _SendMailInit2(SMTP_Server, UserID, Password, Auth, SMTPEmailAddr, POP_Server, POPb4SMTP, Subject, SvcCfgIndex)
    End Sub

    Public Function SendEmail4(ByVal MessageID As String,
                               ByVal Subject As String,
                               ByVal Message As String,
                               ByVal FromEmail As String,
                               ByVal ToEmail As String,
                               ByVal BccEmail As String,
                               ByVal SMTPSvr As String,
                               ByVal SMTPUser As String,
                               ByVal SMTPPwd As String,
                               ByVal SMTPAuth As String,
                               ByVal ReversePath As String,
                               ByVal POPSvr As String,
                               Optional ByRef ResultMsg As String = "") As Boolean

        ' Maps the older signature onto _SendEmail5. CC is empty, the port is passed as 0,
        ' LogToRoleID is -1, and the caller's MessageID and server settings are used instead of
        ' DefaultEmailSettings.
        Return _SendEmail5(Subject, Message, FromEmail, ToEmail, "", BccEmail, SMTPSvr, SMTPUser, SMTPPwd, 0, SMTPAuth, ReversePath, POPSvr, -1, MessageID, ResultMsg)
    End Function

    Public Function SendEmail5(ByVal Subject As String,
                               ByVal Message As String,
                               ByVal FromEmail As String,
                               ByVal ToEmail As String,
                               ByVal CcEmail As String,
                               ByVal BccEmail As String,
                               Optional ByVal LogToRoleID As Integer = -1,
                               Optional ByRef ResultMsg As String = "") As Boolean
        ' Every server setting comes from DefaultEmailSettings. The reverse path is SMTPEmailAddr
        ' only when AutoReversePath is set, and empty otherwise.
        Return _SendEmail5(Subject, Message, FromEmail, ToEmail, CcEmail, BccEmail, DefaultEmailSettings.SMTPSvr, DefaultEmailSettings.SMTPUser, DefaultEmailSettings.SMTPPwd, DefaultEmailSettings.SMTPSvrPort, DefaultEmailSettings.SMTPAuth, IIf(DefaultEmailSettings.AutoReversePath, DefaultEmailSettings.SMTPEmailAddr, ""), DefaultEmailSettings.POPSvr, LogToRoleID, "", ResultMsg)
    End Function

    Public Function SendEmailFromTemplateFile(ByVal Subject As String,
                                              ByVal TemplateFilename As String,
                                              ByRef Tokens() As String,
                                              ByRef TokenContent() As String,
                                              Optional ByRef PrePendContent As String = "",
                                              Optional ByRef AppendContent As String = "",
                                              Optional ByVal FromEmail As String = "",
                                              Optional ByVal ToEmail As String = "",
                                              Optional ByVal CcEmail As String = "",
                                              Optional ByVal BccEmail As String = "",
                                              Optional ByVal LogToRoleID As Integer = -1,
                                              Optional ByRef ResultMsg As String = "") As Boolean

        ' Reads the template and applies the tokens plus the prepended and appended content in one
        ' step. Any problem is reported through ResultMsg.
        Dim strMessage As String = GetFileTextAndProcessTokens(TemplateFilename, Tokens, TokenContent, PrePendContent, AppendContent, ResultMsg)

        ' An empty result (unreadable file, or a file with no text) sends nothing and returns
        ' False.
        If Len(strMessage) > 0 Then
            ' The subject gets the same token arrays as the body. The body already had its tokens
            ' applied during the file read.
            Content_ProcessTokens(Subject, Tokens, TokenContent)
            ' Loads the module settings on demand, because the call below dereferences
            ' DefaultEmailSettings.
            If DefaultEmailSettings Is Nothing Then InitModule("")

            If DefaultEmailSettings Is Nothing Then InitModule("")
            Return _SendEmail5(Subject, strMessage, FromEmail, ToEmail, CcEmail, BccEmail, DefaultEmailSettings.SMTPSvr, DefaultEmailSettings.SMTPUser, DefaultEmailSettings.SMTPPwd, DefaultEmailSettings.SMTPSvrPort, DefaultEmailSettings.SMTPAuth, IIf(DefaultEmailSettings.AutoReversePath, DefaultEmailSettings.SMTPEmailAddr, ""), DefaultEmailSettings.POPSvr, LogToRoleID, "", ResultMsg)

        Else
            Return False
        End If
    End Function

    Public Function SendEmailFromTemplateFiles(ByVal Subject As String,
                                               ByVal TemplateFilenames() As String,
                                               ByRef Tokens() As String,
                                               ByRef TokenContent() As String,
                                               ByVal FromEmail As String,
                                               ByVal ToEmail As String,
                                               ByVal CcEmail As String,
                                               ByVal BccEmail As String,
                                               Optional ByVal LogToRoleID As Integer = -1,
                                               Optional ByRef ResultMsg As String = "") As Boolean
        Dim strMessage As String = String.Empty
        ' Files are read in array order and joined with no separator. Tokens are not applied per
        ' file here; they are applied once to the whole joined text below.
        For i As Integer = 0 To UBound(TemplateFilenames)
            strMessage &= GetFileTextAndProcessTokens(TemplateFilenames(i), Nothing, Nothing, "", "", ResultMsg)
        Next

        ' The message is sent only if at least one file produced text; a partial failure still
        ' sends whatever was read.
        If Len(strMessage) > 0 Then
            Content_ProcessTokens(Subject, Tokens, TokenContent)
            Content_ProcessTokens(strMessage, Tokens, TokenContent)
            ' Unlike the single-file variant, this one does not call InitModule first, so
            ' DefaultEmailSettings must already be loaded.
            Return _SendEmail5(Subject, strMessage, FromEmail, ToEmail, CcEmail, BccEmail, DefaultEmailSettings.SMTPSvr, DefaultEmailSettings.SMTPUser, DefaultEmailSettings.SMTPPwd, DefaultEmailSettings.SMTPSvrPort, DefaultEmailSettings.SMTPAuth, IIf(DefaultEmailSettings.AutoReversePath, DefaultEmailSettings.SMTPEmailAddr, ""), DefaultEmailSettings.POPSvr, LogToRoleID, "", ResultMsg)
        Else
            Return False
        End If
    End Function

    Public Function SendEmailFromTemplateFilesAndContent(ByVal Subject As String, _
                                                         ByVal TemplateFilenamesOrContent() As String, _
                                                         ByRef Tokens() As String, _
                                                         ByRef TokenContent() As String, _
                                                         ByVal FromEmail As String, _
                                                         ByVal ToEmail As String, _
                                                         ByVal CcEmail As String, _
                                                         ByVal BccEmail As String, _
                                                         Optional ByVal LogToRoleID As Integer = -1,
                                                         Optional ByRef ResultMsg As String = "") As Boolean
        Dim strMessage As String = String.Empty
        For i As Integer = 0 To UBound(TemplateFilenamesOrContent)
            ' An entry counts as inline content when its first eight characters are "Content:",
            ' compared without regard to case, so "content:" also matches. Any other entry is
            ' treated as a file name.
            If InStr(Left(TemplateFilenamesOrContent(i), 8), "Content:", CompareMethod.Text) = 1 Then
                ' Mid from position 9 drops the eight-character prefix, so "Content:<p>Hi</p>"
                ' contributes "<p>Hi</p>".
                strMessage &= Mid(TemplateFilenamesOrContent(i), 9)
            Else
                strMessage &= GetFileTextAndProcessTokens(TemplateFilenamesOrContent(i), Nothing, Nothing, "", "", ResultMsg)
            End If
        Next

        ' Inline content and file text are joined first, then tokens are processed over the joined
        ' text. A token written in inline content is therefore replaced just like one in a file.
        If Len(strMessage) > 0 Then
            Content_ProcessTokens(Subject, Tokens, TokenContent)
            Content_ProcessTokens(strMessage, Tokens, TokenContent)
            Return _SendEmail5(Subject, strMessage, FromEmail, ToEmail, CcEmail, BccEmail, DefaultEmailSettings.SMTPSvr, DefaultEmailSettings.SMTPUser, DefaultEmailSettings.SMTPPwd, DefaultEmailSettings.SMTPSvrPort, DefaultEmailSettings.SMTPAuth, IIf(DefaultEmailSettings.AutoReversePath, DefaultEmailSettings.SMTPEmailAddr, ""), DefaultEmailSettings.POPSvr, LogToRoleID, "", ResultMsg)
        Else
            Return False
        End If
    End Function

    Public Function SendEmailEmbed4(ByVal MessageID As String, _
                                   ByVal Subject As String, _
                                   ByVal strURL As String, _
                                   ByVal FromEmail As String, _
                                   ByVal ToEmail As String, _
                                   ByVal BccEmail As String, _
                                   ByVal SMTPSvr As String, _
                                   ByVal SMTPUser As String, _
                                   ByVal SMTPPwd As String, _
                                   ByVal SMTPAuth As String, _
                                   ByVal ReversePath As String, _
                                   ByVal POPSvr As String, _
                                   Optional ByRef ResultMsg As String = "") As Boolean
        ' Forwards all arguments in the same order, with no defaults filled in.
        Return _SendEmailEmbed4(MessageID, Subject, strURL, FromEmail, ToEmail, BccEmail, SMTPSvr, SMTPUser, SMTPPwd, SMTPAuth, ReversePath, POPSvr, ResultMsg)
    End Function

    Public Function SendEmailEmbedViaImpersonation4(ByVal ImpersonateID As Integer, _
                                                    ByVal MessageID As String, _
                                                    ByVal Subject As String, _
                                                    ByVal strAppPath As String, _
                                                    ByVal strRelURL As String, _
                                                    ByVal FromEmail As String, _
                                                    ByVal ToEmail As String, _
                                                    ByVal BccEmail As String, _
                                                    ByVal SMTPSvr As String, _
                                                    ByVal SMTPUser As String, _
                                                    ByVal SMTPPwd As String, _
                                                    ByVal SMTPAuth As String, _
                                                    ByVal ReversePath As String, _
                                                    ByVal POPSvr As String, _
                                                    Optional ByRef ResultMsg As String = "") As Boolean
        ' Passes strAppPath and strRelURL through separately, leaving the caller to split the page
        ' address the way the impersonation fetch expects.
        Return _SendEmailEmbedViaImpersonation4(ImpersonateID, MessageID, Subject, strAppPath, strRelURL, FromEmail, ToEmail, BccEmail, SMTPSvr, SMTPUser, SMTPPwd, SMTPAuth, ReversePath, POPSvr, ResultMsg)
    End Function

    Public Function getAttachmentBody(ByRef strURL As String, Optional ByVal bAddURLLink As Boolean = True, Optional ByRef strResultMsg As String = "", Optional ByVal strAltURL As String = Nothing) As String
        ' Fixes the link target to the fetched URL by passing an empty MsgURLLink.
        Return getAttachmentBody2(strURL, bAddURLLink, strResultMsg, strAltURL, "")
    End Function

    ''' <summary>
    ''' strURL is ByRef, so when the prefix below is added the caller also sees the adjusted URL.
    ''' </summary>
    Friend Function getAttachmentBody2(ByRef strURL As String, Optional ByVal bAddURLLink As Boolean = True, Optional ByRef strResultMsg As String = "", Optional ByVal strAltURL As String = Nothing, Optional ByVal MsgURLLink As String = "") As String
        Dim strMsg As String = Nothing

        If Not System.Text.RegularExpressions.Regex.IsMatch(strURL.Trim, "^https?\:\/\/") And Not System.Text.RegularExpressions.Regex.IsMatch(strURL.Trim, "^\/") Then
            strURL = "http://" & strURL
        End If

        ' When strAltURL is given, that page is fetched instead, but the link written into the
        ' body still defaults to strURL.
        strMsg = getWebPage(IIf(strAltURL Is Nothing, strURL, strAltURL), strResultMsg)

        ' An empty or failed fetch yields "", and strResultMsg carries whatever getWebPage
        ' reported.
        If Len(strMsg) = 0 Then
            Return ""
        Else
            If bAddURLLink Then
                ' An explicit MsgURLLink wins; otherwise the link points back at the (possibly
                ' prefixed) original URL.
                If Len(MsgURLLink) = 0 Then MsgURLLink = strURL
                _ProcessMsgURLRef(strMsg, MsgURLLink)
            End If
            Return strMsg
        End If
    End Function

    Public Function getAttachmentBodyViaImpersonation(ByVal ImpersonateID As Integer, _
                                                        ByVal strAppServer As String, _
                                                        ByVal strAppName As String, _
                                                        ByVal strRelURL As String, _
                                                        Optional ByVal bAddURLLink As Boolean = True, _
                                                        Optional ByRef strResultMsg As String = "", _
                                                        Optional ByVal strAltAppServer As String = Nothing, _
                                                        Optional ByVal strAltAppName As String = Nothing) As String
        ' Leaves MsgURLLink empty, so the link defaults to the primary server, app name and
        ' relative URL.
        Return getAttachmentBodyViaImpersonation2(ImpersonateID, strAppServer, strAppName, strRelURL, bAddURLLink, strResultMsg, strAltAppServer, strAltAppName, "")
    End Function

    Friend Function getAttachmentBodyViaImpersonation2(ByVal ImpersonateID As Integer, _
                                                        ByVal strAppServer As String, _
                                                        ByVal strAppName As String, _
                                                        ByVal strRelURL As String, _
                                                        Optional ByVal bAddURLLink As Boolean = True, _
                                                        Optional ByRef strResultMsg As String = "", _
                                                        Optional ByVal strAltAppServer As String = Nothing, _
                                                        Optional ByVal strAltAppName As String = Nothing, _
                                                        Optional ByVal MsgURLLink As String = "") As String
        Dim strMsg As String = Nothing

        ' The alternate location is used only when both the alternate server and the alternate app
        ' name are supplied; either one missing falls back to the primary pair.
        If strAltAppServer Is Nothing Or strAltAppName Is Nothing Then
            ' The app path is server plus app name, and the relative URL is app name plus
            ' strRelURL. With server "S", name "N/" and page "p.aspx", the call gets "SN/" and
            ' "N/p.aspx".
            strMsg = getWebPageViaImpersonation(ImpersonateID, strAppServer & strAppName, strAppName & strRelURL, strResultMsg)
        Else
            strMsg = getWebPageViaImpersonation(ImpersonateID, strAltAppServer & strAltAppName, strAltAppName & strRelURL, strResultMsg)
        End If

        If Len(strMsg) = 0 Then
            Return ""
        Else
            If bAddURLLink Then
                ' Built from the primary values even when the page came from the alternate
                ' location, so the reader is sent to the primary address.
                If Len(MsgURLLink) = 0 Then MsgURLLink = strAppServer & strAppName & strRelURL
                _ProcessMsgURLRef(strMsg, MsgURLLink)
            End If
            Return strMsg
        End If
    End Function

    ''' <summary>
    ''' Rewrites every spacing and quoting variant of an href pointing at EmailURLRef, with or
    ''' without "#", into the single form href='#EmailURLRef'. _ProcessMsgURLRef then needs to
    ''' search for just that one string. Comparison ignores case.
    ''' </summary>
    Friend Sub _CleanMsgURLRef(ByRef MsgBody As String)
        MsgBody = Replace(MsgBody, "href='EmailURLRef'", "href='#EmailURLRef'", 1, -1, CompareMethod.Text)
        MsgBody = Replace(MsgBody, "href = 'EmailURLRef'", "href='#EmailURLRef'", 1, -1, CompareMethod.Text)
        MsgBody = Replace(MsgBody, "href= 'EmailURLRef'", "href='#EmailURLRef'", 1, -1, CompareMethod.Text)
        MsgBody = Replace(MsgBody, "href ='EmailURLRef'", "href='#EmailURLRef'", 1, -1, CompareMethod.Text)
        MsgBody = Replace(MsgBody, "href=""EmailURLRef""", "href='#EmailURLRef'", 1, -1, CompareMethod.Text)
        MsgBody = Replace(MsgBody, "href = ""EmailURLRef""", "href='#EmailURLRef'", 1, -1, CompareMethod.Text)
        MsgBody = Replace(MsgBody, "href= ""EmailURLRef""", "href='#EmailURLRef'", 1, -1, CompareMethod.Text)
        MsgBody = Replace(MsgBody, "href =""EmailURLRef""", "href='#EmailURLRef'", 1, -1, CompareMethod.Text)

        ' These run after the forms without "#", so the output of the earlier lines is already
        ' canonical and is not touched again.
        MsgBody = Replace(MsgBody, "href = '#EmailURLRef'", "href='#EmailURLRef'", 1, -1, CompareMethod.Text)
        MsgBody = Replace(MsgBody, "href= '#EmailURLRef'", "href='#EmailURLRef'", 1, -1, CompareMethod.Text)
        MsgBody = Replace(MsgBody, "href ='#EmailURLRef'", "href='#EmailURLRef'", 1, -1, CompareMethod.Text)
        MsgBody = Replace(MsgBody, "href=""#EmailURLRef""", "href='#EmailURLRef'", 1, -1, CompareMethod.Text)
        MsgBody = Replace(MsgBody, "href = ""#EmailURLRef""", "href='#EmailURLRef'", 1, -1, CompareMethod.Text)
        MsgBody = Replace(MsgBody, "href= ""#EmailURLRef""", "href='#EmailURLRef'", 1, -1, CompareMethod.Text)
        MsgBody = Replace(MsgBody, "href =""#EmailURLRef""", "href='#EmailURLRef'", 1, -1, CompareMethod.Text)
    End Sub

    ''' <summary>
    ''' Turns link markers into an href to URL2Msg. For example, "&lt;a
    ''' --EmailHrefLeft--#EmailURLRef--EmailHrefRight--=""""&gt;" first becomes "&lt;a
    ''' href='#EmailURLRef'&gt;", and then the href is given the URL.
    ''' </summary>
    Friend Sub _ProcessMsgURLRef(ByRef MsgBody As String, ByVal URLLink2Msg As String)
        ' The InStr guards only skip work; Replace would leave the text unchanged anyway when the
        ' marker is absent.
        If InStr(MsgBody, "--EmailHrefLeft--", CompareMethod.Text) > 0 Then MsgBody = Replace(MsgBody, "--EmailHrefLeft--", "href='", 1, -1, CompareMethod.Text)
        If InStr(MsgBody, "--EmailHrefRight--", CompareMethod.Text) > 0 Then
            ' The forms with an empty ="" or ='' after the right marker are replaced before the
            ' bare marker. Done the other way round, the bare replacement would leave the empty
            ' attribute behind after the closing quote.
            MsgBody = Replace(MsgBody, "--EmailHrefRight--=""""", "'", 1, -1, CompareMethod.Text)
            MsgBody = Replace(MsgBody, "--EmailHrefRight-- =""""", "'", 1, -1, CompareMethod.Text)
            MsgBody = Replace(MsgBody, "--EmailHrefRight--= """"", "'", 1, -1, CompareMethod.Text)
            MsgBody = Replace(MsgBody, "--EmailHrefRight-- = """"", "'", 1, -1, CompareMethod.Text)
            MsgBody = Replace(MsgBody, "--EmailHrefRight--=''", "'", 1, -1, CompareMethod.Text)
            MsgBody = Replace(MsgBody, "--EmailHrefRight-- =''", "'", 1, -1, CompareMethod.Text)
            MsgBody = Replace(MsgBody, "--EmailHrefRight--= ''", "'", 1, -1, CompareMethod.Text)
            MsgBody = Replace(MsgBody, "--EmailHrefRight-- = ''", "'", 1, -1, CompareMethod.Text)
            MsgBody = Replace(MsgBody, "--EmailHrefRight--", "'", 1, -1, CompareMethod.Text)
        End If

        ' Must run before the substitution below, which only recognises the canonical
        ' href='#EmailURLRef'.
        _CleanMsgURLRef(MsgBody)

        If InStr(MsgBody, "href='#EmailURLRef'", CompareMethod.Text) > 0 OrElse InStr(MsgBody, "--EmailURLRef--", CompareMethod.Text) > 0 Then
            ' The link is inserted verbatim inside single quotes. Standalone --EmailURLRef--
            ' markers in text become the bare URL.
            MsgBody = Replace(MsgBody, "href='#EmailURLRef'", "href='" & URLLink2Msg & "'", 1, -1, CompareMethod.Text)
            MsgBody = Replace(MsgBody, "--EmailURLRef--", URLLink2Msg, 1, -1, CompareMethod.Text)
        End If
    End Sub

    Public Function getWebPage(ByRef strURL As String, Optional ByRef strResultMsg As String = "") As String
        ' strURL is ByRef and is handed on as is, so _getWebPage2 can change the caller's
        ' variable.
        Return _getWebPage2(strURL, strResultMsg)
    End Function

    Public Function getWebPageViaImpersonation(ByVal ImpersonateID As Integer, ByVal strAppPath As String, ByVal strRelURL As String, Optional ByRef strResultMsg As String = "") As String
        Return _getWebPageViaImpersonation2(ImpersonateID, strAppPath, strRelURL, strResultMsg)
    End Function

    Public Function GetContactInfoIDCode(ByVal ContactInfoID As Integer) As String
        ' Returns whatever code _GetContactInfoIDCode produces for the given ID.
        Return _GetContactInfoIDCode(ContactInfoID)
    End Function

    Public Sub addlinkToPanel(ByVal panelNum As Panel, _
                            ByVal PageName As String, _
                            ByVal strQueryString As String, _
                            ByVal lnkText As String, _
                            Optional ByVal bSelected As Boolean = False, _
                            Optional ByVal bAddOnClick As Boolean = True, _
                            Optional ByVal strSubmitID As String = "", _
                            Optional ByVal strRedirectID As String = "")
        ' Forwards every argument, including the defaults: not selected, onclick added, and empty
        ' submit and redirect IDs.
        _addlinkToPanel(panelNum, PageName, strQueryString, lnkText, bSelected, bAddOnClick, strSubmitID, strRedirectID)
    End Sub

    Public Function GetVersionNo() As String
        Return _GetVersionNo()
    End Function
    Public Function CreateContactFollowup(ByVal RoleID As Integer, ByVal ContactID As Integer, ByVal ContactDate As Date, ByVal FollowupType As String, ByVal Message As String, ByVal Data1 As String, ByVal Data2 As String) As Integer
        Dim strSQL As String
        ' Both CreatedBy and ModifiedBy are set to the current login, and both timestamps come
        ' from the database clock via GETDATE(). The trailing SELECT SCOPE_IDENTITY() makes the
        ' batch return the new row's identity.
        strSQL = "INSERT INTO tblCtcContactFollowup (RoleID,ContactID,ContactDate,FollowupType,Message,Data1,Data2,CreatedDate,ModifiedDate,CreatedBy,ModifiedBy) VALUES " & _
                    "(" & RoleID & "," & ContactID & "," & SQLQuotes(ContactDate, DBType.DBDateTime) & "," & SQLQuotes(FollowupType, DBType.DBStringN) & "," & _
                    SQLQuotes(Message, DBType.DBStringN) & "," & SQLQuotes(Data1, DBType.DBStringN) & "," & SQLQuotes(Data2, DBType.DBStringN) & "," & _
                    "GETDATE(),GETDATE()," & IGWebAppSecure.Main.GetCurrentLoginID() & "," & IGWebAppSecure.Main.GetCurrentLoginID() & "); SELECT SCOPE_IDENTITY()"
        ' A missing scalar becomes 0, so 0 means no ID was obtained.
        Return NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0)
    End Function
    Public Function UpdateContactFollowup(ByVal ContactFollowupID As Integer, ByVal RoleID As Integer, ByVal ContactDate As Date, ByVal Message As String, ByVal Data1 As String, ByVal Data2 As String) As Boolean
        Dim strSQL As String
        ' ContactID and FollowupType are not part of the update; they keep their inserted values.
        ' ContactDate is formatted here with DBType.DBDate, while the insert uses
        ' DBType.DBDateTime.
        strSQL = "UPDATE tblCtcContactFollowup SET RoleID=" & RoleID & ",Message=" & SQLQuotes(Message, DBType.DBStringN) & ",ContactDate=" & SQLQuotes(ContactDate, DBType.DBDate) & _
                    ",Data1=" & SQLQuotes(Data1, DBType.DBStringN) & ",Data2=" & SQLQuotes(Data2, DBType.DBStringN) & _
                    ",ModifiedDate=GETDATE(),ModifiedBy=" & IGWebAppSecure.Main.GetCurrentLoginID() & " WHERE ContactFollowupID=" & ContactFollowupID

        ' True only when at least one row changed, so an unknown ContactFollowupID gives False.
        Return ExecSQLNonQuery(strSQL, 240, False, "") > 0
    End Function
    Public Function DeleteContactFollowup(ByVal ContactFollowupID As Integer) As Boolean
        Dim strSQL As String
        strSQL = "DELETE FROM tblCtcContactFollowup WHERE ContactFollowupID=" & ContactFollowupID
        ' Returns False when no row matched the ID, which includes an ID that was already deleted.
        Return ExecSQLNonQuery(strSQL, 240, False, "") > 0
    End Function

    Public Function RelationshipAdd(ByVal RoleID_A As Integer, ByVal RoleID_B As Integer, ByVal RelLookUpID As Integer, Optional ByVal RelDataAB As String = Nothing, Optional ByVal RelDataBA As String = Nothing, Optional ByRef strError As String = Nothing) As Integer
        ' The two data strings describe the link from A to B and from B to A respectively.
        ' strError is ByRef and collects messages for the caller.
        Return _RelationshipAdd(RoleID_A, RoleID_B, RelLookUpID, RelDataAB, RelDataBA, strError)
    End Function

    Public Function RelationshipRemove(ByVal LinkID As String, Optional ByRef strError As String = Nothing) As Integer
        ' LinkID is a String and is forwarded without conversion.
        Return _RelationshipRemove(LinkID, strError)
    End Function

End Module
