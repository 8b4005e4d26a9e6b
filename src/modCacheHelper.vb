' Cache dependencies on small marker files: entries cached with GetCacheFileDependency(Prefix, Key)
' are dropped when InvalidateCacheFileDependency(Prefix, Key) rewrites the marker file.
Imports System.IO
Imports System.Web.Caching

Public Module modCacheHelper

    Private Function MarkerFile(ByVal Prefix As String, ByVal Key As String, ByVal Folder As String) As String
        If Len(Folder) = 0 Then Folder = Path.Combine(Path.GetTempPath(), "draraVel", "cachedep")
        Directory.CreateDirectory(Folder)
        Return Path.Combine(Folder, Regex.Replace(Prefix & "_" & Key, "[^A-Za-z0-9_\-]", "_") & ".dep")
    End Function

    ''' <summary>
    ''' A CacheDependency on the marker file of Prefix/Key (created when missing) in Folder, or in
    ''' the temp folder when Folder is "".
    ''' </summary>
    Public Function GetCacheFileDependency(ByVal Prefix As String, ByVal Key As String, Optional ByVal Folder As String = "") As CacheDependency
        Dim FileName As String = MarkerFile(Prefix, Key, Folder)
        If Not File.Exists(FileName) Then File.WriteAllText(FileName, Now.ToString("o"))
        Return New CacheDependency(FileName)
    End Function

    ''' <summary>Rewrites the marker file of Prefix/Key, so every cache entry depending on it is removed.</summary>
    Public Sub InvalidateCacheFileDependency(ByVal Prefix As String, ByVal Key As String, Optional ByVal Folder As String = "")
        Try
            File.WriteAllText(MarkerFile(Prefix, Key, Folder), Now.ToString("o"))
        Catch ex As Exception
            ModuleLog("InvalidateCacheFileDependency(" & Prefix & "," & Key & ") error: " & ex.Message, SeverityLvl.ErrorLogOnly, False, False)
        End Try
    End Sub

End Module
