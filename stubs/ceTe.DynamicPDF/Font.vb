' Stand-in for ceTe.DynamicPDF (Font, TextAlign), written for draraVel to run here.
' The fonts are the PDF standard Type1 Helvetica family with WinAnsi encoding; glyph widths are
' those of the Adobe AFM metrics (1/1000 em) for character codes 32 to 255.
Namespace ceTe.DynamicPDF

    ''' <summary>
    ''' This stub defines only Center and Justify; the ceTe.DynamicPDF TextAlign enumeration also
    ''' has Left and Right.
    ''' </summary>
    Public Enum TextAlign
        Center
        Justify
    End Enum

    Public Class Font

        Private Const RegularWidths As String = "278,278,355,556,556,889,667,191,333,333,389,584,278,333,278,278,556,556,556,556,556,556,556,556,556,556,278,278,584,584,584,556,1015,667,667,722,722,667,611,778,722,278,500,667,556,833,722,778,667,778,722,667,611,722,667,944,667,667,611,278,278,278,469,556,333,556,556,500,556,556,278,556,556,222,222,500,222,833,556,556,556,556,333,500,278,556,500,722,500,500,500,334,260,334,584,350,556,350,222,556,333,1000,556,556,333,1000,667,333,1000,350,611,350,350,222,222,333,333,350,556,1000,333,1000,500,333,944,350,500,667,278,333,556,556,556,556,260,556,333,737,370,556,584,333,737,333,400,584,333,333,333,578,537,278,333,333,365,556,834,834,834,611,667,667,667,667,667,667,1000,722,667,667,667,667,278,278,278,278,722,722,778,778,778,778,778,584,778,722,722,722,722,667,667,611,556,556,556,556,556,556,889,500,556,556,556,556,278,278,278,278,556,556,556,556,556,556,556,584,611,556,556,556,556,500,556,500"
        Private Const BoldWidths As String = "278,333,474,556,556,889,722,238,333,333,389,584,278,333,278,278,556,556,556,556,556,556,556,556,556,556,333,333,584,584,584,611,975,722,722,722,722,667,611,778,722,278,556,722,611,833,722,778,667,778,722,667,611,722,667,944,667,667,611,333,278,333,584,556,333,556,611,556,611,556,333,611,611,278,278,556,278,889,611,611,611,611,389,556,333,611,556,778,556,556,500,389,280,389,584,350,556,350,278,556,500,1000,556,556,333,1000,667,333,1000,350,611,350,350,278,278,500,500,350,556,1000,333,1000,556,333,944,350,500,667,278,333,556,556,556,556,280,556,333,737,370,556,584,333,737,333,400,584,333,333,333,611,556,278,333,333,365,556,834,834,834,611,722,722,722,722,722,722,1000,722,667,667,667,667,278,278,278,278,722,722,778,778,778,778,778,584,778,722,722,722,722,667,667,611,556,556,556,556,556,556,889,556,556,556,556,556,278,278,278,278,611,611,611,611,611,611,611,584,611,611,611,611,611,556,611,556"

        ' Unicode characters that WinAnsi places in codes 128 to 159.
        Private Const Cp1252High As String = "€" & ChrW(0) & "‚ƒ„…†‡ˆ‰Š‹Œ" & ChrW(0) & "Ž" & ChrW(0) & ChrW(0) & "‘’“”•–—˜™š›œ" & ChrW(0) & "žŸ"

        Private Shared ReadOnly _helvetica As New Font("Helvetica", RegularWidths, 931, -225)
        Private Shared ReadOnly _helveticaBold As New Font("Helvetica-Bold", BoldWidths, 962, -228)
        Private Shared ReadOnly _helveticaOblique As New Font("Helvetica-Oblique", RegularWidths, 931, -225)
        Private Shared ReadOnly _helveticaBoldOblique As New Font("Helvetica-BoldOblique", BoldWidths, 962, -228)

        Private ReadOnly _widths() As Integer
        Private ReadOnly _bboxTop As Integer
        Private ReadOnly _bboxBottom As Integer
        Friend ReadOnly BaseFont As String

        Private Sub New(baseFont As String, widths As String, bboxTop As Integer, bboxBottom As Integer)
            Me.BaseFont = baseFont
            _widths = Array.ConvertAll(widths.Split(","c), Function(s) Integer.Parse(s))
            _bboxTop = bboxTop
            _bboxBottom = bboxBottom
        End Sub

        ''' <summary>
        ''' Only the four Helvetica faces exist in this stub; ceTe.DynamicPDF's Font also offers
        ''' other standard fonts such as Times and Courier.
        ''' </summary>
        Public Shared ReadOnly Property Helvetica As Font
            Get
                Return _helvetica
            End Get
        End Property

        Public Shared ReadOnly Property HelveticaBold As Font
            Get
                Return _helveticaBold
            End Get
        End Property

        Public Shared ReadOnly Property HelveticaOblique As Font
            Get
                Return _helveticaOblique
            End Get
        End Property

        Public Shared ReadOnly Property HelveticaBoldOblique As Font
            Get
                Return _helveticaBoldOblique
            End Get
        End Property

        ''' <summary>Width in points of the characters set in this font at fontSize.</summary>
        Public Function GetTextWidth(text As Char(), fontSize As Single) As Single
            Dim units As Integer = 0
            For Each ch As Char In text
                units += _widths(WinAnsiCode(ch) - 32)
            Next
            Return units * fontSize / 1000.0F
        End Function

        ''' <summary>Distance from one baseline to the next: the height of the font's bounding box.</summary>
        Friend Function LineHeight(fontSize As Single) As Single
            Return (_bboxTop - _bboxBottom) * fontSize / 1000.0F
        End Function

        ''' <summary>Distance from the top of a line to its baseline.</summary>
        Friend Function Ascent(fontSize As Single) As Single
            Return _bboxTop * fontSize / 1000.0F
        End Function

        ''' <summary>The WinAnsi code (32 to 255) a character is set with; "?" for characters outside it.</summary>
        Friend Shared Function WinAnsiCode(ch As Char) As Integer
            Dim c As Integer = AscW(ch)
            If c = 9 Then Return 32
            If (c >= 32 AndAlso c <= 126) OrElse (c >= 160 AndAlso c <= 255) Then Return c
            If c > 255 Then
                Dim i As Integer = Cp1252High.IndexOf(ch)
                If i >= 0 Then Return 128 + i
            End If
            Return 63
        End Function

    End Class

End Namespace
