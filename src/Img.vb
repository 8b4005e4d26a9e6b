' HTTP handler that records an open-message event and answers with a blank GIF. ProcessRequest
' passes the CIID and Ref query values and the current login ID to a stored procedure, then serves
' Blank.gif through RangeDownload, which honours a single byte range. The handler reads session
' state but never writes it.
Imports System.IO
Imports System.Web
Imports System.Text
Imports IGWebAppSecure

Public Class Img
    Implements System.Web.IHttpHandler, System.Web.SessionState.IReadOnlySessionState
    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
      Dim filePath As String, queue As Integer = NZInt(context.Request.QueryString("CIID"), 0)
      ' Missing query values become 0 and an empty string; Ref is cut to 250 characters before it
      ' is quoted.
      Dim Cntr As Integer, fRef As String = Left(NZStr(context.Request.QueryString("Ref"), ""), 250)

        Cntr = GetCurrentLoginID()
        Call ExecSQLNonQuery("EXEC [dbo].[spCtc_ProcessOpenMsg] " & queue & "," & SQLQuotes(fRef, DBType.DBStringN) & "," & Cntr, 240, False, "")

        filePath = context.Server.MapPath("Blank.gif")
        If System.IO.File.Exists(filePath) = True Then
            System.Web.HttpContext.Current.Response.ContentType = GetMimeType(filePath)
            ' UrlEncode writes spaces as "+", which filename* does not accept, so they become %20.
            System.Web.HttpContext.Current.Response.AddHeader("Content-Disposition", "inline; filename*=UTF-8''" & System.Web.HttpUtility.UrlEncode(System.IO.Path.GetFileName(filePath), System.Text.Encoding.UTF8).Replace("+", "%20"))

            Call RangeDownload(filePath, context)
        End If
    End Sub

    Private Function GetMimeType(ByVal Filename As String) As String
        Select Case UCase(IO.Path.GetExtension(Filename))
            Case ".GIF"
                Return "image/gif"
            Case ".JPG", ".JPEG"
                Return "image/jpeg"
            Case ".PNG"
                Return "image/png"
            Case Else
                Return "application/octet-stream"
        End Select
    End Function
    ''' <summary>
    ''' Bytes are counted against the file length. With a 43-byte file, "bytes=-10" serves 33-42 (10
    ''' bytes), "bytes=5-" and "bytes=5-100" serve 5-42 because the end is clamped to the last byte,
    ''' and a list of ranges is refused with 416.
    ''' </summary>
    Private Sub RangeDownload(ByVal fullpath As String, ByVal context As HttpContext)
        Dim StartByte As Long = 0, endbyte As Long
        Dim contentLength As Long
        Dim lFileSize As Long, startpos As Long
        Using sReader As New StreamReader(fullpath)
            lFileSize = sReader.BaseStream.Length
            startpos = 0
            endbyte = lFileSize - 1
            contentLength = lFileSize
            context.Response.AddHeader("Accept-Ranges", "bytes")
            If (Not String.IsNullOrEmpty(context.Request.ServerVariables("HTTP_RANGE"))) Then
                Dim reqStart As Long = startpos
                Dim reqEnd As Long = endbyte
                Dim range As String() = context.Request.ServerVariables("HTTP_RANGE").Split(New Char() {Convert.ToChar("=")})
                Dim rangeEnd As String = range(1)
                If (rangeEnd.IndexOf(",") > -1) Then
                    context.Response.AddHeader("Content-Range", "bytes " & startpos & "-" & endbyte & "/" & lFileSize)
                    Throw New HttpException(416, "Requested Range Not Satisfiable")
                End If
                If (rangeEnd.StartsWith("-")) Then
                    reqStart = lFileSize - Convert.ToInt64(rangeEnd.Substring(1))
                    If reqStart < 0 Then reqStart = 0

                Else
                    range = rangeEnd.Split(Convert.ToChar("-"))
                    reqStart = Convert.ToInt64(range(0))
                    Dim outVal As Long = 0
                    ' An empty or non-numeric end means "to end of file"; lFileSize is then
                    ' clamped to the last byte below.
                    reqEnd = If(range.Length > 1 AndAlso Long.TryParse(range(1).ToString(), outVal), Convert.ToInt64(range(1)), lFileSize)
                End If
                reqEnd = If(reqEnd > endbyte, endbyte, reqEnd)
                If reqStart > reqEnd OrElse reqStart > lFileSize - 1 OrElse reqEnd >= lFileSize Then
                    context.Response.AddHeader("Content-Range", "bytes " & startpos & "-" & endbyte & "/" & lFileSize)
                    Throw New HttpException(416, "Requested Range Not Satisfiable")
                End If
                startpos = reqStart
                endbyte = reqEnd

                contentLength = endbyte - startpos + 1
                ' The reader only supplies the length and the start offset; the bytes are written
                ' from the path by WriteFile.
                StartByte = sReader.BaseStream.Seek(startpos, SeekOrigin.Begin)
                context.Response.StatusCode = 206
            End If
        End Using
        context.Response.AddHeader("Content-Range", "bytes " & startpos & "-" & endbyte & "/" & lFileSize)
        context.Response.AddHeader("Content-Length", contentLength.ToString())
        context.Response.WriteFile(fullpath, StartByte, contentLength)
        context.Response.End()
    End Sub
    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            ' False makes ASP.NET create a new handler instance for each request.
            Return False
        End Get
    End Property

End Class
