' Stand-in for ceTe.DynamicPDF.PageElements (Label, TextArea, Rectangle, LayoutGrid), written for draraVel to run here.
Namespace ceTe.DynamicPDF.PageElements

    ''' <summary>Text set line by line as given (breaks at CR/LF only), each line aligned within the width.
    ''' Lines that do not fit in the height are not drawn.</summary>
    Public Class Label
        Inherits PageElement

        Private ReadOnly _text As String
        Private ReadOnly _x, _y, _width, _height, _fontSize As Single
        Private ReadOnly _font As Font
        Private ReadOnly _align As TextAlign
        Private ReadOnly _color As Color

        Public Sub New(text As String, x As Single, y As Single, width As Single, height As Single, font As Font, fontSize As Single, align As TextAlign, Optional textColor As Color = Nothing)
            _text = If(text, "")
            _x = x : _y = y : _width = width : _height = height
            _font = font : _fontSize = fontSize : _align = align
            _color = If(textColor, RgbColor.Black)
        End Sub

        Friend Overrides Sub Draw(w As PageWriter)
            Dim lh As Single = _font.LineHeight(_fontSize)
            Dim lines() As String = _text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ChrW(10))
            For i As Integer = 0 To lines.Length - 1
                Dim top As Single = _y + i * lh
                If top + lh > _y + _height + 0.5F Then Exit For
                ' Only Center moves a line away from _x, so every other TextAlign value starts the
                ' line at _x in this stub. DynamicPDF's Label sets TextAlign.Right text against
                ' the right edge of its width.
                Dim left As Single = _x
                ' A justified line that ends its paragraph (every line of a label does) is set flush left.
                If _align = TextAlign.Center Then left = _x + (_width - _font.GetTextWidth(lines(i).ToCharArray(), _fontSize)) / 2
                w.TextLine(lines(i), left, top, _font, _fontSize, _color)
            Next
        End Sub
    End Class

    ''' <summary>Text wrapped at spaces to the width, set flush left.</summary>
    Public Class TextArea
        Inherits PageElement

        Private ReadOnly _text As String
        Private ReadOnly _x, _y, _width, _height, _fontSize As Single
        Private ReadOnly _font As Font

        Public Sub New(text As String, x As Single, y As Single, width As Single, height As Single, font As Font, fontSize As Single)
            _text = If(text, "")
            _x = x : _y = y : _width = width : _height = height
            _font = font : _fontSize = fontSize
        End Sub

        ''' <summary>Height the whole text needs at this width.</summary>
        Public Function GetRequiredHeight() As Single
            Return WrappedLines().Count * _font.LineHeight(_fontSize)
        End Function

        Private Function WrappedLines() As List(Of String)
            Dim result As New List(Of String)
            If _text.Length = 0 Then Return result
            For Each para As String In _text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ChrW(10))
                Dim line As String = ""
                For Each word As String In para.Split(" "c)
                    Dim candidate As String = If(line.Length = 0, word, line & " " & word)
                    If line.Length > 0 AndAlso _font.GetTextWidth(candidate.ToCharArray(), _fontSize) > _width Then
                        result.Add(line)
                        line = word
                    Else
                        line = candidate
                    End If
                Next
                result.Add(line)
            Next
            Return result
        End Function

        Friend Overrides Sub Draw(w As PageWriter)
            Dim lh As Single = _font.LineHeight(_fontSize)
            Dim lines As List(Of String) = WrappedLines()
            For i As Integer = 0 To lines.Count - 1
                If (i + 1) * lh > _height + 0.5F Then Exit For
                w.TextLine(lines(i), _x, _y + i * lh, _font, _fontSize, RgbColor.Black)
            Next
        End Sub
    End Class

    ''' <summary>A filled rectangle with a border.</summary>
    Public Class Rectangle
        Inherits PageElement

        Private ReadOnly _x, _y, _width, _height, _borderWidth As Single
        Private ReadOnly _borderColor, _fillColor As Color

        Public Sub New(x As Single, y As Single, width As Single, height As Single, borderColor As Color, fillColor As Color, borderWidth As Single, borderStyle As LineStyle)
            _x = x : _y = y : _width = width : _height = height
            _borderColor = borderColor : _fillColor = fillColor : _borderWidth = borderWidth
            ' LineStyle.Solid, the only style, draws an undashed border.
        End Sub

        Friend Overrides Sub Draw(w As PageWriter)
            ' The borderStyle passed to the constructor is never stored, and "[] 0 d" always sets
            ' a solid border here. DynamicPDF's Rectangle draws the LineStyle it is given, such as
            ' a dashed border.
            w.Op("q " & _fillColor.FillOperator() & " " & _borderColor.StrokeOperator() & " " & PdfNum(_borderWidth) & " w [] 0 d " &
                 PdfNum(w.X(_x)) & " " & PdfNum(w.Y(_y + _height)) & " " & PdfNum(_width) & " " & PdfNum(_height) & " re B Q")
        End Sub
    End Class

    ''' <summary>A grid of thin lines over the area inside the page margins, every 10 points (darker every 50),
    ''' for checking where things are placed.</summary>
    Public Class LayoutGrid
        Inherits PageElement

        Public Enum GridType
            LinesOnly
        End Enum

        Public Sub New(type As GridType)
        End Sub

        Friend Overrides Sub Draw(w As PageWriter)
            Dim d As PageDimensions = w.Page.Dimensions
            Dim gw As Single = d.Width - d.LeftMargin - d.RightMargin
            Dim gh As Single = d.Height - d.TopMargin - d.BottomMargin
            For Each major As Boolean In {False, True}
                Dim s As New Text.StringBuilder("q " & If(major, "0.55 G 0.5", "0.85 G 0.25") & " w")
                Dim stepPts As Integer = If(major, 50, 10)
                For p As Integer = 0 To CInt(Math.Floor(gw)) Step stepPts
                    s.Append(" " & PdfNum(w.X(p)) & " " & PdfNum(w.Y(0)) & " m " & PdfNum(w.X(p)) & " " & PdfNum(w.Y(gh)) & " l")
                Next
                For p As Integer = 0 To CInt(Math.Floor(gh)) Step stepPts
                    s.Append(" " & PdfNum(w.X(0)) & " " & PdfNum(w.Y(p)) & " m " & PdfNum(w.X(gw)) & " " & PdfNum(w.Y(p)) & " l")
                Next
                w.Op(s.Append(" S Q").ToString())
            Next
        End Sub
    End Class

End Namespace
