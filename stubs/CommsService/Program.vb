' Stand-in for the comms service (the background email/SMS sender), written for draraVel to run here.
' It reads the services' host and port from tblCtcLookup (SvcConfig and SMSSvcConfig,
' keys ServiceIP<n>/ServiceListenPort<n>, as clsCommsEmailSvc/clsCommsSMSSvc do), listens for UDP there
' and answers "PING" and "WAKE" by sending the command back (a reply starting with P or W means alive).
' On WAKE (to either service) and every 10 seconds it delivers what is queued: each tblCtcContactInfo row
' with Status 'P' whose tblCtcContact is Medium 'Email' or 'SMS', not cancelled (OStatus 'X') and due
' (TargetDate, the "Send After", passed). An e-mail goes out through System.Net.Mail into the pickup folder
' of web.config (system.net/mailSettings/smtp; its "from" where the row has no sender) with the sender
' (FromAddress "address|name"), recipient (ContactedVia), subject and HTML body as the rows hold them;
' an SMS is written to stdout (there is no gateway here). The row then gets Status 'C' and ContactDate, or
' 'F' with a remark where it has no address or the message cannot be made. It does not merge (the
' <!--<Init>...--> queries and {{...}} fields stay as stored), fetch a URL body, expand tag groups or
' schedules into rows, or track opens and clicks. Each command and message is written to stdout.
' Usage: mono CommsService.exe <path of src/web.config> (the connection string BizSense is read from it)
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Configuration
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Text

Module Program

    Private connStr As String
    Private smtp As SmtpSection
    Private ReadOnly Sending As New Object()
    Private poll As Threading.Timer

    Sub Main(args As String())
        Dim web = ConfigurationManager.OpenMappedExeConfiguration(New ExeConfigurationFileMap With {.ExeConfigFilename = args(0)}, ConfigurationUserLevel.None)
        connStr = web.ConnectionStrings.ConnectionStrings("BizSense").ConnectionString
        smtp = CType(web.GetSection("system.net/mailSettings/smtp"), SmtpSection)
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
        poll = New Threading.Timer(Sub(o) Deliver(), Nothing, 0, 10000)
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
            If cmd = "WAKE" Then Threading.ThreadPool.QueueUserWorkItem(Sub(o) Deliver())
        Loop
    End Sub

    ''' <summary>Sends every due pending Email/SMS row once and marks it sent ('C') or failed ('F').</summary>
    Private Sub Deliver()
        SyncLock Sending
            Dim rows As New DataTable()
            Try
                Using cn As New SqlConnection(connStr), da As New SqlDataAdapter("SELECT CI.ContactInfoID, CI.ContactedVia, C.Medium, C.FromAddress, C.Subject, C.Message FROM tblCtcContactInfo CI INNER JOIN tblCtcContact C ON C.ContactID = CI.ContactID " &
                        "WHERE CI.Status = 'P' AND C.Medium IN ('Email', 'SMS') AND ISNULL(C.OStatus, '') <> 'X' AND ISNULL(C.TargetDate, GETDATE()) <= GETDATE() ORDER BY CI.ContactInfoID", cn)
                    da.Fill(rows)
                End Using
            Catch ex As SqlException
                Console.WriteLine("reading the queue: " & ex.Message)
                Exit Sub
            End Try
            For Each r As DataRow In rows.Rows
                Dim via = Trim(If(IsDBNull(r("ContactedVia")), "", r("ContactedVia")))
                Dim from = Split(If(IsDBNull(r("FromAddress")), "", r("FromAddress")), "|")
                Dim body = If(IsDBNull(r("Message")), "", r("Message"))
                Dim failed As String = Nothing
                If via = "" Then
                    failed = "Do not have a valid " & r("Medium") & " Contact Details."
                ElseIf r("Medium") = "SMS" Then
                    Console.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & " SMS to " & via & " from " & from(0) & ": " & body)
                Else
                    Try
                        Using client As New SmtpClient(), msg As New MailMessage()
                            client.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                            client.PickupDirectoryLocation = smtp.SpecifiedPickupDirectory.PickupDirectoryLocation
                            Directory.CreateDirectory(client.PickupDirectoryLocation)
                            msg.From = New MailAddress(If(Trim(from(0)) = "", smtp.From, Trim(from(0))), If(from.Length > 1, from(1), ""))
                            msg.To.Add(via)
                            msg.Subject = If(IsDBNull(r("Subject")), "", r("Subject"))
                            msg.Body = body
                            msg.BodyEncoding = Encoding.UTF8
                            msg.SubjectEncoding = Encoding.UTF8
                            msg.IsBodyHtml = True
                            client.Send(msg)
                            Console.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & " Email to " & via & ": " & msg.Subject)
                        End Using
                    Catch ex As Exception
                        failed = ex.Message
                    End Try
                End If
                Try
                    Using cn As New SqlConnection(connStr), cmd As New SqlCommand(If(failed Is Nothing,
                            "UPDATE tblCtcContactInfo SET Status = 'C', ContactDate = ISNULL(ContactDate, GETDATE()) WHERE ContactInfoID = @id AND Status = 'P'",
                            "UPDATE tblCtcContactInfo SET Status = 'F', Remarks = SUBSTRING(ISNULL(Remarks, '') + @remark, 1, 255) WHERE ContactInfoID = @id AND Status = 'P'"), cn)
                        cmd.Parameters.AddWithValue("@id", r("ContactInfoID"))
                        cmd.Parameters.AddWithValue("@remark", If(failed, ""))
                        cn.Open()
                        cmd.ExecuteNonQuery()
                    End Using
                Catch ex As SqlException
                    Console.WriteLine("marking row " & r("ContactInfoID") & ": " & ex.Message)
                End Try
            Next
        End SyncLock
    End Sub

End Module
