' Client for an email comms service reached over UDP: it finds the service's host and port, sends
' it a wake command and checks liveness by pinging and waiting for a reply. The constructors set
' the address and open the socket. ServiceIsAlive clears a shared flag that the DataArrival
' handler raises when a reply comes back. Terminate closes the socket, after which WakeService and
' ServiceIsAlive can no longer be used on the instance.
Imports BizCubeMain

Public Class clsCommsEmailSvc
    ''' <summary>
    ''' iAck counts the remaining wait steps of ServiceIsAlive; bAck is set by UDP_DataArrival and
    ''' read by that loop.
    ''' </summary>
    Private iAck As Integer
    Private bAck As Boolean

    Private WithEvents UDP As UDPSock
    Private sSvcHostAddr As String
    Private iSvcHostPort As Integer
    ''' <summary>
    ''' Reads ServiceIP&lt;n&gt; and ServiceListenPort&lt;n&gt; under SvcConfig for the given index;
    ''' if either is missing it logs, replaces the missing entry with a default and reads it back.
    ''' </summary>
    Public Sub New(Optional ServiceConfigIndex As Integer = 1)
        MyBase.New()
        'get host and port for this service here, using the appropriate Service# (e.g. Service1 default or Service3) - use the specific Service key in Contact SvcConfig!
        sSvcHostAddr = NZStr(ExecSQLScalar("SELECT Description FROM tblCtcLookup WHERE LookupCat='SvcConfig' AND LookupKey=" & SQLQuotes("ServiceIP" & CStr(ServiceConfigIndex), DBType.DBStringN), 240, False, ""), "")
        iSvcHostPort = NZInt(ExecSQLScalar("SELECT Description FROM tblCtcLookup WHERE LookupCat='SvcConfig' AND LookupKey=" & SQLQuotes("ServiceListenPort" & CStr(ServiceConfigIndex), DBType.DBStringN), 240, False, ""), 0)
        If Not (Len(sSvcHostAddr) > 0 And iSvcHostPort > 0) Then
            ModuleLog("Error getting service config details - please check", SeverityLvl.DebugInfo, False, False)
            If Not Len(sSvcHostAddr) > 0 Then
                sSvcHostAddr = NZStr(ExecSQLScalar("DELETE FROM tblCtcLookup WHERE LookupCat='SvcConfig' AND LookupKey=" & SQLQuotes("ServiceIP" & CStr(ServiceConfigIndex), DBType.DBStringN) & "; INSERT INTO tblCtcLookup (LookupCat,LookupKey,Description,DispOrder) VALUES ('SvcConfig'," & SQLQuotes("ServiceIP" & CStr(ServiceConfigIndex), DBType.DBStringN) & ",'127.0.0.1'," & CStr(ServiceConfigIndex) & ");SELECT Description FROM tblCtcLookup WHERE LookupCat='SvcConfig' AND LookupKey=" & SQLQuotes("ServiceIP" & CStr(ServiceConfigIndex), DBType.DBStringN), 240, False, ""), "")
            End If
            If iSvcHostPort <= 0 Then
                ' The default port is 20000 plus the index, so index 1 gives 20001.
                iSvcHostPort = NZInt(ExecSQLScalar("DELETE FROM tblCtcLookup WHERE LookupCat='SvcConfig' AND LookupKey=" & SQLQuotes("ServiceListenPort" & CStr(ServiceConfigIndex), DBType.DBStringN) & "; INSERT INTO tblCtcLookup (LookupCat,LookupKey,Description,DispOrder) VALUES ('SvcConfig'," & SQLQuotes("ServiceListenPort" & CStr(ServiceConfigIndex), DBType.DBStringN) & "," & SQLQuotes(20000 + ServiceConfigIndex, DBType.DBStringN) & "," & CStr(ServiceConfigIndex) & ");SELECT Description FROM tblCtcLookup WHERE LookupCat='SvcConfig' AND LookupKey=" & SQLQuotes("ServiceListenPort" & CStr(ServiceConfigIndex), DBType.DBStringN), 240, False, ""), 0)
            End If
        End If

        UDP = New UDPSock(True, 0)
    End Sub
    ''' <summary>
    ''' Takes host and port exactly as given, with no table lookup and no defaults.
    ''' </summary>
    Public Sub New(ByVal SvcHostPort As Integer, ByVal SvcHostAddr As String)
        MyBase.New()
        'set host and port for this service here
        sSvcHostAddr = SvcHostAddr
        iSvcHostPort = SvcHostPort

        UDP = New UDPSock(True, 0)
    End Sub
    Friend Sub Terminate()
        If UDP IsNot Nothing Then
            UDP.CloseSock()
            UDP = Nothing
        End If
    End Sub
    '############################################
    '#### Launch the Comms Service Object if not running
    '############################################
    Public Sub WakeService()
        UDP.UDP_Send(sSvcHostAddr, iSvcHostPort, "WAKE")
    End Sub
    '############################################
    '#### Check if the Comms Service is Running
    '############################################
    Public Function ServiceIsAlive() As Boolean
        ' Nine steps of 250 ms, with a PING at steps 9, 6 and 3, so at most three pings and about
        ' 2.25 seconds before returning False; the loop leaves early once a reply sets bAck.
        iAck = 9
        bAck = False
        Do While iAck > 0 And bAck = False
            If (iAck Mod 3) = 0 Then UDP.UDP_Send(sSvcHostAddr, iSvcHostPort, "PING")
            If Not bAck Then System.Threading.Thread.Sleep(250)
            iAck -= 1
        Loop
        ServiceIsAlive = bAck
    End Function
    Private Sub UDP_DataArrival(ByVal Data As String, ByVal FromIPAddr As String, ByVal FromPort As Integer) Handles UDP.DataArrival
        ' Any reply whose first character is P, T or W counts as an acknowledgement; other data is
        ' ignored.
        Dim sCmd As String = Left(Data, 1)
        Select Case sCmd
            Case "P", "T", "W"
                bAck = True
        End Select
    End Sub
End Class
