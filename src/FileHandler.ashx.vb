Imports System.Web
Imports System.Web.Services
Imports System.Web.SessionState
Imports System.IO
Imports JsonFx.Json
''' <summary>
''' Handles requests by the Action parameter. IReadOnlySessionState gives it read access to the
''' session.
''' </summary>
Public Class FileHandler
    Implements System.Web.IHttpHandler, IReadOnlySessionState 

    Private JR As New JsonReader
    Private strSQL As String = String.Empty
    Private DT As DataTable = Nothing
    Private DT2 As DataTable = Nothing

    ''' <summary>
    ''' The "data" field is read from the form, or else through GetPOSTParams_IECrossDomain_BugFix,
    ''' and parsed as JSON before dispatch. Any error during that parsing goes to L0 before any
    ''' action runs.
    ''' </summary>
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        On Error GoTo L0
        Dim JR As New JsonReader
        Dim Data As String, Obj As Object
        If context.Request.Form("data") Is Nothing Then
            Data = GetPOSTParams_IECrossDomain_BugFix(context.Request)("data")
        Else
            Data = context.Request.Form("data")
        End If
        Obj = JR.Read(Data)
        ' Params merges query string, form, cookies and server variables, so Action may arrive in
        ' any of them. An unknown Action writes nothing.
        Select Case context.Request.Params("Action")
            Case "FileUpload"
                FileUpload(context)
            Case "DownloadFileGUID"
                DownloadFileGUID(context)
            Case "DeleteFile"
                ' DeleteFile is the only action that uses the parsed JSON; the other two read the
                ' HttpContext directly.
                DeleteFile(Obj)
        End Select
        Exit Sub

L0:
        ModuleLog("Error in FileHandler.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotifyUrgent)
        SendJSON(ResultCodes.FileProcessReadError, "AJAX Error-Please retry. If this happens again, please inform support.")

    End Sub

    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            ' False makes ASP.NET create a new instance per request, so the instance fields are
            ' never shared between requests.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Only the first posted file is saved. It is renamed to a new GUID plus the original
    ''' extension, so "photo.JPG" is stored as "&lt;guid&gt;.JPG" in LogDir(). DownloadFileGUID and
    ''' DeleteFile look files up in that same folder by this name. With no files posted, nothing is
    ''' written.
    ''' </summary>
    Private Sub FileUpload(ByVal context As HttpContext)
        On Error GoTo L0

        If context.Request.Files.Count > 0 Then
            Dim UploadDir As String = LogDir()
            Dim ExtStr As String = String.Empty
            Dim FN As String = String.Empty
            Dim DestinationPath As String = String.Empty

            'Save file
            Dim File As HttpPostedFile = context.Request.Files(0)
            FN = File.FileName
            ExtStr = IO.Path.GetExtension(FN)
            FN = Guid.NewGuid().ToString() & ExtStr
            DestinationPath = IO.Path.Combine(UploadDir, FN)
            File.SaveAs(DestinationPath)

            Dim rtnJSON As String

            ' RetVal -1 is what this handler sends on success. RetData returns the stored GUID
            ' name the client needs for later download or delete.
            rtnJSON = GetJSONStr(-1, "File uploaded successfully.", FN)

            HttpContext.Current.Response.ContentType = "text/plain"
            HttpContext.Current.Response.AppendHeader("charset", "UTF-8")
            HttpContext.Current.Response.Write(rtnJSON)

        End If
        Exit Sub
L0:
        ModuleLog("FileUpload.ashx.FileUpload() Err: " & Err.Number & " " & Err.Description, SeverityLvl.ErrorNotify)
        SendJSON(ResultCodes.FileProcessReadError, "File upload failed. Please retry.")

    End Sub

    Private Sub DownloadFileGUID(ByVal context As HttpContext)
        ' Path.GetFileName keeps only the last segment of fn, so the lookup is limited to names
        ' directly inside the LogDir() folder.
        Dim FN As String = Path.GetFileName(context.Request.QueryString("fn"))
        Dim UploadDir As String = LogDir()
        Dim CompletePath As String = IO.Path.Combine(UploadDir, FN)

        'Check the file exists or not
        If IO.File.Exists(CompletePath) = False Then
            ModuleLog("FileUpload.ashx.DownloadFileGUID(): File does not exist.", SeverityLvl.DebugInfo)
            ' A missing file, like a non-image extension below, only logs and returns, leaving the
            ' response body empty.
            Exit Sub
        End If

        Dim ext As String = LCase(Path.GetExtension(FN))

        'Check Photo file Extension type
        Select Case ext
            ' The extension is lower-cased first, so ".PNG" also matches. This branch is empty,
            ' which lets allowed types fall through to sending the file.
            Case ".jpg", ".jpeg", ".gif", ".png"
            Case Else
                ModuleLog("FileUpload.ashx.DownloadFileGUID(): Invalid photo file type.", SeverityLvl.DebugInfo)
                Exit Sub
        End Select

        HttpContext.Current.Response.ContentType = GetMimeType(CompletePath)
        ' filename* uses the UTF-8'' percent-encoded form. UrlEncode writes spaces as "+", which
        ' is replaced with "%20" to fit that form. "inline" asks the browser to show the image
        ' rather than save it.
        HttpContext.Current.Response.AddHeader("Content-Disposition", "inline; filename*=" & "UTF-8''" & HttpUtility.UrlEncode(Path.GetFileName(CompletePath), System.Text.Encoding.UTF8).Replace("+", "%20"))
        RangeDownload(CompletePath, context)

    End Sub

    Private Sub DeleteFile(Data As Object)
        Dim FN As String = Nothing
        Dim UploadDir As String = Nothing
        Dim DelFileName As String = Nothing

        On Error GoTo L0

        ' Data is late-bound, so a JSON object without FileName raises an error that lands in L0.
        ' GetFileName again keeps only the last path segment.
        FN = Path.GetFileName(NZStr(Data.FileName))
        UploadDir = LogDir()
        DelFileName = IO.Path.Combine(UploadDir, FN)

        'Check if the file exist or not
        If IO.File.Exists(DelFileName) Then
            IO.File.Delete(DelFileName)
            ModuleLog("FileHandler.ashx.DeleteFile(): File has been deleted successfully. ImgFilePath: " & DelFileName, SeverityLvl.DebugInfo)
            SendJSON(ResultCodes.Success, "File has been deleted successfully.")
            Exit Sub
        Else
            ModuleLog("FileHandler.ashx.DeleteFile(): File does not exists. ImgFilePath: " & DelFileName, SeverityLvl.DebugInfo)
            SendJSON(ResultCodes.FileNotExist, "File does not exists.")
            Exit Sub
        End If

L0:
        ModuleLog("FileHandler.ashx DeleteFile() Err: " & Err.Number & " " & Err.Description, modLogging.SeverityLvl.ErrorNotify)
        SendJSON(ResultCodes.FileProcessReadError, "File could not be deleted. Please retry.")

    End Sub

    Private Function GetJSONStr(ByVal RetVal As Integer, ByVal RetMsg As String, RetData As String) As String
        Dim JW As JsonWriter = New JsonWriter
        Dim Obj As New JSONResult

        Obj.RetVal = RetVal
        Obj.RetMsg = RetMsg
        Obj.RetData = RetData
        ' Wraps the object in {"d": ...}, the same shape script-service responses use, so clients
        ' can read both the same way.
        GetJSONStr = "{""d"":" & JW.Write(Obj) & "}"

    End Function

    Private Class JSONResult
        Public RetVal As Integer
        Public RetMsg As String
        Public RetData As String
    End Class

    Private Function GetMimeType(Filename As String) As String
        ' Comparison is on the upper-cased extension. Anything outside the four image types gets
        ' application/octet-stream.
        Dim sExt As String = UCase(System.IO.Path.GetExtension(Filename))
        Select Case sExt
            Case ".GIF"
                GetMimeType = "image/gif"
            Case ".JPG", ".JPEG"
                GetMimeType = "image/jpeg"
            Case ".PNG"
                GetMimeType = "image/png"
            Case Else
                GetMimeType = "application/octet-stream"
        End Select

    End Function

    ''' <summary>
    ''' Sends the whole file with status 200 by default. A Range header narrows this to a single
    ''' byte range with status 206, or 416 when the range is unusable.
    ''' </summary>
    Private Sub RangeDownload(ByVal fullpath As String, ByVal context As HttpContext)
        Dim filesize As Long = 0
        Dim startbytes As Long = 0
        Dim endbytes As Long = 0
        Dim length As Long = 0
        Dim fp As Long = 0
        ' The reader is only used to get the length and the start offset. The bytes themselves are
        ' sent by WriteFile after the reader is closed.
        Using reader As New StreamReader(fullpath)
            filesize = reader.BaseStream.Length
            startbytes = 0
            endbytes = filesize - 1
            length = filesize

            context.Response.AddHeader("Accept-Ranges", "bytes")

            ' if the HTTP_RANGE header is set, we're resuming the download
            If Not String.IsNullOrEmpty(context.Request.ServerVariables("HTTP_RANGE")) Then

                Dim newEndbytes As Long = endbytes
                Dim newstartbytes As Long = startbytes

                ' Handle the range request
                Dim range() As String = context.Request.ServerVariables("HTTP_RANGE").Split(New Char() {Convert.ToChar("=")})
                ' For "bytes=500-999" this is "500-999".
                Dim RangeVal As String = range(1)

                ' Multiple ranges could be requested. For simplicity, we only care about the first range
                If (RangeVal.IndexOf(",") > -1) Then
                    context.Response.AddHeader("Content-Range", "bytes " & startbytes & "-" & endbytes & "/" & filesize)
                    context.Response.StatusCode = 416
                    Exit Sub
                End If

                ' Did the user request any specific range
                If (RangeVal.StartsWith("-")) Then
                    ' The user wants to have the last xxx bytes of the file. So we calculate the new startbytes like this
                    newstartbytes = Math.Max(0L, filesize - Convert.ToInt64(RangeVal.Substring(1)))
                Else
                    ' If we have a range like 2000- the user wants to have everything starting from byte 2000 until the end 
                    Dim rangeArr() As String = RangeVal.Split(Convert.ToChar("-"))
                    newstartbytes = Convert.ToInt64(rangeArr(0))
                    Dim temp As Long = 0
                    ' With "200-" the second part is empty, so the end becomes filesize; the clamp
                    ' below brings it to filesize - 1.
                    newEndbytes = If(rangeArr.Length > 1 AndAlso Long.TryParse(rangeArr(1).ToString(), temp), Convert.ToInt64(rangeArr(1)), filesize)
                End If

                ' if the user requested any bytes greater than filesize OR the start is greater than the end --> error
                newEndbytes = If(newEndbytes > endbytes, endbytes, newEndbytes)

                ' Example: "1200-" on a 1000-byte file gives start 1200, which is past 999, so 416
                ' is returned with the full-range Content-Range.
                If (newstartbytes > newEndbytes OrElse newstartbytes > filesize - 1 OrElse newEndbytes >= filesize) Then
                    context.Response.AddHeader("Content-Range", "bytes " & startbytes & "-" & endbytes & "/" & filesize)
                    context.Response.StatusCode = 416
                    Exit Sub
                End If
                startbytes = newstartbytes
                endbytes = newEndbytes
                ' "500-999" gives a length of 500.
                length = endbytes - startbytes + 1 ' we have to add "1" because both the startbytes postion AND the endbytes position is included here
                ' Seek returns the new position, so fp equals startbytes. Without a Range header
                ' fp stays 0.
                fp = reader.BaseStream.Seek(startbytes, SeekOrigin.Begin)

                ' Update the header, set the status to "206 Partial Content"
                context.Response.StatusCode = 206
            End If

        End Using

        ' Content-Range is added on full 200 responses as well, with the whole span 0 to filesize
        ' - 1.
        context.Response.AddHeader("Content-Range", "bytes " & startbytes & "-" & endbytes & "/" & filesize)
        context.Response.AddHeader("Content-Length", length.ToString())

        context.Response.WriteFile(fullpath, fp, length)

        ' Ends the response so nothing more is appended after the file bytes.
        context.Response.End()
    End Sub

End Class
