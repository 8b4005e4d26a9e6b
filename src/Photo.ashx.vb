Imports IGWebAppSecure
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.SessionState

''' <summary>
''' Serves person photos and attaches uploaded temporary images to a person. IReadOnlySessionState
''' gives the handler read access to Session, which the no-photo fallback needs for SkinPath,
''' without taking the session write lock.
''' </summary>
Public Class Photo
    Implements IHttpHandler, IReadOnlySessionState

    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            ' Returning False makes ASP.NET create a fresh handler instance for each request
            ' instead of reusing one.
            Return False
        End Get
    End Property

    'What to do when a picture is requested
    Sub ProcessRequest(context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        ' Errors raised inside ProcessPhotoRequest or AssignPhotoRequest also land here, because
        ' neither routine has its own handler, so every failure is logged and answered with the
        ' same JSON error.
        On Error GoTo Err_Renamed

        Dim Data As Object = Nothing
        ' PreprocessWebPart fills Data, which both request routines read. When it returns False
        ' the handler writes nothing further here.
        If Not PreprocessWebPart(context, Data, True, False, False) Then Exit Sub

        Dim Action As String = NZStr(context.Request.QueryString("Action"), "")

        ' Action is lowercased, so matching ignores case. A missing or unknown Action falls
        ' through with no response body written by this code.
        Select Case LCase(Action)
            Case "entityphoto"
                Call ProcessPhotoRequest(context, Data)
            Case "assignphoto"
                Call AssignPhotoRequest(context, Data)
        End Select

        Exit Sub
Err_Renamed:
        ModuleLog("Error in DraraVel.Photo.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString(), SeverityLvl.ErrorNotify, False, False)
        SendJSON(ResultCodes.UnexpectedErr, "AJAX Error-Please retry. If this happens again, please inform support.", "", False, True)
    End Sub

    Private Sub AssignPhotoRequest(ByRef context As System.Web.HttpContext, ByRef Data As Object)
        Dim bDontChkSecurity As Boolean
        Dim msg As String
        Dim ImgPath As String
        Dim PID As Integer

        'Check WebPart QueryString variables to see if the PID and DontChkSecurity were passed there.
        Dim WebPartQS As String = NZStr(context.Items("WebPartQS"), "")
        Dim nv As Specialized.NameValueCollection = Nothing
        If Len(WebPartQS) > 0 Then
            nv = System.Web.HttpUtility.ParseQueryString(WebPartQS)
        End If

        ImgPath = Nothing
        ' Parameters resolve in three layers: the request query string first, then the web part
        ' query string (only for values still missing), then any matching property on Data, which
        ' overrides both.
        PID = NZInt(context.Request.QueryString("PID"), 0)
        Dim nullGUID As Guid
        Dim TmpImgGUID As Guid = NZGuid(context.Request.QueryString("TmpImgGUID"), nullGUID)
        bDontChkSecurity = False
        ' DontChkSecurity is taken from the web part query string only, and only when the URL gave
        ' no positive PID.
        If nv IsNot Nothing AndAlso PID <= 0 Then
            PID = NZInt(nv("PID"), 0)
            bDontChkSecurity = NZInt(nv("DontChkSecurity"), 0) <> 0
        End If
        If nv IsNot Nothing AndAlso TmpImgGUID = nullGUID Then
            TmpImgGUID = NZGuid(nv("TmpImgGUID"), nullGUID)
        End If

        ' A Data value wins even when it is worse. For example, URL PID=5 with Data.PID="0" leaves
        ' PID at 0, which fails the check below.
        If HasProperty(Data, "PID") Then
            PID = NZInt(Data.PID, 0)
        End If
        If HasProperty(Data, "TmpImgGUID") Then
            TmpImgGUID = NZGuid(Data.TmpImgGUID, nullGUID)
        End If
        If HasProperty(Data, "DontChkSecurity") Then
            bDontChkSecurity = NZInt(Data.DontChkSecurity, 0) <> 0
        End If

        If PID <= 0 OrElse TmpImgGUID = nullGUID Then
            SendJSON(ResultCodes.ParameterErr, "Invalid or missing PID / TmpImgGUID", "", True, True)
            Exit Sub
        End If

        ' The temporary file is named after the GUID's default text form. Extensions are tried in
        ' the order .jpg, .jpeg, .png, .gif, and the first that exists is used. So if both
        ' GUID.jpg and GUID.png exist, the .jpg is attached.
        ImgPath = IO.Path.Combine(LogDir, TmpImgGUID.ToString)
        If IO.File.Exists(ImgPath & ".jpg") Then
            ImgPath &= ".jpg"
        ElseIf IO.File.Exists(ImgPath & ".jpeg") Then
            ImgPath &= ".jpeg"
        ElseIf IO.File.Exists(ImgPath & ".png") Then
            ImgPath &= ".png"
        ElseIf IO.File.Exists(ImgPath & ".gif") Then
            ImgPath &= ".gif"
        Else
            SendJSON(ResultCodes.ParameterErr, "TmpImgGUID error", "", True, True)
            Exit Sub
        End If

        If Not IO.File.Exists(ImgPath) Then
            SendJSON(ResultCodes.ParameterErr, "TmpImgGUID image does not exist", "", True, True)
            Exit Sub
        End If

        msg = ""
        ' Whatever text msg holds after the call is wrapped into the error reply.
        If AttachPhoto(ImgPath, PID, bDontChkSecurity, 0, msg) Then
            SendJSON(ResultCodes.Success, "", "", True, True)
        Else
            SendJSON(ResultCodes.ProcessingErr, "Error attaching image (" & msg & ")", "", True, True)
        End If
    End Sub

    'User is requesting a photo from a record
    Private Sub ProcessPhotoRequest(ByRef context As System.Web.HttpContext, ByRef Data As Object)
        'Assume we have the LoginUserID, see if the current user has rights to the data first.
        Dim ImgPath As String

        'Check WebPart QueryString variables to see if the PID and DontChkSecurity were passed there.
        Dim WebPartQS As String = NZStr(context.Items("WebPartQS"), "")
        Dim nv As Specialized.NameValueCollection = Nothing
        If Len(WebPartQS) > 0 Then
            nv = System.Web.HttpUtility.ParseQueryString(WebPartQS)
        End If

        ImgPath = Nothing
        ' Parameters resolve the same way as in AssignPhotoRequest: URL, then web part query
        ' string for missing values, then Data overrides.
        Dim PID As Integer = NZInt(context.Request.QueryString("PID"), 0)
        Dim nullGUID As Guid
        Dim TmpImgGUID As Guid = NZGuid(context.Request.QueryString("TmpImgGUID"), nullGUID)
        Dim bDontChkSecurity As Boolean = False
        If nv IsNot Nothing AndAlso PID <= 0 Then
            PID = NZInt(nv("PID"), 0)
            bDontChkSecurity = NZInt(nv("DontChkSecurity"), 0) <> 0
        End If
        If nv IsNot Nothing AndAlso TmpImgGUID = nullGUID Then
            TmpImgGUID = NZGuid(nv("TmpImgGUID"), nullGUID)
        End If

        'either read it from the Data or select it from the database
        If HasProperty(Data, "PID") Then
            PID = NZInt(Data.PID, 0)
        End If
        If HasProperty(Data, "TmpImgGUID") Then
            TmpImgGUID = NZGuid(Data.TmpImgGUID, nullGUID)
        End If
        If HasProperty(Data, "DontChkSecurity") Then
            bDontChkSecurity = NZInt(Data.DontChkSecurity, 0) <> 0
        End If

        ' The temporary GUID image is served only when PID is not positive. Whenever PID > 0, any
        ' GUID is ignored and the stored photo is looked up instead.
        If PID <= 0 AndAlso TmpImgGUID <> nullGUID Then
            ImgPath = IO.Path.Combine(LogDir, TmpImgGUID.ToString)
            If IO.File.Exists(ImgPath & ".jpg") Then
                ImgPath &= ".jpg"
            ElseIf IO.File.Exists(ImgPath & ".jpeg") Then
                ImgPath &= ".jpeg"
            ElseIf IO.File.Exists(ImgPath & ".png") Then
                ImgPath &= ".png"
            ElseIf IO.File.Exists(ImgPath & ".gif") Then
                ImgPath &= ".gif"
            Else
                GoTo Err_NoFile
            End If
            ' Jumps over Err_NoFile so a found temporary file is streamed directly.
            GoTo DownloadImg
        Else

            If PID > 0 Then

                'Prevent bots from guessing PIDs unless explicitly grand specific access by adding ".aspx?ID=PID&DontChkSecurity=2"
                If Not bDontChkSecurity AndAlso Not CanAccessPerson(GetCurrentLoginID(), PID, Permission.View) Then GoTo Err_NoFile

                ' PID is an Integer, so the concatenated SQL contains only its decimal digits.
                Dim SQL As String = "SELECT TOP 1 FilePath FROM tblKBUploadFiles WHERE FileID=[dbo].[fnCtc_GetPersonPhotoFileID](" & PID & ")"
                ' A null or missing result becomes an empty string. File.Exists returns False for
                ' that, so control falls into Err_NoFile.
                ImgPath = NZStr(ExecSQLScalar(SQL, 240, False, ""), "")
                If File.Exists(ImgPath) Then GoTo DownloadImg
            End If
        End If
' Reached by fall-through when PID is not positive and no GUID was given, when the access check
' fails, or when the stored path is empty or points to a missing file.
Err_NoFile:

        ' The placeholder comes from the current skin. Server.Transfer hands the request to that
        ' path, and Exit Sub keeps DownloadImg from also running.
        ImgPath = context.Session("SkinPath") & "/images/draraVel/NoPhoto.gif"
        HttpContext.Current.Response.ContentType = GetMimeType(ImgPath)
        context.Server.Transfer(ImgPath)
        Exit Sub
DownloadImg:
        HttpContext.Current.Response.ContentType = GetMimeType(ImgPath)
        ' UrlEncode turns spaces into "+", which the filename* form would not read as a space, so
        ' they are rewritten as %20. For example, "my pic.jpg" becomes "my%20pic.jpg".
        HttpContext.Current.Response.AddHeader("Content-Disposition", "inline; filename*=UTF-8''" + HttpUtility.UrlEncode(Path.GetFileName(ImgPath), System.Text.Encoding.UTF8).Replace("+", "%20"))
        RangeDownload(ImgPath, context)
    End Sub

    ''' <summary>
    ''' The extension is uppercased, so ".Jpg" and ".JPG" both map to image/jpeg. A file with no
    ''' extension or an unlisted one gets application/octet-stream.
    ''' </summary>
    Private Function GetMimeType(Filename As String) As String
        Dim Ext As String = UCase(Path.GetExtension(Filename))
        Select Case Ext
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
    ''' Streams the file, honouring a single-range Range header with a 206 reply. Without the
    ''' header, the whole file is sent with the default status. Multiple ranges or out-of-bounds
    ''' ranges get 416.
    ''' </summary>
    Private Sub RangeDownload(fullpath As String, context As System.Web.HttpContext)
        Dim startBytes As Long = 0
        Dim fileSize As Long 'Length of the file
        Dim startByte As Long ' Start of the bytes that we need to send
        Dim endByte As Long ' End of the file
        Dim length As Long 'Total Length of the file
        ' The reader is used only to get the file length and to seek. startBytes stays 0 unless a
        ' range is accepted, and then it holds the position Seek returns, which WriteFile uses as
        ' its offset.
        Using stream As StreamReader = New StreamReader(fullpath)
            fileSize = stream.BaseStream.Length
            startByte = 0
            endByte = fileSize - 1
            length = fileSize

            'Tell the client that we support resuming downloads
            context.Response.AddHeader("Accept-Ranges", "bytes")
            If Not String.IsNullOrEmpty(context.Request.ServerVariables("HTTP_RANGE")) Then
                Dim start As Long = startByte
                Dim [end] As Long = endByte
                'Get the requested range to be downloaded
                Dim range As String() = context.Request.ServerVariables("HTTP_RANGE").Split(Convert.ToChar("="))
                Dim rangeValue As String = range(1)
                'Multiple ranges are not yet supported
                If (rangeValue.IndexOf(",") > -1) Then
                    'Inform the client that we cannot satisfy the requested range
                    context.Response.AddHeader("Content-Range", "bytes " & startByte & "-" & endByte & "/" & fileSize)
                    context.Response.StatusCode = 416
                    ' CompleteRequest skips the rest of the pipeline, and Exit Sub keeps the file
                    ' from being written.
                    context.ApplicationInstance.CompleteRequest()
                    Exit Sub
                End If
                ' Suffix form: "-500" on a 1200-byte file gives start 700, and end stays at 1199.
                ' A suffix larger than the file is clamped to start 0.
                If rangeValue.StartsWith("-") Then
                    'The last N bytes
                    start = Math.Max(0L, fileSize - Convert.ToInt64(rangeValue.Substring(1)))
                Else
                    ' Range  [x-y] , [x- ]
                    Dim ranges As String() = rangeValue.Split(Convert.ToChar("-"))
                    ' "100-" leaves an empty second part, so TryParse fails and end becomes
                    ' fileSize. The next step clamps it to fileSize-1. "100-199" keeps end at 199.
                    start = Convert.ToInt64(ranges(0))
                    Dim temp As Long = 0
                    [end] = If((ranges.Length > 1 AndAlso Long.TryParse(ranges(1).ToString(), temp)), Convert.ToInt64(ranges(1)), fileSize)
                End If
                ' End bytes sholud not be greater than the end of file
                [end] = If(([end] > endByte), endByte, [end])

                'Validate the requested range and return an error if it's not correct.
                If start > [end] OrElse start > fileSize - 1 OrElse [end] >= fileSize Then
                    'Inform the client that we cannot satisfy the requested range
                    context.Response.AddHeader("Content-Range", "bytes " & startByte & "-" & endByte & "/" & fileSize)
                    ' Reached when start is past end or past the last byte, for example "1300-" on
                    ' a 1200-byte file. The reply reports the full span, "bytes 0-1199/1200".
                    context.Response.StatusCode = 416
                    context.ApplicationInstance.CompleteRequest()
                    Exit Sub
                End If
                startByte = start
                endByte = [end]
                ' Length to be returned
                length = endByte - startByte + 1
                ' Start reading file from the starting point
                startBytes = stream.BaseStream.Seek(startByte, SeekOrigin.Begin)
                ' For "100-199" on a 1200-byte file, length is 100, and the reply carries "bytes
                ' 100-199/1200".
                context.Response.StatusCode = 206
            End If
        End Using
        ' Content-Range is also sent on full-file replies, for example "bytes 0-1199/1200", since
        ' the defaults cover the whole file.
        context.Response.AddHeader("Content-Range", "bytes " & startByte & "-" & endByte & "/" & fileSize)
        context.Response.AddHeader("Content-Length", length.ToString())
        ' Writes exactly length bytes starting at startBytes, then Response.End ends the response.
        context.Response.WriteFile(fullpath, startBytes, length)
        context.Response.[End]()

    End Sub

End Class
