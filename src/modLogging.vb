' Logging for draraVel: the severity levels callers pass and Log, which ModuleLog (draraVel.General.vb)
' hands its entries to. Entries go to a text file per application and day under LogDir.
Imports System.IO

Public Module modLogging

    Public Enum SeverityLvl As Integer
        DebugInfo = 0
        InfoOnly = 1
        ErrorLogOnly = 2
        ErrorNotify = 3
        ErrorNotifyUrgent = 4
    End Enum

    Private _LogDir As String
    Private ReadOnly LogLock As New Object

    ''' <summary>
    ''' Folder of the log files. InitModule sets it from appSettings LogPath; until then (or when
    ''' that key is missing) it reads LogPath itself and falls back to the system temp folder.
    ''' </summary>
    Public Property LogDir As String
        Get
            If Len(_LogDir) = 0 Then _LogDir = ConfigurationManager.AppSettings("LogPath")
            If Len(_LogDir) = 0 Then _LogDir = Path.Combine(Path.GetTempPath(), "draraVel", "log")
            Return _LogDir
        End Get
        Set(value As String)
            _LogDir = value
        End Set
    End Property

    ''' <summary>
    ''' Writes one entry to LogDir/AppName_yyyyMMdd.log. Errors are always written; debug and
    ''' information entries only when ForceLogToTxtFile is set. There is no log table in the
    ''' database, so ForceDoNotLogToDB changes nothing here. Logging never throws.
    ''' </summary>
    Public Sub Log(ByVal AppName As String, ByVal strData As String, Optional ByVal NotifySeverityLevel As SeverityLvl = SeverityLvl.ErrorNotify, Optional ByVal ForceLogToTxtFile As Boolean = False, Optional ByVal ForceDoNotLogToDB As Boolean = False)
        If NotifySeverityLevel < SeverityLvl.ErrorLogOnly AndAlso Not ForceLogToTxtFile Then Exit Sub
        Try
            Dim Dir As String = LogDir
            Directory.CreateDirectory(Dir)
            Dim FileName As String = Path.Combine(Dir, AppName & "_" & Format(Now, "yyyyMMdd") & ".log")
            Dim Line As String = Format(Now, "yyyy-MM-dd HH:mm:ss") & vbTab & NotifySeverityLevel.ToString() & vbTab & strData & Environment.NewLine
            SyncLock LogLock
                File.AppendAllText(FileName, Line)
            End SyncLock
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Logs the current request under AppName: its URL and every query-string and form key with
    ''' its value, each line starting with Prefix, as information (written when ForceLogToTxtFile).
    ''' </summary>
    Public Sub LogRequestParamAllKeys(ByVal AppName As String, Optional ByVal Prefix As String = "", Optional ByVal ForceLogToTxtFile As Boolean = False)
        Dim Req As HttpRequest = HttpContext.Current.Request
        Dim SB As New StringBuilder(Prefix & Req.HttpMethod & " " & Req.RawUrl)
        For Each Coll As NameValueCollection In New NameValueCollection() {Req.QueryString, Req.Form}
            For Each K As String In Coll.AllKeys
                SB.Append(vbCrLf & Prefix & K & "=" & Coll(K))
            Next
        Next
        Log(AppName, SB.ToString(), SeverityLvl.InfoOnly, ForceLogToTxtFile, False)
    End Sub

End Module
