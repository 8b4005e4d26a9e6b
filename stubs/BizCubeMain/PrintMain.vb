' Stand-in for the maker's BizCubeMain library, written for draraVel to run here.
' PrintMain: print jobs (a page address kept in tblMainTempStore until it is fetched, rendered and sent to the
' browser ready to print), values handed to report pages through tblMainTempStore, report lists
' (tblMainReports) and the {{Query.Field}} merge of message texts.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

Namespace BizCubeMain

    Public NotInheritable Class PrintMain

        Private Sub New()
        End Sub

        Private Const JobKey As String = "PrintJob"

        ''' <summary>Page orientation of a print job (7 is the value the pages pass for portrait).</summary>
        Public Enum PrtOrientation
            Portriat = 7
        End Enum

        ''' <summary>Queues the page at URL for printing; returns the job number (0 on failure).</summary>
        Public Shared Function RequestPrintHTML(ByVal URL As String, ByVal Orientation As PrtOrientation, ByVal ShrinkToFit As Boolean, Optional ByVal ZoomPct As Integer = 100,
                                                Optional ByVal PrintBackground As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
            Return RequestPrintHTML(URL, "Default", Orientation, ShrinkToFit, ZoomPct, "", "", PrintBackground, ErrMsg)
        End Function

        ''' <summary>As above, for a named printer and with a header and footer line.</summary>
        Public Shared Function RequestPrintHTML(ByVal URL As String, ByVal PrinterName As String, ByVal Orientation As PrtOrientation, ByVal ShrinkToFit As Boolean,
                                                ByVal ZoomPct As Integer, ByVal Header As String, ByVal Footer As String, ByVal PrintBackground As Boolean,
                                                Optional ByRef ErrMsg As String = "") As Integer
            Dim job As Specialized.NameValueCollection = HttpUtility.ParseQueryString("")
            job("url") = URL
            job("printer") = PrinterName
            job("orient") = CStr(CInt(Orientation))
            job("fit") = If(ShrinkToFit, "1", "0")
            job("zoom") = CStr(ZoomPct)
            job("hdr") = Header
            job("ftr") = Footer
            job("bg") = If(PrintBackground, "1", "0")
            Try
                Return modData.NZInt(Scalar("INSERT INTO tblMainTempStore (PKey, DataValue, CreatedOn) VALUES (@PKey, @Value, GETDATE()); SELECT SCOPE_IDENTITY()",
                                            "@PKey", JobKey, "@Value", job.ToString()))
            Catch ex As Exception
                ErrMsg &= "Print request error: " & ex.Message & "<br>"
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Fetches the job's page and, with SendToBrowser, replaces the current response with it, laid out as the job asks and
        ''' opening the print dialog in a window of WinWidth x WinHeight; otherwise keeps the rendered page in the job's row.
        ''' </summary>
        Public Shared Function FetchPrintJob(ByVal JobID As Integer, Optional ByVal SendToBrowser As Boolean = True, Optional ByVal WinWidth As Integer = 500, Optional ByVal WinHeight As Integer = 500,
                                             Optional ByRef ErrMsg As String = "", Optional ByVal Title As String = "") As Boolean
            Dim html As String
            Try
                Dim stored As String = CStr(Scalar("SELECT DataValue FROM tblMainTempStore WHERE TempStoreID=@ID AND PKey=@PKey", "@ID", JobID, "@PKey", JobKey))
                If stored Is Nothing Then
                    ErrMsg &= "Print job " & JobID & " not found.<br>"
                    Return False
                End If
                Dim job As Specialized.NameValueCollection = HttpUtility.ParseQueryString(stored)
                Dim url As New Uri(job("url"))
                Dim ctx As HttpContext = HttpContext.Current
                If ctx IsNot Nothing AndAlso url.IsLoopback AndAlso url.Port = ctx.Request.Url.Port Then
                    ' A page of this program is rendered here, as the signed-in user who asked for the print (the print pages
                    ' read the login; a second request in the same session would wait on this one); nginx serves every folder's
                    ' pages from the one web root, so the page is the address's last segment.
                    Using sw As New StringWriter()
                        ctx.Server.Execute("~/" & url.Segments(url.Segments.Length - 1) & url.Query, sw, False)
                        html = sw.ToString()
                    End Using
                Else
                    Dim req As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
                    req.Timeout = 60000
                    Using resp As WebResponse = req.GetResponse(), rd As New StreamReader(resp.GetResponseStream(), Text.Encoding.UTF8)
                        html = rd.ReadToEnd()
                    End Using
                End If

                Dim css As String = "<style type=""text/css"">@page { size: " & If(job("orient") = CStr(CInt(PrtOrientation.Portriat)), "portrait", "landscape") & "; }" &
                                    " body { zoom: " & modData.NZInt(job("zoom"), 100) & "%; }" &
                                    If(job("fit") = "1", " body { max-width: 100%; } img, table { max-width: 100%; }", "") &
                                    If(job("bg") = "1", " * { -webkit-print-color-adjust: exact; print-color-adjust: exact; }", "") & "</style>"
                If Len(Title) > 0 Then css &= "<title>" & HttpUtility.HtmlEncode(Title) & "</title>"
                Dim script As String = "<script type=""text/javascript"">" &
                                       If(WinWidth > 0 AndAlso WinHeight > 0, "try { window.resizeTo(" & WinWidth & "," & WinHeight & "); } catch (e) {} ", "") &
                                       "window.onload = function () { window.print(); };</script>"
                Dim hdr As String = If(Len(job("hdr")) > 0, "<div class=""PrintHeader"">" & HttpUtility.HtmlEncode(job("hdr")) & "</div>", "")
                Dim ftr As String = If(Len(job("ftr")) > 0, "<div class=""PrintFooter"">" & HttpUtility.HtmlEncode(job("ftr")) & "</div>", "")
                html = InsertAt(html, "</head>", css & script, True)
                html = InsertAfterTag(html, "<body", hdr)
                html = InsertAt(html, "</body>", ftr, False)

                NonQuery("DELETE FROM tblMainTempStore WHERE TempStoreID=@ID", "@ID", JobID)
                If Not SendToBrowser Then
                    NonQuery("INSERT INTO tblMainTempStore (PKey, DataValue, CreatedOn) VALUES ('PrintOutput', @Value, GETDATE())", "@Value", html)
                    Return True
                End If
            Catch ex As Exception
                ErrMsg &= "Print job error: " & ex.Message & "<br>"
                Return False
            End Try
            Dim r As HttpResponse = HttpContext.Current.Response
            r.Clear()
            r.ContentType = "text/html"
            r.Write(html)
            r.End()
            Return True
        End Function

        Private Shared Function InsertAt(ByVal Html As String, ByVal Tag As String, ByVal Add As String, ByVal PrependWhenMissing As Boolean) As String
            If Len(Add) = 0 Then Return Html
            Dim i As Integer = Html.IndexOf(Tag, StringComparison.OrdinalIgnoreCase)
            If i >= 0 Then Return Html.Insert(i, Add)
            Return If(PrependWhenMissing, Add & Html, Html & Add)
        End Function

        Private Shared Function InsertAfterTag(ByVal Html As String, ByVal TagStart As String, ByVal Add As String) As String
            If Len(Add) = 0 Then Return Html
            Dim i As Integer = Html.IndexOf(TagStart, StringComparison.OrdinalIgnoreCase)
            If i < 0 Then Return Add & Html
            Dim j As Integer = Html.IndexOf(">"c, i)
            Return If(j < 0, Html & Add, Html.Insert(j + 1, Add))
        End Function

        ''' <summary>Keeps Value under PKey in tblMainTempStore for a page fetched later (e.g. a report); returns the row's ID.</summary>
        Public Shared Function InsertDataValue(ByVal PKey As String, ByVal Value As String, ByVal LoginID As Object, ByVal Flag As Integer) As Integer
            Try
                Return modData.NZInt(Scalar("INSERT INTO tblMainTempStore (PKey, DataValue, CreatedBy, Flag, CreatedOn) VALUES (@PKey, @Value, @By, @Flag, GETDATE()); SELECT SCOPE_IDENTITY()",
                                            "@PKey", PKey, "@Value", Value, "@By", If(IsNumeric(LoginID), CInt(LoginID), Nothing), "@Flag", Flag))
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>The reports of a report group (ReportID, ReportName, URL) from tblMainReports; True when there are any.</summary>
        Public Shared Function GetGroupReports(ByVal ReportGroup As String, ByRef dt As DataTable, ByVal SortByName As Boolean) As Boolean
            Try
                dt = Table("SELECT ReportID, ReportName, URL FROM tblMainReports WHERE ReportGroup=@Group ORDER BY " & If(SortByName, "ReportName", "DispOrder, ReportID"),
                           "@Group", ReportGroup)
                Return dt.Rows.Count > 0
            Catch ex As Exception
                If dt Is Nothing Then dt = New DataTable
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Merges data into a message. Text may start with "&lt;!--&lt;Init&gt;&lt;Query|Name&gt;SELECT ...&lt;/Query&gt;...&lt;/Init&gt;--&gt;": each query runs
        ''' (on ConnStr) with {{Global.P1}}..{{Global.P3}} (P1..P3) and earlier {{Name.Field}} values as parameters, and its first
        ''' row gives the values of {{Name.Field}}. In the rest of the text every known {{Name.Field}} is replaced: HTML-encoded
        ''' when HTMLEncode, line breaks as &lt;br&gt; when ReplaceCRLF, an empty value as &amp;nbsp; when BlankAddSpc; "|raw" after the
        ''' field name leaves the value as it is. The Init block is dropped unless KeepInitBlock.
        ''' </summary>
        Public Shared Function TransmorgifyText(ByVal Text As String, ByVal ConnStr As String, ByVal P1 As String, ByVal P2 As String, ByVal P3 As String,
                                                ByVal HTMLEncode As Boolean, ByVal ReplaceCRLF As Boolean, ByVal BlankAddSpc As Boolean,
                                                ByRef ErrMsg As String, ByVal KeepInitBlock As Boolean, ByRef ErrDetail As String) As String
            If Text Is Nothing Then Return ""
            Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            values("Global.P1") = If(P1, "")
            values("Global.P2") = If(P2, "")
            values("Global.P3") = If(P3, "")

            Dim initRx As New Regex("<!--\s*<Init>(.*?)</Init>\s*-->", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            Dim queryRx As New Regex("<Query\|([A-Za-z0-9_]+)>(.*?)</Query>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            Dim tokenRx As New Regex("\{\{([A-Za-z0-9_]+\.[A-Za-z0-9_]+)(?:\|([A-Za-z]+))?\}\}")

            For Each init As Match In initRx.Matches(Text)
                For Each q As Match In queryRx.Matches(init.Groups(1).Value)
                    Dim name As String = q.Groups(1).Value
                    Dim params As New List(Of Object)
                    Dim sql As String = tokenRx.Replace(q.Groups(2).Value,
                        Function(t As Match)
                            Dim p As String = "@t" & (params.Count \ 2)
                            params.Add(p)
                            params.Add(If(values.ContainsKey(t.Groups(1).Value), values(t.Groups(1).Value), Nothing))
                            Return p
                        End Function)
                    Try
                        If Len(ConnStr) = 0 Then ConnStr = BCData.ConnStr()
                        Dim dt As DataTable = TableOn(ConnStr, sql, params.ToArray())
                        For Each c As DataColumn In dt.Columns
                            values(name & "." & c.ColumnName) = If(dt.Rows.Count > 0 AndAlso dt.Rows(0)(c) IsNot DBNull.Value, CStr(dt.Rows(0)(c)), "")
                        Next
                    Catch ex As Exception
                        ErrMsg &= "Merge query " & name & " failed.<br>"
                        ErrDetail &= name & ": " & ex.Message & vbCrLf
                    End Try
                Next
            Next
            If Not KeepInitBlock Then Text = initRx.Replace(Text, "")

            Return tokenRx.Replace(Text,
                Function(t As Match)
                    If Not values.ContainsKey(t.Groups(1).Value) Then Return t.Value
                    Dim v As String = values(t.Groups(1).Value)
                    If String.Equals(t.Groups(2).Value, "raw", StringComparison.OrdinalIgnoreCase) Then Return v
                    If HTMLEncode Then v = HttpUtility.HtmlEncode(v)
                    If ReplaceCRLF Then v = Replace(Replace(v, vbCrLf, "<br>"), vbLf, "<br>")
                    If BlankAddSpc AndAlso Len(v) = 0 Then v = "&nbsp;"
                    Return v
                End Function)
        End Function

    End Class

End Namespace
