' Stand-in for the maker's IGWebAppSecure library, written for draraVel to run here.
' The page behind Security/Impersonate.aspx?ImpKey=<key from GenExtImpersonationKey>: it signs the
' request in as the key's login and shows the page the key was made for.

Namespace IGWebAppSecure

    Public Class Impersonate
        Inherits Page

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            Dim Entry() As String = TakeKey("ext", Request.QueryString("ImpKey"))
            If Entry Is Nothing OrElse Not SetSessionLogin(CInt(Entry(1))) Then
                Response.StatusCode = 403
                Response.ContentType = "text/plain"
                Response.Write("Invalid or expired key.")
                Response.End()
                Return
            End If
            ' nginx serves every folder's pages (/draraVel/Contacts/Message.aspx) from the one web root, so the page is
            ' the one of that name there.
            Dim Target As String = Db.ResolveAppUrl(Entry(2))
            Dim Q As Integer = (Target & "?").IndexOf("?"c)
            Server.Transfer("~/" & IO.Path.GetFileName(Target.Substring(0, Q)) & Target.Substring(Q), False)
        End Sub

    End Class

End Namespace
