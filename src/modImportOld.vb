Imports draraVel.modLogging

''' <summary>
''' Spreadsheet import routines read worksheets through OLE DB and insert their rows into database
''' tables one INSERT per row. They also include the field-name bracketing helper used to build
''' those statements.
''' </summary>
Module modImportOld

    ''' <summary>
    ''' Selects whether ImportData compares SheetImportMatch with the start or the end of each
    ''' sheet's schema name.
    ''' </summary>
    Enum SheetNameMatch
        Start
        [End]
    End Enum

    Friend Function PreImport() As Boolean
	End Function


    ''' <summary>
    ''' Appends the rows of every matching worksheet to ImportToTblName, tagging each row with a
    ''' fresh ImportID (handed back ByRef) and its sheet name. TableColsList is pipe-separated, and
    ''' values are read by position, so its order must follow the file's column order. Returns True
    ''' even when some inserts failed, as long as the failures never ran ExitOnConsecutiveErrorCnt
    ''' in a row. Any exception, including one raised by CheckSanitizeField, ends in the Catch and
    ''' returns False.
    ''' </summary>
    Friend Function ImportData(ByVal UploadedFilePath As String, ByVal ImportToTblName As String, ByVal TableColsList As String, ByRef ImportID As Integer, Optional ByVal ColNamesInFirstRow As Boolean = True, Optional ByVal SheetImportMatch As String = "", Optional ByVal MatchAt As SheetNameMatch = SheetNameMatch.Start, Optional ByVal ExitOnConsecutiveErrorCnt As Integer = 10, Optional ByRef strError As String = "", Optional ByRef strInfo As String = "") As Boolean
        ' For example "SKU|Qty|Note" gives {"SKU","Qty","Note"}, indexes 0 to 2; the same array
        ' drives the column list, the header check and the value list.
        Dim TableColsAry As String() = Split(TableColsList, "|")
        Dim ExcelExt As String = IO.Path.GetExtension(UploadedFilePath)
        Dim ExcelConnStr As String = String.Empty
        Dim TableIndex As Integer = 0
        Dim RecsInserted As Integer = 0
        Dim SuccessCount As Integer = 0
        Dim ErrorCount As Integer = 0
        Dim MyExcelConn As OleDb.OleDbConnection = Nothing
        Dim MyExcelCmd As OleDb.OleDbCommand = Nothing
        Dim MyExcelDA As OleDb.OleDbDataAdapter = Nothing
        Dim IsSheetToImport As Boolean = False

        Try
            If Len(ImportToTblName) = 0 Or Len(TableColsList) = 0 Then
                strError = "<li>Error reading from uploaded file!</li>"
                ModuleLog("modImport> ImportData> Missing ImportToTblName/TableColsList", SeverityLvl.ErrorNotify)
                Return False
            End If

            If Not System.IO.File.Exists(UploadedFilePath) Then
                strError = "<li>Error reading from uploaded file, file not found</li>"
                Return False
            Else
                ' The new ImportID is the ImportID of the most recently created row plus one. For
                ' example, if that row holds 41, this import uses 42. If NZInt falls back to 0 for
                ' an empty table, the first import gets 1.
                ImportID = ModData.NZInt(ModData.ExecSQLScalar("SELECT TOP 1 ImportID FROM " & CheckSanitizeField(ImportToTblName) & " ORDER BY CreatedDate DESC"), 0) + 1
                Dim ImportQuerySQLBase As String = String.Empty
                ' Builds the bracketed column list, so "SKU|Qty" becomes "[SKU],[Qty]".
                For i As Integer = LBound(TableColsAry) To UBound(TableColsAry)
                    ImportQuerySQLBase &= IIf(Len(ImportQuerySQLBase) > 0, ",", "") & CheckSanitizeField(TableColsAry(i))
                Next

                If Len(ImportQuerySQLBase) > 0 Then
                    ' The target table must also have ImportID and SheetName columns, which always
                    ' come first in the insert.
                    ImportQuerySQLBase = "INSERT INTO " & CheckSanitizeField(ImportToTblName) & " ([ImportID],[SheetName]," & ImportQuerySQLBase & ")"
                Else
                    strError = "<li>Invalid or missing field name list</li>"
                    Return False
                End If

                ' The match is case-sensitive. An extension such as ".XLS" leaves ExcelConnStr
                ' empty, so opening the connection throws and the Catch returns False. HDR follows
                ' ColNamesInFirstRow, so with HDR=No the header check below is skipped.
                Select Case ExcelExt
                    Case ".xls"
                        ExcelConnStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & UploadedFilePath & ";Extended Properties=""Excel 8.0;HDR=" & IIf(ColNamesInFirstRow, "Yes", "No") & ";IMEX=2"""
                    Case ".xlsx", ".xlsm"
                        ExcelConnStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & UploadedFilePath & ";Extended Properties=""Excel 12.0;HDR=" & IIf(ColNamesInFirstRow, "Yes", "No") & ";IMEX=2"""
                End Select

                MyExcelConn = New OleDb.OleDbConnection(ExcelConnStr)

                If MyExcelConn.State = ConnectionState.Closed Then MyExcelConn.Open()

                ' The Tables schema lists worksheets and named ranges. Worksheet names end in "$",
                ' or in "$'" when the provider quotes a name containing spaces, and the filter
                ' below keeps only those.
                Dim dtSheets As DataTable = MyExcelConn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, Nothing)

                If dtSheets Is Nothing Or dtSheets.Rows.Count = 0 Then
                    strError = "<li>No sheets found in uploaded file to import</li>"
                    Return False
                Else
                    Dim ds As New DataSet
                    Dim SheetName As String
                    Dim dr As DataRow
                    Dim drImport As DataRow
                    For Each dr In dtSheets.Rows
                        SheetName = ModData.NZStr(dr("TABLE_NAME"), "")
                        If SheetName.EndsWith("$") Or SheetName.EndsWith("$'") Then
                            ' An empty SheetImportMatch imports every worksheet.
                            If SheetImportMatch = "" Then
                                IsSheetToImport = True
                            Else
                                ' The comparison uses the raw schema name. With Start, "Data"
                                ' matches "DataA$" but not "'Data A$'", because of the leading
                                ' quote. With End, the name ends in "$", so a pattern such as
                                ' "_in$" must include it.
                                If MatchAt = SheetNameMatch.Start Then
                                    IsSheetToImport = IIf(SheetName.StartsWith(SheetImportMatch), True, False)
                                Else
                                    IsSheetToImport = IIf(SheetName.EndsWith(SheetImportMatch), True, False)
                                End If
                            End If

                            If IsSheetToImport Then
                                ' The sheet name is bracketed in the SELECT so that names with "$"
                                ' or spaces work.
                                MyExcelCmd = New OleDb.OleDbCommand("SELECT * FROM [" & SheetName & "]", MyExcelConn)
                                MyExcelDA = New OleDb.OleDbDataAdapter(MyExcelCmd)
                                ' Each selected sheet fills its own table (Tbl1, Tbl2, …) in the
                                ' shared DataSet, and TableIndex counts selected sheets across the
                                ' whole loop.
                                TableIndex += 1

                                'Combine all imported Sheets with matching Sheet pattern
                                MyExcelDA.Fill(ds, "Tbl" & TableIndex)

                                ' Sheets with no data rows are skipped, and nothing is inserted
                                ' for them.
                                If ds.Tables("Tbl" & TableIndex).Rows.Count > 0 Then
                                    'Check Expected Field list is present
                                    If ColNamesInFirstRow Then
                                        For i As Integer = LBound(TableColsAry) To UBound(TableColsAry)
                                            ' Expected names are compared with the file's columns
                                            ' by position and without regard to case. For example,
                                            ' "SKU|Qty" accepts file headers "sku, QTY, Note", and
                                            ' extra trailing columns are ignored. A file with
                                            ' fewer columns throws on Columns(i) and reaches the
                                            ' Catch. A mismatch returns False, but rows already
                                            ' inserted from earlier sheets remain.
                                            If UCase(TableColsAry(i)) <> UCase(ds.Tables("Tbl" & TableIndex).Columns(i).ColumnName) Then
                                                strError = "<li>Unable to process the uploaded file. Columns in the file are not in expected format: " & TableColsList & "</li>"
                                                Return False
                                            End If
                                        Next
                                    End If

                                    For Each drImport In ds.Tables("Tbl" & TableIndex).Rows
                                        ' Counts rows attempted, whether or not their insert
                                        ' succeeds.
                                        RecsInserted += 1
                                        Dim FieldValueAry As String = String.Empty

                                        ' This check runs before each row, so it stops once
                                        ' ExitOnConsecutiveErrorCnt inserts in a row have failed. A successful insert resets
                                        ' the count. Rows inserted before the stop stay in the
                                        ' table.
                                        If ErrorCount = ExitOnConsecutiveErrorCnt Then
                                            strError = "<li>Unable to process any further, terminated after " & ExitOnConsecutiveErrorCnt & " consecutive import errors.</li>"
                                            ModuleLog("modImport> ImportData> Break after " & ExitOnConsecutiveErrorCnt & " consecutive errors", SeverityLvl.ErrorNotify)
                                            Return False
                                        End If

                                        For i As Integer = LBound(TableColsAry) To UBound(TableColsAry)
                                            ' Value i comes from file column i, so file column
                                            ' order maps directly onto TableColsAry. Every value
                                            ' is quoted as DBStringN, whatever its column type.
                                            FieldValueAry &= IIf(Len(FieldValueAry) > 0, ",", "") & modData.SQLQuotes(ModData.NZStr(drImport(i), ""), modData.DBType.DBStringN)
                                        Next

                                        ' For ImportID 42 and sheet "Sheet1$", this gives "
                                        ' VALUES(42,<quoted Sheet1$>,<v1>,<v2>)", so the stored
                                        ' sheet name keeps its "$".
                                        If Len(FieldValueAry) > 0 Then FieldValueAry = " VALUES(" & ImportID & "," & modData.SQLQuotes(SheetName, modData.DBType.DBStringN) & "," & FieldValueAry & ")"

                                        Dim strSQL As String = ImportQuerySQLBase & FieldValueAry

                                        ' Any positive affected-row count counts as a success.
                                        If ModData.ExecSQLNonQuery(strSQL) > 0 Then
                                            SuccessCount += 1
                                            ErrorCount = 0
                                        Else
                                            ErrorCount += 1
                                        End If
                                    Next
                                End If
                                ' The command and adapter are created per sheet and released here
                                ' before the next sheet.
                                MyExcelCmd.Dispose()
                                MyExcelCmd = Nothing
                                MyExcelDA.Dispose()
                                MyExcelDA = Nothing
                            End If
                        End If
                        ds.Dispose()
                    Next
                End If

                ' The log shows successes over attempts, for example "95/100".
                ModuleLog("modImport> ImportData> " & SuccessCount & "/" & RecsInserted & " records imported into temp table!", SeverityLvl.DebugInfo)
                Return True
            End If
        Catch ex As Exception
            ' strError is left as it was here, so a False result can arrive with an empty
            ' strError.
            ModuleLog("modImport> ImportData> ex.Message> " & ex.Message, SeverityLvl.ErrorNotify)
            Return False
        Finally
            ' The Finally runs on every path, including the early Returns inside the Try, so the
            ' workbook connection is closed once it has been opened.
            If MyExcelConn IsNot Nothing AndAlso MyExcelConn.State = ConnectionState.Open Then
                MyExcelConn.Close()
                MyExcelConn.Dispose()
            End If
        End Try
    End Function

    Friend Function PostImport() As Boolean
	End Function
    
    ''' <summary>
    ''' Empties tblINVTempMovementImport, then loads rows from every worksheet of the file. The
    ''' Extension argument, not FilePath, chooses the provider. Missing-column messages accumulate
    ''' in StrError, and any text already in StrError when the call starts also counts as an error
    ''' in the checks. Returns True only when at least one row was inserted and StrError is empty. A
    ''' missing file, or an exception, falls through and returns False.
    ''' </summary>
    Friend Function ImportIntoTempTable(ByVal FilePath As String, ByVal Extension As String, Optional ByRef StrError As String = "") As Boolean
        Dim SqlTxt As String = ""
        Dim ExcelConnStr As String = ""
        Dim MyExcelConn As OleDb.OleDbConnection = Nothing
        Dim MyExcelCmd As OleDb.OleDbCommand = Nothing
        Dim MyExcelDA As OleDb.OleDbDataAdapter = Nothing
        Dim InsertLi As String = ""
        Dim InsertSql As String = ""

        Dim SheetName As String = ""
        Dim TableIndex As Integer = 0
        Dim RecCountToImport As Integer = 0
        Dim SuccessCount As Integer = 0

        Try
            If System.IO.File.Exists(FilePath) Then
                ' The table is cleared before the file is even opened, so a failed read leaves it
                ' empty.
                SqlTxt = "DELETE FROM tblINVTempMovementImport"
                modData.ExecSQLNonQuery(SqlTxt)

                InsertSql = "INSERT INTO tblINVTempMovementImport(RowNo, SKU, RefID, Qty, Remarks)"
                Select Case Extension
                    Case ".xls"
                        ' HDR=Yes is fixed, so the column names checked below come from each
                        ' sheet's first row.
                        ExcelConnStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & FilePath & ";Extended Properties=""Excel 8.0;HDR=Yes;IMEX=2"""
                    Case ".xlsx"
                        ExcelConnStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & FilePath & ";Extended Properties=""Excel 12.0;HDR=Yes;IMEX=2"""
                End Select

                MyExcelConn = New OleDb.OleDbConnection(ExcelConnStr)
                If MyExcelConn.State = ConnectionState.Closed Then MyExcelConn.Open()

                Dim dtSheet As DataTable = MyExcelConn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, Nothing)
                If dtSheet Is Nothing Or dtSheet.Rows.Count = 0 Then
                    StrError &= "<li>No excel sheet(s) found for import</li>"
                Else
                    Dim ds As New DataSet
                    Dim drSheet, drImport As DataRow
                    For Each drSheet In dtSheet.Rows
                        SheetName = modData.NZStr(drSheet("TABLE_NAME"), "")
                        If SheetName.EndsWith("$") Or SheetName.EndsWith("$'") Then
                            SqlTxt = "SELECT * FROM [" & SheetName & "]"
                            MyExcelCmd = New OleDb.OleDbCommand(SqlTxt, MyExcelConn)
                            MyExcelDA = New OleDb.OleDbDataAdapter(MyExcelCmd)
                            TableIndex += 1

                            'Combine all imported Sheets with matching Sheet pattern
                            MyExcelDA.Fill(ds, "Tbl" & TableIndex)

                            If ds.Tables("Tbl" & TableIndex).Rows.Count > 0 Then
                                ' Every sheet is checked for all four columns, and each missing
                                ' one adds its own message. LocationID is checked for presence
                                ' only and is not written by the insert.
                                If Not ds.Tables("Tbl" & TableIndex).Columns.Contains("LocationID") Then
                                    StrError &= "<li>Import file is missing the 'LocationID' column in [" & SheetName & "], please check!</li>"
                                End If

                                If Not ds.Tables("Tbl" & TableIndex).Columns.Contains("SKU") Then
                                    StrError &= "<li>Import file is missing the 'SKU' column in [" & SheetName & "], please check!</li>"
                                End If

                                If Not ds.Tables("Tbl" & TableIndex).Columns.Contains("Quantity") Then
                                    StrError &= "<li>Import file is missing the 'Qantity' column in [" & SheetName & "], please check!</li>"
                                End If

                                If Not ds.Tables("Tbl" & TableIndex).Columns.Contains("Remarks") Then
                                    StrError &= "<li>Import file is missing the 'Remarks' column in [" & SheetName & "], please check!</li>"
                                End If

                                ' Once any sheet reports a missing column, this sheet and every
                                ' later sheet insert nothing. Rows from earlier sheets stay in the
                                ' table.
                                If Len(StrError) = 0 Then
                                    For Each drImport In ds.Tables("Tbl" & TableIndex).Rows
                                        ' Only rows with a non-empty SKU and a Quantity above zero
                                        ' are taken. For example, SKU "A1" with Quantity 0 is
                                        ' skipped, and skipped rows use no RowNo.
                                        If Len(modData.NZStr(drImport("SKU"), "")) > 0 And modData.NZInt(drImport("Quantity"), 0) > 0 Then
                                            ' RowNo numbers the accepted rows 1, 2, 3… across all
                                            ' sheets, not the spreadsheet row. A row whose insert
                                            ' then fails still uses its number.
                                            RecCountToImport += 1
                                            ' RefID is always written as an empty string, and
                                            ' Quantity goes through NZInt before being quoted as
                                            ' numeric.
                                            InsertLi = " VALUES (" & modData.SQLQuotes(RecCountToImport, modData.DBType.DBNumeric) & ", " & modData.SQLQuotes(modData.NZStr(drImport("SKU"), ""), modData.DBType.DBStringN) & ", " & modData.SQLQuotes("", modData.DBType.DBStringN) & ", " & modData.SQLQuotes(modData.NZInt(drImport("Quantity"), 0), modData.DBType.DBNumeric) & ", " & modData.SQLQuotes(modData.NZStr(drImport("Remarks"), ""), modData.DBType.DBStringN) & ");"

                                            ' Success here requires exactly one affected row. A
                                            ' failure is only logged and never reaches StrError.
                                            If modData.ExecSQLNonQuery(InsertSql & InsertLi) = 1 Then
                                                SuccessCount += 1
                                            Else
                                                ModuleLog("UploadMovement-ImportIntoTempTable Import failed at: " & RecCountToImport & ", Import script:" & InsertSql & InsertLi, SeverityLvl.ErrorNotify)
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                            MyExcelCmd.Dispose()
                            MyExcelCmd = Nothing
                            MyExcelDA.Dispose()
                            MyExcelDA = Nothing
                        End If
                    Next
                    ds.Dispose()
                End If

                ' For example, 3 of 5 inserts succeeding with no column messages returns True.
                ' Zero successes adds the "No rows" message and returns False.
                If SuccessCount > 0 And Len(StrError) = 0 Then
                    ModuleLog("UploadMovement-ImportIntoTempTable Total records imported: " & SuccessCount & "/" & RecCountToImport, SeverityLvl.DebugInfo)
                    Return True
                Else
                    StrError &= "<li>No rows were imported! Please check your import file.</li>"
                    ModuleLog("UploadMovement-ImportIntoTempTable SuccessCount: " & SuccessCount, SeverityLvl.ErrorNotify)
                    Return False
                End If
            End If
        Catch ex As Exception
            ModuleLog("UploadMovement-ImportIntoTempTable ex: " & ex.Message, SeverityLvl.ErrorNotify)
        Finally
            If MyExcelConn IsNot Nothing AndAlso MyExcelConn.State = ConnectionState.Open Then
                MyExcelConn.Close()
                MyExcelConn.Dispose()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Wraps a table or column name in brackets after rejecting "--", ";", "/", "\" and "|". A
    ''' rejected name raises an error that the callers' Catch blocks turn into a False result.
    ''' Nothing yields "".
    ''' </summary>
    Friend Function CheckSanitizeField(ByVal Fieldname As String, Optional ByVal AllowFieldPrefix As Boolean = False) As String
        If Fieldname Is Nothing Then Return ""

        If InStr(Fieldname, "--") > 0 Then Err.Raise(10001, , "Illegal character in Fieldname")
        If InStr(Fieldname, ";") > 0 Then Err.Raise(10001, , "Illegal character in Fieldname")
        If InStr(Fieldname, "/") > 0 Then Err.Raise(10001, , "Illegal character in Fieldname")
        If InStr(Fieldname, "\") > 0 Then Err.Raise(10001, , "Illegal character in Fieldname")
        If InStr(Fieldname, "|") > 0 Then Err.Raise(10001, , "Illegal character in Fieldname")

        Dim FieldAry() As String
        ' "[dbo].[tblX]" becomes "dbo|tblX" and splits into {"dbo","tblX"}; the "|" check above
        ' means an incoming "|" cannot disturb this split.
        If InStr(Fieldname, "].[") > 0 Then
            Fieldname = Replace(Fieldname, "].[", "|")
            Fieldname = Replace(Fieldname, "[", "")
            Fieldname = Replace(Fieldname, "]", "")
            FieldAry = Split(Fieldname, "|")
        Else
            Fieldname = Replace(Fieldname, "[", "")
            Fieldname = Replace(Fieldname, "]", "")
            ' Unbracketed names split on ".", so "dbo.tblX" gives {"dbo","tblX"} and "tblX" gives
            ' {"tblX"}.
            FieldAry = Split(Fieldname, ".")
        End If

        ' Without AllowFieldPrefix, only the first part is kept, so "dbo.tblX" returns "[dbo]".
        ' With it, "dbo.tblX" returns "[dbo].[tblX]", and parts after the second are dropped, so
        ' "a.b.c" gives "[a].[b]".
        If UBound(FieldAry) = 0 Or Not AllowFieldPrefix Then
            Return "[" & FieldAry(0) & "]"
        Else
            Return "[" & FieldAry(0) & "].[" & FieldAry(1) & "]"
        End If
    End Function

End Module
