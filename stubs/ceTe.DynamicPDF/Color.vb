' Stand-in for ceTe.DynamicPDF (Color, RgbColor, LineStyle), written for draraVel to run here.
Namespace ceTe.DynamicPDF

    Public MustInherit Class Color
        ''' <summary>PDF operator that makes this colour the fill colour (used for shapes and text).</summary>
        Friend MustOverride Function FillOperator() As String
        ''' <summary>PDF operator that makes this colour the stroke colour (used for lines and borders).</summary>
        Friend MustOverride Function StrokeOperator() As String
    End Class

    Public Class RgbColor
        Inherits Color

        Private ReadOnly _r, _g, _b As Single

        Private Sub New(r As Single, g As Single, b As Single)
            _r = r : _g = g : _b = b
        End Sub

        Public Shared ReadOnly Property Black As RgbColor
            Get
                Return New RgbColor(0, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property White As RgbColor
            Get
                Return New RgbColor(1, 1, 1)
            End Get
        End Property

        Friend Overrides Function FillOperator() As String
            Return PdfNum(_r) & " " & PdfNum(_g) & " " & PdfNum(_b) & " rg"
        End Function

        Friend Overrides Function StrokeOperator() As String
            Return PdfNum(_r) & " " & PdfNum(_g) & " " & PdfNum(_b) & " RG"
        End Function
    End Class

    Public Enum LineStyle
        Solid
    End Enum

    Friend Module PdfFormat
        ''' <summary>A number as PDF writes it: invariant culture, at most three decimals.</summary>
        Friend Function PdfNum(v As Single) As String
            Return Math.Round(CDbl(v), 3).ToString("0.###", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Module

End Namespace
