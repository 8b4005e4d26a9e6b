' Stand-in for the maker's BizCubeMain library, written for draraVel to run here.
' modMain: template files with {{Token}} replacement.
Imports System.IO
Imports System.Web.Hosting

Namespace BizCubeMain

    Public Module modMain

        ''' <summary>Replaces every Tokens(i) in Content by TokenContent(i).</summary>
        Public Sub Content_ProcessTokens(ByRef Content As String, ByVal Tokens() As String, ByVal TokenContent() As String)
            If Tokens Is Nothing OrElse Content Is Nothing Then Exit Sub
            For i As Integer = 0 To UBound(Tokens)
                If Len(Tokens(i)) > 0 Then
                    Dim value As String = ""
                    If TokenContent IsNot Nothing AndAlso i <= UBound(TokenContent) Then value = If(TokenContent(i), "")
                    Content = Replace(Content, Tokens(i), value)
                End If
            Next
        End Sub

        ''' <summary>
        ''' The text of template file FileName (a path, or a virtual path starting with ~ or /) between PrePend and Append,
        ''' with the tokens replaced; "" with the reason in ResultMsg when the file cannot be read.
        ''' </summary>
        Public Function GetFileTextAndProcessTokens(ByVal FileName As String, ByVal Tokens() As String, ByVal TokenContent() As String,
                                                    ByVal PrePend As String, ByVal Append As String, Optional ByRef ResultMsg As String = "") As String
            Try
                Dim fp As String = FileName
                If Len(fp) > 0 AndAlso (fp.StartsWith("~") OrElse (fp.StartsWith("/") AndAlso Not File.Exists(fp))) AndAlso HostingEnvironment.IsHosted Then fp = HostingEnvironment.MapPath(fp)
                If Len(fp) = 0 OrElse Not File.Exists(fp) Then
                    ResultMsg &= "Template file " & FileName & " not found.<br>"
                    Return ""
                End If
                Dim s As String = PrePend & File.ReadAllText(fp) & Append
                Content_ProcessTokens(s, Tokens, TokenContent)
                Return s
            Catch ex As Exception
                ResultMsg &= "Template file " & FileName & " error: " & ex.Message & "<br>"
                Return ""
            End Try
        End Function

    End Module

End Namespace
