' Exports for draraVel: a DataTable (or the result of a query) sent to the browser as an .xlsx
' download built with ClosedXML, or as a .csv download.
Imports System.IO
Imports ClosedXML.Excel

Public Module modExport

    ''' <summary>Sends DT as a one-sheet workbook named FileName and ends the response.</summary>
    Public Sub SendXLSX(ByVal DT As DataTable, ByVal FileName As String)
        Using WB As New XLWorkbook()
            Dim SheetName As String = Regex.Replace(Path.GetFileNameWithoutExtension(FileName), "[\[\]\*\?/\\:]", "")
            If Len(SheetName) = 0 Then SheetName = "Sheet1"
            If Len(SheetName) > 31 Then SheetName = Left(SheetName, 31)
            WB.Worksheets.Add(DT, SheetName)
            Using MS As New MemoryStream()
                WB.SaveAs(MS)
                SendFile(MS.ToArray(), FileName, "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
            End Using
        End Using
    End Sub

    ''' <summary>Runs SQL and sends its rows as SendXLSX does; on a failed query ErrMsg gets the reason and nothing is sent.</summary>
    Public Sub SendXLSX(ByVal SQL As String, ByVal FileName As String, ByRef ErrMsg As String)
        Dim DT As DataTable = Nothing
        Dim QueryErr As String = ""
        ExecSQLDR(SQL, DT, 240, False, QueryErr)
        If Len(QueryErr) > 0 Then
            ErrMsg &= QueryErr
            Exit Sub
        End If
        SendXLSX(DT, FileName)
    End Sub

    ''' <summary>Sends DT as comma-separated text (quoted where needed), with a header line when IncludeHeader is set, and ends the response.</summary>
    Public Sub SendCSV(ByVal DT As DataTable, ByVal FileName As String, Optional ByVal IncludeHeader As Boolean = True)
        Dim SB As New StringBuilder()
        If IncludeHeader Then
            Dim Names As New List(Of String)
            For Each Col As DataColumn In DT.Columns
                Names.Add(CSVField(Col.ColumnName))
            Next
            SB.Append(String.Join(",", Names)).Append(vbCrLf)
        End If
        For Each Row As DataRow In DT.Rows
            Dim Fields As New List(Of String)
            For Each Col As DataColumn In DT.Columns
                Fields.Add(CSVField(NZStr(Row(Col), "")))
            Next
            SB.Append(String.Join(",", Fields)).Append(vbCrLf)
        Next
        SendFile(New UTF8Encoding(True).GetPreamble().Concat(Encoding.UTF8.GetBytes(SB.ToString())).ToArray(), FileName, "text/csv")
    End Sub

    Private Function CSVField(ByVal Value As String) As String
        If Value.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then Return """" & Replace(Value, """", """""") & """"
        Return Value
    End Function

    Private Sub SendFile(ByVal Data As Byte(), ByVal FileName As String, ByVal ContentType As String)
        Dim Resp As HttpResponse = HttpContext.Current.Response
        Resp.Clear()
        Resp.ClearHeaders()
        Resp.ContentType = ContentType
        Resp.AddHeader("Content-Disposition", "attachment; filename=""" & Replace(FileName, """", "") & """")
        Resp.AddHeader("Content-Length", Data.Length.ToString())
        Resp.BinaryWrite(Data)
        Resp.Flush()
        Resp.End()
    End Sub

End Module
