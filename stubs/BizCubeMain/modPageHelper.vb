' Stand-in for the maker's BizCubeMain library, written for draraVel to run here.
' modPageHelper: text for embedding into JavaScript.

Namespace BizCubeMain

    Public Module modPageHelper

        ''' <summary>Text escaped to sit inside a JavaScript string literal (the caller writes the quotes).</summary>
        Public Function EncodeJsStringNoOuterQuote(ByVal Value As String) As String
            Dim sb As New Text.StringBuilder
            For Each c As Char In If(Value, "")
                Select Case c
                    Case "\"c : sb.Append("\\")
                    Case "'"c : sb.Append("\'")
                    Case """"c : sb.Append("\""")
                    Case ControlChars.Cr : sb.Append("\r")
                    Case ControlChars.Lf : sb.Append("\n")
                    Case ControlChars.Tab : sb.Append("\t")
                    Case "<"c : sb.Append("\x3C")
                    Case ">"c : sb.Append("\x3E")
                    Case Else
                        If AscW(c) < 32 Then sb.Append("\u" & AscW(c).ToString("x4")) Else sb.Append(c)
                End Select
            Next
            Return sb.ToString()
        End Function

    End Module

End Namespace
