' Stand-in for ceTe.DynamicPDF (Page, PageDimensions, PageSize, PageOrientation), written for draraVel to run here.
' Positions on a page are in points (1/72 inch), measured from the top-left corner of the area
' inside the margins, with y growing downwards.
Namespace ceTe.DynamicPDF

    Public Enum PageSize
        Letter
    End Enum

    Public Enum PageOrientation
        Portrait
    End Enum

    Public Class PageDimensions
        Public Property LeftMargin As Single = 50
        Public Property RightMargin As Single = 50
        Public Property TopMargin As Single = 50
        Public Property BottomMargin As Single = 50
        Friend Width As Single
        Friend Height As Single
    End Class

    Public Class Page
        Private ReadOnly _dimensions As New PageDimensions
        Private ReadOnly _elements As New List(Of PageElement)

        Public Sub New(size As PageSize, orientation As PageOrientation)
            Select Case size
                Case PageSize.Letter
                    _dimensions.Width = 612 : _dimensions.Height = 792
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(size), size, "Unknown page size")
            End Select
            If orientation <> PageOrientation.Portrait Then Throw New ArgumentOutOfRangeException(NameOf(orientation), orientation, "Unknown page orientation")
        End Sub

        Public ReadOnly Property Dimensions As PageDimensions
            Get
                Return _dimensions
            End Get
        End Property

        Public ReadOnly Property Elements As List(Of PageElement)
            Get
                Return _elements
            End Get
        End Property
    End Class

    ''' <summary>Something drawn on a page.</summary>
    Public MustInherit Class PageElement
        Friend MustOverride Sub Draw(w As PageWriter)
    End Class

    ''' <summary>Builds one page's content stream, turning top-left page positions into PDF user space.</summary>
    Friend Class PageWriter
        Friend ReadOnly Content As New Text.StringBuilder
        Private ReadOnly _page As Page
        Private ReadOnly _fonts As List(Of Font)
        Friend ReadOnly UsedFonts As New List(Of Font)

        Friend Sub New(page As Page, documentFonts As List(Of Font))
            _page = page
            _fonts = documentFonts
        End Sub

        Friend ReadOnly Property Page As Page
            Get
                Return _page
            End Get
        End Property

        Friend Function X(left As Single) As Single
            Return _page.Dimensions.LeftMargin + left
        End Function

        Friend Function Y(top As Single) As Single
            Return _page.Dimensions.Height - (_page.Dimensions.TopMargin + top)
        End Function

        Friend Sub Op(text As String)
            Content.Append(text).Append(vbLf)
        End Sub

        ''' <summary>The resource name (F1, F2 ...) of a font, numbered across the document.</summary>
        Friend Function FontResource(f As Font) As String
            If Not _fonts.Contains(f) Then _fonts.Add(f)
            If Not UsedFonts.Contains(f) Then UsedFonts.Add(f)
            Return "F" & (_fonts.IndexOf(f) + 1)
        End Function

        ''' <summary>Sets one line of text with its top-left corner at (left, top).</summary>
        Friend Sub TextLine(text As String, left As Single, top As Single, f As Font, size As Single, c As Color)
            If text.Length = 0 Then Return
            Dim s As New Text.StringBuilder("(")
            For Each ch As Char In text
                Dim code As Integer = Font.WinAnsiCode(ch)
                Select Case code
                    Case 40, 41, 92
                        s.Append("\"c).Append(ChrW(code))
                    Case Is >= 128
                        s.Append("\"c).Append(Convert.ToString(code, 8))
                    Case Else
                        s.Append(ChrW(code))
                End Select
            Next
            s.Append(")")
            Op("BT /" & FontResource(f) & " " & PdfNum(size) & " Tf " & c.FillOperator() & " " &
               PdfNum(X(left)) & " " & PdfNum(Y(top + f.Ascent(size))) & " Td " & s.ToString() & " Tj ET")
        End Sub
    End Class

End Namespace
