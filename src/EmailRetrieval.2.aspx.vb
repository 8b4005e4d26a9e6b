Imports System.Web
Imports IGWebAppSecure

''' <summary>
''' Lets a visitor recover a username or reset a password by entering an email address or entity
''' key. Page_Load opens an impersonation session under "Admin" and keeps its key in IKey, which the
''' Unload and AbortTransaction handlers use to end it. The search button looks up to three matching
''' persons with a login. For each one it calls SendUsername and/or SendPassword with the person's
''' two addresses. SendPassword gets its links from GetResetURL, and the click handler then counts
''' distinct addresses to pick the result message.
''' </summary>
Public Class EmailRetrieval_HOPE
    Inherits System.Web.UI.Page

#Region "Security"
    ''' <summary>
    ''' Holds the impersonation key and is non-empty only from Page_Load until one of the cleanup
    ''' handlers clears it, so it tells those handlers whether a session still needs removing.
    ''' </summary>
    Dim IKey As String = ""
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub
#End Region

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        IKey = GenImpersonationKey3("Admin", 120, "")
        ' The key is kept in IKey so that the database lookups and sends in the click handler run
        ' under this impersonation.
        ImpersonateUser(IKey)
    End Sub

    Private Sub Page_Unload(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        'Removes Impersonation
        On Error Resume Next
        ' The length check skips deletion when Page_Load never produced a key.
        If Len(IKey) > 0 Then DelMyImpersonationSession()
        IKey = ""

    End Sub

    Private Sub Page_AbortTransaction(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.AbortTransaction
        'Removes Impersonation
        On Error Resume Next
        ' This does the same cleanup as Page_Unload, so an aborted transaction also ends the
        ' impersonation session.
        If Len(IKey) > 0 Then DelMyImpersonationSession()
        IKey = ""
    End Sub

    ''' <summary>
    ''' Builds the reset link from the configured PwdResetURL value when there is one, and otherwise
    ''' derives it from the current request.
    ''' </summary>
    Private Function GetResetURL(ByVal ResetKey As String, Optional Cancel As Boolean = False) As String
        'Purpose   : Build reset URL
        Dim sSQL, sTmp, sURL As String

        sSQL = "SELECT LookupValue FROM tblSecLookup WHERE LookupCat=N'Config' AND LookupKey=N'PwdResetURL'"
        sURL = NZStr(ExecSQLScalar(sSQL))

        If Len(sURL) = 0 Then
            'Assume it is in the same site: the site's configured e-mail address with the calling path
            sTmp = EmailAppProtocol & EmailAppIP & HttpContext.Current.Request.Url.PathAndQuery
            ' The swap is case-insensitive and keeps the host and any query string. For example, a
            ' request for /draraVel/Contacts/EmailRetrieval.aspx becomes protocol & address &
            ' /Security/PwdRetrieval.aspx, and a path that does not match passes through
            ' unchanged.
            sURL = Replace(sTmp, "/draraVel/Contacts/EmailRetrieval.aspx", "/Security/PwdRetrieval.aspx", , , vbTextCompare)

            'If we are forcing HTTPS, replace our reset URL
            sSQL = "SELECT LookupValue FROM tblSecLookup WHERE LookupCat=N'Config' AND LookupKey=N'HTTPSOnly'"
            ' The HTTPS rewrite only happens in this fallback branch, so a configured PwdResetURL
            ' is used exactly as stored.
            If NZInt(ExecSQLScalar(sSQL)) > 0 Then sURL = Replace(sURL, "http://", "https://", , , vbTextCompare)
        End If

        ' An empty URL stays empty and gets no key. Otherwise the key is URL-encoded, so "ab+c"
        ' becomes "?RKey=ab%2bc", and the cancel variant adds "&Cancel=1".
        If Len(sURL) > 0 Then sURL = sURL & "?RKey=" & Web.HttpUtility.UrlEncode(ResetKey) & IIf(Cancel, "&Cancel=1", "")

        GetResetURL = sURL
    End Function

    ''' <summary>
    ''' Reads the subject and sender for the UserIDRetrieval category and mails the username
    ''' template to each non-empty address. It returns True if at least one send reports success.
    ''' </summary>
    Friend Function SendUsername(ByVal PersonID As Integer, ByVal PersonalRoleID As Integer, ByVal LoginID As Integer, ByVal DispName As String, ByVal Email1 As String, ByVal Email2 As String) As Boolean
        Dim sTmp, sEmailSub, sEmailFrom As String
        Dim sEnc As String
        Dim tDES As cTripleDES
        Dim sUserID As String
        Dim bEMail1WasSent, bEMail2WasSent As Boolean

        sTmp = "SELECT LookupValue FROM tblSecLookup WHERE LookupCat='UserIDRetrieval' AND LookupKey='EmailSubject'"
        sEmailSub = NZStr(ExecSQLScalar(sTmp))
        sTmp = "SELECT LookupValue FROM tblSecLookup WHERE LookupCat='UserIDRetrieval' AND LookupKey='FromAddress'"
        sEmailFrom = NZStr(ExecSQLScalar(sTmp))

        tDES = New cTripleDES("YOUR_TRIPLEDES_KEY", "YOUR_TRIPLEDES_IV")
        sEnc = tDES.EncryptToAlphaNum("" & Format(PersonalRoleID, "#00000000"))

        ' The template's placeholders are replaced pairwise: [Name] with DispName and [userid]
        ' with the name found for LoginID.
        sUserID = GetUsername(LoginID)
        bEMail1WasSent = False
        bEMail2WasSent = False

        ' The two addresses are sent separately, so a failed first send does not stop the second.
        If Len(Email1) > 0 Then bEMail1WasSent = SendEmailFromTemplateFile(sEmailSub, "draravel\username.txt", New String() {"[Name]", "[userid]"}, New String() {DispName, sUserID}, , , sEmailFrom, Email1, , , , lblErrMsgs.Text)
        If Len(Email2) > 0 Then bEMail2WasSent = SendEmailFromTemplateFile(sEmailSub, "draravel\username.txt", New String() {"[Name]", "[userid]"}, New String() {DispName, sUserID}, , , sEmailFrom, Email2, , , , lblErrMsgs.Text)

        SendUsername = bEMail1WasSent Or bEMail2WasSent
    End Function

    ''' <summary>
    ''' Works like SendUsername but uses the PwdRetrieval lookups and the password template. In
    ''' place of a username it sends a reset link and a cancel link.
    ''' </summary>
    Friend Function SendPassword(ByVal PersonID As Integer, ByVal PersonalRoleID As Integer, ByVal LoginID As Integer, ByVal DispName As String, ByVal Email1 As String, ByVal Email2 As String) As Boolean
        Dim sEmailSub, sEmailFrom As String
        Dim bEMail1WasSent, bEMail2WasSent As Boolean
        Dim sEnc, sKey, sURL, sCancelURL As String
        Dim tDES As cTripleDES

        sEmailSub = NZStr(ExecSQLScalar("SELECT LookupValue FROM tblSecLookup WHERE LookupCat='PwdRetrieval' AND LookupKey='EmailSubject'"))
        sEmailFrom = NZStr(ExecSQLScalar("SELECT LookupValue FROM tblSecLookup WHERE LookupCat='PwdRetrieval' AND LookupKey='FromAddress'"))

        tDES = New cTripleDES("YOUR_TRIPLEDES_KEY", "YOUR_TRIPLEDES_IV")
        sEnc = tDES.EncryptToAlphaNum("" & Format(PersonalRoleID, "#00000000"))

        ' Only one reset key is created per call, so both addresses receive the same key.
        sKey = GenPasswordResetKey(LoginID, "Reason", 1440, lblErrMsgs.Text)
        sURL = GetResetURL(sKey)
        ' The cancel link uses the same key and differs only by the trailing Cancel flag.
        sCancelURL = GetResetURL(sKey, True)

        bEMail1WasSent = False
        bEMail2WasSent = False

        If Len(Email1) > 0 Then bEMail1WasSent = SendEmailFromTemplateFile(sEmailSub, "draravel\password.txt", New String() {"[Name]", "[URL]", "[URLC]"}, New String() {DispName, sURL, sCancelURL}, , , sEmailFrom, Email1, , , , lblErrMsgs.Text)
        If Len(Email2) > 0 Then bEMail2WasSent = SendEmailFromTemplateFile(sEmailSub, "draravel\password.txt", New String() {"[Name]", "[URL]", "[URLC]"}, New String() {DispName, sURL, sCancelURL}, , , sEmailFrom, Email2, , , , lblErrMsgs.Text)

        SendPassword = bEMail1WasSent Or bEMail2WasSent
    End Function

    ''' <summary>
    ''' Validates the input, then mails every matching person. Success is counted by distinct
    ''' addresses, not by persons or by send results, because the return values of the sends are
    ''' ignored.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        Dim dt As DataTable
        Dim sSQL As String, sEmail, sEmailUsed As String, sEmail2 As String
        Dim iRows As Integer, iRoleID As Integer

        On Error GoTo ErrHandler

        lblErrMsgs.Text = ""

        ' At least one of the two options must be ticked before anything is looked up.
        If Not (chkUserName.Checked Or chkPwd.Checked) Then
            lblErrMsgs.Text = "Please tick either one of the above fields."
            Exit Sub
        End If

        ' Input shorter than five characters after trimming is turned away without a query, using
        ' the same message as a real miss.
        If Len(Trim(Me.txtSearch.Text)) < 5 Then
            lbldisplay.Text = "If this is not your valid email, please write to membership@organisation.example your request to change email address. The following details must be provided in the email: Full name, NRIC/FIN, Email address and Mobile no."
            lblErrMsgs.Text = "No matching record found."
            Exit Sub
        End If

        ' Only persons with a positive LoginID qualify, and at most three rows come back. The
        ' untrimmed text is compared against Email1, Email2 and EntityKey.
        sSQL = "SELECT TOP 3 P.LoginID, P.PersonID, R.RoleID, P.DisplayName, R.Email1, R.Email2 FROM tblCtcPersons P INNER JOIN tblCtcRoles R ON P.PersonID=R.PersonID WHERE (ISNULL(P.LoginID,0) > 0) AND ((R.Email1 = " & SQLQuotes(Me.txtSearch.Text, DBType.DBStringN) & ") OR (R.Email2 = " & SQLQuotes(Me.txtSearch.Text, DBType.DBStringN) & ") OR (P.EntityKey = " & SQLQuotes(Me.txtSearch.Text, DBType.DBStringN) & "))"
        dt = Nothing
        sEmailUsed = ""
        iRows = 0

        Dim dr As DataRow

        If ExecSQLDR(sSQL, dt) > 0 Then
            For Each dr In dt.Rows
                ' Looks up the person's role with an empty Organisation and passes it on as the
                ' personal role.
                sSQL = "SELECT RoleID FROM tblCtcRoles WHERE LEN(ISNULL(Organisation,''))=0 AND PersonID=" & NZInt(dr("PersonID"))
                iRoleID = NZInt(ExecSQLScalar(sSQL))

                sEmail = NZStr(dr("Email1"))
                sEmail2 = NZStr(dr("Email2"))
                If Me.chkUserName.Checked Then SendUsername(NZInt(dr("PersonID")), iRoleID, NZInt(dr("LoginID")), NZStr(dr("DisplayName")), sEmail, sEmail2)
                If Me.chkPwd.Checked Then SendPassword(NZInt(dr("PersonID")), iRoleID, NZInt(dr("LoginID")), NZStr(dr("DisplayName")), sEmail, sEmail2)
                ' Wrapping the list and the candidate in ", " delimiters makes this a
                ' whole-address, case-insensitive match. For example, with sEmailUsed "a@x, b@x",
                ' the text ", a@x, b@x, " already contains ", B@x, ", so that address is not
                ' counted again.
                If Len(sEmail) > 0 AndAlso InStr(", " & sEmailUsed & ", ", ", " & sEmail & ", ", vbTextCompare) = 0 Then
                    sEmailUsed = sEmailUsed & IIf(Len(sEmailUsed) > 0, ", ", "") & sEmail
                    iRows = iRows + 1
                End If

                If Len(sEmail2) > 0 AndAlso InStr(", " & sEmailUsed & ", ", ", " & sEmail2 & ", ", vbTextCompare) = 0 Then
                    sEmailUsed = sEmailUsed & IIf(Len(sEmailUsed) > 0, ", ", "") & sEmail2
                    iRows = iRows + 1
                End If
            Next

            ' With two or more distinct addresses the message uses the plural, and with exactly
            ' one the singular.
            If iRows > 1 Then
                lblErrMsgs.Text = "Your request has been successfully sent to your registered emails."
                lbldisplay.Text = "If this is not your valid email, please write to membership@organisation.example your request to change email address. The following details must be provided in the email: Full name, NRIC/FIN, Email address and Mobile no."
            ElseIf iRows = 1 Then
                lblErrMsgs.Text = "Your request has been successfully sent to your registered email."
                lbldisplay.Text = "If this is not your valid email, please write to membership@organisation.example your request to change email address. The following details must be provided in the email: Full name, NRIC/FIN, Email address and Mobile no."
            Else
                ' Rows matched, but none of them had an address.
                lblErrMsgs.Text = "No email address found to send to."
                lbldisplay.Text = "If this is not your valid email, please write to membership@organisation.example your request to change email address. The following details must be provided in the email: Full name, NRIC/FIN, Email address and Mobile no."
            End If
        Else
            lblErrMsgs.Text = "No matching record found."
            lbldisplay.Text = "If this is not your valid email, please write to membership@organisation.example your request to change email address. The following details must be provided in the email: Full name, NRIC/FIN, Email address and Mobile no."
        End If

        Exit Sub


ErrHandler:
        ' Logs the number and description glued to the prefix, for example
        ' "draraVel.EmailRetrival5: ...". The labels keep whatever they were last set to before
        ' the error.
        Call ModuleLog("draraVel.EmailRetrival" & Err.Number & ": " & Err.Description)

    End Sub


End Class
