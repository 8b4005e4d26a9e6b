' Stand-in for the Jet/ACE OLE DB Excel provider, written for draraVel to run here: Mono implements
' no System.Data.OleDb, so the import code's OleDb.* names resolve to these classes (draraVel.OleDb).
' Open reads the workbook named by "Data Source": Open XML content (.xlsx, whatever the file's name)
' through ClosedXML, an Excel 97-2003 workbook (.xls) through ExcelDataReader, or comma-separated text
' as one sheet "Sheet1". Sheets list as TABLE_NAME "Name$"
' ('Name$' when the name holds other than letters, digits and _). "SELECT [TOP n [PERCENT]] * FROM [Name$]"
' reads a sheet: with HDR=Yes the first row names the columns (F1, F2 ... when blank); values are text,
' an empty cell DBNull.
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel

Namespace OleDb

    ''' <summary>
    ''' Open and Query raise every failure as this type, carrying only a message text.
    ''' </summary>
    Public Class OleDbException
        Inherits Exception
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Tables As New Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d")
    End Class

    Public Class OleDbConnection
        Implements IDisposable
        ''' <summary>
        ''' Path of the workbook from "Data Source"; when the connection string has no such key, it
        ''' stays Nothing and Open fails.
        ''' </summary>
        Private ReadOnly _Path As String
        Private ReadOnly _Hdr As Boolean = True
        ''' <summary>
        ''' Each entry pairs a sheet name with that sheet's rows in workbook order. Each row is an
        ''' array of cell text, and rows may differ in length. Open fills it; GetOleDbSchemaTable
        ''' and Query only read it.
        ''' </summary>
        Private _Sheets As List(Of KeyValuePair(Of String, List(Of String())))
        Public State As ConnectionState = ConnectionState.Closed

        Public Sub New(ByVal ConnStr As String)
            Dim b As New DbConnectionStringBuilder()
            b.ConnectionString = ConnStr
            If b.ContainsKey("Data Source") Then _Path = CStr(b("Data Source"))
            ' Only an explicit HDR=No, in any case or spacing, turns off the header row. HDR=Yes,
            ' or no Extended Properties at all, keeps it on.
            If b.ContainsKey("Extended Properties") Then _Hdr = Not Regex.IsMatch(CStr(b("Extended Properties")), "HDR\s*=\s*No", RegexOptions.IgnoreCase)
        End Sub

        Public Sub Open()
            Try
                ' The whole workbook is read at this point. Queries work from _Sheets, so changes
                ' made to the file later are seen only after another Open.
                Dim Bytes() As Byte = File.ReadAllBytes(_Path)
                _Sheets = New List(Of KeyValuePair(Of String, List(Of String())))
                ' The first two bytes of content pick the reader, whatever the file's extension.
                If Bytes.Length > 1 AndAlso Bytes(0) = &H50 AndAlso Bytes(1) = &H4B Then
                    Using wb As New XLWorkbook(New MemoryStream(Bytes))
                        For Each ws As IXLWorksheet In wb.Worksheets
                            Dim Rows As New List(Of String())
                            ' An empty sheet gives 0 columns and 0 rows. Otherwise every row is as
                            ' wide as the widest used column, with blank cells read as "".
                            Dim LastCol As Integer = If(ws.LastColumnUsed() Is Nothing, 0, ws.LastColumnUsed().ColumnNumber())
                            Dim LastRow As Integer = If(ws.LastRowUsed() Is Nothing, 0, ws.LastRowUsed().RowNumber())
                            For r As Integer = 1 To LastRow
                                Dim Vals(LastCol - 1) As String
                                For c As Integer = 1 To LastCol
                                    Vals(c - 1) = ws.Cell(r, c).GetString()
                                Next
                                Rows.Add(Vals)
                            Next
                            _Sheets.Add(New KeyValuePair(Of String, List(Of String()))(ws.Name, Rows))
                        Next
                    End Using
                ElseIf Bytes.Length > 1 AndAlso Bytes(0) = &HD0 AndAlso Bytes(1) = &HCF Then
                    Using rd As ExcelDataReader.IExcelDataReader = ExcelDataReader.ExcelReaderFactory.CreateBinaryReader(New MemoryStream(Bytes))
                        Do
                            Dim Rows As New List(Of String())
                            While rd.Read()
                                ' Each row takes the current sheet's FieldCount, and
                                ' Convert.ToString turns a null cell into "".
                                Dim Vals(rd.FieldCount - 1) As String
                                For c As Integer = 0 To rd.FieldCount - 1
                                    Vals(c) = Convert.ToString(rd.GetValue(c))
                                Next
                                Rows.Add(Vals)
                            End While
                            _Sheets.Add(New KeyValuePair(Of String, List(Of String()))(rd.Name, Rows))
                        Loop While rd.NextResult()
                    End Using
                ElseIf Array.IndexOf(Bytes, CByte(0)) >= 0 Then
                    Throw New InvalidDataException("External table is not in the expected format.")
                Else
                    Dim Rows As New List(Of String())
                    ' Fields in quotes may contain commas. Each row keeps its own field count, so
                    ' rows can be ragged.
                    Using p As New FileIO.TextFieldParser(New MemoryStream(Bytes))
                        p.SetDelimiters(",")
                        p.HasFieldsEnclosedInQuotes = True
                        While Not p.EndOfData
                            Rows.Add(p.ReadFields())
                        End While
                    End Using
                    _Sheets.Add(New KeyValuePair(Of String, List(Of String()))("Sheet1", Rows))
                End If
                ' State becomes Open only after every sheet has been read. On failure it keeps its
                ' earlier value.
                State = ConnectionState.Open
            Catch ex As Exception
                Throw New OleDbException(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Close only resets State. The sheets stay in memory, but Fill after Close reads the file
        ''' again.
        ''' </summary>
        Public Sub Close()
            State = ConnectionState.Closed
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Public Function GetOleDbSchemaTable(ByVal Schema As Guid, ByVal Restrictions() As Object) As DataTable
            Dim dt As New DataTable("Tables")
            dt.Columns.Add("TABLE_NAME")
            dt.Columns.Add("TABLE_TYPE")
            For Each s In _Sheets
                ' A name of letters, digits and _ gets a plain $, so Data gives Data$. Any other
                ' name is quoted with its ' doubled, so My Sheet gives 'My Sheet$'.
                dt.Rows.Add(If(Regex.IsMatch(s.Key, "^\w+$"), s.Key & "$", "'" & s.Key.Replace("'", "''") & "$'"), "TABLE")
            Next
            Return dt
        End Function

        ''' <summary>Runs "SELECT [TOP n [PERCENT]] * FROM [sheet]" into Target; returns the row count.</summary>
        Friend Function Query(ByVal Sql As String, ByVal Target As DataTable) As Integer
            ' Only this single form is accepted. Column lists, WHERE clauses or an unbracketed
            ' name fail with the syntax error.
            Dim m As Match = Regex.Match(Sql, "^\s*SELECT\s+(?:TOP\s+(\d+)(\s+PERCENT)?\s+)?\*\s+FROM\s+\[(.+)\]\s*$", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New OleDbException("Syntax error in query.")
            ' This reverses the naming in GetOleDbSchemaTable: 'My Sheet$' becomes My Sheet.
            Dim Name As String = Regex.Replace(m.Groups(3).Value, "^'(.*)'$", "$1").Replace("''", "'").TrimEnd("$"c)
            Dim Rows As List(Of String()) = Nothing
            ' Names match without regard to case. If more than one sheet matches, the last one is
            ' used.
            For Each s In _Sheets
                If String.Equals(s.Key, Name, StringComparison.OrdinalIgnoreCase) Then Rows = s.Value
            Next
            If Rows Is Nothing Then Throw New OleDbException("The Microsoft Jet database engine could not find the object '" & m.Groups(3).Value & "'.")
            ' Columns are made as wide as the widest row, so ragged text rows still fit.
            Dim Width As Integer = 0
            For Each r In Rows
                Width = Math.Max(Width, r.Length)
            Next
            ' The first row is taken as headers only when HDR is on and the sheet has at least one
            ' row.
            Dim First As Integer = If(_Hdr AndAlso Rows.Count > 0, 1, 0)
            For c As Integer = 0 To Width - 1
                Dim ColName As String = If(First = 1 AndAlso c < Rows(0).Length, Trim(Rows(0)(c)), "")
                ' Blank or repeated headers fall back to F plus the column position. Headers Name,
                ' "" and Name give columns Name, F2 and F3.
                If ColName = "" OrElse Target.Columns.Contains(ColName) Then ColName = "F" & (c + 1)
                Target.Columns.Add(ColName, GetType(String))
            Next
            Dim Count As Integer = Rows.Count - First
            If m.Groups(1).Success Then
                Dim n As Integer = CInt(m.Groups(1).Value)
                ' For 10 data rows, TOP 25 PERCENT gives Ceiling(2.5) = 3 rows, while TOP 50 gives
                ' Min(10, 50) = 10 rows.
                Count = Math.Min(Count, If(m.Groups(2).Success, CInt(Math.Ceiling(Count * n / 100.0)), n))
            End If
            For i As Integer = First To First + Count - 1
                Dim dr As DataRow = Target.NewRow()
                For c As Integer = 0 To Rows(i).Length - 1
                    ' Empty cells, and cells past the end of a short row, stay DBNull.
                    If Len(Rows(i)(c)) > 0 Then dr(c) = Rows(i)(c)
                Next
                Target.Rows.Add(dr)
            Next
            Return Count
        End Function
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Friend ReadOnly CommandText As String
        Friend ReadOnly Connection As OleDbConnection

        Public Sub New(ByVal Sql As String, ByVal Conn As OleDbConnection)
            CommandText = Sql
            Connection = Conn
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable
        Private ReadOnly _Cmd As OleDbCommand

        Public Sub New(ByVal Cmd As OleDbCommand)
            _Cmd = Cmd
        End Sub

        Public Sub New(ByVal Sql As String, ByVal ConnStr As String)
            _Cmd = New OleDbCommand(Sql, New OleDbConnection(ConnStr))
        End Sub

        Public Function Fill(ByVal dt As DataTable) As Integer
            ' The file is opened on the first Fill; while the connection stays open, later fills
            ' reuse the sheets already read.
            If _Cmd.Connection.State <> ConnectionState.Open Then _Cmd.Connection.Open()
            Return _Cmd.Connection.Query(_Cmd.CommandText, dt)
        End Function

        Public Function Fill(ByVal ds As DataSet, ByVal TableName As String) As Integer
            ' An existing table is reused, so its new columns and rows are added after whatever it
            ' already holds.
            If Not ds.Tables.Contains(TableName) Then ds.Tables.Add(TableName)
            Return Fill(ds.Tables(TableName))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
