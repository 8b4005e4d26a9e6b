' Stand-in for aspNetEmail (enumerations), written for draraVel to run here.
Namespace aspNetEmail

    Public Enum MailFormat
        Text
        Html
    End Enum

    Public Enum MailEncoding
        Base64
    End Enum

    ''' <summary>How the message logs in to the SMTP server. None sends without logging in; Ntlm uses
    ''' EmailMessage.Ntlm's credentials (with its domain); any other value logs in with
    ''' EmailMessage.Username and Password, using the mechanism System.Net.Mail agrees with the server.</summary>
    Public Enum SmtpAuthentication
        None = 0
        Ntlm = 2
    End Enum

    ''' <summary>SingleImageEmbed: each distinct image the HTML body refers to is sent once, as a related
    ''' part, and every reference to it points at that part (cid:).</summary>
    Public Enum EmbedImageOption
        SingleImageEmbed
    End Enum

    ''' <summary>ConvertStyleSheet: the page's style sheet rules are copied into the style attributes of
    ''' the elements they select, since many mail readers ignore style sheets.</summary>
    Public Enum CssOption
        None
        ConvertStyleSheet
    End Enum

End Namespace
