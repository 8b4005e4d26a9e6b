' Stand-in for aspNetEmail (EmailMessage), written for draraVel to run here.
' Send hands the message to System.Net.Mail.SmtpClient with the delivery method and pickup directory
' of the configuration (system.net/mailSettings/smtp; set here explicitly because Mono's SmtpClient
' reads only the network settings from it); Server, Port, the credentials and the SSL socket set
' here override the configured ones. Send returns True once the
' message is handed over; a failure is thrown, with the framework's exception as inner exception.
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Net.Configuration
Imports System.Net.Mail
Imports System.Text.RegularExpressions

Namespace aspNetEmail

    Public Class NtlmCredentials
        Public Property Username As String
        Public Property Password As String
        Public Property Domain As String = ""
    End Class

    Public Class EmailMessage
        Private _ssl As Boolean
        Private ReadOnly _ntlm As New NtlmCredentials
        Private ReadOnly _images As New List(Of LinkedResource)

        ''' <summary>Milliseconds allowed for sending (and for fetching a body from a URL).</summary>
        Public Property TimeOut As Integer = 100000
        Public Property FromAddress As String = ""
        Public Property FromName As String = ""
        ''' <summary>Addresses separated by commas or semicolons.</summary>
        Public Property [To] As String = ""
        Public Property Cc As String = ""
        Public Property Bcc As String = ""
        Public Property Subject As String = ""
        Public Property Body As String = ""
        Public Property BodyFormat As MailFormat = MailFormat.Text
        ''' <summary>Character set of the subject and headers.</summary>
        Public Property CharSetHeader As String
        ''' <summary>Character set of the body.</summary>
        Public Property CharSet As String
        Public Property ContentTransferEncoding As MailEncoding?
        Public Property Server As String = ""
        ''' <summary>SMTP port; 0 keeps the configured one.</summary>
        Public Property Port As Integer
        Public Property SmtpAuthentication As SmtpAuthentication = SmtpAuthentication.None
        Public Property Username As String = ""
        Public Property Password As String = ""
        Public Property PopBeforeSmtp As PopBeforeSmtp
        Public Property MessageId As String = ""
        ''' <summary>When True, each send (or failure) is appended as a line to LogPath.</summary>
        Public Property Logging As Boolean
        Public Property LogPath As String = ""

        Public ReadOnly Property Ntlm As NtlmCredentials
            Get
                Return _ntlm
            End Get
        End Property

        ''' <summary>The sender as it appears in the From header.</summary>
        Public ReadOnly Property From As String
            Get
                Return If(String.IsNullOrEmpty(FromName), FromAddress, """" & FromName & """ <" & FromAddress & ">")
            End Get
        End Property

        ''' <summary>Send over SSL. System.Net.Mail only starts TLS inside the SMTP session (STARTTLS), so an
        ''' implicit SSL connection (implicitSsl True) is not supported.</summary>
        Public Sub LoadSslSocket(socket As AdvancedIntellect.Ssl.SslSocket, implicitSsl As Boolean)
            If implicitSsl Then Throw New NotSupportedException("Implicit SSL is not supported; STARTTLS is used.")
            _ssl = socket IsNot Nothing
        End Sub

        ''' <summary>Fetches a page and appends its HTML to the body, making the message HTML. The page is
        ''' prepared as HtmlUtility does with the same settings; with embedImages, the images it shows are
        ''' sent inside the message.</summary>
        Public Sub AppendBodyFromUrl(url As String, followHttpRedirects As Boolean, resolveHrefs As Boolean, setHtmlBaseTag As Boolean,
                                     Optional cssOption As CssOption = CssOption.None, Optional embedImages As Boolean = False,
                                     Optional embedOption As EmbedImageOption = EmbedImageOption.SingleImageEmbed)
            Dim hu As New HtmlUtility With {.TimeOut = TimeOut, .FollowHttpRedirects = followHttpRedirects, .FollowMetaTagRedirects = followHttpRedirects,
                                            .ResolveHrefs = resolveHrefs, .SetHtmlBaseTag = setHtmlBaseTag, .CssOption = cssOption}
            hu.LoadUrl(url)
            hu.Render()
            Dim html As String = hu.ToHtmlPart.Body
            If embedImages Then html = EmbedImagesOf(html, hu)
            Body &= html
            BodyFormat = MailFormat.Html
        End Sub

        ''' <summary>SingleImageEmbed: every distinct image source becomes one related part; all img tags
        ''' showing it refer to that part. An image that cannot be fetched keeps its (absolute) URL.</summary>
        Private Function EmbedImagesOf(html As String, hu As HtmlUtility) As String
            Dim byUrl As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Return Regex.Replace(html, "(<img\b[^>]*?\ssrc\s*=\s*)([""'])(.*?)\2",
                Function(m)
                    Dim src As String = WebUtility.HtmlDecode(m.Groups(3).Value)
                    If Regex.IsMatch(src, "^(cid|data):", RegexOptions.IgnoreCase) OrElse hu.PageUri Is Nothing Then Return m.Value
                    Dim abs As Uri = Nothing
                    If Not Uri.TryCreate(hu.PageUri, src, abs) Then Return m.Value
                    Dim cid As String = Nothing
                    If Not byUrl.TryGetValue(abs.AbsoluteUri, cid) Then
                        Try
                            Using wc As New WebClient()
                                Dim data() As Byte = wc.DownloadData(abs)
                                Dim type As String = wc.ResponseHeaders?("Content-Type")
                                If String.IsNullOrEmpty(type) OrElse Not type.StartsWith("image/") Then type = MimeOf(abs.AbsolutePath)
                                cid = "img" & (_images.Count + 1) & "." & Guid.NewGuid().ToString("N")
                                _images.Add(New LinkedResource(New MemoryStream(data), type.Split(";"c)(0).Trim()) With {.ContentId = cid})
                            End Using
                        Catch ex As Exception
                            cid = ""
                        End Try
                        byUrl(abs.AbsoluteUri) = cid
                    End If
                    If cid = "" Then Return m.Groups(1).Value & m.Groups(2).Value & WebUtility.HtmlEncode(abs.AbsoluteUri) & m.Groups(2).Value
                    Return m.Groups(1).Value & m.Groups(2).Value & "cid:" & cid & m.Groups(2).Value
                End Function, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End Function

        Private Shared Function MimeOf(path As String) As String
            Select Case IO.Path.GetExtension(path).ToLowerInvariant()
                Case ".png" : Return "image/png"
                Case ".gif" : Return "image/gif"
                Case ".jpg", ".jpeg" : Return "image/jpeg"
                Case Else : Return "application/octet-stream"
            End Select
        End Function

        Public Function Send() As Boolean
            Try
                Using client As New SmtpClient(), msg As New MailMessage()
                    Dim cfg As SmtpSection = TryCast(ConfigurationManager.GetSection("system.net/mailSettings/smtp"), SmtpSection)
                    If cfg IsNot Nothing AndAlso cfg.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory Then
                        client.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                        client.PickupDirectoryLocation = cfg.SpecifiedPickupDirectory.PickupDirectoryLocation
                        Directory.CreateDirectory(client.PickupDirectoryLocation)
                    End If
                    If Not String.IsNullOrEmpty(Server) Then client.Host = Server
                    If Port > 0 Then client.Port = Port
                    client.Timeout = TimeOut
                    ' SSL (like POP before SMTP) belongs to a connection to a server; a pickup directory has none.
                    client.EnableSsl = _ssl AndAlso client.DeliveryMethod = SmtpDeliveryMethod.Network
                    Select Case SmtpAuthentication
                        Case SmtpAuthentication.None
                        Case SmtpAuthentication.Ntlm
                            client.Credentials = New NetworkCredential(_ntlm.Username, _ntlm.Password, _ntlm.Domain)
                        Case Else
                            client.Credentials = New NetworkCredential(Username, Password)
                    End Select
                    If PopBeforeSmtp IsNot Nothing AndAlso client.DeliveryMethod = SmtpDeliveryMethod.Network Then PopBeforeSmtp.Login(TimeOut)

                    If Not String.IsNullOrEmpty(FromAddress) Then msg.From = New MailAddress(FromAddress, FromName)
                    AddAddresses(msg.To, [To])
                    AddAddresses(msg.CC, Cc)
                    AddAddresses(msg.Bcc, Bcc)
                    If Not String.IsNullOrEmpty(CharSetHeader) Then
                        msg.SubjectEncoding = Text.Encoding.GetEncoding(CharSetHeader)
                        msg.HeadersEncoding = msg.SubjectEncoding
                    End If
                    msg.Subject = Subject
                    If Not String.IsNullOrEmpty(MessageId) Then msg.Headers("Message-ID") = MessageId
                    Dim bodyEncoding As Text.Encoding = If(String.IsNullOrEmpty(CharSet), Text.Encoding.UTF8, Text.Encoding.GetEncoding(CharSet))
                    Dim isHtml As Boolean = (BodyFormat = MailFormat.Html)
                    If (_images.Count > 0 AndAlso isHtml) OrElse ContentTransferEncoding.HasValue Then
                        ' A view carries the related images and the transfer encoding (Mono's MailMessage
                        ' does not implement BodyTransferEncoding).
                        Dim view As AlternateView = AlternateView.CreateAlternateViewFromString(If(Body, ""), bodyEncoding, If(isHtml, "text/html", "text/plain"))
                        If ContentTransferEncoding.HasValue Then view.TransferEncoding = Mime.TransferEncoding.Base64
                        If isHtml AndAlso _images.Count > 0 Then
                            For Each img As LinkedResource In _images
                                view.LinkedResources.Add(img)
                            Next
                            ' A plain-text alternative first (the page's text), so that the HTML view and its
                            ' images go out as multipart/alternative with multipart/related.
                            Dim plain As String = Regex.Replace(If(Body, ""), "<(script|style|head)\b.*?</\1>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                            plain = Regex.Replace(plain, "<br\s*/?>|</(p|div|tr|li|h\d|table)>", vbCrLf, RegexOptions.IgnoreCase)
                            plain = WebUtility.HtmlDecode(Regex.Replace(plain, "<[^>]*>", ""))
                            msg.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(plain, bodyEncoding, "text/plain"))
                        End If
                        msg.AlternateViews.Add(view)
                    Else
                        msg.Body = Body
                        msg.IsBodyHtml = isHtml
                        msg.BodyEncoding = bodyEncoding
                    End If
                    client.Send(msg)
                End Using
                Log("Sent " & MessageId & " to " & [To] & " subject " & Subject)
                Return True
            Catch ex As Exception
                Log("Failed " & MessageId & " to " & [To] & ": " & ex.Message)
                Throw New InvalidOperationException("Sending the message failed: " & ex.Message, ex)
            End Try
        End Function

        Private Shared Sub AddAddresses(list As MailAddressCollection, addresses As String)
            For Each a As String In If(addresses, "").Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                If a.Trim().Length > 0 Then list.Add(a.Trim())
            Next
        End Sub

        Private Sub Log(line As String)
            If Not Logging OrElse String.IsNullOrEmpty(LogPath) Then Return
            Try
                File.AppendAllText(LogPath, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & line & Environment.NewLine)
            Catch ex As Exception
                ' A log that cannot be written does not stop the mail.
            End Try
        End Sub

    End Class

End Namespace
