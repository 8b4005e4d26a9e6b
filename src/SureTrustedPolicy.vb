''' <summary>
''' Certificate policy that accepts a server certificate only when the reported problem code is 0,
''' so a certificate with any reported validation problem is rejected.
''' </summary>
Public Class SureTrustedPolicy
    Implements System.Net.ICertificatePolicy

    Public Sub New()
    End Sub

    Public Function CheckValidationResult(ByVal srvPoint As System.Net.ServicePoint, ByVal cert As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal request As System.Net.WebRequest, ByVal problem As Integer) As Boolean Implements System.Net.ICertificatePolicy.CheckValidationResult
        Return problem = 0
    End Function
End Class
