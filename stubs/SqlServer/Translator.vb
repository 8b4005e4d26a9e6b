' Stand-in for SQL Server used to run draraVel on this machine: translates T-SQL (ScriptDom AST) to SQLite SQL, inferring T-SQL types.
Imports System.Text
Imports Microsoft.SqlServer.TransactSql.ScriptDom

' A translated expression: SQLite text and T-SQL type (Nothing = unknown).
Public Structure X
  ''' <summary>
  ''' Turns a ScriptDom T-SQL tree into SQLite SQL text, carrying an inferred T-SQL type with each
  ''' expression so later steps can choose concatenation, date arithmetic, NOCASE collation or a
  ''' t_convert call. Tr keeps a stack of FROM-clause scopes that column references search innermost
  ''' first. It also tracks CTE column lists, inline-function parameter substitutions and the
  ''' current ORDER BY aliases, and nested translations save and restore these. Variables become
  ''' named SQLite parameters collected in Params. Multi-statement table functions add a PreStep
  ''' naming the table the query then reads.
  ''' </summary>
  Public S As String
  Public T As String
  Public Sub New(s0 As String, t0 As String)
    S = s0 : T = t0
  End Sub
End Structure

' A row source in a FROM clause.
Public Class Src
  Public Key As String
  Public Qual As String
  Public Cols As List(Of ColMeta)
  Public Table As TableInfo
End Class

' Work to do before a statement runs: fill a multi-statement table-valued function's result table.
Public Class PreStep
  Public Fn As ModuleInfo
  Public Args As List(Of X)
  Public TempName As String
End Class

Public Class Tr
  ReadOnly E As Engine
  ReadOnly F As Frame
  Public Params As New HashSet(Of String)
  Public Pre As New List(Of PreStep)
  Dim Scopes As New List(Of List(Of Src))
  Dim Subst As Dictionary(Of String, X)
  Dim Ctes As New Dictionary(Of String, List(Of ColMeta))(StringComparer.OrdinalIgnoreCase)
  Dim OrderAliases As HashSet(Of String)
  Dim UnionCols As List(Of ColMeta)
  Public AccVars As HashSet(Of String)
  Public ViewRowid As String
  Public ViewRowidAlias As String
  Public Shared NowSql As String = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"
  Shared TvfCounter As Integer

  Public Sub New(eng As Engine, fr As Frame)
    E = eng : F = fr
  End Sub

  Public Shared Function Q(n As String) As String
    Return "[" & n.Replace("]", "") & "]"
  End Function
  Public Shared Function Lit(s As String) As String
    Return "'" & s.Replace("'", "''") & "'"
  End Function
  Public Shared Function PName(v As String) As String
    Dim sb As New StringBuilder("@v_")
    For Each ch In v.TrimStart("@"c).ToLowerInvariant()
      If Char.IsLetterOrDigit(ch) OrElse ch = "_"c Then sb.Append(ch) Else sb.Append("_x" & AscW(ch))
    Next
    Return sb.ToString()
  End Function
  Public Shared Function ObjName(so As SchemaObjectName) As String
    Return so.BaseIdentifier.Value
  End Function
  Public Shared Function TypeText(dt As DataTypeReference) As String
    If dt Is Nothing Then Return Nothing
    Dim n = dt.Name.BaseIdentifier.Value.ToLowerInvariant()
    If n = "sysname" Then Return "nvarchar(128)"
    Dim p = TryCast(dt, ParameterizedDataTypeReference)
    If p IsNot Nothing AndAlso p.Parameters.Count > 0 Then
      Return n & "(" & String.Join(",", p.Parameters.Select(Function(l) l.Value.ToLowerInvariant())) & ")"
    End If
    If n = "decimal" OrElse n = "numeric" Then Return n & "(18,0)"
    Return n
  End Function

  Function NotSup(what As String) As Exception
    Return New SqlError("The SQL Server stand-in does not support " & what & ".", 50001)
  End Function

  ' ---- scopes
  Sub Push()
    Scopes.Add(New List(Of Src))
  End Sub
  Sub Pop()
    Scopes.RemoveAt(Scopes.Count - 1)
  End Sub
  ReadOnly Property Cur As List(Of Src)
    Get
      Return Scopes(Scopes.Count - 1)
    End Get
  End Property
  Public Sub AddSrc(s As Src)
    If Scopes.Count = 0 Then Push()
    Cur.Add(s)
  End Sub
  Function FindSrc(q As String) As Src
    For i = Scopes.Count - 1 To 0 Step -1
      For Each s In Scopes(i)
        If String.Equals(s.Key, q, StringComparison.OrdinalIgnoreCase) Then Return s
      Next
    Next
    For i = Scopes.Count - 1 To 0 Step -1
      For Each s In Scopes(i)
        If s.Table IsNot Nothing AndAlso String.Equals(s.Table.Name, q, StringComparison.OrdinalIgnoreCase) Then Return s
      Next
    Next
    Return Nothing
  End Function

  Public Function FindSrcPublic(q As String) As Src
    Return FindSrc(q)
  End Function

  Function ColRef(c As ColumnReferenceExpression) As X
    If c.ColumnType = ColumnType.Wildcard Then Return New X("*", Nothing)
    If c.MultiPartIdentifier Is Nothing Then Throw NotSup("$IDENTITY / $ROWGUID")
    Dim ids = c.MultiPartIdentifier.Identifiers
    Dim name = ids(ids.Count - 1).Value
    If ids.Count >= 2 Then
      ' a UNION's ORDER BY may name the first select's column with its table (tblX.Col): it sorts on that output column
      Dim uc = UnionCols?.FirstOrDefault(Function(k) String.Equals(k.Name, name, StringComparison.OrdinalIgnoreCase))
      If uc IsNot Nothing Then Return New X(Q(uc.Name), uc.Type)
      Dim qn = ids(ids.Count - 2).Value
      Dim s = FindSrc(qn)
      If s IsNot Nothing Then
        Dim cm = s.Cols?.FirstOrDefault(Function(k) String.Equals(k.Name, name, StringComparison.OrdinalIgnoreCase))
        Return New X(Q(s.Qual) & "." & Q(If(cm?.Name, name)), cm?.Type)
      End If
      Return New X(Q(qn) & "." & Q(name), Nothing)
    End If
    If OrderAliases IsNot Nothing AndAlso OrderAliases.Contains(name) Then Return New X(Q(name), Nothing)
    For i = Scopes.Count - 1 To 0 Step -1
      For Each s In Scopes(i)
        Dim cm = s.Cols?.FirstOrDefault(Function(k) String.Equals(k.Name, name, StringComparison.OrdinalIgnoreCase))
        If cm IsNot Nothing Then Return New X(Q(s.Qual) & "." & Q(cm.Name), cm.Type)
      Next
    Next
    Return New X(Q(name), Nothing)
  End Function

  ' ---- scalar expressions
  Public Function Ex(e As ScalarExpression) As X
    Select Case e.GetType().Name
      Case "IntegerLiteral"
        Dim v = DirectCast(e, IntegerLiteral).Value
        Dim l As Long
        ' Integer literals outside the int range are typed bigint here, while SQL Server types
        ' them as decimal.
        Return New X(v, If(Long.TryParse(v, l) AndAlso (l > Integer.MaxValue OrElse l < Integer.MinValue), "bigint", "int"))
      Case "NumericLiteral"
        Dim v = DirectCast(e, Literal).Value
        Dim sc = If(v.Contains("."), v.Length - v.IndexOf(".") - 1, 0)
        Return New X(If(v.StartsWith("."), "0" & v, v), "decimal(38," & sc & ")")
      Case "RealLiteral" : Return New X(DirectCast(e, Literal).Value, "float")
      Case "MoneyLiteral" : Return New X(DirectCast(e, Literal).Value.TrimStart("$"c), "money")
      Case "StringLiteral"
        Dim sl = DirectCast(e, StringLiteral)
        Return New X(Lit(sl.Value), If(sl.IsNational, "nvarchar", "varchar"))
      Case "NullLiteral" : Return New X("NULL", Nothing)
      Case "BinaryLiteral"
        Dim v = DirectCast(e, Literal).Value.Substring(2)
        If v.Length Mod 2 = 1 Then v = "0" & v
        Return New X("X'" & v & "'", "varbinary")
      Case "DefaultLiteral" : Return New X("DEFAULT", Nothing)
      Case "VariableReference"
        Dim n = DirectCast(e, VariableReference).Name
        Return VarRef(n)
      Case "GlobalVariableExpression"
        Select Case DirectCast(e, GlobalVariableExpression).Name.ToUpperInvariant()
          Case "@@ROWCOUNT" : Params.Add("@g_rowcount") : Return New X("@g_rowcount", "int")
          Case "@@IDENTITY" : Params.Add("@g_identity") : Return New X("@g_identity", "decimal(38,0)")
          Case "@@ERROR" : Params.Add("@g_errnum") : Return New X("@g_errnum", "int")
          Case "@@TRANCOUNT" : Params.Add("@g_trancount") : Return New X("@g_trancount", "int")
          ' @@SPID is always 51 on every connection, whereas SQL Server returns each session's own
          ' id.
          Case "@@SPID" : Return New X("51", "int")
          Case "@@FETCH_STATUS" : Params.Add("@g_fetch") : Return New X("@g_fetch", "int")
          Case "@@SERVERNAME", "@@SERVICENAME" : Return New X("'SQLSTANDIN'", "nvarchar")
          Case "@@VERSION" : Return New X("'Microsoft SQL Server stand-in on SQLite'", "nvarchar")
          ' @@DATEFIRST is fixed at 7 and does not follow SET DATEFIRST as it does in SQL Server.
          Case "@@DATEFIRST" : Return New X("7", "int")
        End Select
        Throw NotSup(DirectCast(e, GlobalVariableExpression).Name)
      Case "ColumnReferenceExpression" : Return ColRef(DirectCast(e, ColumnReferenceExpression))
      Case "ParenthesisExpression"
        Dim x = Ex(DirectCast(e, ParenthesisExpression).Expression)
        Return New X("(" & x.S & ")", x.T)
      Case "UnaryExpression"
        Dim u = DirectCast(e, UnaryExpression)
        Dim x = Ex(u.Expression)
        Select Case u.UnaryExpressionType
          Case UnaryExpressionType.Negative : Return New X("(-" & x.S & ")", x.T)
          Case UnaryExpressionType.BitwiseNot : Return New X("(~" & x.S & ")", x.T)
        End Select
        Return x
      Case "BinaryExpression" : Return Bin(DirectCast(e, BinaryExpression))
      Case "FunctionCall" : Return Fn(DirectCast(e, FunctionCall))
      Case "LeftFunctionCall"
        Dim ps = DirectCast(e, LeftFunctionCall).Parameters
        Return New X("t_left(" & Ex(ps(0)).S & "," & Ex(ps(1)).S & ")", "nvarchar")
      Case "RightFunctionCall"
        Dim ps = DirectCast(e, RightFunctionCall).Parameters
        Return New X("t_right(" & Ex(ps(0)).S & "," & Ex(ps(1)).S & ")", "nvarchar")
      Case "CastCall"
        Dim c = DirectCast(e, CastCall)
        Return Conv(c.DataType, c.Parameter, Nothing)
      Case "TryCastCall"
        Dim c = DirectCast(e, TryCastCall)
        Return Conv(c.DataType, c.Parameter, Nothing)
      Case "ConvertCall"
        Dim c = DirectCast(e, ConvertCall)
        Return Conv(c.DataType, c.Parameter, c.Style)
      Case "TryConvertCall"
        Dim c = DirectCast(e, TryConvertCall)
        Return Conv(c.DataType, c.Parameter, c.Style)
      Case "SearchedCaseExpression"
        Dim c = DirectCast(e, SearchedCaseExpression)
        Dim sb As New StringBuilder("CASE")
        Dim t As String = Nothing
        For Each w In c.WhenClauses
          Dim th = Ex(w.ThenExpression)
          t = If(t, th.T)
          sb.Append(" WHEN " & Bool(w.WhenExpression) & " THEN " & th.S)
        Next
        If c.ElseExpression IsNot Nothing Then
          Dim el = Ex(c.ElseExpression) : t = If(t, el.T) : sb.Append(" ELSE " & el.S)
        End If
        Return New X(sb.Append(" END").ToString(), t)
      Case "SimpleCaseExpression"
        Dim c = DirectCast(e, SimpleCaseExpression)
        Dim inp = Ex(c.InputExpression)
        Dim sb As New StringBuilder("CASE " & inp.S & If(IsStr(inp.T), " COLLATE NOCASE", ""))
        Dim t As String = Nothing
        For Each w In c.WhenClauses
          Dim th = Ex(w.ThenExpression)
          t = If(t, th.T)
          sb.Append(" WHEN " & Ex(w.WhenExpression).S & " THEN " & th.S)
        Next
        If c.ElseExpression IsNot Nothing Then
          Dim el = Ex(c.ElseExpression) : t = If(t, el.T) : sb.Append(" ELSE " & el.S)
        End If
        Return New X(sb.Append(" END").ToString(), t)
      Case "IIfCall"
        Dim c = DirectCast(e, IIfCall)
        Dim a = Ex(c.ThenExpression), b = Ex(c.ElseExpression)
        Return New X("(CASE WHEN " & Bool(c.Predicate) & " THEN " & a.S & " ELSE " & b.S & " END)", If(a.T, b.T))
      Case "CoalesceExpression"
        Dim xs = DirectCast(e, CoalesceExpression).Expressions.Select(Function(k) Ex(k)).ToList()
        Return New X("coalesce(" & String.Join(",", xs.Select(Function(k) k.S)) & ")", xs.Select(Function(k) k.T).FirstOrDefault(Function(k) k IsNot Nothing))
      Case "NullIfExpression"
        Dim c = DirectCast(e, NullIfExpression)
        Dim a = Ex(c.FirstExpression)
        Return New X("nullif(" & a.S & "," & Ex(c.SecondExpression).S & ")", a.T)
      Case "ScalarSubquery"
        Dim cols As New List(Of ColMeta)
        Dim s = Query(DirectCast(e, ScalarSubquery).QueryExpression, cols, True)
        Return New X("(" & s & ")", If(cols.Count > 0, cols(0).Type, Nothing))
      Case "ParameterlessCall"
        Select Case DirectCast(e, ParameterlessCall).ParameterlessCallType
          Case ParameterlessCallType.CurrentTimestamp : Return New X(NowSql, "datetime")
          Case ParameterlessCallType.CurrentDate : Return New X("strftime('%Y-%m-%d 00:00:00.000','now','localtime')", "date")
        End Select
        ' Any other parameterless call (CURRENT_USER, SESSION_USER, SYSTEM_USER, USER) yields
        ' 'dbo' whoever is connected.
        Return New X("'dbo'", "nvarchar")
    End Select
    Throw NotSup(e.GetType().Name)
  End Function

  Function VarRef(n As String) As X
    Dim key = n.TrimStart("@"c).ToLowerInvariant()
    If Subst IsNot Nothing AndAlso Subst.ContainsKey(key) Then
      Dim s = Subst(key)
      Return New X("(" & s.S & ")", s.T)
    End If
    Dim v = F?.GetVar(n)
    If v Is Nothing Then Throw New SqlError("Must declare the scalar variable """ & n & """.", 137)
    Dim p = PName(n)
    If AccVars IsNot Nothing AndAlso AccVars.Contains(p) Then Return New X("t_getvar(" & Lit(n) & ")", v.Type)
    Params.Add(p)
    Return New X(p, v.Type)
  End Function

  Function Bin(b As BinaryExpression) As X
    Dim l = Ex(b.FirstExpression), r = Ex(b.SecondExpression)
    Select Case b.BinaryExpressionType
      Case BinaryExpressionType.Add
        If IsStr(l.T) OrElse IsStr(r.T) Then Return New X("(" & l.S & " || " & r.S & ")", "nvarchar")
        If IsDate(l.T) AndAlso IsNum(r.T) Then Return New X("t_dateadd('day'," & r.S & "," & l.S & ")", "datetime")
        If IsDate(r.T) AndAlso IsNum(l.T) Then Return New X("t_dateadd('day'," & l.S & "," & r.S & ")", "datetime")
        If IsNum(l.T) AndAlso IsNum(r.T) Then Return New X("(" & l.S & " + " & r.S & ")", NumType(l.T, r.T))
        Return New X("t_add(" & l.S & "," & r.S & ")", If(l.T, r.T))
      Case BinaryExpressionType.Subtract
        If IsDate(l.T) AndAlso IsNum(r.T) Then Return New X("t_dateadd('day',-(" & r.S & ")," & l.S & ")", "datetime")
        Return New X("(" & l.S & " - " & r.S & ")", NumType(l.T, r.T))
      Case BinaryExpressionType.Multiply : Return New X("(" & l.S & " * " & r.S & ")", NumType(l.T, r.T))
      Case BinaryExpressionType.Divide
        If IsDec(l.T) OrElse IsFloat(l.T) OrElse IsDec(r.T) OrElse IsFloat(r.T) Then Return New X("(CAST(" & l.S & " AS REAL) / " & r.S & ")", NumType(l.T, r.T))
        Return New X("(" & l.S & " / " & r.S & ")", NumType(l.T, r.T))
      Case BinaryExpressionType.Modulo : Return New X("(" & l.S & " % " & r.S & ")", NumType(l.T, r.T))
      Case BinaryExpressionType.BitwiseAnd : Return New X("(" & l.S & " & " & r.S & ")", NumType(l.T, r.T))
      Case BinaryExpressionType.BitwiseOr : Return New X("(" & l.S & " | " & r.S & ")", NumType(l.T, r.T))
      Case BinaryExpressionType.BitwiseXor : Return New X("((" & l.S & " | " & r.S & ") - (" & l.S & " & " & r.S & "))", NumType(l.T, r.T))
    End Select
    Throw NotSup("operator " & b.BinaryExpressionType.ToString())
  End Function
  Shared Function NumType(a As String, b As String) As String
    If a Is Nothing OrElse b Is Nothing Then Return If(a, b)
    If IsFloat(a) OrElse IsFloat(b) Then Return "float"
    If IsDec(a) Then Return a
    If IsDec(b) Then Return b
    If BaseOf(a) = "bigint" OrElse BaseOf(b) = "bigint" Then Return "bigint"
    If IsInt(a) OrElse IsBit(a) Then Return If(IsBit(b) OrElse IsBit(a), "int", If(IsInt(b), "int", b))
    Return a
  End Function

  Function Conv(dt As DataTypeReference, p As ScalarExpression, style As ScalarExpression) As X
    Dim t = TypeText(dt)
    If IsStr(t) AndAlso Not t.Contains("(") Then t &= "(30)"
    Dim v = Ex(p)
    If style Is Nothing AndAlso v.T IsNot Nothing AndAlso BaseOf(v.T) = BaseOf(t) AndAlso (IsInt(t) OrElse IsFloat(t) OrElse IsDate(t) AndAlso BaseOf(t) <> "date") Then Return New X(v.S, t)
    Dim st = If(style Is Nothing, "NULL", Ex(style).S)
    Return New X("t_convert(" & Lit(t) & "," & v.S & "," & st & "," & If(v.T Is Nothing, "NULL", Lit(v.T)) & ")", t)
  End Function

  Shared Function PartName(e As ScalarExpression) As String
    Dim c = TryCast(e, ColumnReferenceExpression)
    If c IsNot Nothing Then Return c.MultiPartIdentifier.Identifiers.Last().Value
    Dim s = TryCast(e, StringLiteral)
    If s IsNot Nothing Then Return s.Value
    Return String.Concat(Enumerable.Range(e.FirstTokenIndex, e.LastTokenIndex - e.FirstTokenIndex + 1).Select(Function(i) e.ScriptTokenStream(i).Text))
  End Function

  Function Args(ps As IList(Of ScalarExpression)) As String
    Return String.Join(",", ps.Select(Function(k) Ex(k).S))
  End Function

  Function Fn(fc As FunctionCall) As X
    Dim name = fc.FunctionName.Value.ToLowerInvariant()
    Dim ps = fc.Parameters
    Dim target = TryCast(fc.CallTarget, MultiPartIdentifierCallTarget)
    Dim m = E.Cat.GetModule(name)
    If m IsNot Nothing AndAlso m.Kind = "FN" Then
      Dim ax = m.Params.Select(Function(pp, i) If(i < ps.Count AndAlso Not TypeOf ps(i) Is DefaultLiteral, Ex(ps(i)).S, DefaultSql(pp))).ToList()
      Return New X(Engine.UdfName(m.Name) & "(" & String.Join(",", ax) & ")", m.ReturnType)
    End If
    Dim over = ""
    If fc.OverClause IsNot Nothing Then
      Dim oc = fc.OverClause
      Dim parts As New List(Of String)
      If oc.Partitions IsNot Nothing AndAlso oc.Partitions.Count > 0 Then parts.Add("PARTITION BY " & Args(oc.Partitions))
      If oc.OrderByClause IsNot Nothing Then parts.Add(OrderBy(oc.OrderByClause))
      over = " OVER (" & String.Join(" ", parts) & ")"
    End If
    Dim distinct = If(fc.UniqueRowFilter = UniqueRowFilter.Distinct, "DISTINCT ", "")
    Select Case name
      Case "isnull"
        Dim a = Ex(ps(0)), b = Ex(ps(1))
        Return New X("ifnull(" & a.S & "," & b.S & ")", If(a.T, b.T))
      Case "getdate", "sysdatetime", "current_timestamp" : Return New X(NowSql, "datetime")
      Case "getutcdate", "sysutcdatetime" : Return New X("strftime('%Y-%m-%d %H:%M:%f','now')", "datetime")
      Case "dateadd" : Return New X("t_dateadd(" & Lit(PartName(ps(0))) & "," & Ex(ps(1)).S & "," & DtArg(ps(2)) & ")", "datetime")
      Case "datediff" : Return New X("t_datediff(" & Lit(PartName(ps(0))) & "," & DtArg(ps(1)) & "," & DtArg(ps(2)) & ")", "int")
      Case "datepart" : Return New X("t_datepart(" & Lit(PartName(ps(0))) & "," & DtArg(ps(1)) & ")", "int")
      Case "datename" : Return New X("t_datename(" & Lit(PartName(ps(0))) & "," & DtArg(ps(1)) & ")", "nvarchar")
      Case "year", "month", "day" : Return New X("t_datepart(" & Lit(name) & "," & DtArg(ps(0)) & ")", "int")
      Case "len", "charindex", "isnumeric", "ascii", "unicode"
        Return New X("t_" & If(name = "unicode", "ascii", name) & "(" & Args(ps) & ")", "int")
      Case "substring", "replace", "stuff", "replicate", "space", "reverse", "char", "nchar", "concat"
        Return New X("t_" & If(name = "nchar", "char", name) & "(" & Args(ps) & ")", "nvarchar")
      Case "ltrim", "rtrim", "upper", "lower", "trim" : Return New X(name & "(" & Args(ps) & ")", "nvarchar")
      Case "newid" : Return New X("t_newid()", "uniqueidentifier")
      Case "abs"
        Dim a = Ex(ps(0))
        Return New X("abs(" & a.S & ")", a.T)
      Case "ceiling", "floor", "round"
        Dim a = Ex(ps(0))
        Return New X("t_" & name & "(" & Args(ps) & ")", a.T)
      Case "count"
        Return New X("COUNT(" & distinct & If(ps.Count = 0, "*", Ex(ps(0)).S) & ")" & over, "int")
      Case "count_big" : Return New X("COUNT(" & distinct & Ex(ps(0)).S & ")" & over, "bigint")
      Case "sum", "min", "max"
        Dim a = Ex(ps(0))
        Dim t = a.T
        If name = "sum" AndAlso (IsBit(t) OrElse BaseOf(t) = "tinyint" OrElse BaseOf(t) = "smallint") Then t = "int"
        If name = "sum" AndAlso IsDec(t) AndAlso Not BaseOf(t).Contains("money") Then t = "decimal(38," & ScaleOf(t) & ")"
        Dim arg = a.S & If(name <> "sum" AndAlso IsStr(t), " COLLATE NOCASE", "")
        Return New X(name.ToUpperInvariant() & "(" & distinct & arg & ")" & over, t)
      Case "avg"
        Dim a = Ex(ps(0))
        If IsInt(a.T) Then Return New X("CAST(AVG(" & distinct & a.S & ")" & over & " AS INTEGER)", a.T)
        Return New X("AVG(" & distinct & a.S & ")" & over, If(a.T, "float"))
      Case "row_number", "rank", "dense_rank" : Return New X(name.ToUpperInvariant() & "()" & over, "bigint")
      Case "scope_identity" : Params.Add("@g_scopeid") : Return New X("@g_scopeid", "decimal(38,0)")
      Case "ident_current" : Return New X("(SELECT seq FROM sqlite_sequence WHERE name = " & Ex(ps(0)).S & ")", "decimal(38,0)")
      Case "object_id" : Return New X("t_object_id(" & Args(ps) & ")", "int")
      Case "error_message" : Params.Add("@g_errmsg") : Return New X("@g_errmsg", "nvarchar")
      Case "error_number" : Params.Add("@g_errnum") : Return New X("@g_errnum", "int")
      ' ERROR_SEVERITY, ERROR_STATE and ERROR_LINE return fixed values and ERROR_PROCEDURE returns
      ' NULL. SQL Server reports those of the caught error.
      Case "error_severity" : Return New X("16", "int")
      Case "error_state", "error_line" : Return New X("1", "int")
      Case "error_procedure" : Return New X("NULL", "nvarchar")
      ' DB_NAME ignores any argument and returns one fixed name. The user, host and application
      ' functions below likewise return fixed text, not the session's real login, host or program.
      Case "db_name" : Return New X("'draraVel'", "nvarchar")
      Case "user_name", "suser_sname", "suser_name", "current_user", "system_user", "session_user" : Return New X("'dbo'", "nvarchar")
      Case "host_name", "app_name" : Return New X("'localhost'", "nvarchar")
      ' RAND ignores a seed argument, so RAND(n) does not restart a repeatable sequence as it does
      ' in SQL Server.
      Case "rand" : Return New X("((random() / 18446744073709551616.0) + 0.5)", "float")
      Case "sign" : Return New X("sign(" & Args(ps) & ")", "int")
    End Select
    If m IsNot Nothing Then Throw New SqlError("'" & fc.FunctionName.Value & "' is a table-valued function and can't be called as a scalar function.", 4121)
    Throw New SqlError("'" & fc.FunctionName.Value & "' is not a recognized built-in function name.", 195)
  End Function

  Function DtArg(e As ScalarExpression) As String
    Return Ex(e).S
  End Function

  Function DefaultSql(p As ProcedureParameter) As String
    If p.Value Is Nothing Then Return "NULL"
    Dim saved = Scopes
    Scopes = New List(Of List(Of Src))
    Try
      Return Ex(p.Value).S
    Finally
      Scopes = saved
    End Try
  End Function

  ' SQL for a value assigned to / compared with something of type dst.
  Public Shared Function CoerceSql(x As X, dst As String) As String
    If dst Is Nothing OrElse x.S = "NULL" OrElse x.S = "DEFAULT" Then Return x.S
    If IsDate(dst) AndAlso Not IsDate(x.T) Then Return "t_convert(" & Lit(If(BaseOf(dst) = "date", "date", "datetime")) & "," & x.S & ",NULL,NULL)"
    If BaseOf(dst) = "date" AndAlso BaseOf(x.T) <> "date" Then Return "t_convert('date'," & x.S & ",NULL,NULL)"
    If IsBit(dst) AndAlso Not IsBit(x.T) AndAlso Not IsInt(x.T) Then Return "t_convert('bit'," & x.S & ",NULL,NULL)"
    If IsInt(dst) AndAlso (IsDec(x.T) OrElse IsFloat(x.T)) Then Return "t_convert(" & Lit(BaseOf(dst)) & "," & x.S & ",NULL,NULL)"
    If IsDec(dst) AndAlso (IsFloat(x.T) OrElse (IsDec(x.T) AndAlso ScaleOf(x.T) > ScaleOf(dst))) Then Return "t_convert(" & Lit(dst) & "," & x.S & ",NULL,NULL)"
    If IsGuid(dst) AndAlso IsStr(x.T) Then Return "upper(" & x.S & ")"
    Return x.S
  End Function

  ' ---- boolean expressions
  Public Function Bool(b As BooleanExpression) As String
    Select Case b.GetType().Name
      Case "BooleanComparisonExpression"
        Dim c = DirectCast(b, BooleanComparisonExpression)
        Dim l = Ex(c.FirstExpression), r = Ex(c.SecondExpression)
        Dim op As String
        Select Case c.ComparisonType
          Case BooleanComparisonType.Equals : op = "="
          Case BooleanComparisonType.GreaterThan : op = ">"
          Case BooleanComparisonType.LessThan : op = "<"
          Case BooleanComparisonType.GreaterThanOrEqualTo, BooleanComparisonType.NotLessThan : op = ">="
          Case BooleanComparisonType.LessThanOrEqualTo, BooleanComparisonType.NotGreaterThan : op = "<="
          Case BooleanComparisonType.NotEqualToBrackets, BooleanComparisonType.NotEqualToExclamation : op = "<>"
          Case BooleanComparisonType.IsDistinctFrom : op = "IS NOT"
          Case BooleanComparisonType.IsNotDistinctFrom : op = "IS"
          Case Else : Throw NotSup("comparison " & c.ComparisonType.ToString())
        End Select
        Return Cmp(l, op, r)
      Case "BooleanBinaryExpression"
        Dim c = DirectCast(b, BooleanBinaryExpression)
        Return "(" & Bool(c.FirstExpression) & If(c.BinaryExpressionType = BooleanBinaryExpressionType.And, " AND ", " OR ") & Bool(c.SecondExpression) & ")"
      Case "BooleanNotExpression" : Return "(NOT " & Bool(DirectCast(b, BooleanNotExpression).Expression) & ")"
      Case "BooleanParenthesisExpression" : Return "(" & Bool(DirectCast(b, BooleanParenthesisExpression).Expression) & ")"
      Case "BooleanIsNullExpression"
        Dim c = DirectCast(b, BooleanIsNullExpression)
        Return "(" & Ex(c.Expression).S & If(c.IsNot, " IS NOT NULL)", " IS NULL)")
      Case "InPredicate"
        Dim c = DirectCast(b, InPredicate)
        Dim l = Ex(c.Expression)
        Dim ls = l.S & If(IsStr(l.T), " COLLATE NOCASE", "")
        Dim inner As String
        If c.Subquery IsNot Nothing Then
          inner = Query(c.Subquery.QueryExpression, New List(Of ColMeta), True)
        Else
          inner = String.Join(",", c.Values.Select(Function(v) CmpSide(Ex(v), l.T)))
        End If
        Return "(" & ls & If(c.NotDefined, " NOT IN (", " IN (") & inner & "))"
      Case "LikePredicate"
        Dim c = DirectCast(b, LikePredicate)
        Dim l = Ex(c.FirstExpression), r = Ex(c.SecondExpression)
        Dim sl = TryCast(c.SecondExpression, StringLiteral)
        If sl IsNot Nothing AndAlso sl.Value.Contains("[") AndAlso c.EscapeExpression Is Nothing Then
          Return "(" & If(c.NotDefined, "NOT ", "") & "t_like(" & l.S & "," & r.S & "))"
        End If
        Dim esc = If(c.EscapeExpression IsNot Nothing, " ESCAPE " & Ex(c.EscapeExpression).S, "")
        Return "(" & l.S & If(c.NotDefined, " NOT LIKE ", " LIKE ") & r.S & esc & ")"
      Case "ExistsPredicate"
        Return "(EXISTS (" & Query(DirectCast(b, ExistsPredicate).Subquery.QueryExpression, New List(Of ColMeta), True) & "))"
      Case "BooleanTernaryExpression"
        Dim c = DirectCast(b, BooleanTernaryExpression)
        Dim a = Ex(c.FirstExpression), lo = Ex(c.SecondExpression), hi = Ex(c.ThirdExpression)
        Dim s = "(" & a.S & If(IsStr(a.T), " COLLATE NOCASE", "") & If(c.TernaryExpressionType = BooleanTernaryExpressionType.NotBetween, " NOT", "") &
            " BETWEEN " & CmpSide(lo, a.T) & " AND " & CmpSide(hi, a.T) & ")"
        Return s
    End Select
    Throw NotSup(b.GetType().Name)
  End Function

  ' One side of a comparison made comparable with the other side's type (dates to ISO text, text to numbers).
  Function CmpSide(x As X, other As String) As String
    If other Is Nothing OrElse x.T Is Nothing Then Return x.S
    If IsDate(other) AndAlso Not IsDate(x.T) Then Return "t_dt(" & x.S & ")"
    If IsNum(other) AndAlso IsStr(x.T) Then Return "CAST(" & x.S & " AS NUMERIC)"
    Return x.S
  End Function
  Function Cmp(l As X, op As String, r As X) As String
    Dim ls = CmpSide(l, r.T), rs = CmpSide(r, l.T)
    ' NOCASE in SQLite folds only ASCII letters and compares trailing spaces. SQL Server's
    ' case-insensitive collations fold other letters too and ignore trailing spaces in =
    ' comparisons.
    If IsStr(l.T) AndAlso IsStr(r.T) OrElse (IsStr(l.T) AndAlso r.T Is Nothing) OrElse (IsStr(r.T) AndAlso l.T Is Nothing) Then ls &= " COLLATE NOCASE"
    Return "(" & ls & " " & op & " " & rs & ")"
  End Function

  ' ---- queries
  Public Function OrderBy(o As OrderByClause) As String
    Return "ORDER BY " & String.Join(", ", o.OrderByElements.Select(Function(el)
      Dim x = Ex(el.Expression)
      Return x.S & If(IsStr(x.T), " COLLATE NOCASE", "") & If(el.SortOrder = SortOrder.Descending, " DESC", "")
    End Function))
  End Function

  ' Translates a query; cols receives the output column names/types. Assign receives SELECT @v = ... targets (Nothing where not allowed).
  Public Function Query(q As QueryExpression, cols As List(Of ColMeta), Optional isSub As Boolean = False, Optional assign As List(Of String) = Nothing, Optional extra As String = Nothing) As String
    Select Case q.GetType().Name
      Case "QuerySpecification" : Return Spec(DirectCast(q, QuerySpecification), cols, assign, extra)
      Case "QueryParenthesisExpression"
        Dim inner = Query(DirectCast(q, QueryParenthesisExpression).QueryExpression, cols, isSub, assign)
        If q.OrderByClause IsNot Nothing Then inner = "SELECT * FROM (" & inner & ") " & OrderBy(q.OrderByClause)
        Return inner
      Case "BinaryQueryExpression"
        Dim bq = DirectCast(q, BinaryQueryExpression)
        Dim c2 As New List(Of ColMeta)
        Dim a = Member(bq.FirstQueryExpression, cols)
        Dim b = Member(bq.SecondQueryExpression, c2)
        For i = 0 To Math.Min(cols.Count, c2.Count) - 1
          If cols(i).Type Is Nothing Then cols(i).Type = c2(i).Type
        Next
        Dim op = Select_Op(bq)
        Dim s = a & " " & op & " " & b
        If bq.OrderByClause IsNot Nothing Then
          Dim saved = OrderAliases, savedUnion = UnionCols
          OrderAliases = New HashSet(Of String)(cols.Select(Function(k) k.Name), StringComparer.OrdinalIgnoreCase)
          UnionCols = cols
          Push()
          s &= " " & OrderBy(bq.OrderByClause)
          Pop()
          OrderAliases = saved : UnionCols = savedUnion
        End If
        Return s
    End Select
    Throw NotSup(q.GetType().Name)
  End Function
  Shared Function Select_Op(bq As BinaryQueryExpression) As String
    Select Case bq.BinaryQueryExpressionType
      Case BinaryQueryExpressionType.Union : Return If(bq.All, "UNION ALL", "UNION")
      Case BinaryQueryExpressionType.Except : Return "EXCEPT"
    End Select
    Return "INTERSECT"
  End Function
  Function Member(q As QueryExpression, cols As List(Of ColMeta)) As String
    Dim s = Query(q, cols, True)
    Dim qs = TryCast(q, QuerySpecification)
    If qs Is Nothing OrElse qs.TopRowFilter IsNot Nothing OrElse qs.OrderByClause IsNot Nothing Then Return "SELECT * FROM (" & s & ")"
    Return s
  End Function

  Function Spec(qs As QuerySpecification, cols As List(Of ColMeta), assign As List(Of String), extra As String) As String
    Push()
    Try
      Dim sb As New StringBuilder("SELECT ")
      If qs.UniqueRowFilter = UniqueRowFilter.Distinct Then sb.Append("DISTINCT ")
      Dim from = ""
      If qs.FromClause IsNot Nothing Then from = " FROM " & String.Join(", ", qs.FromClause.TableReferences.Select(Function(t) TableRef(t)))
      Dim items As New List(Of String)
      For Each el In qs.SelectElements
        Select Case el.GetType().Name
          Case "SelectStarExpression"
            Dim st = DirectCast(el, SelectStarExpression)
            Dim srcs = If(st.Qualifier Is Nothing, Cur.ToList(), New List(Of Src) From {FindSrc(st.Qualifier.Identifiers.Last().Value)})
            For Each s In srcs
              If s Is Nothing Then Throw New SqlError("The column prefix '" & st.Qualifier.Identifiers.Last().Value & "' does not match with a table name or alias name used in the query.", 107)
              If s.Cols Is Nothing Then
                items.Add(Q(s.Qual) & ".*") : cols.Add(New ColMeta("*", Nothing))
              Else
                For Each c In s.Cols
                  items.Add(Q(s.Qual) & "." & Q(c.Name) & " AS " & Q(c.Name)) : cols.Add(New ColMeta(c.Name, c.Type))
                Next
              End If
            Next
          Case "SelectScalarExpression"
            Dim se = DirectCast(el, SelectScalarExpression)
            Dim x = Ex(se.Expression)
            Dim nm = ""
            If se.ColumnName IsNot Nothing Then
              nm = se.ColumnName.Value
            ElseIf TypeOf se.Expression Is ColumnReferenceExpression AndAlso DirectCast(se.Expression, ColumnReferenceExpression).MultiPartIdentifier IsNot Nothing Then
              nm = DirectCast(se.Expression, ColumnReferenceExpression).MultiPartIdentifier.Identifiers.Last().Value
            End If
            items.Add(x.S & If(nm <> "", " AS " & Q(nm), ""))
            cols.Add(New ColMeta(nm, x.T))
          Case "SelectSetVariable"
            Dim sv = DirectCast(el, SelectSetVariable)
            If assign Is Nothing Then Throw New SqlError("A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.", 141)
            Dim x = Ex(sv.Expression)
            If sv.AssignmentKind <> AssignmentKind.Equals Then
              Dim cur = VarRef(sv.Variable.Name)
              x = CompoundAssign(cur, sv.AssignmentKind, x)
            End If
            If AccVars IsNot Nothing Then x.S = "t_setvar(" & Lit(sv.Variable.Name) & "," & x.S & "," & If(x.T Is Nothing, "NULL", Lit(x.T)) & ")"
            items.Add(x.S)
            cols.Add(New ColMeta(sv.Variable.Name, x.T))
            assign.Add(sv.Variable.Name)
        End Select
      Next
      If extra IsNot Nothing Then items.Add(extra)
      If qs.HavingClause IsNot Nothing AndAlso qs.GroupByClause Is Nothing AndAlso items.Count > 0 Then
        ' HAVING without GROUP BY: make SQLite see an aggregate query (one group, even over no rows)
        Dim suffix = If(cols(0).Name <> "" AndAlso items(0).EndsWith(" AS " & Q(cols(0).Name)), " AS " & Q(cols(0).Name), "")
        items(0) = "CASE WHEN COUNT(*) < 0 THEN NULL ELSE " & items(0).Substring(0, items(0).Length - suffix.Length) & " END" & suffix
      End If
      sb.Append(String.Join(", ", items)).Append(from)
      If qs.WhereClause IsNot Nothing Then
        If qs.WhereClause.SearchCondition Is Nothing Then Throw NotSup("WHERE CURRENT OF")
        sb.Append(" WHERE " & Bool(qs.WhereClause.SearchCondition))
      End If
      If qs.GroupByClause IsNot Nothing Then
        sb.Append(" GROUP BY " & String.Join(", ", qs.GroupByClause.GroupingSpecifications.Select(Function(g)
          Dim eg = TryCast(g, ExpressionGroupingSpecification)
          If eg Is Nothing Then Throw NotSup("GROUP BY " & g.GetType().Name)
          Return Ex(eg.Expression).S
        End Function)))
      End If
      If qs.HavingClause IsNot Nothing Then sb.Append(" HAVING " & Bool(qs.HavingClause.SearchCondition))
      If qs.OrderByClause IsNot Nothing Then
        Dim saved = OrderAliases
        OrderAliases = New HashSet(Of String)(cols.Where(Function(k) k.Name <> "" AndAlso Not Cur.Any(Function(s) s.Cols IsNot Nothing AndAlso s.Cols.Any(Function(c) String.Equals(c.Name, k.Name, StringComparison.OrdinalIgnoreCase)))).Select(Function(k) k.Name), StringComparer.OrdinalIgnoreCase)
        sb.Append(" " & OrderBy(qs.OrderByClause))
        OrderAliases = saved
      End If
      ' TOP … PERCENT adds no LIMIT, so every row comes back, and WITH TIES is not applied. SQL
      ' Server honours both.
      If qs.TopRowFilter IsNot Nothing AndAlso Not (qs.TopRowFilter.Percent) Then
        sb.Append(" LIMIT " & Ex(qs.TopRowFilter.Expression).S)
      End If
      Return sb.ToString()
    Finally
      Pop()
    End Try
  End Function

  Public Shared Function CompoundAssign(cur As X, k As AssignmentKind, x As X) As X
    Select Case k
      Case AssignmentKind.AddEquals
        If IsStr(cur.T) Then Return New X("(" & cur.S & " || " & x.S & ")", cur.T)
        Return New X("(" & cur.S & " + " & x.S & ")", cur.T)
      Case AssignmentKind.SubtractEquals : Return New X("(" & cur.S & " - " & x.S & ")", cur.T)
      Case AssignmentKind.MultiplyEquals : Return New X("(" & cur.S & " * " & x.S & ")", cur.T)
      Case AssignmentKind.DivideEquals : Return New X("(" & cur.S & " / " & x.S & ")", cur.T)
    End Select
    Return x
  End Function

  ' ---- FROM
  Public Function TableRef(t As TableReference) As String
    Select Case t.GetType().Name
      Case "NamedTableReference"
        Dim nt = DirectCast(t, NamedTableReference)
        Dim name = ObjName(nt.SchemaObject)
        Dim als = If(nt.Alias?.Value, name)
        If Ctes.ContainsKey(name) Then
          AddSrc(New Src With {.Key = als, .Qual = als, .Cols = Ctes(name)})
          Return Q(name) & " AS " & Q(als)
        End If
        Dim sys = SysTable(nt.SchemaObject)
        If sys IsNot Nothing Then
          AddSrc(New Src With {.Key = als, .Qual = als, .Cols = sys.Item2})
          Return "(" & sys.Item1 & ") AS " & Q(als)
        End If
        Dim ti = E.FindTable(name)
        If ti IsNot Nothing AndAlso ti.IsView AndAlso String.Equals(ti.Name, ViewRowid, StringComparison.OrdinalIgnoreCase) Then
          ' the view as a derived table that also carries its base table's rowid (UPDATE/DELETE through a view)
          Dim cv = DirectCast(Engine.ParseScript(ti.Sql).Batches(0).Statements(0), ViewStatementBody)
          Dim vcols As New List(Of ColMeta)
          Dim savedScopes = Scopes, savedRowid = ViewRowid
          Scopes = New List(Of List(Of Src)) : ViewRowid = Nothing
          Dim vs As String
          Try
            vs = Query(cv.SelectStatement.QueryExpression, vcols, True, Nothing, Q(ViewRowidAlias) & ".rowid AS [__rid]")
          Finally
            Scopes = savedScopes : ViewRowid = savedRowid
          End Try
          AddSrc(New Src With {.Key = als, .Qual = als, .Cols = ti.Meta(), .Table = ti})
          Return "(" & vs & ") AS " & Q(als)
        End If
        AddSrc(New Src With {.Key = als, .Qual = als, .Cols = ti?.Meta(), .Table = ti})
        Return Q(If(ti?.Name, name)) & " AS " & Q(als)
      Case "QueryDerivedTable"
        Dim dt = DirectCast(t, QueryDerivedTable)
        Dim cols As New List(Of ColMeta)
        Dim s = Query(dt.QueryExpression, cols, True)
        If dt.Columns IsNot Nothing AndAlso dt.Columns.Count > 0 Then
          For i = 0 To Math.Min(cols.Count, dt.Columns.Count) - 1
            cols(i).Name = dt.Columns(i).Value
          Next
          s = "SELECT * FROM (" & s & ")"
          ' Column lists on a derived table are refused, although SQL Server accepts them.
          Throw NotSup("derived table column lists")
        End If
        Dim als = dt.Alias.Value
        AddSrc(New Src With {.Key = als, .Qual = als, .Cols = If(cols.Any(Function(c) c.Name = "*"), Nothing, cols)})
        Return "(" & s & ") AS " & Q(als)
      Case "QualifiedJoin"
        Dim j = DirectCast(t, QualifiedJoin)
        Dim a = TableRef(j.FirstTableReference), b = TableRef(j.SecondTableReference)
        Dim jt = "INNER JOIN"
        Select Case j.QualifiedJoinType
          Case QualifiedJoinType.LeftOuter : jt = "LEFT JOIN"
          Case QualifiedJoinType.RightOuter : jt = "RIGHT JOIN"
          Case QualifiedJoinType.FullOuter : jt = "FULL JOIN"
        End Select
        Return a & " " & jt & " " & b & " ON " & Bool(j.SearchCondition)
      Case "UnqualifiedJoin"
        Dim j = DirectCast(t, UnqualifiedJoin)
        If j.UnqualifiedJoinType <> UnqualifiedJoinType.CrossJoin Then Throw NotSup("CROSS/OUTER APPLY")
        Return TableRef(j.FirstTableReference) & " CROSS JOIN " & TableRef(j.SecondTableReference)
      Case "JoinParenthesisTableReference"
        Return "(" & TableRef(DirectCast(t, JoinParenthesisTableReference).Join) & ")"
      Case "VariableTableReference"
        Dim vt = DirectCast(t, VariableTableReference)
        Dim v = F?.GetVar(vt.Variable.Name)
        If v Is Nothing OrElse v.Table Is Nothing Then Throw New SqlError("Must declare the table variable """ & vt.Variable.Name & """.", 1087)
        Dim als = If(vt.Alias?.Value, vt.Variable.Name)
        AddSrc(New Src With {.Key = als, .Qual = als, .Cols = v.Table.Meta(), .Table = v.Table})
        Return Q(v.Table.Name) & " AS " & Q(als)
      Case "SchemaObjectFunctionTableReference"
        Dim ft = DirectCast(t, SchemaObjectFunctionTableReference)
        Dim name = ObjName(ft.SchemaObject)
        Dim m = E.Cat.GetModule(name)
        If m Is Nothing OrElse (m.Kind <> "IF" AndAlso m.Kind <> "TF") Then Throw New SqlError("Invalid object name '" & name & "'.", 208)
        Dim als = If(ft.Alias?.Value, name)
        Dim ax As New List(Of X)
        For i = 0 To m.Params.Count - 1
          If i < ft.Parameters.Count AndAlso Not TypeOf ft.Parameters(i) Is DefaultLiteral Then
            ax.Add(Ex(ft.Parameters(i)))
          Else
            ax.Add(New X(DefaultSql(m.Params(i)), TypeText(m.Params(i).DataType)))
          End If
        Next
        If m.Kind = "IF" Then
          Dim sub0 As New Dictionary(Of String, X)
          For i = 0 To m.Params.Count - 1
            Dim pt = TypeText(m.Params(i).DataType)
            sub0(m.Params(i).VariableName.Value.TrimStart("@"c).ToLowerInvariant()) = New X(CoerceSql(ax(i), pt), pt)
          Next
          Dim savedScopes = Scopes, savedSub = Subst, savedCtes = Ctes
          Scopes = New List(Of List(Of Src)) : Subst = sub0 : Ctes = New Dictionary(Of String, List(Of ColMeta))(StringComparer.OrdinalIgnoreCase)
          Dim cols As New List(Of ColMeta)
          Dim s As String
          Try
            s = Query(m.InlineQuery, cols, True)
          Finally
            Scopes = savedScopes : Subst = savedSub : Ctes = savedCtes
          End Try
          AddSrc(New Src With {.Key = als, .Qual = als, .Cols = cols})
          Return "(" & s & ") AS " & Q(als)
        End If
        TvfCounter += 1
        Dim tn = "__tvf_" & m.Name & "_" & TvfCounter
        Pre.Add(New PreStep With {.Fn = m, .Args = ax, .TempName = tn})
        AddSrc(New Src With {.Key = als, .Qual = als, .Cols = m.ReturnTable.Meta()})
        Return Q(tn) & " AS " & Q(als)
    End Select
    Throw NotSup(t.GetType().Name)
  End Function

  ' sys.objects / sysobjects over the catalog.
  Function SysTable(so As SchemaObjectName) As Tuple(Of String, List(Of ColMeta))
    Dim sch = If(so.SchemaIdentifier?.Value, "").ToLowerInvariant()
    Dim n = so.BaseIdentifier.Value.ToLowerInvariant()
    Dim rows As New List(Of String)
    ' Only sys.objects, sys.tables, sys.views, sys.procedures and sysobjects are served, with six
    ' columns and schema_id always 1. Other catalog views fall through to an ordinary table
    ' lookup.
    If (sch = "sys" AndAlso (n = "objects" OrElse n = "tables" OrElse n = "views" OrElse n = "procedures")) OrElse n = "sysobjects" Then
      For Each o In E.Cat.AllObjects()
        Dim ty = o.Item2
        If n = "tables" AndAlso ty <> "U" OrElse n = "views" AndAlso ty <> "V" OrElse n = "procedures" AndAlso ty <> "P" Then Continue For
        rows.Add("SELECT " & Lit(o.Item1) & " AS name, " & Lit(ty) & " AS type, " & Lit(ty) & " AS xtype, " & Catalog.ObjectId(o.Item1) & " AS object_id, " & Catalog.ObjectId(o.Item1) & " AS id, 1 AS schema_id")
      Next
      Dim cm = New List(Of ColMeta) From {New ColMeta("name", "nvarchar"), New ColMeta("type", "nvarchar"), New ColMeta("xtype", "nvarchar"), New ColMeta("object_id", "int"), New ColMeta("id", "int"), New ColMeta("schema_id", "int")}
      If rows.Count = 0 Then rows.Add("SELECT NULL, NULL, NULL, NULL, NULL, NULL WHERE 0")
      Return Tuple.Create(String.Join(" UNION ALL ", rows), cm)
    End If
    Return Nothing
  End Function

  ' WITH name AS (...) prefix of a statement.
  Public Function WithClause(w As WithCtesAndXmlNamespaces) As String
    If w Is Nothing OrElse w.CommonTableExpressions.Count = 0 Then Return ""
    Dim parts As New List(Of String)
    Dim recursive = False
    For Each c In w.CommonTableExpressions
      Dim name = c.ExpressionName.Value
      Dim cols As New List(Of ColMeta)
      If c.Columns IsNot Nothing AndAlso c.Columns.Count > 0 Then
        Ctes(name) = c.Columns.Select(Function(k) New ColMeta(k.Value, Nothing)).ToList()
        recursive = True
      End If
      Dim s = Query(c.QueryExpression, cols, True)
      If c.Columns IsNot Nothing AndAlso c.Columns.Count > 0 Then
        For i = 0 To Math.Min(cols.Count, c.Columns.Count) - 1
          cols(i).Name = c.Columns(i).Value
        Next
        parts.Add(Q(name) & "(" & String.Join(",", c.Columns.Select(Function(k) Q(k.Value))) & ") AS (" & s & ")")
      Else
        parts.Add(Q(name) & " AS (" & s & ")")
      End If
      Ctes(name) = cols
    Next
    Return "WITH " & If(recursive, "RECURSIVE ", "") & String.Join(", ", parts) & " "
  End Function
End Class
