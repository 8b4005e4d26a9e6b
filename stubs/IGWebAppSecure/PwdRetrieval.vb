' Stand-in for the maker's IGWebAppSecure library, written for draraVel to run here.
' The page behind Security/PwdRetrieval.aspx?RKey=<key from GenPasswordResetKey>, which the password-reset
' mails link to: it sets a new password for the key's login.

Namespace IGWebAppSecure

    Public Class PwdRetrieval
        Inherits Page

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            Dim Key As String = If(Request.Form("RKey"), Request.QueryString("RKey"))
            Dim Msg As String = ""
            If Request.HttpMethod = "POST" Then
                Dim Pwd As String = Request.Form("pwd")
                If Len(Pwd) = 0 OrElse Pwd <> Request.Form("pwd2") Then
                    Msg = "Please enter the new password twice."
                Else
                    Dim Entry() As String = TakeKey("reset", Key)
                    If Entry Is Nothing Then
                        Msg = "This link is not valid or has expired."
                    ElseIf ChangeUsernamePassword(CInt(Entry(1)), Pwd, "", Msg) Then
                        writer.Write("<html><body><p>Your password has been changed.</p></body></html>")
                        Return
                    End If
                End If
            End If
            writer.Write("<html><body><form method=""post""><p>" & HttpUtility.HtmlEncode(Msg) & "</p>" &
                         "<input type=""hidden"" name=""RKey"" value=""" & HttpUtility.HtmlAttributeEncode(Key) & """ />" &
                         "New password: <input type=""password"" name=""pwd"" /> Again: <input type=""password"" name=""pwd2"" />" &
                         "<input type=""submit"" value=""Change password"" /></form></body></html>")
        End Sub

    End Class

End Namespace
