' Answers each request in plain text: "OK" when draraVel.InitModule returns True, otherwise "Err:"
' followed by the message left in strerr.
Imports System.Web
Imports System.Web.Services
Imports System.Web.SessionState

Public Class InitModule
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim strerr As String = ""
        context.Response.ContentType = "text/plain"
        If draraVel.InitModule(strerr) Then
            context.Response.Write("OK")
        Else
            context.Response.Write("Err:" & strerr)
        End If
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' False tells ASP.NET not to reuse this handler instance across requests.
            Return False
        End Get
    End Property

End Class
