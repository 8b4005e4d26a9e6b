' Stand-in for the maker's BizCubeMain library, written for draraVel to run here.
' UDPSock: sends text datagrams and, when listening, raises DataArrival for every datagram received
' (on a background thread), using System.Net.Sockets.UdpClient.
Imports System.Net
Imports System.Net.Sockets

Namespace BizCubeMain

    Public Class UDPSock

        Public Event DataArrival(ByVal Data As String, ByVal FromIPAddr As String, ByVal FromPort As Integer)

        Private ReadOnly client As UdpClient
        Private closed As Boolean

        ''' <summary>Opens a socket on LocalPort (0: any free port); with Listen it receives replies as well.</summary>
        Public Sub New(ByVal Listen As Boolean, ByVal LocalPort As Integer)
            client = New UdpClient(New IPEndPoint(IPAddress.Any, LocalPort))
            If Listen Then client.BeginReceive(AddressOf Received, Nothing)
        End Sub

        Private Sub Received(ByVal ar As IAsyncResult)
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Dim bytes() As Byte
            Try
                bytes = client.EndReceive(ar, from)
            Catch ex As ObjectDisposedException
                Exit Sub
            Catch ex As SocketException
                ' e.g. ICMP "port unreachable" for an earlier send: keep listening.
                bytes = Nothing
            End Try
            If closed Then Exit Sub
            Try
                client.BeginReceive(AddressOf Received, Nothing)
            Catch ex As ObjectDisposedException
            End Try
            If bytes IsNot Nothing Then RaiseEvent DataArrival(Text.Encoding.UTF8.GetString(bytes), from.Address.ToString(), from.Port)
        End Sub

        ''' <summary>Sends Data as one datagram to HostAddr:Port.</summary>
        Public Function UDP_Send(ByVal HostAddr As String, ByVal Port As Integer, ByVal Data As String) As Boolean
            Try
                Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(If(Data, ""))
                Return client.Send(bytes, bytes.Length, HostAddr, Port) = bytes.Length
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Sub CloseSock()
            closed = True
            client.Close()
        End Sub

    End Class

End Namespace
