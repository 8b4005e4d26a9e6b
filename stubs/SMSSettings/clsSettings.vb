' Stand-in for the maker's SMSSettings library, written for draraVel to run here.
' clsSettings: the settings of SMS comms service number SvcIndex, read from tblCtcLookup category SMSSvcConfig
' (keys ending in the index, e.g. ServiceIP1, ServiceListenPort1). The program only creates and holds it.
Imports System.Data.SqlClient
Imports System.IO

Namespace SMSSettings

    Public Class clsSettings

        Private ReadOnly values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Reads the settings now when LoadNow; problems go to ErrMsg and, when LogDir is given, to LogDir/SMSSettings.log.</summary>
        Public Sub New(ByVal ConnStr As String, ByVal SvcIndex As Integer, ByVal LogDir As String, ByVal LoadNow As Boolean, Optional ByRef ErrMsg As String = "")
            If Not LoadNow Then Exit Sub
            Try
                Using c As New SqlConnection(ConnStr)
                    c.Open()
                    Dim cmd As New SqlCommand("SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat='SMSSvcConfig' AND LookupKey LIKE @Suffix", c)
                    cmd.Parameters.AddWithValue("@Suffix", "%" & SvcIndex)
                    Using rd As SqlDataReader = cmd.ExecuteReader()
                        While rd.Read()
                            values(CStr(rd(0))) = If(rd.IsDBNull(1), "", CStr(rd(1)))
                        End While
                    End Using
                End Using
            Catch ex As Exception
                ErrMsg &= "SMS settings could not be read: " & ex.Message & "<br>"
                If Len(LogDir) > 0 Then
                    Try
                        Directory.CreateDirectory(LogDir)
                        File.AppendAllText(Path.Combine(LogDir, "SMSSettings.log"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & ex.Message & Environment.NewLine)
                    Catch
                    End Try
                End If
            End Try
        End Sub

    End Class

End Namespace
