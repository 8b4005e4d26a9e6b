' Data access for draraVel: the connection string from web.config, the ExecSQL* calls to SQL Server
' through System.Data.SqlClient, the null-safe NZ* conversions, T-SQL literals (SQLQuotes) and the
' PG_* helpers that fill a page's controls from the database by control ID.
Imports System.Data.SqlClient
Imports System.Globalization

Public Module modData

    ''' <summary>
    ''' Kinds of value for SQLQuotes/SQLQuotes2/AddUpdField. DBDate, DBNumeric, DBDecimal and DBPhone
    ''' carry the numbers of the custom field types (tblCtcFieldNames.FieldType 1 date, 2 number,
    ''' 3 currency, 5 phone), because the search pages compare a field's type with them.
    ''' </summary>
    Public Enum DBType As Integer
        DBStringN = 0
        DBDate = 1
        DBNumeric = 2
        DBDecimal = 3
        DBString = 4
        DBPhone = 5
        DBDateTime = 7
        DBShortDateTime = 8
        DBFunction = 9
    End Enum
    ' Some files name these two kinds without "DBType." (draraVel.TagsAndFields.vb, JSON.ashx.vb, clsLabelsPDF.vb).
    ' A project Import of draraVel.modData.DBType would also bring in System.Enum.Format and break Format().
    Public Const DBStringN As DBType = DBType.DBStringN
    Public Const DBNumeric As DBType = DBType.DBNumeric

    ''' <summary>Custom field types as stored in tblCtcFieldNames.FieldType (0 is a folder row).</summary>
    Public Enum Field_Type As Integer
        Folder = 0
        Dte = 1
        Num = 2
        Cur = 3
        State = 5   ' upper-cased code (NRIC/FIN, state)
        LOV = 6
    End Enum
    Public Const FieldTypeDate As Integer = Field_Type.Dte
    Public Const FieldTypeNum As Integer = Field_Type.Num
    Public Const FieldTypeCur As Integer = Field_Type.Cur
    Public Const FieldTypeListValue As Integer = Field_Type.LOV

    ''' <summary>Query-string "type" of the pickers: 0 shows the person first ("Name, Organisation").</summary>
    Public Enum Contact_Type As Integer
        Person = 0
    End Enum
    Public Enum RoleLink As Integer
        ByOrganisation = 0
    End Enum

    Private Const DefaultTimeout As Integer = 240

    ''' <summary>Connection string "BizSense" of web.config.</summary>
    Public ReadOnly Property ConnStr As String
        Get
            Return ConfigurationManager.ConnectionStrings("BizSense").ConnectionString
        End Get
    End Property

