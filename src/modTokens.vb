' Template text for draraVel e-mails: a template file read from the Templates folder of the web
' application, with content put before/after it and tokens replaced by their content.
Imports System.IO

Public Module modTokens

    ''' <summary>
    ''' Replaces each Tokens(i) in Content by TokenContent(i) (a missing content gives ""). Nothing
    ''' for Tokens leaves Content as it is.
    ''' </summary>
    Public Sub Content_ProcessTokens(ByRef Content As String, ByVal Tokens() As String, ByVal TokenContent() As String)
        If Tokens Is Nothing OrElse Content Is Nothing Then Exit Sub
        For i As Integer = 0 To UBound(Tokens)
            If Len(Tokens(i)) = 0 Then Continue For
            Dim Value As String = ""
            If TokenContent IsNot Nothing AndAlso i <= UBound(TokenContent) Then Value = NZStr(TokenContent(i), "")
            Content = Content.Replace(Tokens(i), Value)
        Next
    End Sub

    ''' <summary>
    ''' PrePendContent + text of TemplateFilename + AppendContent, with the tokens replaced. A
    ''' relative file name ("draravel\username.txt") is read under the application's Templates
    ''' folder. Returns "" and adds the reason to ResultMsg when the file cannot be read.
    ''' </summary>
    Public Function GetFileTextAndProcessTokens(ByVal TemplateFilename As String, ByVal Tokens() As String, ByVal TokenContent() As String, ByVal PrePendContent As String, ByVal AppendContent As String, ByRef ResultMsg As String) As String
        Dim FileName As String = Replace(NZStr(TemplateFilename, ""), "\", Path.DirectorySeparatorChar)
        If Not Path.IsPathRooted(FileName) Then
            Dim Root As String = Path.Combine(HttpRuntime.AppDomainAppPath, "Templates")
            FileName = Path.Combine(Root, FileName)
            ' The callers name folders in any case ("draravel", "draraVel"), as on Windows.
            If Not File.Exists(FileName) AndAlso Directory.Exists(Root) Then
                FileName = If(Directory.GetFiles(Root, "*", SearchOption.AllDirectories).FirstOrDefault(Function(f) String.Equals(f, FileName, StringComparison.OrdinalIgnoreCase)), FileName)
            End If
        End If
        Dim Text As String
        Try
            Text = File.ReadAllText(FileName)
        Catch ex As Exception
            ResultMsg &= "Cannot read template file " & TemplateFilename & ": " & ex.Message
            ModuleLog("GetFileTextAndProcessTokens: " & ResultMsg, SeverityLvl.ErrorLogOnly, False, False)
            Return ""
        End Try
        Text = NZStr(PrePendContent, "") & Text & NZStr(AppendContent, "")
        Content_ProcessTokens(Text, Tokens, TokenContent)
        Return Text
    End Function

End Module
