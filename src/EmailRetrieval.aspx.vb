Imports ceTe.DynamicPDF
Imports IGWebAppSecure

Public Class EmailRetrieval
    Inherits System.Web.UI.Page
    Private designerPlaceholderDeclaration As System.Object
    ''' <summary>
    ''' Impersonation key created in Page_Load. A non-empty value tells Page_Unload and
    ''' Page_AbortTransaction that an impersonation session exists and must be deleted.
    ''' </summary>
    Private IKey As String = ""

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' Runs on every request, postbacks included, so the impersonation set up here is also in force
    ''' while btnSearch_Click sends mail. The message lookup runs only on the first load, and an
    ''' empty lookup value leaves lblMsg's markup text unchanged.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim DefMsg As String
        Dim SQL As String
        IKey = IGWebAppSecure.Main.GenImpersonationKey3("Admin", 120)
        IGWebAppSecure.Main.ImpersonateUser(IKey)
        If Page.IsPostBack = False Then
            SQL = "SELECT TOP 1 LookupValue FROM tblSecLookup WHERE LookupCat=N'ForgotPassword_Msg'"
            DefMsg = NZStr(ExecSQLScalar(SQL))
            If Len(DefMsg) > 0 Then
                lblMsg.Text = DefMsg
            End If
        End If
    End Sub
    ''' <summary>
    ''' Errors are ignored so cleanup cannot throw during unload. Clearing IKey means that if
    ''' Page_AbortTransaction also runs, it will not delete the session a second time.
    ''' </summary>
    Private Sub Page_Unload(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        On Error Resume Next
        If Len(IKey) > 0 Then IGWebAppSecure.Main.DelMyImpersonationSession()
        IKey = ""
    End Sub
    Private Sub Page_AbortTransaction(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.AbortTransaction
        On Error Resume Next
        If Len(IKey) > 0 Then IGWebAppSecure.Main.DelMyImpersonationSession()
        IKey = ""
    End Sub
    ''' <summary>
    ''' A URL configured in tblSecLookup wins. Otherwise the URL is built from EmailAppProtocol,
    ''' EmailAppIP and the current request path, with this page's path swapped for the reset page.
    ''' For example, "/draraVel/Contacts/EmailRetrieval.aspx" becomes "/Security/PwdRetrieval.aspx",
    ''' and with ResetKey "a b" and Cancel True the suffix is "?RKey=a+b&amp;Cancel=1".
    ''' </summary>
    Private Function GetResetURL(ByVal ResetKey As String, Optional ByVal Cancel As Boolean = False) As String
        Dim SQL, url As String
        SQL = "SELECT LookupValue FROM tblSecLookup WHERE LookupCat=N'Config' AND LookupKey=N'PwdResetURL'"
        GetResetURL = NZStr(ExecSQLScalar(SQL, 240, False, ""), "")
        If Len(GetResetURL) = 0 Then
            url = EmailAppProtocol & EmailAppIP & System.Web.HttpContext.Current.Request.Url.PathAndQuery
            GetResetURL = Replace(url, "/draraVel/Contacts/EmailRetrieval.aspx", "/Security/PwdRetrieval.aspx", , , vbTextCompare)
            SQL = "SELECT LookupValue FROM tblSecLookup WHERE LookupCat=N'Config' AND LookupKey=N'HTTPSOnly'"
            ' The HTTPSOnly setting is applied only to the URL built here, never to a configured
            ' PwdResetURL. Any value above zero switches the scheme to https.
            If NZInt(ExecSQLScalar(SQL, 240, False, ""), 0) > 0 Then
                GetResetURL = Replace(GetResetURL, "http://", "https://", , , vbTextCompare)
            End If
        End If
        ' If no URL could be produced, the result stays empty and no key is appended.
        If Len(GetResetURL) > 0 Then GetResetURL = GetResetURL & "?RKey=" & System.Web.HttpUtility.UrlEncode(ResetKey) & IIf(Cancel, "&Cancel=1", "")
    End Function
    ''' <summary>
    ''' Reads the subject and sender address for UserIDRetrieval, resolves the login's username, and
    ''' mails the username template to each non-empty address. It returns True when at least one
    ''' send succeeds, and appends any email error text to RetMsg on a new line, leaving earlier
    ''' messages in place.
    ''' </summary>
    Friend Function SendUsername(ByVal PersonID As Integer, ByVal PersonalRoleID As Integer, ByVal LoginID As Integer, ByVal DispName As String, ByVal Email1 As String, ByVal Email2 As String, ByRef RetMsg As String) As Boolean
        Dim SQL As String
        Dim Fr, MsgSubject As String '(FROM)
        Dim sent1, sent2 As Boolean
        Dim EmailErrorMsg As String
        Dim EmailKey, username As String
        Dim objEncrypter As cTripleDES
        Dim sBody1(), sVar1() As String, sBody2(), sVar2() As String
        SQL = "SELECT LookupValue FROM tblSecLookup WHERE LookupCat='UserIDRetrieval' AND LookupKey='EmailSubject'"
        MsgSubject = NZStr(ExecSQLScalar(SQL, 240, False, ""), "")
        SQL = "SELECT LookupValue FROM tblSecLookup WHERE LookupCat='UserIDRetrieval' AND LookupKey='FromAddress'"
        Fr = NZStr(ExecSQLScalar(SQL, 240, False, ""), "")
        objEncrypter = New cTripleDES("YOUR_TRIPLEDES_KEY", "YOUR_TRIPLEDES_IV")
        EmailKey = objEncrypter.EncryptToAlphaNum("" & Format(PersonalRoleID, "#00000000"))
        username = IGWebAppSecure.Main.GetUsername(LoginID)
        sent1 = False : sent2 = False
        EmailErrorMsg = ""
        If Len(Email1) > 0 Then
            ' The token and value arrays are matched by index, so "[Name]" takes DispName and
            ' "[userid]" takes username. Both arrays must keep the same order and length.
            sBody1 = {"[Name]", "[userid]"}
            sVar1 = {DispName, username}
            sent1 = SendEmailFromTemplateFile(MsgSubject, "draravel\username.txt", sBody1, sVar1, "", "", Fr, Email1, "", "", -1, EmailErrorMsg)
        End If
        If Len(Email2) > 0 Then
            sBody2 = {"[Name]", "[userid]"}
            sVar2 = {DispName, username}
            sent2 = SendEmailFromTemplateFile(MsgSubject, "draravel\username.txt", sBody2, sVar2, "", "", Fr, Email2, "", "", -1, EmailErrorMsg)
        End If
        If Len(EmailErrorMsg) > 0 Then RetMsg = RetMsg & IIf(Len(RetMsg) > 0, vbCrLf, "") & EmailErrorMsg
        ' For example, if Email1 fails and Email2 succeeds, the result is True even though
        ' EmailErrorMsg may still have been appended to RetMsg.
        SendUsername = (sent1 Or sent2)
    End Function
    ''' <summary>
    ''' Logins with Status 'E' are refused before anything is sent, and RetMsg is replaced rather
    ''' than appended to in that case. Otherwise a reset key is generated, and a reset link plus a
    ''' cancel link are mailed through the password template to each non-empty address.
    ''' </summary>
    Friend Function SendPassword(ByVal PersonID As Integer, ByVal PersonalRoleID As Integer, ByVal LoginID As Integer, ByVal DispName As String, ByVal Email1 As String, ByVal Email2 As String, ByRef RetMsg As String) As Boolean
        Dim SQL As String
        Dim Fr, MsgSubject As String '(FROM)
        Dim ResetKey, ErrMsg As String
        Dim objEncrypter As cTripleDES
        Dim EmailKey, URL1, URL2 As String
        Dim sent1, sent2 As Boolean
        Dim EmailErrorMsg As String
        Dim sBody1(), sVar1() As String, sBody2(), sVar2() As String

        SQL = "SELECT TOP 1 1 FROM tblSecLogins WHERE LoginID=" & LoginID & " AND [Status]=N'E'"
        If NZInt(ExecSQLScalar(SQL)) <> 0 Then
            RetMsg = "External / AD Users - Please check with your administrator to reset or retrieve your password. Thank you!"
            Return False
        End If

        SQL = "SELECT LookupValue FROM tblSecLookup WHERE LookupCat='PwdRetrieval' AND LookupKey='EmailSubject'"
        MsgSubject = NZStr(ExecSQLScalar(SQL))
        SQL = "SELECT LookupValue FROM tblSecLookup WHERE LookupCat='PwdRetrieval' AND LookupKey='FromAddress'"
        Fr = NZStr(ExecSQLScalar(SQL))
        objEncrypter = New cTripleDES("YOUR_TRIPLEDES_KEY", "YOUR_TRIPLEDES_IV")
        EmailKey = objEncrypter.EncryptToAlphaNum("" & Format(PersonalRoleID, "#00000000"))
        ErrMsg = ""
        ResetKey = IGWebAppSecure.Main.GenPasswordResetKey(LoginID, "Reason", 1440, ErrMsg)
        ' A key-generation error stops the function before any email is sent, and the error text
        ' is appended to RetMsg.
        If Len(ErrMsg) > 0 Then
            RetMsg = RetMsg & IIf(Len(RetMsg) > 0, vbCrLf, "") & ErrMsg
            Return False
        End If
        If Len(ResetKey) > 0 Then
            ' Both links carry the same key. URL2 differs only by "&Cancel=1" and fills the
            ' template's "[URLC]" token.
            URL1 = GetResetURL(ResetKey)
            URL2 = GetResetURL(ResetKey, True)

            sent1 = False : sent2 = False
            EmailErrorMsg = ""
            If Len(Email1) > 0 Then
                sBody1 = {"[Name]", "[URL]", "[URLC]"}
                sVar1 = {DispName, URL1, URL2}
                sent1 = SendEmailFromTemplateFile(MsgSubject, "draravel\password.txt", sBody1, sVar1, , , Fr, Email1, , , , EmailErrorMsg)
            End If
            If Len(Email2) > 0 Then
                sBody2 = {"[Name]", "[URL]", "[URLC]"}
                sVar2 = {DispName, URL1, URL2}
                sent2 = SendEmailFromTemplateFile(MsgSubject, "draravel\password.txt", sBody2, sVar2, , , Fr, Email2, , , , EmailErrorMsg)
            End If
            If Len(EmailErrorMsg) > 0 Then RetMsg = RetMsg & IIf(Len(RetMsg) > 0, vbCrLf, "") & EmailErrorMsg
            SendPassword = (sent1 Or sent2)
            Exit Function
        End If
    End Function
    ''' <summary>
    ''' Needs at least one checkbox ticked. Trimmed search text shorter than 5 characters gets the
    ''' same "No matching record found." reply as a search with no hits.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        On Error GoTo L0
        Dim SQL, DispAry, ErrMsgs As String
        Dim Ary As DataTable
        Dim dr As DataRow
        Dim Email1, Email2 As String
        Dim Count As Integer
        Dim SearchSuccess As Boolean
        Dim PersonalRoleID As Integer
        Dim SubSQL As String

        lblErrMsgs.Text = ""

        If (chkUserName.Checked Or chkPwd.Checked) = False Then
            lblErrMsgs.Text = "Please tick either one of the above fields."
            Exit Sub
        End If
        If Len(Trim(txtSearch.Text)) < 5 Then
            lblErrMsgs.Text = "No matching record found."
            Exit Sub
        End If
        ' Matches the text against either role email or the person's EntityKey, only for people
        ' with a positive LoginID, and returns at most 3 rows. The value goes through SQLQuotes
        ' before it is placed in the query.
        SQL = "SELECT TOP 3 P.LoginID, P.PersonID, R.RoleID, P.DisplayName, R.Email1, R.Email2 " _
            & "FROM tblCtcPersons P INNER JOIN tblCtcRoles R ON P.PersonID=R.PersonID " _
            & "WHERE (ISNULL(P.LoginID,0) > 0) AND ((R.Email1 = " & SQLQuotes(txtSearch.Text, DBType.DBStringN) & ") OR " _
                & "(R.Email2 = " & SQLQuotes(txtSearch.Text, DBType.DBStringN) & ") OR " _
                & "(P.EntityKey = " & SQLQuotes(txtSearch.Text, DBType.DBStringN) & "))"
        Ary = Nothing
        DispAry = ""
        Count = 0
        ErrMsgs = ""
        SearchSuccess = True
        If ExecSQLDR(SQL, Ary) > 0 Then
            For Each dr In Ary.Rows
                ' The personal role is the person's role with an empty Organisation. Its ID is
                ' passed on as PersonalRoleID, separate from the matched row's RoleID.
                SubSQL = "SELECT RoleID FROM tblCtcRoles WHERE LEN(ISNULL(Organisation,''))=0 AND PersonID=" & NZInt(dr("PersonID"))
                PersonalRoleID = NZInt(ExecSQLScalar(SubSQL))
                Email1 = NZStr(dr("Email1")) : Email2 = NZStr(dr("Email2"))
                ' Both sends share ErrMsgs, so errors from every row and from both sends collect
                ' in one string. Any single failure marks the whole search unsuccessful.
                If chkUserName.Checked Then
                    If Not SendUsername(NZInt(dr("PersonID")), PersonalRoleID, NZInt(dr("LoginID")), NZStr(dr("DisplayName")), Email1, Email2, ErrMsgs) Then
                        SearchSuccess = False
                    End If
                End If
                If chkPwd.Checked Then
                    If Not SendPassword(NZInt(dr("PersonID")), PersonalRoleID, NZInt(dr("LoginID")), NZStr(dr("DisplayName")), Email1, Email2, ErrMsgs) Then
                        SearchSuccess = False
                    End If
                End If
                If Len(Email1) > 0 Then
                    If InStr(", " & DispAry & ", ", ", " & Email1 & ", ", vbTextCompare) = 0 Then
                        DispAry = DispAry & IIf(Len(DispAry) > 0, ", ", "") & Email1
                        Count = Count + 1
                    End If
                End If
                If Len(Email2) > 0 Then
                    If InStr(", " & DispAry & ", ", ", " & Email2 & ", ", vbTextCompare) = 0 Then
                        DispAry = DispAry & IIf(Len(DispAry) > 0, ", ", "") & Email2
                        Count = Count + 1
                    End If
                End If
            Next
            ' Singular or plural wording depends on Count. Rows that had no address at all give
            ' the "No email address found" reply.
            If SearchSuccess Then
                If Count > 1 Then
                    lblErrMsgs.Text = "Your request has been successfully sent to the email addresses on file."
                ElseIf Count = 1 Then
                    lblErrMsgs.Text = "Your request has been successfully sent to the email address on file."
                Else
                    lblErrMsgs.Text = "No email address found to send to."
                End If
            Else
                ' When failures produced no message text, a generic support message stands in for
                ' them. The CRLF separators are then turned into "<br>" so the label shows one
                ' message per line.
                ErrMsgs = "Some errors were encountered processing this request:" & vbCrLf _
                    & IIf(Len(ErrMsgs) > 0, ErrMsgs, "Unexpected error occurred - please contact support for assistance. Thank you!")
                lblErrMsgs.Text = Replace(ErrMsgs, vbCrLf, "<br>")
            End If
        Else
            lblErrMsgs.Text = "No matching record found."
        End If
        Exit Sub
' Any runtime error in the handler jumps here. The error number and description are logged, and
' the user sees only the generic message.
L0:
        ModuleLog("draraVel.EmailRetrival" & Err.Number & ": " & Err.Description)
        lblErrMsgs.Text = "Some errors were encountered processing this request:<br>Unexpected error occurred - please contact support for assistance. Thank you!"
    End Sub
End Class
