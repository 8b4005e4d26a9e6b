' Sending one SMS from draraVel: the message is queued with spCtc_SendSMS (as the account signup
' does) and the SMS service is woken to send it.
Imports System.Data.SqlClient

Public Module modSMS

    ''' <summary>
    ''' Queues Message for the mobile number Recipient and wakes the SMS service. True when the
    ''' procedure accepted it (empty RetMsg).
    ''' </summary>
    Public Function SendSMS(ByVal Recipient As String, ByVal Message As String) As Boolean
        Dim RetMsg As String
        Try
            Using Conn As New SqlConnection(ConnStr), Cmd As New SqlCommand(
                "DECLARE @ContactID int, @ContactInfoID int, @RetMsg nvarchar(500); " &
                "EXEC spCtc_SendSMS 1, '', 'Test SMS', @Message, @Mobile, '', @ContactID OUTPUT, @ContactInfoID OUTPUT, @RetMsg OUTPUT; " &
                "SELECT @RetMsg AS RetMsg;", Conn)
                Cmd.Parameters.Add("@Message", SqlDbType.NVarChar, -1).Value = NZStr(Message, "")
                Cmd.Parameters.Add("@Mobile", SqlDbType.NVarChar, 50).Value = Trim(NZStr(Recipient, ""))
                Conn.Open()
                RetMsg = NZStr(Cmd.ExecuteScalar(), "")
            End Using
        Catch ex As Exception
            ModuleLog("SendSMS error: " & ex.Message, SeverityLvl.ErrorNotify, False, False)
            Return False
        End Try
        If Len(RetMsg) > 0 Then
            ModuleLog("SendSMS to " & Recipient & " refused: " & RetMsg, SeverityLvl.ErrorLogOnly, False, False)
            Return False
        End If
        Try
            Dim Svc As New clsCommsSMSSvc()
            Svc.WakeService()
            Svc.Terminate()
        Catch ex As Exception
            ModuleLog("SendSMS: SMS service not woken: " & ex.Message, SeverityLvl.ErrorLogOnly, False, False)
        End Try
        Return True
    End Function

End Module
