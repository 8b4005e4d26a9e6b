' Stand-in for aspNetEmail (HtmlUtility, HtmlBodyPart), written for draraVel to run here.
' Fetches a web page (HTTP redirects, meta refresh redirects, file: URLs when allowed) and prepares
' its HTML for a mail body: linked style sheets are fetched into the page, style sheet rules with
' simple selectors (tag, .class, #id, tag.class, tag#id) are copied into the elements' style
' attributes, links can be made absolute and a base tag set.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

Namespace aspNetEmail

    Public Class HtmlBodyPart
        Private ReadOnly _body As String

        Friend Sub New(body As String)
            _body = body
        End Sub

        Public ReadOnly Property Body As String
            Get
                Return _body
            End Get
        End Property
    End Class

    Public Class HtmlUtility
        Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

        Private _html As String = ""
        Private _rendered As String = ""
        Private _pageUri As Uri

        ''' <summary>Milliseconds to wait for each fetch.</summary>
        Public Property TimeOut As Integer = 100000
        Public Property FollowHttpRedirects As Boolean = True
        Public Property FollowMetaTagRedirects As Boolean
        Public Property CssOption As CssOption = CssOption.None
        Public Property AllowFileScheme As Boolean
        ''' <summary>Make relative href and src URLs absolute.</summary>
        Public Property ResolveHrefs As Boolean
        ''' <summary>Put a base tag naming the page's URL into its head.</summary>
        Public Property SetHtmlBaseTag As Boolean
        ''' <summary>A Content-Base header for the HTML part. System.Net.Mail writes no such header, so
        ''' this is not acted on; callers leave it False.</summary>
        Public Property SetUrlContentBase As Boolean

        ''' <summary>The address the page was finally read from (after redirects).</summary>
        Friend ReadOnly Property PageUri As Uri
            Get
                Return _pageUri
            End Get
        End Property

        Public Sub LoadUrl(url As String)
            Dim uri As New Uri(url)
            Dim html As String = Fetch(uri)
            For hop As Integer = 1 To 5
                If Not FollowMetaTagRedirects Then Exit For
                Dim m As Match = Regex.Match(html, "<meta\b[^>]*http-equiv\s*=\s*[""']?refresh[^>]*content\s*=\s*[""']?\s*\d*\s*;\s*url\s*=\s*([^""'>\s]+)", Opts)
                If Not m.Success Then Exit For
                uri = New Uri(uri, WebUtility.HtmlDecode(m.Groups(1).Value))
                html = Fetch(uri)
            Next
            _html = html
        End Sub

        Public Sub Render()
            Dim html As String = _html
            If CssOption = CssOption.ConvertStyleSheet Then html = InlineStyles(html)
            If ResolveHrefs AndAlso _pageUri IsNot Nothing Then
                html = Regex.Replace(html, "(\s(?:href|src)\s*=\s*)([""'])(.*?)\2",
                                     Function(m) m.Groups(1).Value & m.Groups(2).Value & Absolute(m.Groups(3).Value) & m.Groups(2).Value, Opts)
            End If
            If SetHtmlBaseTag AndAlso _pageUri IsNot Nothing AndAlso Not Regex.IsMatch(html, "<base\b", Opts) Then
                Dim baseTag As String = "<base href=""" & WebUtility.HtmlEncode(_pageUri.AbsoluteUri) & """>"
                Dim head As Match = Regex.Match(html, "<head\b[^>]*>", Opts)
                html = If(head.Success, html.Insert(head.Index + head.Length, baseTag), baseTag & html)
            End If
            _rendered = html
        End Sub

        Public ReadOnly Property ToHtmlPart As HtmlBodyPart
            Get
                Return New HtmlBodyPart(_rendered)
            End Get
        End Property

        ''' <summary>Reads a URL as text, remembering where it was finally read from.</summary>
        Private Function Fetch(uri As Uri) As String
            If uri.IsFile Then
                If Not AllowFileScheme Then Throw New NotSupportedException("file: URLs are not allowed: " & uri.AbsoluteUri)
                _pageUri = uri
                Return File.ReadAllText(uri.LocalPath)
            End If
            Dim req As HttpWebRequest = CType(WebRequest.Create(uri), HttpWebRequest)
            req.Timeout = TimeOut
            req.ReadWriteTimeout = TimeOut
            req.AllowAutoRedirect = FollowHttpRedirects
            Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                _pageUri = resp.ResponseUri
                Dim enc As Text.Encoding = Text.Encoding.UTF8
                If resp.ContentType.IndexOf("charset", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso Not String.IsNullOrEmpty(resp.CharacterSet) Then
                    Try
                        enc = Text.Encoding.GetEncoding(resp.CharacterSet)
                    Catch ex As ArgumentException
                    End Try
                End If
                Using reader As New StreamReader(resp.GetResponseStream(), enc)
                    Return reader.ReadToEnd()
                End Using
            End Using
        End Function

        Private Function Absolute(url As String) As String
            Dim decoded As String = WebUtility.HtmlDecode(url)
            If decoded.StartsWith("#") OrElse Regex.IsMatch(decoded, "^(mailto|javascript|data|cid|tel):", RegexOptions.IgnoreCase) Then Return url
            Dim result As Uri = Nothing
            If Uri.TryCreate(_pageUri, decoded, result) Then Return WebUtility.HtmlEncode(result.AbsoluteUri)
            Return url
        End Function

        ' ---- style sheet to style attributes ----

        Private Class CssRule
            Public Tag, Kind, Name As String
            Public Specificity, Order As Integer
            Public Declarations As String
        End Class

        Private Function InlineStyles(html As String) As String
            Dim pageUri As Uri = _pageUri
            ' Linked style sheets become style blocks, so that the mail carries them too.
            html = Regex.Replace(html, "<link\b[^>]*\brel\s*=\s*[""']?stylesheet[^>]*>",
                Function(m)
                    Dim href As Match = Regex.Match(m.Value, "\bhref\s*=\s*([""'])(.*?)\1", Opts)
                    If Not href.Success OrElse pageUri Is Nothing Then Return m.Value
                    Try
                        Dim css As String = Fetch(New Uri(pageUri, WebUtility.HtmlDecode(href.Groups(2).Value)))
                        Return "<style type=""text/css"">" & css & "</style>"
                    Catch ex As Exception
                        Return m.Value
                    Finally
                        _pageUri = pageUri
                    End Try
                End Function, Opts)

            Dim rules As New List(Of CssRule)
            For Each block As Match In Regex.Matches(html, "<style\b[^>]*>(.*?)</style>", Opts)
                Dim css As String = Regex.Replace(block.Groups(1).Value, "/\*.*?\*/|<!--|-->", "", Opts)
                css = RemoveAtRules(css)
                For Each rule As Match In Regex.Matches(css, "([^{}]+)\{([^{}]*)\}", Opts)
                    Dim decl As String = rule.Groups(2).Value.Trim().TrimEnd(";"c).Trim()
                    If decl.Length = 0 Then Continue For
                    For Each sel As String In rule.Groups(1).Value.Split(","c)
                        Dim s As Match = Regex.Match(sel.Trim(), "^([a-z][\w-]*)?(?:([.#])([\w-]+))?$", RegexOptions.IgnoreCase)
                        If Not s.Success OrElse sel.Trim().Length = 0 Then Continue For
                        Dim r As New CssRule With {.Tag = s.Groups(1).Value.ToLowerInvariant(), .Kind = s.Groups(2).Value, .Name = s.Groups(3).Value,
                                                   .Order = rules.Count, .Declarations = decl.Replace("""", "'")}
                        r.Specificity = If(r.Kind = "#", 100, If(r.Kind = ".", 10, 0)) + If(r.Tag.Length > 0, 1, 0)
                        rules.Add(r)
                    Next
                Next
            Next
            If rules.Count = 0 Then Return html
            Dim ordered = rules.OrderBy(Function(r) r.Specificity).ThenBy(Function(r) r.Order).ToList()

            Return Regex.Replace(html, "<([a-z][\w-]*)(\s[^<>]*?)?(/?)>",
                Function(m)
                    Dim tag As String = m.Groups(1).Value.ToLowerInvariant()
                    If tag = "style" OrElse tag = "script" OrElse tag = "head" OrElse tag = "meta" OrElse tag = "link" OrElse tag = "title" Then Return m.Value
                    Dim attrs As String = m.Groups(2).Value
                    Dim classes() As String = AttrValue(attrs, "class").Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
                    Dim id As String = AttrValue(attrs, "id")
                    Dim style As New Text.StringBuilder
                    For Each r As CssRule In ordered
                        If r.Tag.Length > 0 AndAlso r.Tag <> tag Then Continue For
                        If r.Kind = "." AndAlso Not classes.Contains(r.Name) Then Continue For
                        If r.Kind = "#" AndAlso id <> r.Name Then Continue For
                        style.Append(r.Declarations).Append("; ")
                    Next
                    If style.Length = 0 Then Return m.Value
                    Dim own As String = AttrValue(attrs, "style")
                    style.Append(own.Replace("""", "'"))
                    Dim newAttrs As String = Regex.Replace(attrs, "\sstyle\s*=\s*(""[^""]*""|'[^']*'|[^\s>]+)", "", Opts)
                    Return "<" & m.Groups(1).Value & newAttrs & " style=""" & style.ToString().Trim().TrimEnd(";"c) & """" & m.Groups(3).Value & ">"
                End Function, Opts)
        End Function

        ''' <summary>Drops @media/@font-face/... blocks (nested braces included) and @import/@charset lines.</summary>
        Private Shared Function RemoveAtRules(css As String) As String
            Dim sb As New Text.StringBuilder
            Dim i As Integer = 0
            While i < css.Length
                If css(i) = "@"c Then
                    Dim semi As Integer = css.IndexOf(";"c, i), brace As Integer = css.IndexOf("{"c, i)
                    If brace < 0 OrElse (semi >= 0 AndAlso semi < brace) Then
                        i = If(semi < 0, css.Length, semi + 1)
                        Continue While
                    End If
                    Dim depth As Integer = 0
                    i = brace
                    Do While i < css.Length
                        If css(i) = "{"c Then depth += 1
                        If css(i) = "}"c Then depth -= 1
                        i += 1
                        If depth = 0 Then Exit Do
                    Loop
                Else
                    sb.Append(css(i))
                    i += 1
                End If
            End While
            Return sb.ToString()
        End Function

        Private Shared Function AttrValue(attrs As String, name As String) As String
            Dim m As Match = Regex.Match(attrs, "\s" & name & "\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s>]+))", Opts)
            If Not m.Success Then Return ""
            Return m.Groups(1).Value & m.Groups(2).Value & m.Groups(3).Value
        End Function

    End Class

End Namespace
