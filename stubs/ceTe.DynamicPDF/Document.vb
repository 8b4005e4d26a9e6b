' Stand-in for ceTe.DynamicPDF (Document), written for draraVel to run here.
' Draw writes a PDF 1.4 file: catalog, page tree, document information, the standard Type1 fonts
' the pages use (WinAnsi encoding), one uncompressed content stream per page, xref table and trailer.
Imports System.IO

Namespace ceTe.DynamicPDF

    Public Class Document
        Private ReadOnly _pages As New List(Of Page)

        Public Property Title As String

        Public ReadOnly Property Pages As List(Of Page)
            Get
                Return _pages
            End Get
        End Property

        ''' <summary>Writes the PDF to a stream (which need not be seekable, e.g. an HTTP response).</summary>
        Public Sub Draw(stream As Stream)
            Dim fonts As New List(Of Font)
            Dim writers As New List(Of PageWriter)
            For Each p As Page In _pages
                Dim w As New PageWriter(p, fonts)
                For Each e As PageElement In p.Elements
                    e.Draw(w)
                Next
                writers.Add(w)
            Next

            ' Objects: 1 catalog, 2 page tree, 3 information, then the fonts, then each page and its contents.
            Dim firstFont As Integer = 4
            Dim firstPage As Integer = firstFont + fonts.Count
            Dim objects As New List(Of String)
            objects.Add("<< /Type /Catalog /Pages 2 0 R >>")
            Dim kids As New Text.StringBuilder
            For i As Integer = 0 To _pages.Count - 1
                kids.Append(firstPage + 2 * i).Append(" 0 R ")
            Next
            objects.Add("<< /Type /Pages /Kids [ " & kids.ToString() & "] /Count " & _pages.Count & " >>")
            objects.Add("<< /Producer (draraVel ceTe.DynamicPDF stand-in) /CreationDate (D:" & Now.ToString("yyyyMMddHHmmss") & ")" &
                        If(String.IsNullOrEmpty(Title), "", " /Title " & Utf16Hex(Title)) & " >>")
            For Each f As Font In fonts
                objects.Add("<< /Type /Font /Subtype /Type1 /BaseFont /" & f.BaseFont & " /Encoding /WinAnsiEncoding >>")
            Next
            For i As Integer = 0 To _pages.Count - 1
                Dim d As PageDimensions = _pages(i).Dimensions
                Dim res As New Text.StringBuilder
                For Each f As Font In writers(i).UsedFonts
                    res.Append("/F").Append(fonts.IndexOf(f) + 1).Append(" ").Append(firstFont + fonts.IndexOf(f)).Append(" 0 R ")
                Next
                objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & PdfNum(d.Width) & " " & PdfNum(d.Height) & "] " &
                            "/Resources << /ProcSet [/PDF /Text] /Font << " & res.ToString() & ">> >> /Contents " & (firstPage + 2 * i + 1) & " 0 R >>")
                Dim content As String = writers(i).Content.ToString()
                objects.Add("<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content & "endstream")
            Next

            ' Every character written is below 128, so character counts are byte offsets.
            Dim pdf As New Text.StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i As Integer = 0 To objects.Count - 1
                offsets.Add(pdf.Length)
                pdf.Append(i + 1).Append(" 0 obj" & vbLf).Append(objects(i)).Append(vbLf & "endobj" & vbLf)
            Next
            Dim xref As Integer = pdf.Length
            pdf.Append("xref" & vbLf & "0 " & (objects.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each o As Integer In offsets
                pdf.Append(o.ToString("0000000000")).Append(" 00000 n " & vbLf)
            Next
            pdf.Append("trailer" & vbLf & "<< /Size " & (objects.Count + 1) & " /Root 1 0 R /Info 3 0 R >>" & vbLf &
                       "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)

            Dim bytes() As Byte = Text.Encoding.ASCII.GetBytes(pdf.ToString())
            stream.Write(bytes, 0, bytes.Length)
            stream.Flush()
        End Sub

        ''' <summary>A text string as PDF writes one in any language: UTF-16BE with a byte order mark, in hex.</summary>
        Private Shared Function Utf16Hex(s As String) As String
            Dim b() As Byte = Text.Encoding.BigEndianUnicode.GetBytes(s)
            Return "<FEFF" & BitConverter.ToString(b).Replace("-", "") & ">"
        End Function
    End Class

End Namespace