#Region "ExecSQL"

    ''' <summary>
    ''' Runs SQL and puts its first result set into DT (a new table when DT is Nothing, otherwise DT
    ''' is reset first). Returns the number of rows; on error 0, with the message appended to ErrMsg
    ''' and logged, or the exception passed on when RaiseError is set.
    ''' </summary>
    Public Function ExecSQLDR(ByVal SQL As String, ByRef DT As DataTable, Optional ByVal Timeout As Integer = DefaultTimeout, Optional ByVal RaiseError As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
        Return ExecSQLDRCustom(SQL, DT, ConnStr, Timeout, RaiseError, ErrMsg)
    End Function

    ''' <summary>ExecSQLDR against the given connection string.</summary>
    Public Function ExecSQLDRCustom(ByVal SQL As String, ByRef DT As DataTable, ByVal ConnectionString As String, Optional ByVal Timeout As Integer = DefaultTimeout, Optional ByVal RaiseError As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
        If DT Is Nothing Then DT = New DataTable Else DT.Reset()
        Try
            Using Conn As New SqlConnection(ConnectionString), Cmd As New SqlCommand(SQL, Conn)
                Cmd.CommandTimeout = Timeout
                Using DA As New SqlDataAdapter(Cmd)
                    DA.Fill(DT)
                End Using
            End Using
            Return DT.Rows.Count
        Catch ex As Exception
            SQLError("ExecSQLDR", SQL, ex, RaiseError, ErrMsg)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Runs SQL and returns the first column of the first row (Nothing when there is no row or on
    ''' error; a NULL comes back as DBNull).
    ''' </summary>
    Public Function ExecSQLScalar(ByVal SQL As String, Optional ByVal Timeout As Integer = DefaultTimeout, Optional ByVal RaiseError As Boolean = False, Optional ByRef ErrMsg As String = "") As Object
        Return ExecSQLScalarCustom(SQL, ConnStr, Timeout, RaiseError, ErrMsg)
    End Function

    ''' <summary>ExecSQLScalar against the given connection string.</summary>
    Public Function ExecSQLScalarCustom(ByVal SQL As String, ByVal ConnectionString As String, Optional ByVal Timeout As Integer = DefaultTimeout, Optional ByVal RaiseError As Boolean = False, Optional ByRef ErrMsg As String = "") As Object
        Try
            Using Conn As New SqlConnection(ConnectionString), Cmd As New SqlCommand(SQL, Conn)
                Cmd.CommandTimeout = Timeout
                Conn.Open()
                Return Cmd.ExecuteScalar()
            End Using
        Catch ex As Exception
            SQLError("ExecSQLScalar", SQL, ex, RaiseError, ErrMsg)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs SQL that returns no rows and gives the number of rows affected (-1, as SqlClient gives it,
    ''' when no statement of the batch changed rows, e.g. a skipped IF); 0 on error (message
    ''' appended to ErrMsg and logged, or the exception passed on when RaiseError is set).
    ''' </summary>
    Public Function ExecSQLNonQuery(ByVal SQL As String, Optional ByVal Timeout As Integer = DefaultTimeout, Optional ByVal RaiseError As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
        Return ExecSQLNonQueryCustom(SQL, ConnStr, Timeout, RaiseError, ErrMsg)
    End Function

    ''' <summary>ExecSQLNonQuery against the given connection string.</summary>
    Public Function ExecSQLNonQueryCustom(ByVal SQL As String, ByVal ConnectionString As String, Optional ByVal Timeout As Integer = DefaultTimeout, Optional ByVal RaiseError As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
        Try
            Using Conn As New SqlConnection(ConnectionString), Cmd As New SqlCommand(SQL, Conn)
                Cmd.CommandTimeout = Timeout
                Conn.Open()
                Return Cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            SQLError("ExecSQLNonQuery", SQL, ex, RaiseError, ErrMsg)
            Return 0
        End Try
    End Function

    Private Sub SQLError(ByVal Caller As String, ByVal SQL As String, ByVal ex As Exception, ByVal RaiseError As Boolean, ByRef ErrMsg As String)
        ModuleLog(Caller & " error: " & ex.Message & vbCrLf & "SQL: " & SQL, SeverityLvl.ErrorNotify, False, False)
        If RaiseError Then Throw New ApplicationException(Caller & ": " & ex.Message, ex)
        ErrMsg &= ex.Message
    End Sub

#End Region

#Region "NZ conversions"

    Private Function IsEmptyValue(ByVal Value As Object) As Boolean
        Return Value Is Nothing OrElse IsDBNull(Value) OrElse (TypeOf Value Is String AndAlso Trim(CStr(Value)) = "")
    End Function

    ''' <summary>Value as Integer; Default when it is Nothing, NULL, not numeric or out of range.</summary>
    Public Function NZInt(ByVal Value As Object, Optional ByVal [Default] As Integer = 0) As Integer
        If IsEmptyValue(Value) OrElse Not IsNumeric(Value) Then Return [Default]
        Try
            Return CInt(Value)
        Catch
            Return [Default]
        End Try
    End Function

    ''' <summary>Value as Long; Default when it is Nothing, NULL, not numeric or out of range.</summary>
    Public Function NZLng(ByVal Value As Object, Optional ByVal [Default] As Long = 0) As Long
        If IsEmptyValue(Value) OrElse Not IsNumeric(Value) Then Return [Default]
        Try
            Return CLng(Value)
        Catch
            Return [Default]
        End Try
    End Function

    ''' <summary>Value as Decimal; Default when it is Nothing, NULL or not numeric ("$1,234.50" is numeric).</summary>
    Public Function NZDec(ByVal Value As Object, Optional ByVal [Default] As Decimal = 0D) As Decimal
        If IsEmptyValue(Value) Then Return [Default]
        If TypeOf Value Is String AndAlso Not IsNumeric(Value) Then Value = Regex.Replace(CStr(Value), "[$£€,\s]", "")
        If Not IsNumeric(Value) Then Return [Default]
        Try
            Return CDec(Value)
        Catch
            Return [Default]
        End Try
    End Function

    ''' <summary>Value as String; Default when it is Nothing or NULL.</summary>
    Public Function NZStr(ByVal Value As Object, Optional ByVal [Default] As String = "") As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return [Default]
        Try
            Return CStr(Value)
        Catch
            Return Value.ToString()
        End Try
    End Function

    ''' <summary>Value as Date; Default when it is Nothing, NULL or not a date.</summary>
    Public Function NZDate(ByVal Value As Object, Optional ByVal [Default] As Date = Nothing) As Date
        If IsEmptyValue(Value) OrElse Not IsDate(Value) Then Return [Default]
        Try
            Return CDate(Value)
        Catch
            Return [Default]
        End Try
    End Function

    ''' <summary>
    ''' Value as Boolean: numbers are True when not 0, text "true"/"false"/"yes"/"no"/"y"/"n" as
    ''' written; Default for anything else.
    ''' </summary>
    Public Function NZBool(ByVal Value As Object, Optional ByVal [Default] As Boolean = False) As Boolean
        If IsEmptyValue(Value) Then Return [Default]
        If TypeOf Value Is Boolean Then Return CBool(Value)
        If IsNumeric(Value) Then Return CDec(Value) <> 0
        Select Case LCase(Trim(CStr(Value)))
            Case "true", "yes", "y" : Return True
            Case "false", "no", "n" : Return False
        End Select
        Return [Default]
    End Function

    ''' <summary>Value as Guid; Default when it is Nothing, NULL or not a Guid.</summary>
    Public Function NZGuid(ByVal Value As Object, Optional ByVal [Default] As Guid = Nothing) As Guid
        If IsEmptyValue(Value) Then Return [Default]
        If TypeOf Value Is Guid Then Return DirectCast(Value, Guid)
        Dim G As Guid
        If Guid.TryParse(CStr(Value), G) Then Return G
        Return [Default]
    End Function

    ''' <summary>
    ''' True when Value holds nothing usable for DataType: Nothing, NULL or blank text, a date that
    ''' is not a date or is the zero date, a number that is not numeric.
    ''' </summary>
    Public Function CheckNothing(ByVal Value As Object, Optional ByVal DataType As DBType = DBType.DBStringN) As Boolean
        If IsEmptyValue(Value) Then Return True
        Select Case DataType
            Case DBType.DBDate, DBType.DBDateTime, DBType.DBShortDateTime
                Return Not IsDate(Value) OrElse CDate(Value) = Date.MinValue
            Case DBType.DBNumeric, DBType.DBDecimal
                Return Not IsNumeric(Value)
        End Select
        Return False
    End Function

#End Region

#Region "SQL text"

    ''' <summary>
    ''' Value as a T-SQL literal: 'text' or N'text' with quotes doubled, a number, a date as
    ''' 'yyyy-MM-dd HH:mm:ss', or the text itself for DBFunction. Nothing/NULL, and dates or numbers
    ''' that are not valid, give NULL.
    ''' </summary>
    Public Function SQLQuotes(ByVal Value As Object, Optional ByVal DataType As DBType = DBType.DBString) As String
        If DataType = DBType.DBFunction Then Return NZStr(Value, "NULL")
        If Value Is Nothing OrElse IsDBNull(Value) Then Return "NULL"
        Select Case DataType
            Case DBType.DBNumeric, DBType.DBDecimal
                If TypeOf Value Is Boolean Then Return IIf(CBool(Value), "1", "0")
                If Not IsNumeric(Value) Then Return "NULL"
                Return CDec(Value).ToString(CultureInfo.InvariantCulture)
            Case DBType.DBDate
                If CheckNothing(Value, DataType) Then Return "NULL"
                Return "'" & CDate(Value).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
            Case DBType.DBDateTime
                If CheckNothing(Value, DataType) Then Return "NULL"
                Return "'" & CDate(Value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
            Case DBType.DBShortDateTime
                If CheckNothing(Value, DataType) Then Return "NULL"
                Return "'" & CDate(Value).ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture) & "'"
            Case DBType.DBString
                Return "'" & Replace(CStr(Value), "'", "''") & "'"
            Case Else
                Return "N'" & Replace(CStr(Value), "'", "''") & "'"
        End Select
    End Function

    ''' <summary>
    ''' Appends "FieldName = literal" to a SET list (comma-separated). Values that CheckNothing
    ''' finds empty are left out, or written as NULL when SetNullIfEmpty is given.
    ''' </summary>
    Public Sub AddUpdField(ByRef SQLStr As String, ByVal Value As Object, ByVal FieldName As String, Optional ByVal DataType As DBType = DBType.DBStringN, Optional ByVal SetNullIfEmpty As Boolean = False)
        Dim Literal As String
        If CheckNothing(Value, DataType) Then
            If Not SetNullIfEmpty Then Exit Sub
            Literal = "NULL"
        Else
            Literal = SQLQuotes(Value, DataType)
        End If
        SQLStr &= IIf(Len(SQLStr) > 0, ", ", "") & FieldName & " = " & Literal
    End Sub

    ''' <summary>
    ''' Checks a list of field names or an ORDER BY clause that is put into SQL as text: comment
    ''' marks and statement separators raise error 10001; Nothing gives "".
    ''' </summary>
    Public Function SanitizeField(ByVal Fields As String) As String
        If Fields Is Nothing Then Return ""
        For Each Bad As String In New String() {"--", ";", "/*", "*/"}
            If InStr(Fields, Bad) > 0 Then Err.Raise(10001, , "Illegal character in field list")
        Next
        Return Fields
    End Function

#End Region

#Region "Dates"

    ''' <summary>Date as shown in the criteria boxes, e.g. "5 Jan 2024".</summary>
    Public Function GetDateStr(ByVal Value As Date) As String
        Return Value.ToString("d MMM yyyy", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Typed date text rewritten by GetDateStr, or "" when it is not a date.</summary>
    Public Function CheckDateVal(ByVal Value As String) As String
        If Len(Trim(Value)) = 0 OrElse Not IsDate(Value) Then Return ""
        Return GetDateStr(CDate(Value))
    End Function

#End Region

#Region "PG_: page fields bound by control ID"
    ' A control maps to a column or lookup category by its ID without its type prefix
    ' (txtFirstName -> FirstName, ddlTitle -> Title, chkbitmask -> bitmask). IDPrefix is a further
    ' prefix to strip from the IDs ("" for none).

    Private ReadOnly TypePrefixes As String() = {"txt", "ddl", "rbl", "rdo", "cbl", "chk", "cbx", "lst", "hid"}

    Private Function PG_FieldName(ByVal Ctl As Control, ByVal IDPrefix As String) As String
        Dim Name As String = Ctl.ID
        If Len(Name) = 0 Then Return ""
        If Len(IDPrefix) > 0 AndAlso Name.StartsWith(IDPrefix, StringComparison.OrdinalIgnoreCase) Then Name = Mid(Name, Len(IDPrefix) + 1)
        For Each P As String In TypePrefixes
            If Len(Name) > Len(P) AndAlso Name.StartsWith(P, StringComparison.OrdinalIgnoreCase) Then Return Mid(Name, Len(P) + 1)
        Next
        Return Name
    End Function

    ''' <summary>Input controls under Ctls, depth first.</summary>
    Private Function PG_InputControls(ByVal Ctls As ControlCollection) As List(Of Control)
        Dim Found As New List(Of Control)
        For Each C As Control In Ctls
            If TypeOf C Is TextBox OrElse TypeOf C Is ListControl OrElse TypeOf C Is CheckBox OrElse TypeOf C Is HiddenField OrElse TypeOf C Is HtmlInputControl Then
                Found.Add(C)
            End If
            If C.HasControls Then Found.AddRange(PG_InputControls(C.Controls))
        Next
        Return Found
    End Function

    Private Function PG_GetValue(ByVal C As Control) As String
        If TypeOf C Is CheckBoxList Then
            Dim Sel As New List(Of String)
            For Each Li As ListItem In DirectCast(C, CheckBoxList).Items
                If Li.Selected Then Sel.Add(Li.Value)
            Next
            Return String.Join(",", Sel)
        ElseIf TypeOf C Is ListControl Then
            Return DirectCast(C, ListControl).SelectedValue
        ElseIf TypeOf C Is CheckBox Then
            Return IIf(DirectCast(C, CheckBox).Checked, "1", "0")
        ElseIf TypeOf C Is TextBox Then
            Return DirectCast(C, TextBox).Text
        ElseIf TypeOf C Is HiddenField Then
            Return DirectCast(C, HiddenField).Value
        ElseIf TypeOf C Is HtmlInputControl Then
            Return DirectCast(C, HtmlInputControl).Value
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Fills a list from tblCtcLookup (LookupKey as value, Description as text, in DispOrder). The
    ''' category is the list's "LookupCat" attribute, or its ID without the type prefix. When the
    ''' category has no rows the list keeps the items it has. True when it was filled.
    ''' </summary>
    Public Function PG_TryPopulateList(ByVal List As ListControl) As Boolean
        Dim Cat As String = List.Attributes("LookupCat")
        If Len(Cat) = 0 Then Cat = PG_FieldName(List, "")
        List.Attributes.Remove("LookupCat")
        If Len(Cat) = 0 Then Return False
        Dim DT As New DataTable
        Try
            Using Conn As New SqlConnection(ConnStr), Cmd As New SqlCommand("SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = @Cat ORDER BY DispOrder, LookupKey", Conn)
                Cmd.Parameters.Add("@Cat", SqlDbType.NVarChar, 50).Value = Cat
                Using DA As New SqlDataAdapter(Cmd)
                    DA.Fill(DT)
                End Using
            End Using
        Catch ex As Exception
            ModuleLog("PG_TryPopulateList(" & Cat & ") error: " & ex.Message, SeverityLvl.ErrorLogOnly, False, False)
            Return False
        End Try
        If DT.Rows.Count = 0 Then Return False
        List.Items.Clear()
        For Each R As DataRow In DT.Rows
            Dim Key As String = NZStr(R("LookupKey"), "")
            Dim Text As String = NZStr(R("Description"), "")
            List.Items.Add(New ListItem(IIf(Len(Text) > 0, Text, Key), Key))
        Next
        Return True
    End Function

    ''' <summary>PG_TryPopulateList for every list (drop-down, check-box and radio lists) under Ctls.</summary>
    Public Sub PG_PopulateListItems(ByVal Ctls As ControlCollection)
        For Each C As Control In PG_InputControls(Ctls)
            If TypeOf C Is ListControl Then PG_TryPopulateList(DirectCast(C, ListControl))
        Next
    End Sub

    ''' <summary>
    ''' SELECT * FROM FromSQL [WHERE WhereSQL] [ORDER BY OrderBySQL]; the first row's values go into
    ''' the controls whose field name is a column (lists keep theirs for PG_TryAssignListItems, as
    ''' their items may only be bound later). Returns the table.
    ''' </summary>
    Public Function PG_GetSelectDataTable(ByVal Ctls As ControlCollection, ByVal IDPrefix As String, ByVal FromSQL As String, ByVal WhereSQL As String, ByVal OrderBySQL As String) As DataTable
        Dim DT As DataTable = Nothing
        ExecSQLDR("SELECT * FROM " & FromSQL & IIf(Len(WhereSQL) > 0, " WHERE " & WhereSQL, "") & IIf(Len(OrderBySQL) > 0, " ORDER BY " & OrderBySQL, ""), DT, DefaultTimeout, False, "")
        If DT.Rows.Count > 0 Then
            Dim Row As DataRow = DT.Rows(0)
            For Each C As Control In PG_InputControls(Ctls)
                Dim Fld As String = PG_FieldName(C, IDPrefix)
                If Len(Fld) = 0 OrElse Not DT.Columns.Contains(Fld) Then Continue For
                Dim Val As String = NZStr(Row(Fld), "")
                If TypeOf C Is ListControl Then
                    DirectCast(C, ListControl).Attributes("PGValue") = Val
                    PG_SelectListValue(DirectCast(C, ListControl), Val)
                ElseIf TypeOf C Is CheckBox Then
                    DirectCast(C, CheckBox).Checked = NZBool(Row(Fld), False)
                ElseIf TypeOf C Is TextBox Then
                    DirectCast(C, TextBox).Text = Val
                ElseIf TypeOf C Is HiddenField Then
                    DirectCast(C, HiddenField).Value = Val
                ElseIf TypeOf C Is HtmlInputControl Then
                    DirectCast(C, HtmlInputControl).Value = Val
                End If
            Next
        End If
        Return DT
    End Function

    ''' <summary>Selects in each list the value PG_GetSelectDataTable read for it.</summary>
    Public Sub PG_TryAssignListItems(ByVal Ctls As ControlCollection)
        For Each C As Control In PG_InputControls(Ctls)
            If TypeOf C Is ListControl Then
                Dim L As ListControl = DirectCast(C, ListControl)
                Dim Val As String = L.Attributes("PGValue")
                If Val IsNot Nothing Then
                    PG_SelectListValue(L, Val)
                    L.Attributes.Remove("PGValue")
                End If
            End If
        Next
    End Sub

    Private Sub PG_SelectListValue(ByVal L As ListControl, ByVal Val As String)
        Dim Wanted As String() = IIf(TypeOf L Is CheckBoxList, Split(Val, ","), New String() {Val})
        If Not TypeOf L Is CheckBoxList Then L.ClearSelection()
        For Each Li As ListItem In L.Items
            For Each W As String In Wanted
                If String.Equals(Li.Value, Trim(W), StringComparison.OrdinalIgnoreCase) Then Li.Selected = True : Exit For
            Next
            If Li.Selected AndAlso Not TypeOf L Is CheckBoxList Then Exit For
        Next
    End Sub

    ''' <summary>
    ''' INSERT INTO TableName for the controls whose field name is a column of the table (and not
    ''' in ExtraFields), followed by ExtraFields with the ready-made literals ExtraValues. "" when
    ''' there is nothing to insert.
    ''' </summary>
    Public Function PG_GetInsertSQL(ByVal Ctls As ControlCollection, ByVal IDPrefix As String, ByVal TableName As String, ByVal ExtraFields As String, ByVal ExtraValues As String) As String
        Dim Cols As DataTable = Nothing
        ExecSQLDR("SELECT TOP 0 * FROM " & TableName, Cols, DefaultTimeout, False, "")
        Dim Extra As New List(Of String)
        For Each F As String In Split(ExtraFields, ",")
            If Len(Trim(F)) > 0 Then Extra.Add(LCase(Trim(F)))
        Next
        Dim Fields As String = "", Values As String = ""
        For Each C As Control In PG_InputControls(Ctls)
            Dim Fld As String = PG_FieldName(C, IDPrefix)
            If Len(Fld) = 0 OrElse Not Cols.Columns.Contains(Fld) OrElse Extra.Contains(LCase(Fld)) Then Continue For
            Extra.Add(LCase(Fld))
            Fields &= IIf(Len(Fields) > 0, ",", "") & "[" & Cols.Columns(Fld).ColumnName & "]"
            Values &= IIf(Len(Values) > 0, ",", "") & SQLQuotes(PG_GetValue(C), DBType.DBStringN)
        Next
        If Len(ExtraFields) > 0 Then
            Fields &= IIf(Len(Fields) > 0, ",", "") & ExtraFields
            Values &= IIf(Len(Values) > 0, ",", "") & ExtraValues
        End If
        If Len(Fields) = 0 Then Return ""
        Return "INSERT INTO " & TableName & " (" & Fields & ") VALUES (" & Values & ")"
    End Function

#End Region

End Module
