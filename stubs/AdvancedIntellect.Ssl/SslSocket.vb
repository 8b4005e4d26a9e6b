' Stand-in for AdvancedIntellect.Ssl (SslSocket), written for draraVel to run here.
' The encryption itself is done by System.Net.Mail: an EmailMessage that is given an SslSocket
' (aspNetEmail's LoadSslSocket) sends with SmtpClient.EnableSsl, i.e. STARTTLS.
Namespace AdvancedIntellect.Ssl

    Public Class SslSocket
    End Class

End Namespace
