' modJSON: the JSON helpers of draraVel's handlers (JSON.ashx, JSONSearch.ashx, JSONSessionRW.ashx,
' Photo.ashx, FileHandler.ashx, Email_*.ashx), written for draraVel from what those callers use.
Imports System.IO

Public Module modJSON

    ''' <summary>RetVal of a JSON reply. Success is -1 (as FileHandler's own upload reply); the
    ''' handlers add 1, 2, 3... to ValidationBaseError for their own validation messages.</summary>
    Public Enum ResultCodes As Integer
        Success = -1
        UnexpectedErr = 1
        AJAX = 2
        ParameterErr = 3
        ProcessingErr = 4
        FileNotExist = 5
        FileProcessReadError = 6
        NoSearchCriteria = 7
        SearchAborted = 8
        ValidationBaseError = 1000
    End Enum

    ''' <summary>A DataTable as it goes out in a JSON reply: the column names, and each row as an
    ''' array of values in column order (NULL as null).</summary>
    Public Class JSONRetTbl
        Public Cols As String()
        Public Rows As Object()()

        Public Sub New(ByVal dt As DataTable)
            If dt Is Nothing Then
                Cols = New String() {}
                Rows = New Object()() {}
                Exit Sub
            End If
            ReDim Cols(dt.Columns.Count - 1)
            For c As Integer = 0 To dt.Columns.Count - 1
                Cols(c) = dt.Columns(c).ColumnName
            Next
            ReDim Rows(dt.Rows.Count - 1)
            For r As Integer = 0 To dt.Rows.Count - 1
                Dim v(dt.Columns.Count - 1) As Object
                For c As Integer = 0 To dt.Columns.Count - 1
                    v(c) = If(IsDBNull(dt.Rows(r)(c)), Nothing, dt.Rows(r)(c))
                Next
                Rows(r) = v
            Next
        End Sub
    End Class

    ''' <summary>Reads the request's JSON (the form field "data", or the whole body when
    ''' RequestIsJSON) into Data: objects become ExpandoObjects (late-bound Data.X works), arrays
    ''' Object(). Returns False, after answering ParameterErr, when the JSON can't be read. Every
    ''' caller passes AllowAnonymous = True and CheckUploadedDocIDs = False.</summary>
    Public Function PreprocessWebPart(ByVal context As HttpContext, ByRef Data As Object, ByVal AllowAnonymous As Boolean, ByVal RequestIsJSON As Boolean, ByVal CheckUploadedDocIDs As Boolean) As Boolean
        Dim sData As String
        If RequestIsJSON Then
            sData = ReadBody(context.Request)
        Else
            sData = context.Request.Form("data")
            If sData Is Nothing Then sData = GetPOSTParams_IECrossDomain_BugFix(context.Request)("data")
            If sData Is Nothing Then sData = context.Request.QueryString("data")
        End If
        context.Items("WebPartQS") = context.Request.Params("WebPartQS")
        Data = Nothing
        If Len(Trim(sData)) = 0 Then Return True
        Try
            Data = New JsonFx.Json.JsonReader().Read(sData) 'as FileHandler reads its "data": objects as ExpandoObject, arrays as Object()
        Catch ex As Exception
            SendJSON(ResultCodes.ParameterErr, "Invalid data: " & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>Form fields of a POST whose body the framework did not read as a form (IE's
    ''' XDomainRequest posts them as text/plain).</summary>
    Public Function GetPOSTParams_IECrossDomain_BugFix(ByVal Request As HttpRequest) As NameValueCollection
        If Request.HttpMethod <> "POST" Then Return New NameValueCollection()
        Return HttpUtility.ParseQueryString(ReadBody(Request))
    End Function

    Private Function ReadBody(ByVal Request As HttpRequest) As String
        Dim s As Stream = Request.InputStream
        If s.CanSeek Then s.Position = 0
        Return New StreamReader(s, Encoding.UTF8).ReadToEnd()
    End Function

    ''' <summary>True when the JSON object (an ExpandoObject from PreprocessWebPart or JsonReader)
    ''' has the member.</summary>
    Public Function HasProperty(ByVal Obj As Object, ByVal PropertyName As String) As Boolean
        Dim d As IDictionary(Of String, Object) = TryCast(Obj, IDictionary(Of String, Object))
        Return d IsNot Nothing AndAlso d.ContainsKey(PropertyName)
    End Function

    ''' <summary>The member's value, or Nothing when the object lacks it.</summary>
    Public Function GetProperty(ByVal Obj As Object, ByVal PropertyName As String, Optional ByVal IgnoreCase As Boolean = False) As Object
        Dim d As IDictionary(Of String, Object) = TryCast(Obj, IDictionary(Of String, Object))
        If d Is Nothing Then Return Nothing
        If d.ContainsKey(PropertyName) Then Return d(PropertyName)
        If IgnoreCase Then
            For Each k As String In d.Keys
                If String.Equals(k, PropertyName, StringComparison.OrdinalIgnoreCase) Then Return d(k)
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>The object as JSON text.</summary>
    Public Function GetJSONStr_Raw(ByVal Obj As Object) As String
        Return New JsonFx.Json.JsonWriter().Write(Obj)
    End Function

    ''' <summary>Answers {"d":{"RetVal":..,"RetMsg":..,"RetData":".."}} with RetData as text.
    ''' EndResponse completes the request after the reply; ClearResponse drops what was written
    ''' before it.</summary>
    Public Sub SendJSON(ByVal RetVal As ResultCodes, Optional ByVal RetMsg As String = "", Optional ByVal RetData As String = "", Optional ByVal EndResponse As Boolean = False, Optional ByVal ClearResponse As Boolean = False)
        WriteReply(RetVal, RetMsg, RetData, EndResponse, ClearResponse)
    End Sub

    ''' <summary>As SendJSON, with RetData an object (ExpandoObject, JSONRetTbl...) sent as JSON.</summary>
    Public Sub SendJSON_Dynamic(ByVal RetVal As ResultCodes, ByVal RetMsg As String, ByVal RetData As Object)
        WriteReply(RetVal, RetMsg, RetData, False, False)
    End Sub

    Private Sub WriteReply(ByVal RetVal As ResultCodes, ByVal RetMsg As String, ByVal RetData As Object, ByVal EndResponse As Boolean, ByVal ClearResponse As Boolean)
        Dim Reply As New Dictionary(Of String, Object)
        Reply("RetVal") = CInt(RetVal)
        Reply("RetMsg") = If(RetMsg, "")
        Reply("RetData") = RetData
        Dim d As New Dictionary(Of String, Object)
        d("d") = Reply
        Dim Response As HttpResponse = HttpContext.Current.Response
        ' After Response.End (an error handler catching its ThreadAbort) .NET has already sent the response; Mono has not, so nothing more goes out.
        If (Threading.Thread.CurrentThread.ThreadState And Threading.ThreadState.AbortRequested) <> 0 Then Exit Sub
        If ClearResponse Then Response.Clear()
        Response.ContentType = "application/json"
        Response.ContentEncoding = Encoding.UTF8
        Response.Write(GetJSONStr_Raw(d))
        If EndResponse AndAlso HttpContext.Current.ApplicationInstance IsNot Nothing Then HttpContext.Current.ApplicationInstance.CompleteRequest()
    End Sub

End Module
