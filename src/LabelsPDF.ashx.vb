Imports System.Web

''' <summary>
''' The address-label preview that LabelsPrinting's generatePDF() loads into its frame:
''' GET ?tags=&lt;tag or Shortlist&gt;&amp;s=&lt;layout, as LabelsPrinting stores it&gt;; answers the PDF from clsLabelsPDF.GeneratePDF.
''' </summary>
Public Class LabelsPDF
    Implements IHttpHandler, SessionState.IReadOnlySessionState

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim Doc = New clsLabelsPDF().GeneratePDF(context.Request.QueryString("tags"), context.Request.QueryString("s"))
        context.Response.ContentType = "application/pdf"
        context.Response.AddHeader("Content-Disposition", "inline; filename=Labels.pdf")
        Doc.Draw(context.Response.OutputStream)
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class
