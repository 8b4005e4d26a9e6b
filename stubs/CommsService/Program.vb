' Stand-in for the comms service (the background email/SMS sender), written for draraVel to run here.
' It sends nothing: it reads the services' host and port from tblCtcLookup (SvcConfig and SMSSvcConfig,
' keys ServiceIP<n>/ServiceListenPort<n>, as clsCommsEmailSvc/clsCommsSMSSvc do), listens for UDP there
' and answers "PING" and "WAKE" by sending the command back (a reply starting with P or W means alive).
' Each command received is written to stdout. Usage: mono CommsService.exe [connection string]
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module Program

    Sub Main(args As String())
        Dim connStr = If(args.Length > 0, args(0), "Data Source=127.0.0.1,1433;Initial Catalog=draraVel;User ID=sa;Password=draraVel;Encrypt=False")
        Dim cfg As New DataTable()
        For attempt = 1 To 60   ' the SQL Server stand-in may still be starting
            Try
                Using cn As New SqlConnection(connStr), da As New SqlDataAdapter("SELECT LookupCat, LookupKey, Description FROM tblCtcLookup WHERE LookupCat IN ('SvcConfig','SMSSvcConfig') AND LookupKey LIKE 'Service%'", cn)
                    da.Fill(cfg)
                End Using
                Exit For
            Catch ex As SqlException
                Threading.Thread.Sleep(1000)
            End Try
        Next
        Dim listeners As New List(Of Threading.Thread)
        For Each r As DataRow In cfg.Rows
            Dim key = CStr(r("LookupKey"))
            If Not key.StartsWith("ServiceIP") Then Continue For
            Dim portRow = cfg.Select("LookupCat = '" & CStr(r("LookupCat")) & "' AND LookupKey = 'ServiceListenPort" & key.Substring(9) & "'")
            If portRow.Length = 0 Then Continue For
            Dim name = CStr(r("LookupCat")) & key.Substring(9)
            Dim ep As New IPEndPoint(IPAddress.Parse(CStr(r("Description"))), CInt(portRow(0)("Description")))
            Dim t As New Threading.Thread(Sub() Listen(name, ep))
            t.Start()
            listeners.Add(t)
        Next
        If listeners.Count = 0 Then Console.WriteLine("no SvcConfig/SMSSvcConfig service found") : Exit Sub
        For Each t In listeners
            t.Join()
        Next
    End Sub

    Private Sub Listen(name As String, ep As IPEndPoint)
        Dim udp As UdpClient
        Try
            udp = New UdpClient(ep)
        Catch ex As SocketException
            Console.WriteLine(name & ": cannot listen on " & ep.ToString() & ": " & ex.Message)
            Exit Sub
        End Try
        Console.WriteLine(name & " listening on " & ep.ToString())
        Do
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Dim data As Byte()
            Try
                data = udp.Receive(from)
            Catch ex As SocketException
                Continue Do
            End Try
            Dim cmd = Encoding.UTF8.GetString(data).Trim().ToUpperInvariant()
            Console.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & name & " " & cmd & " from " & from.ToString())
            If cmd = "PING" OrElse cmd = "WAKE" Then
                Dim reply = Encoding.UTF8.GetBytes(cmd)
                udp.Send(reply, reply.Length, from)
            End If
        Loop
    End Sub

End Module
