' Stand-in for the maker's EmailSettings library, written for draraVel to run here.
' clsSettings: the mail settings of comms service number SvcIndex, read from tblCtcLookup: category SvcConfig,
' keys ending in the index (SMTPSvr1, SMTPSvrPort1, SMTPSvrUseSSL1, SMTPUser1, SMTPPwd1, SMTPAuth1, MLSender1,
' POP3Svr1, POPb4SMTP1, AutoReversePath1), and the web address of the application from category AppSettings
' (AppProtocol, AppIP, AppName).
Imports System.Data.SqlClient
Imports System.IO

Namespace EmailSettings

    Public Class clsSettings

        Public SMTPSvr As String = ""
        Public SMTPSvrPort As Integer = -1
        Public SMTPSvrUseSSL As Boolean
        Public SMTPUser As String = ""
        Public SMTPPwd As String = ""
        ''' <summary>Authentication mode as a number in text; "0" or "" means none.</summary>
        Public SMTPAuth As String = "0"
        ''' <summary>Sender address of outgoing mail.</summary>
        Public SMTPEmailAddr As String = ""
        Public POPSvr As String = ""
        Public POPb4SMTP As Boolean
        Public AutoReversePath As Boolean
        Public AppProtocol As String = ""
        Public AppIP As String = ""
        Public AppName As String = ""

        ''' <summary>Reads the settings now when LoadNow; problems go to ErrMsg and, when LogDir is given, to LogDir/EmailSettings.log.</summary>
        Public Sub New(ByVal ConnStr As String, ByVal SvcIndex As Integer, ByVal LogDir As String, ByVal LoadNow As Boolean, Optional ByRef ErrMsg As String = "")
            If Not LoadNow Then Exit Sub
            Try
                Dim dt As New DataTable
                Using c As New SqlConnection(ConnStr)
                    c.Open()
                    Dim cmd As New SqlCommand("SELECT LookupCat, LookupKey, Description FROM tblCtcLookup WHERE LookupCat IN ('SvcConfig','AppSettings')", c)
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                End Using
                Dim idx As String = CStr(SvcIndex)
                For Each r As DataRow In dt.Rows
                    Dim cat As String = UCase(CStr(r("LookupCat")))
                    Dim key As String = UCase(CStr(r("LookupKey")))
                    Dim v As String = If(r("Description") Is DBNull.Value, "", CStr(r("Description")))
                    If cat = "APPSETTINGS" Then
                        Select Case key
                            Case "APPPROTOCOL" : AppProtocol = v
                            Case "APPIP" : AppIP = v
                            Case "APPNAME" : AppName = v
                        End Select
                    ElseIf key.EndsWith(idx) AndAlso Not (Len(key) > Len(idx) AndAlso Char.IsDigit(key(Len(key) - Len(idx) - 1))) Then
                        Select Case Left(key, Len(key) - Len(idx))
                            Case "SMTPSVR" : SMTPSvr = v
                            Case "SMTPSVRPORT" : SMTPSvrPort = If(IsNumeric(v), CInt(v), -1)
                            Case "SMTPSVRUSESSL" : SMTPSvrUseSSL = (v = "1" OrElse String.Equals(v, "True", StringComparison.OrdinalIgnoreCase))
                            Case "SMTPUSER" : SMTPUser = v
                            Case "SMTPPWD" : SMTPPwd = v
                            Case "SMTPAUTH" : SMTPAuth = If(Len(v) > 0, v, "0")
                            Case "MLSENDER" : SMTPEmailAddr = v
                            Case "POP3SVR" : POPSvr = v
                            Case "POPB4SMTP" : POPb4SMTP = (v = "1")
                            Case "AUTOREVERSEPATH" : AutoReversePath = (v = "1" OrElse String.Equals(v, "True", StringComparison.OrdinalIgnoreCase))
                        End Select
                    End If
                Next
                If Len(SMTPSvr) = 0 Then Report("No SMTPSvr" & idx & " in tblCtcLookup SvcConfig.", LogDir, ErrMsg)
            Catch ex As Exception
                Report("Mail settings could not be read: " & ex.Message, LogDir, ErrMsg)
            End Try
        End Sub

        Private Shared Sub Report(ByVal Msg As String, ByVal LogDir As String, ByRef ErrMsg As String)
            ErrMsg &= Msg & "<br>"
            If Len(LogDir) = 0 Then Exit Sub
            Try
                Directory.CreateDirectory(LogDir)
                File.AppendAllText(Path.Combine(LogDir, "EmailSettings.log"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Msg & Environment.NewLine)
            Catch ex As Exception
            End Try
        End Sub

    End Class

End Namespace
