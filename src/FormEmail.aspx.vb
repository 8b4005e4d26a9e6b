''' <summary>
''' Turns a posted form into an email. Submit_Click reads the template's settings from tblCtcLookup
''' rows whose LookupCat is FormEmail_ followed by the posted EmailTemplateID. It then builds
''' parallel token and replacement arrays from the posted fields and the current user's person
''' record, and passes them to SendEmailFromTemplateFile. AddToken grows both arrays in step so each
''' token's index matches its content, and it also builds the log text written before sending.
''' DisplayMessage writes a plain reply and ends the response, so any call to it ends the handler at
''' that point.
''' </summary>
Public Class FormEmail
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Protected Sub Submit_Click(sender As Object, e As EventArgs) Handles Submit.Click
        Dim EmailTemplateID As String = Request.Form("EmailTemplateID")

        Dim dt As DataTable = Nothing
        Dim Subject As String = ""
        Dim FromEmail As String = ""
        Dim ToEmail As String = ""
        Dim CCEmail As String = ""
        Dim BCCEmail As String = ""
        Dim TemplateFilePath As String = ""
        Dim SuccessRedirectURL As String = ""
        Dim SuccessMsg As String = ""
        ' Each returned row is one setting: LookupKey names it and Description holds its value.
        Dim sql As String = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat=" & SQLQuotes("FormEmail_" & EmailTemplateID, modData.DBType.DBStringN)
        If ExecSQLDR(sql, dt, 240, False, "") > 0 Then
            For Each row As DataRow In dt.Rows
                ' Keys are upper-cased before matching, so "subject" and "Subject" both set
                ' Subject. Keys not listed here are ignored, and if a key appears twice, the later
                ' row wins.
                Select Case UCase(NZStr(row("LookupKey"), ""))
                    Case "SUBJECT"
                        Subject = NZStr(row("Description"), "")
                    Case "FROMEMAIL"
                        FromEmail = NZStr(row("Description"), "")
                    Case "TOEMAIL"
                        ToEmail = NZStr(row("Description"), "")
                    Case "CCEMAIL"
                        CCEmail = NZStr(row("Description"), "")
                    Case "BCCEMAIL"
                        BCCEmail = NZStr(row("Description"), "")
                    Case "TEMPLATEFILEPATH"
                        TemplateFilePath = NZStr(row("Description"), "")
                    Case "SUCCESSREDIRECTURL"
                        SuccessRedirectURL = NZStr(row("Description"), "")
                    Case "SUCCESSMSG"
                        SuccessMsg = NZStr(row("Description"), "")
                End Select
            Next
        End If

        ' Subject, FromEmail, ToEmail and TemplateFilePath are required. If any is empty,
        ' DisplayMessage ends the response here, so no email is attempted.
        If Not (Len(Subject) > 0 And Len(FromEmail) > 0 And Len(ToEmail) > 0 And Len(TemplateFilePath) > 0) Then
            ModuleLog("FormEmail.aspx Missing Config data in tblCtcLookup:" & vbCrLf &
                      "   1. Check that LookupCat=FormEmail_" & EmailTemplateID & vbCrLf &
                      "   2. Check that LookupKey=Subject/FromEmail/ToEmail/TemplateFilePath have been defined" & vbCrLf &
                      "   3. (Optional) LookupKey=CcEmail/BccEmail/OnSuccessRedirectURL/SuccessMsg",
                      modLogging.SeverityLvl.ErrorLogOnly, False, False)
            DisplayMessage("Form configuration invalid - please check Ctc Log file for details.")
        End If

        '======================================
        ' Template Token Data Prep
        '======================================

        Dim Tokens() As String = {}
        Dim TokenContent() As String = {}
        Dim TokenLog As String = ""

        ' A posted key becomes a token only if it contains none of "__", "=", "/", "\" or "&".
        ' This leaves out ASP.NET hidden fields such as __VIEWSTATE. For example, a field Phone
        ' posted as 123 becomes token {{Phone}} with content 123.
        For i As Integer = 0 To Request.Form.Count - 1
            If InStr(Request.Form.AllKeys(i), "__") <= 0 AndAlso InStr(Request.Form.AllKeys(i), "=") <= 0 AndAlso
               InStr(Request.Form.AllKeys(i), "/") <= 0 AndAlso InStr(Request.Form.AllKeys(i), "\") <= 0 AndAlso
               InStr(Request.Form.AllKeys(i), "&") <= 0 Then
                AddToken(Tokens, TokenContent, "{{" & Request.Form.AllKeys(i) & "}}", Request.Form(i), TokenLog)
            End If
        Next

        ' Username
        AddToken(Tokens, TokenContent, "{{Username}}", IGWebAppSecure.Main.GetCurrentUserName(), TokenLog)

        ' User info

        Dim dtUser As DataTable = Nothing
        ' When the login has several roles, TOP 1 with ORDER BY Organisation picks the row for the
        ' alphabetically first organisation. A missing login ID becomes 0.
        Dim sql3 As String = "SELECT TOP 1 DisplayName, EntityKey, Tel1, Mobile, Email1 " &
                             "FROM tblCtcPersons P " &
                             "INNER JOIN tblCtcRoles R ON P.PersonID=R.PersonID " &
                             "WHERE LoginID=" & NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0) &
                             " ORDER BY Organisation"
        Dim UserEmail As String = ""
        ' If no person row is found, none of the user tokens are added and UserEmail stays empty.
        If ExecSQLDR(sql3, dtUser, 240, False, "") > 0 Then
            Dim rowUser As DataRow = dtUser.Rows(0)
            AddToken(Tokens, TokenContent, "{{UserDisplayName}}", NZStr(rowUser("DisplayName"), ""), TokenLog)
            AddToken(Tokens, TokenContent, "{{UserEntityKey}}", NZStr(rowUser("EntityKey"), ""), TokenLog)
            AddToken(Tokens, TokenContent, "{{UserTel}}", NZStr(rowUser("Tel1"), ""), TokenLog)
            AddToken(Tokens, TokenContent, "{{UserMobile}}", NZStr(rowUser("Mobile"), ""), TokenLog)
            UserEmail = NZStr(rowUser("Email1"), "")
            AddToken(Tokens, TokenContent, "{{UserEmail}}", UserEmail, TokenLog)
        End If

        ' This must run after the user lookup, because any {{UserEmail}} placeholder in the
        ' address settings is replaced with the value found there.
        FromEmail = InsertUserEmail(FromEmail, UserEmail)
        ToEmail = InsertUserEmail(ToEmail, UserEmail)
        CCEmail = InsertUserEmail(CCEmail, UserEmail)
        BCCEmail = InsertUserEmail(BCCEmail, UserEmail)

        ' Form Request Data
        ModuleLog("FormEmail.aspx Submission Data:" & vbCrLf & TokenLog,
                              modLogging.SeverityLvl.InfoOnly, True, True)

        Dim Err As String = ""
        ' On failure, Err receives the reason, which is logged; the user sees only a generic
        ' message.
        If Not SendEmailFromTemplateFile(Subject, TemplateFilePath, Tokens, TokenContent, "", "",
                                         FromEmail, ToEmail, CCEmail, BCCEmail, -1, Err) Then
            ModuleLog("FormEmail.aspx Err: " & Err, modLogging.SeverityLvl.ErrorLogOnly, False, False)
            DisplayMessage("An unexpected error has occurred during form submission. Please try again and inform support if this happens again.")
        Else
            ' A redirect URL takes precedence over SuccessMsg, which in turn takes precedence over
            ' the default text.
            If Len(SuccessRedirectURL) > 0 Then
                Response.Redirect(SuccessRedirectURL)
            ElseIf Len(SuccessMsg) > 0 Then
                DisplayMessage(SuccessMsg)
            Else
                DisplayMessage("Form submitted successfully!")
            End If
        End If

    End Sub

    Private Function InsertUserEmail(ByVal EmailField As String, ByVal UserEmail As String) As String

        If InStr(EmailField, "{{UserEmail}}", CompareMethod.Text) > 0 Then
            EmailField = Trim(Replace(EmailField, "{{UserEmail}}", ""))
            'Remove any leading or trailing commas or semicolons
            If Len(EmailField) = 0 Then Return UserEmail
            Dim first As String = Left(EmailField, 1)
            If first = "," OrElse first = ";" Then EmailField = Mid(EmailField, 2)
            Dim last As String = Right(EmailField, 1)
            If last = "," OrElse last = ";" Then EmailField = Mid(EmailField, 1, Len(EmailField) - 1)
            ' Add UserEmail to the clean string
            If Len(EmailField) > 0 Then
                Return EmailField & ", " & UserEmail
            Else
                Return UserEmail
            End If
        End If
        Return EmailField
    End Function

    Private Sub AddToken(ByRef Tokens() As String, ByRef TokenContent() As String, ByVal Token As String, ByVal TokenData As String, ByRef TokenLog As String)
        ' The arrays start as {}, whose UBound is -1, so the first call gives each array one slot.
        ' Both arrays grow together so their indices stay paired.
        ReDim Preserve Tokens(UBound(Tokens) + 1), TokenContent(UBound(TokenContent) + 1)
        Tokens(UBound(Tokens)) = Token
        TokenContent(UBound(TokenContent)) = TokenData
        ' Each token adds one "token = value" line, which is later written to the log.
        TokenLog &= Token & " = " & TokenData & vbCrLf
    End Sub


    ''' <summary>
    ''' Response.Clear discards any page output already buffered, so only Msg is sent. Response.End
    ''' then stops the request, so code after a DisplayMessage call never runs.
    ''' </summary>
    Private Sub DisplayMessage(ByVal Msg As String)
        Response.Clear()
        Response.Write(Msg)
        Response.End()
    End Sub
End Class
