' Stand-in for aspNetEmail (PopBeforeSmtp), written for draraVel to run here.
' Logs in to a POP3 server (port 110, USER/PASS, QUIT) before the message is handed to the SMTP
' server, for servers that only relay for a recent POP login.
Imports System.IO
Imports System.Net.Sockets

Namespace aspNetEmail

    Public Class PopBeforeSmtp
        Private ReadOnly _server As String

        Public Property Username As String
        Public Property Password As String

        Public Sub New(server As String)
            _server = server
        End Sub

        Friend Sub Login(timeOut As Integer)
            Using client As New TcpClient()
                client.ReceiveTimeout = timeOut
                client.SendTimeout = timeOut
                client.Connect(_server, 110)
                Using stream As NetworkStream = client.GetStream(),
                      reader As New StreamReader(stream, Text.Encoding.ASCII),
                      writer As New StreamWriter(stream, Text.Encoding.ASCII)
                    writer.NewLine = vbCrLf
                    writer.AutoFlush = True
                    Expect(reader, "greeting")
                    writer.WriteLine("USER " & Username)
                    Expect(reader, "USER")
                    writer.WriteLine("PASS " & Password)
                    Expect(reader, "PASS")
                    writer.WriteLine("QUIT")
                End Using
            End Using
        End Sub

        Private Sub Expect(reader As StreamReader, stage As String)
            Dim line As String = reader.ReadLine()
            If line Is Nothing OrElse Not line.StartsWith("+OK") Then
                Throw New IOException("POP before SMTP to " & _server & " failed at " & stage & ": " & If(line, "connection closed"))
            End If
        End Sub
    End Class

End Namespace
