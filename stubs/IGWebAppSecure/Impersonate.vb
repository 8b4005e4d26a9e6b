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
            Server.Transfer(Db.ResolveAppUrl(Entry(2)), False)
        End Sub

    End Class

End Namespace
