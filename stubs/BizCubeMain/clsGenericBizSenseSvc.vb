' Stand-in for the maker's BizCubeMain library, written for draraVel to run here.
' clsGenericBizSenseSvc: wakes one of the background services (the mail or SMS comms service) by sending it
' WAKE over UDP at the port its settings give (tblCtcLookup SMSSvcConfig for the SMS service, SvcConfig for the
' others; key ServiceListenPort1), on the given host.

Namespace BizCubeMain

    Public Class clsGenericBizSenseSvc

        Private ReadOnly host As String
        Private ReadOnly port As Integer

        ''' <summary>The service name of a service program, e.g. "EmailService.exe" → "EmailService".</summary>
        Public Shared Function GetServiceName(ByVal ExeName As String) As String
            Return IO.Path.GetFileNameWithoutExtension(If(ExeName, ""))
        End Function

        Public Sub New(ByVal ServiceName As String, ByVal HostAddr As String)
            host = HostAddr
            Dim cat As String = If(If(ServiceName, "").StartsWith("SMS", StringComparison.OrdinalIgnoreCase), "SMSSvcConfig", "SvcConfig")
            port = modData.NZInt(Scalar("SELECT Description FROM tblCtcLookup WHERE LookupCat=@Cat AND LookupKey='ServiceListenPort1'", "@Cat", cat))
        End Sub

        ''' <summary>Sends WAKE to the service; False when its port is unknown or the send failed.</summary>
        Public Function WakeService() As Boolean
            If port <= 0 OrElse Len(host) = 0 Then Return False
            Dim sock As New UDPSock(False, 0)
            Try
                Return sock.UDP_Send(host, port, "WAKE")
            Finally
                sock.CloseSock()
            End Try
        End Function

    End Class

End Namespace
