Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports AdvancedIntellect.Ssl
Imports IGWebAppSecure.Main

Imports System.Runtime.InteropServices

Partial Public Module draraVel

#Region "SpecialEmails"
    'Common API, no errors on calling procedure
    Private Function _UpdateSpecialEmail(_ConnStr As String, Email As String, Action As String, ID As String, FromOption As String, FromName As String, FromAddress As String, ReplyToOption As String, ReplyToName As String, ReplyToAddress As String, Description As String, ByRef strError As String) As Integer
        Dim RetVal As Integer
        ' The IF EXISTS guard runs the update only for an existing Email. Email appears in both
        ' SET and WHERE, so the key never changes. The three target columns are not touched, so
        ' permissions are kept.
        Dim strSQL = "IF EXISTS (SELECT Email FROM tblCtcSpecialEmails WHERE Email = " & SQLQuotes2(Email, DBType.DBStringN) & ")  " & _
                "UPDATE tblCtcSpecialEmails SET Email = " & SQLQuotes2(Email, DBType.DBStringN) & ", Action = " & SQLQuotes2(Action, DBType.DBStringN) & ", ID = " & SQLQuotes2(ID, DBType.DBStringN) & ", FromOption= " & SQLQuotes2(FromOption, DBType.DBStringN) & ", FromName= " & SQLQuotes2(FromName, DBType.DBStringN) & ", FromAddress= " & SQLQuotes2(FromAddress, DBType.DBStringN) & ", ReplyToOption= " & SQLQuotes2(ReplyToOption, DBType.DBStringN) & ", ReplyToName= " & SQLQuotes2(ReplyToName, DBType.DBStringN) & ", ReplyToAddress= " & SQLQuotes2(ReplyToAddress, DBType.DBStringN) & ", Description= " & SQLQuotes2(Description, DBType.DBStringN) & " WHERE Email = " & SQLQuotes2(Email, DBType.DBStringN)
        ' The statement runs against the caller's connection string, not the default one used by
        ' _UpdateSpecialEmailPermission.
        RetVal = ExecSQLNonQueryCustom(strSQL, _ConnStr)
        ' The -1 case is read as the guard having skipped the update. The zero case is read as a
        ' failed write. The raw count is returned either way.
        Select Case RetVal
            Case -1 : strError &= "Special Email does not exists.<br>"
            Case 0 : strError &= "Error updating records to tblCtcSpecialEmails.<br>"
        End Select
        Return RetVal
    End Function

    'Common API, no errors on calling procedure
    Private Function _DeleteSpecialEmail(_ConnStr As String, Email As String, ByRef strError As String) As Integer
        Dim RetVal As Integer
        ' BEGIN...END wraps the single DELETE, so a missing Email runs nothing and lands in the -1
        ' case below.
        Dim strSQL = "IF EXISTS (SELECT Email FROM tblCtcSpecialEmails WHERE Email = " & SQLQuotes2(Email, DBType.DBStringN) & ") BEGIN " & _
                 "DELETE FROM tblCtcSpecialEmails WHERE Email = " & SQLQuotes2(Email, DBType.DBStringN) & ";" & _
                 "END"
        RetVal = ExecSQLNonQueryCustom(strSQL, _ConnStr)
        Select Case RetVal
            Case -1 : strError &= "Email does not exists.<br>"
            Case 0 : strError &= "Error deleting records from tblCtcSpecialEmails.<br>"
        End Select
        Return RetVal
    End Function


    ''' <summary>
    ''' Reads the current login from the session helper. GetNextNo2 returns the matching row count
    ''' plus one, so "&gt; 1" means at least one row. For example, 0 rows give 1 (False) and 1 row
    ''' gives 2 (True). If the query raises an error, GetNextNo2 keeps its preset 1 and the check is
    ''' False.
    ''' </summary>
    Private Function _HaveSpecialEmailPermission(Email As String, PermissionType As SpecialEmailPermission) As Boolean
        Dim securityFieldName = getSpecialEmailSecurityFieldName(PermissionType)
        ModuleLog("securityFieldName1 = " & securityFieldName)
        Return GetNextNo2("Count(Email)", "tblCtcSpecialEmails", "Where Email = " & SQLQuotes2(Email) & " AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), securityFieldName)) > 1
    End Function

    ''' <summary>
    ''' This works like the first overload but checks the given LoginID instead of the current one.
    ''' It also logs the boolean result.
    ''' </summary>
    Private Function _HaveSpecialEmailPermission(Email As String, LoginID As Integer, PermissionType As SpecialEmailPermission) As Boolean
        Dim securityFieldName = getSpecialEmailSecurityFieldName(PermissionType)
        ModuleLog("securityFieldName2 = " & securityFieldName)
        Dim words = GetNextNo2("Count(Email)", "tblCtcSpecialEmails", "Where Email = " & SQLQuotes2(Email) & " AND " & GenerateRecipientQueryStringForLoginID(LoginID, securityFieldName)) > 1
        ModuleLog("_HaveSpecialEmailPermission = " & words)
        Return words
    End Function

    ''' <summary>
    ''' Here Target is matched as a substring of the chosen target column, not resolved against a
    ''' login. Any % or _ inside Target keeps its LIKE wildcard meaning, because SQLQuotes2 only
    ''' doubles single quotes.
    ''' </summary>
    Private Function _HaveSpecialEmailPermission(Email As String, Target As String, PermissionType As SpecialEmailPermission) As Boolean
        Dim securityFieldName = getSpecialEmailSecurityFieldName(PermissionType)
        ModuleLog("securityFieldName3 = " & securityFieldName)
        Return GetNextNo2("Count(Email)", "tblCtcSpecialEmails", "Where Email = " & SQLQuotes2(Email) & " AND " & securityFieldName & " LIKE " & SQLQuotes2("%" & Target & "%")) > 1
    End Function

    Private Sub _GetSpecialEmailPermissions(Email As String, ByRef DT As DataTable)
        ' Three single-row selects are stacked. The literal Permission number records which column
        ' each Target came from: 1 for SecTarget, 2 for EditTarget and 3 for SendTarget.
        Dim SqlSelect = "SELECT 1 as Permission, SecTarget as Target FROM tblCtcSpecialEmails WHERE Email = " & SQLQuotes2(Email) & _
            " UNION SELECT 2 as Permission, EditTarget as Target FROM tblCtcSpecialEmails WHERE Email = " & SQLQuotes2(Email) & _
            " UNION SELECT 3 as Permission, SendTarget as Target FROM tblCtcSpecialEmails WHERE Email = " & SQLQuotes2(Email)

        ' DT is filled by the shared reader helper. An unknown Email yields no rows.
        ExecSQLDR(SqlSelect, DT)

    End Sub

    Private Function _UpdateSpecialEmailPermission(Email As String, PermissionType As SpecialEmailPermission, Target As String, ByRef strError As String) As Integer
        Dim RetVal As Integer
        Dim securityFieldName = getSpecialEmailSecurityFieldName(PermissionType)
        ' The column name comes from getSpecialEmailSecurityFieldName and is concatenated
        ' unquoted, so PermissionType must map to one of its three cases.
        Dim strSQL = "IF EXISTS (SELECT Email FROM tblCtcSpecialEmails WHERE Email = " & SQLQuotes2(Email, DBType.DBStringN) & ") " & _
                "UPDATE tblCtcSpecialEmails SET " & securityFieldName & " = " & SQLQuotes2(Target, DBType.DBStringN) & " WHERE Email = " & SQLQuotes2(Email, DBType.DBStringN)
        RetVal = ExecSQLNonQuery(strSQL)
        Select Case RetVal
            Case -1 : strError &= "Special Email does not exist.<br>"
            Case 0 : strError &= "Error updating records to tblCtcSpecialEmails.<br>"
        End Select
        Return RetVal
    End Function

    ''' <summary>
    ''' This maps each permission to its column. Any other value returns an empty string, which
    ''' callers splice straight into SQL text.
    ''' </summary>
    Private Function getSpecialEmailSecurityFieldName(PermissionType As SpecialEmailPermission) As String
        Select Case PermissionType
            Case SpecialEmailPermission.Security
                Return "SecTarget"
            Case SpecialEmailPermission.Edit
                Return "EditTarget"
            Case SpecialEmailPermission.Send
                Return "SendTarget"
        End Select
        Return ""
    End Function
#End Region

#Region "Special Tags"

    Friend Function GenCreatorParserSQL(ByVal Fieldname As String) As String
        Const creatorStartPattern = "c{"
        Const terminatorPattern = "}"
        ' Worked example, with @fld = "x c{abc} y". 'c{' is at position 3. The inner SUBSTRING
        ' from 3 is "c{abc} y", whose '}' is at position 6. SUBSTRING(@fld, 3, 6) is "c{abc}".
        ' REPLACE swaps every copy of it for c{ + current user name + }.
        Return [Replace](" CASE WHEN CHARINDEX('c{', @fld) > 0 THEN REPLACE(@fld, SUBSTRING(@fld, CHARINDEX('c{', @fld), CHARINDEX('}', SUBSTRING(@fld, CHARINDEX('c{', @fld), LEN(@fld)))), " & SQLQuotes2(creatorStartPattern & GetCurrentUserName() & terminatorPattern) & ") ELSE @fld END ", "@fld", Fieldname)
    End Function

    Friend Function GenTargetSpecialTagParserSQL(ByVal Fieldname As String, PrefixPattern As String, SuffixPattern As String) As String
        ' This is the same expression as GenCreatorParserSQL, but the prefix and suffix are quoted
        ' by SQLQuotes2 and supplied by the caller.
        Dim result = [Replace](" CASE WHEN CHARINDEX(" & SQLQuotes2(PrefixPattern) & ", @fld) > 0 THEN REPLACE(@fld, SUBSTRING(@fld, CHARINDEX(" & SQLQuotes2(PrefixPattern) & ", @fld), CHARINDEX(" & SQLQuotes2(SuffixPattern) & ", SUBSTRING(@fld, CHARINDEX(" & SQLQuotes2(PrefixPattern) & ", @fld), LEN(@fld)))), " & SQLQuotes2(PrefixPattern & GetCurrentUserName() & SuffixPattern) & ")  ELSE @fld END", "@fld", Fieldname)
        Return result
    End Function

#End Region

    Public Sub HighlightRowOnHover(ByVal pg As Page, Optional ByRef dg As DataGrid = Nothing)
        ' Only items already in dg.Items get the handlers, so this must be called after the grid
        ' is bound.
        If dg IsNot Nothing Then
            For Each dgi As System.Web.UI.WebControls.DataGridItem In dg.Items
                dgi.Attributes.Add("onMouseOver", "highlight(this, 1)")
                dgi.Attributes.Add("onMouseOut", "highlight(this, 0)")
            Next
        End If
        ' The script block is keyed by page type and "hiLiteDgRow". Repeated calls or several
        ' grids on one page register it only once. On hover, the function appends ' hgh ' to the
        ' row class, and on mouse-out it removes it.
        If Not pg.ClientScript.IsClientScriptBlockRegistered(pg.GetType, "hiLiteDgRow") Then
            pg.ClientScript.RegisterClientScriptBlock(pg.GetType, "hiLiteDgRow", "<script>function highlight(elrw, flag) { elrw.className = (flag == 1) ? elrw.className + ' hgh ' : elrw.className.replace(' hgh ','') } </script>")
        End If
    End Sub

    'Common API, no errors on calling procedure
    Friend Sub RichTextFileDeletion(ByRef rtaEdit As iKnowledgeBase.RichTextAttachFile)
        ' Files are deleted for the latest version number. FileID becomes -1 only when
        ' DelAllVerFiles reports success. strError is local, so its message is discarded.
        Dim LatestVer = iKnowledgeBase.KBAPI.GetLatestVersion(rtaEdit.InfoID)
        Dim strError As String = ""
        If iKnowledgeBase.KBAPI.DelAllVerFiles(rtaEdit.InfoID, LatestVer, strError) Then rtaEdit.FileID = -1
    End Sub

    Private Function GetDTFI() As DateTimeFormatInfo
        ' Any error while building leaves whatever GetDTFI already holds.
        On Error Resume Next
        GetDTFI = New DateTimeFormatInfo
        With GetDTFI
            .DateSeparator = " "
            .ShortDatePattern = "d MM yyyy"
        End With
    End Function

    Friend Sub AssignDDLValue(Value As Object, ByRef DDL As ListControl, Optional AddIfNotPresent As Boolean = True, Optional Text As String = "", Optional Index As Integer = 0, Optional IgnoreCase As Boolean = True)
        On Error GoTo L0
        ' With no exact value match, nothing happens here. On a match, the value is selected and
        ' the method exits. If FindByValue raises an error, control also falls to L0.
        If DDL.Items.FindByValue(Value) Is Nothing Then Else DDL.SelectedValue = NZStr(Value, "") : Exit Sub
L0:
        If IgnoreCase Then
            Dim li As ListItem
            For Each li In DDL.Items
                ' This is the case-insensitive pass. The item's own stored Value is selected, not
                ' the caller's casing.
                If UCase(li.Value) = UCase(NZStr(Value, "")) Then DDL.SelectedValue = li.Value : Exit Sub
            Next
        End If

        If AddIfNotPresent Then
            ' Index is clamped to 0 through Count. For example, with 3 items, 10 becomes 3
            ' (append) and -2 becomes 0.
            Index = Math.Max(Math.Min(Index, DDL.Items.Count), 0)
            ' The display text falls back to the value when Text is empty. When AddIfNotPresent is
            ' False, an unmatched value leaves the selection unchanged.
            DDL.Items.Insert(Index, New ListItem(IIf(Len(Text) > 0, Text, NZStr(Value, "")), NZStr(Value, "")))
            DDL.SelectedIndex = Index
        End If
    End Sub

    'checks if NRIC follows the correct format and textbox is not left empty
    Private Function _CheckID(ID As String) As Boolean
        'removes slash, whitespace and stroke symbols
        Dim strID As String = UCase(Regex.Replace(ID, "[\\\/\*]|\s", ""))
        'if length not equal to 9, OR regex fails to confirm its same pattern, return true, basic check for check constraint
        If Not Len(strID) = 9 Or Not Regex.IsMatch(strID, "^[STFG]\d{7}[A-Z]$") Then
            Return True
        End If

        'precheck successful, proceed to advanced check
        Dim Multiply() As Integer = { _
            2, _
            7, _
            6, _
            5, _
            4, _
            3, _
            2}
        ' Row 0 is used for S and T, row 1 for F and G. The column is digitsum Mod 11, so all 11
        ' columns (0 to 10) are reachable.
        Dim Check1 As String(,) = New String(1, 10) {{"J", "Z", "I", "H", "G", "F", "E", "D", "C", "B", "A"}, {"X", "W", "U", "T", "R", "Q", "P", "N", "M", "L", "K"}}
        Dim digitsum As Integer
        Dim Id7 As String = Left(strID, 1)
        Dim iCount As Integer
        ' The regex above guarantees that the first letter is one of S, T, F or G, so one of these
        ' branches always sets the starting sum.
        If Id7 = "S" Or Id7 = "F" Then
            'if first letter is S or F, initialize digitsum to 0,
            digitsum = 0
        ElseIf Id7 = "T" Or Id7 = "G" Then
            'if first letter is T or G, initialize digitsum to 4,
            digitsum = 4
        End If

        'and proceed with multiplications of specific weight
        For iCount = 2 To 8
            ' Characters 2 to 8 (the seven digits) are weighted by Multiply in order. Example: for
            ' "S1234567…" the sum is 2·1+7·2+6·3+5·4+4·5+3·6+2·7 = 106, and 106 Mod 11 = 7, so
            ' column 7 of row 0 is compared.
            digitsum = digitsum + Multiply(iCount - 2) * CDbl(Right(Left(strID, iCount), 1))
        Next iCount
        'finally proceed to check with check digit
        Dim Id1 As String = Left(strID, 1)
        If Id1 = "S" Or Id1 = "T" Then
            ' After the loop, iCount is 9, so this reads the last character of the 9-character ID.
            Return Check1(0, digitsum Mod 11) = Right(Left(strID, iCount), 1)
        ElseIf Id1 = "F" Or Id1 = "G" Then
            Return Check1(1, digitsum Mod 11) = Right(Left(strID, iCount), 1)
        End If

    End Function

#Region " Filtering "

    Private Function _GetStrWhere(strArr() As String, strMatch As String, CondMatch As draraVelPickerTextBox.Matching, AddWildCard As Boolean, ReverseMatching As Boolean, MatchType As DBType, CastField As Boolean) As String
        ' strValue starts as the whole match text quoted by MatchType. It is kept only when no
        ' operator prefix or LIKE mode changes it.
        Dim strWhere As String = "", strCriteria As String = "", strOperator As String = "=", strValue As String = SQLQuotes2(strMatch, MatchType)
        Dim iFld As Integer

        ' A search text of two double-quote characters means "empty". Each field must then be NULL
        ' or '', and the conditions are joined with AND.
        If strMatch = """""" Then
            For iFld = 0 To strArr.Length - 1
                strCriteria &= " AND ISNULL(" & strArr(iFld) & ",N'') = N''"
            Next
            ' Mid(…, 6) strips the leading " AND ". An empty strArr leaves strWhere as "".
            If Len(strCriteria) > 5 Then strWhere = "(" & Mid(strCriteria, 6) & ")"
        Else
            ' A leading =, >, >=, <, <= or <> is split off as the operator. The rest is trimmed
            ' and quoted by MatchType.
            Select Case Left(strMatch, 1)
                Case "="
                    strOperator = "="
                    strValue = SQLQuotes2(Trim(Mid(strMatch, 2)), MatchType)
                Case ">"
                    Select Case Mid(strMatch, 2, 1)
                        Case "="
                            strOperator = Left(strMatch, 2)
                            strValue = SQLQuotes2(Trim(Mid(strMatch, 3)), MatchType)
                        Case Else
                            strOperator = Left(strMatch, 1)
                            strValue = SQLQuotes2(Trim(Mid(strMatch, 2)), MatchType)
                    End Select
                Case "<"
                    Select Case Mid(strMatch, 2, 1)
                        Case "="
                            strOperator = Left(strMatch, 2)
                            strValue = SQLQuotes2(Trim(Mid(strMatch, 3)), MatchType)
                        Case ">"
                            strOperator = Left(strMatch, 2)
                            strValue = SQLQuotes2(Trim(Mid(strMatch, 3)), MatchType)
                        Case Else
                            strOperator = Left(strMatch, 1)
                            strValue = SQLQuotes2(Trim(Mid(strMatch, 2)), MatchType)
                    End Select
                Case Else
                    ' CastField is ByVal, so turning it off here only affects this call. Plain
                    ' text is compared uncast. Without LikeMatch, the operator stays "=".
                    CastField = False
                    If CondMatch = draraVelPickerTextBox.Matching.LikeMatch Then
                        strOperator = "LIKE"
                        ' Without AddWildCard, LIKE runs on the value quoted by MatchType, with no
                        ' % added.
                        If AddWildCard Then strValue = SQLQuotes2("%" & strMatch & "%", DBType.DBStringN)
                    End If
            End Select

            For iFld = 0 To strArr.Length - 1
                If CastField Then
                    Select Case MatchType
                        Case DBType.DBDate, DBType.DBDateTime, DBType.DBShortDateTime
                            ' ReverseMatching adds a second test: the whole search text LIKE
                            ' '%'+field+'%', meaning the field value occurs inside the search
                            ' text. An empty field becomes '«»' so that it cannot match every
                            ' search.
                            strCriteria = strCriteria & " OR CAST(" & strArr(iFld) & " AS DATETIME) " & strOperator & " " & strValue & IIf(ReverseMatching, " OR " & SQLQuotes2(strMatch, MatchType) & " " & strOperator & " " & "'%'+CASE WHEN LEN(" & strArr(iFld) & ") > 0 THEN CAST(" & strArr(iFld) & " AS NVARCHAR) ELSE '«»' END+'%'", "")
                        Case DBType.DBNumeric
                            ' Example: fields {"Name","Code"}, ">=5", DBNumeric, CastField True
                            ' gives "(CAST(Name AS MONEY) >= 5 OR CAST(Code AS MONEY) >= 5)".
                            strCriteria = strCriteria & " OR CAST(" & strArr(iFld) & " AS MONEY) " & strOperator & " " & strValue & IIf(ReverseMatching, " OR " & SQLQuotes2(strMatch, MatchType) & " " & strOperator & " " & "'%'+CASE WHEN LEN(" & strArr(iFld) & ") > 0 THEN CAST(" & strArr(iFld) & " AS NVARCHAR) ELSE '«»' END+'%'", "")
                        Case Else
                            strCriteria = strCriteria & " OR CAST(" & strArr(iFld) & " AS NVARCHAR) " & strOperator & " " & strValue & IIf(ReverseMatching, " OR " & SQLQuotes2(strMatch, MatchType) & " " & strOperator & " " & "'%'+CASE WHEN LEN(" & strArr(iFld) & ") > 0 THEN CAST(" & strArr(iFld) & " AS NVARCHAR) ELSE '«»' END+'%'", "")
                    End Select
                Else
                    strCriteria = strCriteria & " OR " & strArr(iFld) & " " & strOperator & " " & strValue & IIf(ReverseMatching, " OR " & SQLQuotes2(strMatch, MatchType) & " " & strOperator & " " & "'%'+CASE WHEN LEN(" & strArr(iFld) & ") > 0 THEN CAST(" & strArr(iFld) & " AS NVARCHAR) ELSE '«»' END+'%'", "")
                End If
            Next
            ' Fields are joined with OR, and Mid(…, 5) strips the leading " OR ".
            If Len(strCriteria) > 4 Then strWhere = "(" & Mid(strCriteria, 5) & ")"
        End If

        Return strWhere
    End Function

#End Region

#Region "Error Handling"

    'Checks if an infinite loop has occured
    '   iCounter - variable used to store if number of tries
    '   strError - variable used to return results of the called statement
    '   iTries - number of tries before which infinite loop is returned
    Private Function _IsInfiniteLoop(ByRef iCounter As Integer, ByRef strError As String, iTries As Integer) As Boolean
        ' With iTries = 3, the first two calls return False and the third returns True. The
        ' counter is reset to 0 so the next loop starts fresh.
        iCounter += 1
        If iCounter >= iTries Then
            strError &= "Infinite loop detected. Please contact the programmer immediately!<br>"
            iCounter = 0
            Return True
        End If
        Return False
    End Function

    'Replaces backslashes, single quotes and html tags with their respective javascript strings
    Private Function _ScriptQuotes(value As String) As String
        ' Backslashes must be doubled first. Otherwise the backslashes added before quotes would
        ' be doubled again. For example, "a'b" becomes "a\'b".
        Return Replace(Replace(Replace(value, "\", "\\"), "'", "\'"), "<br>", "\n") ' Replaces backslashes, single quotes and html tags with their respective javascript strings
    End Function
    Friend Function ReplaceWordSpecialChar(strText As String) As String
        ' Each of six character codes is mapped to a plain ASCII character. SQLQuotes2 applies
        ' this mapping before it escapes quotes.
        Return Replace(Replace(Replace(Replace(Replace(Replace(strText, Chr(145), "'"), Chr(146), "'"), Chr(147), Chr(34)), Chr(148), Chr(34)), Chr(149), "o"), Chr(150), "-")
    End Function

    'Returns a safe string for SQL insertion
    '   Data - data to be inserted
    '   DataType - datatype to be converted to, refers to DBType Enumeration
    Friend Function SQLQuotes2(Data As Object, Optional DataType As DBType = DBType.DBStringN) As String
        Dim RetVal As String = ""

        Select Case DataType
            ' DBFunction passes Data through unquoted, for SQL expressions such as GETDATE().
            Case DBType.DBFunction : RetVal = Data
            Case DBType.DBString : RetVal = "'" & Replace(ReplaceWordSpecialChar(Data), "'", "''") & "'"
            ' Example: "O'Brien" becomes N'O''Brien'. The N prefix marks a Unicode literal.
            Case DBType.DBStringN : RetVal = "N'" & Replace(ReplaceWordSpecialChar(Data), "'", "''") & "'"
            ' Values that are not dates become an unquoted NULL. Dates are written with the month
            ' as text in the "d MMM yyyy" pattern.
            Case DBType.DBDate : RetVal = If(IsDate(Data), "'" & Format(CDate(Data), "d MMM yyyy") & "'", "NULL")
            Case DBType.DBDateTime : RetVal = If(IsDate(Data), "'" & Format(CDate(Data), "d MMM yyyy HH:mm:ss.fff") & "'", "NULL")
            Case DBType.DBShortDateTime : RetVal = If(IsDate(Data), "'" & Format(CDate(Data), "d MMM yyyy HH:mm") & "'", "NULL")
            ' Non-numeric input becomes NULL. A DBType not listed here returns an empty string.
            Case DBType.DBNumeric : RetVal = If(IsNumeric(Data), Replace(Data, "'", ""), "NULL")
        End Select

        Return RetVal
    End Function
#End Region

    'gets the maximum number of Key in Tbl with condition
    '   Key - key or primary key to be counted
    '   Tbl - table name to be counted
    '   Cond - if there are any "where" conditions to be used during count
    Friend Function GetNextNo2(ByVal Key As String, ByVal Tbl As String, Optional ByVal Cond As String = "") As Integer
        On Error Resume Next
        ' TOP 1 with ORDER BY … DESC picks the largest Key. With an aggregate such as
        ' "Count(Email)", there is a single row, so the result is the count plus one.
        Dim strSQL = "SELECT TOP 1 " & Key & " FROM " & Tbl & " " & Cond & " ORDER BY " & Key & " DESC"
        ' This preset remains the result if the query raises an error, because On Error Resume
        ' Next skips the assignment below.
        GetNextNo2 = 1

        GetNextNo2 = NZInt(ExecSQLScalar(strSQL)) + 1 'Max record count incremented by one
    End Function

End Module
