''' <summary>Loads the module settings (draraVel.InitModule) when the web application starts.</summary>
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        draraVel.InitModule()
    End Sub
End Class
