Imports System.Web
Imports System.IO
Imports System.Web.Services
Imports draraVel.modData
Imports IGWebAppSecure.Main

''' <summary>
''' Streams a PDF to a logged-in user for a ScanID query parameter.
''' </summary>
Public Class ViewPDF
    Implements System.Web.IHttpHandler
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' Each rejection writes plain text and stops before any PDF header is set.
        If GetCurrentLoginID() <= 0 Then context.Response.ContentType = "text/plain" : context.Response.Write("You do not have access - not logged in") : Exit Sub
        Dim ScanID As Int32 = NZInt(context.Request.QueryString("ScanID"), 0)
        If ScanID <= 0 Then context.Response.ContentType = "text/plain" : context.Response.Write("Invalid parameters") : Exit Sub
        ' The database function gets both the scan ID and the current login. A null or empty path
        ' is answered like bad parameters.
        Dim FilePath As String = NZStr(ExecSQLScalar("SELECT [dbo].[fnCtc_GetMedDocPath](" & ScanID & ", " & GetCurrentLoginID() & ")"), "")
        If Len(FilePath) <= 0 Then context.Response.ContentType = "text/plain" : context.Response.Write("Invalid parameters 2") : Exit Sub
        HttpContext.Current.Response.ContentType = "application/pdf"
        ' Uses the RFC 5987 filename* form. UrlEncode turns spaces into "+", so they are replaced:
        ' "Scan Report.pdf" becomes "Scan%20Report.pdf".
        HttpContext.Current.Response.AddHeader("Content-Disposition", "inline; filename*=UTF-8''" & HttpUtility.UrlEncode(IO.Path.GetFileName(FilePath), System.Text.Encoding.UTF8).Replace("+", "%20"))
        Dim Fil As FileInfo = New FileInfo(FilePath)
        ' FileInfo only resolves the full path; WriteFile sends the file from disk.
        HttpContext.Current.Response.WriteFile(Fil.FullName)
    End Sub
    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class
