Imports System.Net
Imports System.IO
Imports System.Text

''' <summary>A browser session against the running program (http://127.0.0.1:8080/draraVel/, started by start.sh): GET a page, post back its form.</summary>
Public Class WebApp
    Public Const BaseUrl As String = "http://127.0.0.1:8080/draraVel/"
    Public Const ConnStr As String = "Data Source=127.0.0.1,1433;Initial Catalog=draraVel;User ID=sa;Password=draraVel;Encrypt=False"
    Public Const AdminUser As String = "admin"
    Public Const AdminPassword As String = "admin123"
    Public Cookies As New CookieContainer()
    Public LastHtml As String = ""
    Public LastUrl As String = ""

    ''' <summary>Signs in at PortalLogin.aspx, as a user does; the session cookie stays in this WebApp.</summary>
    Public Function Login(Optional user As String = AdminUser, Optional password As String = AdminPassword) As WebApp
        [Get]("PortalLogin.aspx")
        PostBack(New Dictionary(Of String, String) From {{"txtID", user}, {"txtPwd", password}}, "btnLogin")
        Return Me
    End Function

    ''' <summary>Adds a person on AddNewPerson.aspx as a user does: the given fields (and the contact group tick ticked in the page's
    ''' group list), Save, and Save Anyway where the page lists likely duplicates. Returns the new PersonID (by its txtDisplayName).</summary>
    Public Function AddPerson(fields As Dictionary(Of String, String), Optional tick As String = Nothing) As Integer
        [Get]("AddNewPerson.aspx")
        If tick IsNot Nothing Then fields(TagBox(LastHtml, tick)) = "on"
        If PostBack(fields, "btnSave").Contains("id=""dgDupRec""") Then PostBack(Nothing, "btnSaveAnyway") ' another contact has the e-mail or number
        Return CInt(Query("SELECT MAX(PersonID) FROM tblCtcPersons WHERE DisplayName = @p0", fields("txtDisplayName")).Rows(0)(0))
    End Function

    ''' <summary>The date n days after tomorrow as the pages' date boxes take it ("16 Dec 2026"): dates move with the clock, so a reminder or send set for them is never in the past.</summary>
    Public Shared Function DayText(n As Integer) As String
        Return DayAt(n, 0).ToString("d MMM yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function DayAt(n As Integer, hour As Integer, Optional minute As Integer = 0) As DateTime
        Return Date.Today.AddDays(1 + n).AddHours(hour).AddMinutes(minute)
    End Function

    ''' <summary>The check box of the contact group in a page's group list (dgTags).</summary>
    Public Shared Function TagBox(html As String, tag As String) As String
        Return Regex.Match(html, "name=""(dgTags\$ctl\d+\$cbxTag)"" /></td><td>" & tag & "<").Groups(1).Value
    End Function

    ''' <summary>Reads the program's database (the SQL Server stand-in) to check what a job wrote.</summary>
    Public Shared Function Query(sql As String, ParamArray args() As Object) As System.Data.DataTable
        Using cn As New System.Data.SqlClient.SqlConnection(ConnStr), cmd As New System.Data.SqlClient.SqlCommand(sql, cn)
            For i = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
            Next
            Dim dt As New System.Data.DataTable()
            cn.Open()
            dt.Load(cmd.ExecuteReader())
            Return dt
        End Using
    End Function

    Public Function [Get](path As String) As String
        Return Send("GET", path)
    End Function

    ''' <summary>Posts back the last page's form: its hidden and given fields, plus the named button or an __EVENTTARGET.</summary>
    Public Function PostBack(fields As Dictionary(Of String, String), Optional button As String = Nothing, Optional eventTarget As String = "", Optional eventArgument As String = "") As String
        Dim body = String.Join("&", FormFields(fields, button, eventTarget, eventArgument).Select(Function(kv) Uri.EscapeDataString(kv.Key) & "=" & Uri.EscapeDataString(If(kv.Value, ""))))
        Return Send("POST", FormAction(), Encoding.UTF8.GetBytes(body))
    End Function

    ''' <summary>The last page's form as a browser posts it: its hidden fields, the event target, the given fields and the button.</summary>
    Private Function FormFields(fields As Dictionary(Of String, String), button As String, eventTarget As String, eventArgument As String) As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(LastHtml, "<input[^>]*type=""hidden""[^>]*>", RegexOptions.IgnoreCase)
            Dim n = Attr(m.Value, "name")
            If n <> "" Then form(n) = WebUtility.HtmlDecode(Attr(m.Value, "value"))
        Next
        form("__EVENTTARGET") = eventTarget
        form("__EVENTARGUMENT") = eventArgument
        If fields IsNot Nothing Then
            For Each kv In fields
                form(kv.Key) = kv.Value
            Next
        End If
        If button IsNot Nothing Then form(button) = "x"
        Return form
    End Function

    ''' <summary>Where the last page's form posts to.</summary>
    Private Function FormAction() As String
        Return New Uri(New Uri(LastUrl), WebUtility.HtmlDecode(Attr(Regex.Match(LastHtml, "<form[^>]*>", RegexOptions.IgnoreCase).Value, "action"))).ToString()
    End Function

    Private Shared Function Attr(tag As String, name As String) As String
        Dim m = Regex.Match(tag, "\b" & name & "=""([^""]*)""", RegexOptions.IgnoreCase)
        Return If(m.Success, m.Groups(1).Value, "")
    End Function

    Private Function Send(method As String, path As String, Optional body As Byte() = Nothing, Optional contentType As String = "application/x-www-form-urlencoded") As String
        Dim url = If(path.StartsWith("http"), path, BaseUrl & path.TrimStart("/"c))
        Dim req = CType(WebRequest.Create(url), HttpWebRequest)
        req.Method = method
        req.CookieContainer = Cookies
        req.AllowAutoRedirect = True
        req.Timeout = 120000
        If body IsNot Nothing Then
            req.ContentType = contentType
            Using s = req.GetRequestStream()
                s.Write(body, 0, body.Length)
            End Using
        End If
        Dim resp As HttpWebResponse
        Try
            resp = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        Using resp
            LastUrl = resp.ResponseUri.ToString()
            LastHeaders = resp.Headers
            LastContentType = resp.ContentType
            Using ms As New MemoryStream()
                resp.GetResponseStream().CopyTo(ms)
                LastBytes = ms.ToArray()
            End Using
            LastHtml = Encoding.UTF8.GetString(LastBytes)
        End Using
        Return LastHtml
    End Function

    ''' <summary>The last response's body as bytes (a downloaded file).</summary>
    Public LastBytes As Byte() = {}

    ''' <summary>Calls JSON.ashx?Action=... with the JSON in the form field "data", as the pages' scripts do; returns the reply.</summary>
    Public Function Json(action As String, data As String) As String
        Return Send("POST", "JSON.ashx?Action=" & action, Encoding.UTF8.GetBytes("data=" & Uri.EscapeDataString(data)))
    End Function

    ''' <summary>
    ''' Opens a viewer page (an .htm whose script calls loadTabs('action', {...}, ...) of TabViewer.js) and makes the JSON.ashx call its
    ''' script makes for the page's query string: each property is a number or +q.get('key') (that key's number, 0 when absent).
    ''' </summary>
    Public Function ViewerJson(path As String) As String
        Dim html = [Get](path), q = System.Web.HttpUtility.ParseQueryString(New Uri(LastUrl).Query)
        Dim loadCall = Regex.Match(html, "loadTabs\('(\w+)', \{([^}]*)\}")
        Dim props = Regex.Matches(loadCall.Groups(2).Value, "(\w+): (?:\+q\.get\('(\w+)'\)|(\d+))").Cast(Of Match)()
        Dim data = "{" & String.Join(",", props.Select(Function(m) """" & m.Groups(1).Value & """:" & If(m.Groups(2).Success, CStr(Val(q(m.Groups(2).Value))), m.Groups(3).Value))) & "}"
        Return Json(loadCall.Groups(1).Value, data)
    End Function

    ''' <summary>Posts back the last page's form as multipart/form-data with one file (an upload), plus its hidden and given fields and the button.</summary>
    Public Function PostBackFile(fields As Dictionary(Of String, String), button As String, fileField As String, fileName As String, content As Byte()) As String
        Return Encoding.UTF8.GetString(PostFile(FormAction(), FormFields(fields, button, "", ""), fileField, fileName, content))
    End Function

    ''' <summary>Posts multipart/form-data to path: the fields plus one file. Returns the response body; LastHtml holds it as text.</summary>
    Public Function PostFile(path As String, fields As Dictionary(Of String, String), fileField As String, fileName As String, content As Byte()) As Byte()
        Dim b = "----draraVel" & Guid.NewGuid().ToString("N")
        Dim sb As New StringBuilder()
        For Each kv In fields
            sb.Append("--" & b & vbCrLf & "Content-Disposition: form-data; name=""" & kv.Key & """" & vbCrLf & vbCrLf & kv.Value & vbCrLf)
        Next
        sb.Append("--" & b & vbCrLf & "Content-Disposition: form-data; name=""" & fileField & """; filename=""" & fileName & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
        Dim body = Encoding.UTF8.GetBytes(sb.ToString()).Concat(content).Concat(Encoding.UTF8.GetBytes(vbCrLf & "--" & b & "--" & vbCrLf)).ToArray()
        Return Download(path, body, "multipart/form-data; boundary=" & b)
    End Function

    Public LastContentType As String = ""

    ''' <summary>GETs (or, with a body, POSTs) path and returns the raw response bytes (a file, PDF, image); LastContentType holds its type.</summary>
    Public Function Download(path As String, Optional body As Byte() = Nothing, Optional contentType As String = "application/x-www-form-urlencoded") As Byte()
        Send(If(body Is Nothing, "GET", "POST"), path, body, contentType)
        Return LastBytes
    End Function

    ''' <summary>The headers of the last page (Get/PostBack) response, e.g. Content-Type and Content-Disposition of a download.</summary>
    Public LastHeaders As New WebHeaderCollection()
End Class
