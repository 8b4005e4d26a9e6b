' Stand-in for SQL Server used to run draraVel on this machine: one session; runs T-SQL batches statement by statement on SQLite.
Imports System.IO
Imports Microsoft.Data.Sqlite
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Public Class ServerConfig
  Public DbPath As String
  Public Cat As New Catalog()
  Public Verbose As Boolean
End Class

Public Class Var
  Public Name As String
  Public Type As String
  Public Value As Object = DBNull.Value
  Public Table As TableInfo
End Class

Public Class Frame
  Public Vars As New Dictionary(Of String, Var)
  Public InProc As Boolean
  Public IsFunc As Boolean
  Public Depth As Integer
  Public RowCount As Long
  Public ScopeIdentity As Object = DBNull.Value
  Public ReturnValue As Object
  Public ErrMsg As Object = DBNull.Value
  Public ErrNum As Object = 0L
  Public TempTables As New List(Of String)
  Public Text As String
  Public GotoLabel As String
  Public Function GetVar(n As String) As Var
    Dim v As Var = Nothing
    Vars.TryGetValue(Tr.PName(n), v)
    Return v
  End Function
  Public Function Decl(n As String, t As String) As Var
    Dim v As New Var With {.Name = n, .Type = t}
    Vars(Tr.PName(n)) = v
    Return v
  End Function
End Class

Public Enum Flow
  Normal
  Break
  [Continue]
  [Return]
  [Goto]
End Enum

' Passed to a procedure: value, and the caller's variable that receives an OUTPUT parameter.
Public Class ArgVal
  Public Name As String
  Public Value As Object
  Public Type As String
  Public OutVar As Var
End Class

Public Class Engine
  Public Conn As SqliteConnection
  ReadOnly Cfg As ServerConfig
  Public Out As TdsOut
  Dim NoCount As Boolean
  Dim LastIdentity As Object = DBNull.Value
  Dim TranCount As Integer
  Dim FnVersion As Integer = -1
  Dim TempTables As New Dictionary(Of String, TableInfo)(StringComparer.OrdinalIgnoreCase)
  Shared TvCounter As Integer
  Dim Cursors As New Dictionary(Of String, Tuple(Of SelectStatement, List(Of Object()), Integer()))(StringComparer.OrdinalIgnoreCase)
  Dim FetchStatus As Long = -1
  Dim AccFrame As Frame
  Dim TryDepth As Integer

  Public ReadOnly Property Cat As Catalog
    Get
      Return Cfg.Cat
    End Get
  End Property

  Public Sub New(cfg0 As ServerConfig)
    Cfg = cfg0
    Conn = New SqliteConnection("Data Source=" & Cfg.DbPath & ";Pooling=False;Default Timeout=60")
    Conn.Open()
    Using c = Conn.CreateCommand()
      c.CommandText = "PRAGMA journal_mode=WAL; PRAGMA busy_timeout=30000; PRAGMA recursive_triggers=OFF;"
      c.ExecuteNonQuery()
    End Using
    RegisterBuiltins(Conn)
    Conn.CreateFunction(Of Object)("t_object_id", Function(a As Object()) As Object
      If a.Length = 0 OrElse IsNull(a(0)) Then Return Null
      Dim n = ToStr(a(0)).Replace("[", "").Replace("]", "")
      n = n.Substring(n.LastIndexOf("."c) + 1)
      If FindTable(n) IsNot Nothing OrElse Cat.GetModule(n) IsNot Nothing Then Return CLng(Catalog.ObjectId(n))
      Return Null
    End Function, False)
    ' SELECT @v = @v + ... evaluated row by row
    Conn.CreateFunction(Of Object)("t_getvar", Function(a As Object()) ToDb(AccFrame.GetVar(ToStr(a(0))).Value), False)
    Conn.CreateFunction(Of Object)("t_setvar", Function(a As Object()) As Object
      Dim v = AccFrame.GetVar(ToStr(a(0)))
      v.Value = Coerce(a(1), v.Type, 0, If(IsNull(a(2)), Nothing, ToStr(a(2))))
      Return 1L
    End Function, False)
    SyncFunctions()
  End Sub

  Public Shared Function UdfName(n As String) As String
    Return "udf_" & n.ToLowerInvariant().Replace(" ", "_")
  End Function

  ' Registers the scalar user functions of the catalog as SQLite functions that run their bodies here.
  Sub SyncFunctions()
    If FnVersion = Cat.Version Then Return
    FnVersion = Cat.Version
    For Each m In Cat.Modules.Values.Where(Function(k) k.Kind = "FN").ToList()
      Dim name = m.Name
      Conn.CreateFunction(Of Object)(UdfName(name), Function(a As Object()) As Object
        Dim mm = Cat.GetModule(name)
        Return CallFunc(mm, a)
      End Function, False)
    Next
  End Sub

  Public Function FindTable(name As String) As TableInfo
    If name.StartsWith("#") Then
      Dim t As TableInfo = Nothing
      TempTables.TryGetValue(name, t)
      Return t
    End If
    Return Cat.GetTable(name)
  End Function

  Public Shared Function ParseScript(sql As String) As TSqlScript
    Dim p As New TSql160Parser(True)
    Dim errs As IList(Of ParseError) = Nothing
    Dim s = p.Parse(New StringReader(sql), errs)
    If errs IsNot Nothing AndAlso errs.Count > 0 Then
      Throw New SqlError(String.Join("; ", errs.Select(Function(e) e.Message & " (line " & e.Line & ")")), 102)
    End If
    Return DirectCast(s, TSqlScript)
  End Function

  Public Sub ResetSession()
    Try
      If TranCount > 0 Then Exec0("ROLLBACK")
    Catch
    End Try
    TranCount = 0
    For Each t In TempTables.Keys.ToList()
      Try
        Exec0("DROP TABLE IF EXISTS temp." & Tr.Q(t))
      Catch
      End Try
    Next
    TempTables.Clear()
    NoCount = False
  End Sub

  Public Sub Close()
    ResetSession()
    Conn.Close()
    Conn.Dispose()
  End Sub

  Sub Exec0(sql As String)
    Using c = Conn.CreateCommand()
      c.CommandText = sql
      c.ExecuteNonQuery()
    End Using
  End Sub

  ' ---- entry points
  Public Sub RunBatch(sql As String, o As TdsOut, fr As Frame, inProc As Boolean)
    Out = o
    o.NoCount = NoCount
    SyncFunctions()
    Dim f = If(fr, New Frame With {.InProc = inProc})
    Try
      Dim script = ParseScript(sql)
      f.Text = sql
      For Each b In script.Batches
        RunList(b.Statements, f)
      Next
    Catch ex As Exception
      ReportError(ex, sql)
    Finally
      If fr Is Nothing Then DropFrameTables(f)
    End Try
  End Sub

  Sub ReportError(ex As Exception, sql As String)
    Dim num = 50000
    Dim msg = ex.Message
    Dim se = TryCast(ex, SqlError)
    Dim le = TryCast(ex, SqliteException)
    If se IsNot Nothing Then
      num = se.Number
    ElseIf le IsNot Nothing Then
      MapSqlite(le, msg, num)
    ElseIf Not TypeOf ex Is InvalidCastException AndAlso Not TypeOf ex Is FormatException AndAlso Not TypeOf ex Is OverflowException Then
      msg = ex.GetType().Name & ": " & ex.Message
    End If
    Console.Error.WriteLine("[sql error " & num & "] " & msg & vbLf & "  in: " & If(sql, "").Replace(vbLf, " ").Replace(vbCr, ""))
    If Cfg.Verbose Then Console.Error.WriteLine(ex.ToString())
    Out?.ErrorToken(msg, num)
  End Sub

  Shared Sub MapSqlite(le As SqliteException, ByRef msg As String, ByRef num As Integer)
    Dim m = le.Message
    Dim i = m.IndexOf("'")
    If m.StartsWith("SQLite Error") AndAlso i > 0 AndAlso m.EndsWith("'.") Then m = m.Substring(i + 1, m.Length - i - 3)
    msg = m : num = 50000
    If m.StartsWith("no such table: ") Then
      msg = "Invalid object name '" & m.Substring(15).Replace("main.", "").Replace("temp.", "") & "'." : num = 208
    ElseIf m.StartsWith("no such column: ") Then
      msg = "Invalid column name '" & m.Substring(16) & "'." : num = 207
    ElseIf m.StartsWith("UNIQUE constraint failed") Then
      ' Every SQLite unique failure becomes 2627 here, including one on a unique index, for which
      ' SQL Server reports 2601 with a different message.
      msg = "Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key (" & m.Substring(25) & ")." : num = 2627
    ElseIf m.StartsWith("NOT NULL constraint failed: ") Then
      Dim p = m.Substring(28).Split("."c)
      msg = "Cannot insert the value NULL into column '" & p.Last() & "', table '" & p(0) & "'; column does not allow nulls." : num = 515
    ElseIf m.Contains("syntax error") Then
      msg = "Incorrect syntax: " & m : num = 102
    End If
  End Sub

  Public Sub RunRpc(name As String, ps As List(Of RpcParam), o As TdsOut)
    Out = o
    o.NoCount = NoCount
    SyncFunctions()
    Dim f As New Frame With {.InProc = True, .Depth = 1}
    Dim outs As New List(Of Tuple(Of Integer, RpcParam, Var))
    Try
      If name.ToLowerInvariant() = "sp_executesql" Then
        Dim stmt = ToStr(ps(0).Value)
        For i = 2 To ps.Count - 1
          Dim v = f.Decl(ps(i).Name, ps(i).Type)
          v.Value = Coerce(ps(i).Value, ps(i).Type)
          If ps(i).IsOutput Then outs.Add(Tuple.Create(i, ps(i), v))
        Next
        Dim script = ParseScript(stmt)
        f.Text = stmt
        Try
          For Each b In script.Batches
            For Each st In b.Statements
              If Exec(st, f) = Flow.Return Then Exit For
            Next
          Next
        Finally
          DropFrameTables(f)
        End Try
        For Each x In outs
          o.ReturnValue(x.Item1, x.Item2.Name, x.Item3.Type, x.Item3.Value)
        Next
      Else
        Dim pn = name.Split("."c).Last().Trim("["c, "]"c)
        Dim m = Cat.GetModule(pn)
        If m Is Nothing OrElse m.Kind <> "P" Then Throw New SqlError("Could not find stored procedure '" & name & "'.", 2812)
        Dim args As New List(Of ArgVal)
        For i = 0 To ps.Count - 1
          Dim a As New ArgVal With {.Name = If(ps(i).Name = "", Nothing, ps(i).Name), .Value = ps(i).Value, .Type = ps(i).Type}
          If ps(i).IsOutput Then
            a.OutVar = f.Decl("__out" & i, ps(i).Type)
            outs.Add(Tuple.Create(i, ps(i), a.OutVar))
          End If
          args.Add(a)
        Next
        Dim rc = CallProc(m, args, f)
        o.ReturnStatus(rc)
        For Each x In outs
          o.ReturnValue(x.Item1, x.Item2.Name, x.Item3.Type, x.Item3.Value)
        Next
      End If
    Catch ex As Exception
      ReportError(ex, name)
    End Try
    o.Done(&HFE, If(o.HasError, 2, 0), 0, 0)
  End Sub

  ' Runs schema scripts (GO-separated batches); errors are printed and the next batch goes on.
  Public Function RunScript(text As String, file As String) As Integer
    Dim errors = 0
    Out = New TdsOut()
    Dim script As TSqlScript
    Try
      script = ParseScript(text)
    Catch ex As Exception
      Console.Error.WriteLine(file & ": " & ex.Message)
      Return 1
    End Try
    For Each b In script.Batches
      Dim f As New Frame With {.Text = text}
      Try
        For Each st In b.Statements
          Out = New TdsOut()
          If Exec(st, f) = Flow.Return Then Exit For
        Next
      Catch ex As Exception
        errors += 1
        Dim m = ex.Message, n = 0
        If TypeOf ex Is SqliteException Then MapSqlite(DirectCast(ex, SqliteException), m, n)
        Console.Error.WriteLine(file & " line " & b.StartLine & ": " & m)
        If Cfg.Verbose Then Console.Error.WriteLine(ex.ToString())
      Finally
        DropFrameTables(f)
      End Try
      SyncFunctions()
    Next
    Return errors
  End Function

  Sub DropFrameTables(f As Frame)
    For Each t In f.TempTables
      Try
        Exec0("DROP TABLE IF EXISTS temp." & Tr.Q(t))
      Catch
      End Try
      TempTables.Remove(t)
    Next
    f.TempTables.Clear()
  End Sub

  ' ---- SQLite helpers
  Function ParamValue(p As String, f As Frame) As Object
    Select Case p
      Case "@g_rowcount" : Return f.RowCount
      Case "@g_scopeid" : Return f.ScopeIdentity
      Case "@g_identity" : Return LastIdentity
      Case "@g_errmsg" : Return f.ErrMsg
      Case "@g_errnum" : Return f.ErrNum
      Case "@g_trancount" : Return CLng(TranCount)
      Case "@g_fetch" : Return FetchStatus
    End Select
    Dim v As Var = Nothing
    If f.Vars.TryGetValue(p, v) Then Return ToDb(v.Value)
    Throw New SqlError("Must declare the scalar variable """ & p & """.", 137)
  End Function

  Function Cmd(sql As String, tr As Tr, f As Frame) As SqliteCommand
    RunPre(tr, f)
    Dim c = Conn.CreateCommand()
    c.CommandText = sql
    For Each p In tr.Params
      c.Parameters.AddWithValue(p, ParamValue(p, f))
    Next
    If Cfg.Verbose Then Console.Error.WriteLine("  sqlite: " & sql)
    Return c
  End Function

  Function ReadAll(c As SqliteCommand, names As List(Of String)) As List(Of Object())
    Dim rows As New List(Of Object())
    Using c
      Using r = c.ExecuteReader()
        For i = 0 To r.FieldCount - 1
          names?.Add(r.GetName(i))
        Next
        While r.Read()
          Dim row(r.FieldCount - 1) As Object
          r.GetValues(row)
          rows.Add(row)
        End While
      End Using
    End Using
    Return rows
  End Function

  Function NonQuery(sql As String, tr As Tr, f As Frame) As Integer
    Using c = Cmd(sql, tr, f)
      Return c.ExecuteNonQuery()
    End Using
  End Function

  Function Scalar0(sql As String) As Object
    Using c = Conn.CreateCommand()
      c.CommandText = sql
      Return c.ExecuteScalar()
    End Using
  End Function

  ' Fills the result tables of multi-statement table-valued functions used by a statement.
  Sub RunPre(tr As Tr, f As Frame)
    For Each p In tr.Pre
      Exec0("DROP TABLE IF EXISTS temp." & Tr.Q(p.TempName))
      Dim ti = TableFromDef(p.TempName, p.Fn.ReturnTableDef, True, New Tr(Me, f))
      Exec0(ti.Ddl())
      f.TempTables.Add(p.TempName)
      Dim vals As Object() = {}
      If p.Args.Count > 0 Then
        Dim c = Conn.CreateCommand()
        c.CommandText = "SELECT " & String.Join(",", p.Args.Select(Function(a) a.S))
        For Each pn In tr.Params
          c.Parameters.AddWithValue(pn, ParamValue(pn, f))
        Next
        vals = ReadAll(c, Nothing)(0)
      End If
      Dim nf As New Frame With {.IsFunc = True, .InProc = True, .Depth = f.Depth + 1, .Text = p.Fn.Sql}
      BindParams(p.Fn, nf, vals.Select(Function(v) New ArgVal With {.Value = v}).ToList(), f)
      nf.Decl(p.Fn.ReturnVar, "table").Table = ti
      For Each st In p.Fn.Statements
        If Exec(st, nf) = Flow.Return Then Exit For
      Next
    Next
    tr.Pre.Clear()
  End Sub

  ' ---- evaluation
  Function EvalX(x As X, tr As Tr, f As Frame) As Object
    Using c = Cmd("SELECT " & x.S, tr, f)
      Dim v = c.ExecuteScalar()
      Return If(v, DBNull.Value)
    End Using
  End Function
  Public Function Eval(e As ScalarExpression, f As Frame, ByRef t As String) As Object
    Select Case e.GetType().Name
      Case "IntegerLiteral" : t = "int" : Return CLng(DirectCast(e, IntegerLiteral).Value)
      Case "StringLiteral" : t = "nvarchar" : Return DirectCast(e, StringLiteral).Value
      Case "NullLiteral" : t = Nothing : Return DBNull.Value
      Case "VariableReference"
        Dim v = f.GetVar(DirectCast(e, VariableReference).Name)
        If v IsNot Nothing Then t = v.Type : Return v.Value
      Case "ColumnReferenceExpression", "IdentifierLiteral"
        ' bare word argument of EXEC, e.g. EXEC proc DEFAULT / EXEC proc abc
        Dim c = TryCast(e, ColumnReferenceExpression)
        If c IsNot Nothing AndAlso c.MultiPartIdentifier IsNot Nothing AndAlso c.MultiPartIdentifier.Count = 1 Then t = "nvarchar" : Return c.MultiPartIdentifier.Identifiers(0).Value
    End Select
    Dim tr As New Tr(Me, f)
    Dim x = tr.Ex(e)
    t = x.T
    Return EvalX(x, tr, f)
  End Function
  Function EvalBool(b As BooleanExpression, f As Frame) As Boolean
    Dim tr As New Tr(Me, f)
    Dim s = tr.Bool(b)
    Dim v = EvalX(New X("CASE WHEN " & s & " THEN 1 ELSE 0 END", "int"), tr, f)
    Return Not IsNull(v) AndAlso Convert.ToInt64(v) = 1
  End Function

  ' Runs a statement list; a GOTO jumps to its label in this list, or goes up to the list around it.
  Public Function RunList(sts As IList(Of TSqlStatement), f As Frame, Optional inner As Boolean = False) As Flow
    Dim i = 0
    While i < sts.Count
      Dim r As Flow
      Try
        r = Exec(sts(i), f)
      Catch ex As SqliteException When TryDepth = 0 AndAlso ex.Message.Contains("UNIQUE constraint failed")
        ' as SQL Server, a key violation (2627) outside TRY ends only the failing statement: the client gets the error, @@ROWCOUNT is 0 and the batch goes on
        ReportError(ex, f.Text)
        f.RowCount = 0
        r = Flow.Normal
      End Try
      i += 1
      If r = Flow.Goto Then
        Dim k = -1
        For j = 0 To sts.Count - 1
          Dim l = TryCast(sts(j), LabelStatement)
          If l IsNot Nothing AndAlso String.Equals(l.Value.TrimEnd(":"c), f.GotoLabel, StringComparison.OrdinalIgnoreCase) Then k = j
        Next
        If k < 0 Then
          If inner Then Return r
          Throw New SqlError("A GOTO statement references the label '" & f.GotoLabel & "' but the label has not been declared.", 133)
        End If
        i = k + 1
      ElseIf r = Flow.Return OrElse (inner AndAlso r <> Flow.Normal) Then
        Return r
      End If
    End While
    Return Flow.Normal
  End Function

  ' ---- statements
  Public Function Exec(st As TSqlStatement, f As Frame) As Flow
    Dim name = st.GetType().Name
    Select Case name
      Case "BeginEndBlockStatement"
        Return RunList(DirectCast(st, BeginEndBlockStatement).StatementList.Statements, f, True)
      Case "IfStatement"
        Dim i = DirectCast(st, IfStatement)
        If EvalBool(i.Predicate, f) Then
          Return Exec(i.ThenStatement, f)
        ElseIf i.ElseStatement IsNot Nothing Then
          Return Exec(i.ElseStatement, f)
        End If
      Case "WhileStatement"
        Dim w = DirectCast(st, WhileStatement)
        Dim guard = 0
        While EvalBool(w.Predicate, f)
          guard += 1
          ' The 1,000,000-pass cap belongs to this stub; SQL Server lets a WHILE loop run without
          ' limit.
          If guard > 1000000 Then Throw New SqlError("WHILE loop ran too long.", 50000)
          Dim r = Exec(w.Statement, f)
          If r = Flow.Break Then Exit While
          If r = Flow.Return OrElse r = Flow.Goto Then Return r
        End While
      Case "GoToStatement"
        f.GotoLabel = DirectCast(st, GoToStatement).LabelName.Value
        Return Flow.Goto
      Case "LabelStatement"
      Case "BreakStatement" : Return Flow.Break
      Case "ContinueStatement" : Return Flow.Continue
      Case "ReturnStatement"
        Dim r = DirectCast(st, ReturnStatement)
        If r.Expression IsNot Nothing Then
          Dim t As String = Nothing
          f.ReturnValue = Eval(r.Expression, f, t)
        End If
        Return Flow.Return
      Case "DeclareVariableStatement"
        For Each d In DirectCast(st, DeclareVariableStatement).Declarations
          Dim tt = Tr.TypeText(d.DataType)
          Dim v = f.Decl(d.VariableName.Value, tt)
          If d.Value IsNot Nothing Then
            Dim t As String = Nothing
            v.Value = Coerce(Eval(d.Value, f, t), tt, 0, t)
          End If
        Next
      Case "DeclareTableVariableStatement"
        Dim body = DirectCast(st, DeclareTableVariableStatement).Body
        TvCounter += 1
        Dim tn = "__tv_" & body.VariableName.Value.TrimStart("@"c) & "_" & TvCounter
        Dim ti = TableFromDef(tn, body.Definition, True, New Tr(Me, f))
        Exec0(ti.Ddl())
        f.TempTables.Add(tn)
        f.Decl(body.VariableName.Value, "table").Table = ti
      Case "SetVariableStatement"
        Dim sv = DirectCast(st, SetVariableStatement)
        If sv.Expression Is Nothing Then Throw New SqlError("The SQL Server stand-in does not support this SET form.", 50001)
        Dim v = f.GetVar(sv.Variable.Name)
        If v Is Nothing Then Throw New SqlError("Must declare the scalar variable """ & sv.Variable.Name & """.", 137)
        Dim t As String = Nothing
        Dim val As Object
        If sv.AssignmentKind = AssignmentKind.Equals Then
          val = Eval(sv.Expression, f, t)
        Else
          Dim tr As New Tr(Me, f)
          Dim x = Tr.CompoundAssign(tr.Ex(New VariableReference With {.Name = sv.Variable.Name}), sv.AssignmentKind, tr.Ex(sv.Expression))
          val = EvalX(x, tr, f) : t = x.T
        End If
        v.Value = Coerce(val, v.Type, 0, t)
        f.RowCount = 1
      Case "SelectStatement" : DoSelect(DirectCast(st, SelectStatement), f)
      Case "InsertStatement"
        Dim s = DirectCast(st, InsertStatement)
        DoInsert(s.InsertSpecification, f, s.WithCtesAndXmlNamespaces)
      Case "UpdateStatement"
        Dim s = DirectCast(st, UpdateStatement)
        DoUpdate(s.UpdateSpecification, f, s.WithCtesAndXmlNamespaces)
      Case "DeleteStatement"
        Dim s = DirectCast(st, DeleteStatement)
        DoDelete(s.DeleteSpecification, f, s.WithCtesAndXmlNamespaces)
      Case "ExecuteStatement" : DoExecute(DirectCast(st, ExecuteStatement), f)
      Case "CreateTableStatement" : DoCreateTable(DirectCast(st, CreateTableStatement), f)
      Case "CreateViewStatement", "AlterViewStatement", "CreateOrAlterViewStatement" : DoCreateView(DirectCast(st, ViewStatementBody), f)
      Case "CreateProcedureStatement", "AlterProcedureStatement", "CreateOrAlterProcedureStatement",
            "CreateFunctionStatement", "AlterFunctionStatement", "CreateOrAlterFunctionStatement"
        Dim m = ModuleInfo.FromSql(f.Text.Substring(st.StartOffset, st.FragmentLength))
        Cat.SaveModule(Conn, m)
        SyncFunctions()
      Case "CreateIndexStatement"
        Dim ci = DirectCast(st, CreateIndexStatement)
        Dim tn = Tr.ObjName(ci.OnName)
        Dim ti = FindTable(tn)
        ' The index is named after the table and the index and created with IF NOT EXISTS, so
        ' creating an index that already exists is silently skipped, where SQL Server raises an
        ' error. Column sort order, INCLUDE columns and a filter are not carried over.
        Exec0("CREATE " & If(ci.Unique, "UNIQUE ", "") & "INDEX IF NOT EXISTS " & Tr.Q(tn & "_" & ci.Name.Value) & " ON " & Tr.Q(If(ti?.Name, tn)) & " (" &
            String.Join(",", ci.Columns.Select(Function(c) Tr.Q(c.Column.MultiPartIdentifier.Identifiers.Last().Value))) & ")")
      Case "AlterTableAddTableElementStatement" : DoAlterAdd(DirectCast(st, AlterTableAddTableElementStatement), f)
      Case "DropTableStatement", "DropViewStatement", "DropProcedureStatement", "DropFunctionStatement"
        Dim d = DirectCast(st, DropObjectsStatement)
        For Each o In d.Objects
          Dim n = Tr.ObjName(o)
          If n.StartsWith("#") Then
            If TempTables.Remove(n) Then
              Exec0("DROP TABLE IF EXISTS temp." & Tr.Q(n))
            ElseIf Not d.IsIfExists Then
              Throw New SqlError("Cannot drop the table '" & n & "', because it does not exist or you do not have permission.", 3701)
            End If
            Continue For
          End If
          Dim ti = Cat.GetTable(n)
          If ti Is Nothing AndAlso Cat.GetModule(n) Is Nothing Then
            If d.IsIfExists Then Continue For
            Throw New SqlError("Cannot drop '" & n & "', because it does not exist or you do not have permission.", 3701)
          End If
          If ti IsNot Nothing Then Exec0("DROP " & If(ti.IsView, "VIEW", "TABLE") & " IF EXISTS " & Tr.Q(ti.Name))
          Cat.Remove(Conn, n)
        Next
      Case "TruncateTableStatement"
        Dim n = Tr.ObjName(DirectCast(st, TruncateTableStatement).TableName)
        Dim ti = FindTable(n)
        If ti Is Nothing Then Throw New SqlError("Invalid object name '" & n & "'.", 208)
        Exec0("DELETE FROM " & Tr.Q(ti.Name))
        ' Deleting the sqlite_sequence row makes the next identity 1, so a table created with
        ' another seed loses it. SQL Server's TRUNCATE restarts the identity at its seed.
        Exec0("DELETE FROM sqlite_sequence WHERE name = " & Tr.Lit(ti.Name))
      Case "PredicateSetStatement"
        Dim ps = DirectCast(st, PredicateSetStatement)
        ' Only NOCOUNT is acted on; other ON/OFF options such as ANSI_NULLS are accepted and
        ' ignored.
        If (ps.Options And SetOptions.NoCount) <> 0 Then NoCount = ps.IsOn : If Out IsNot Nothing Then Out.NoCount = NoCount
      Case "BeginTransactionStatement"
        If TranCount = 0 Then Exec0("BEGIN")
        TranCount += 1
      Case "CommitTransactionStatement"
        ' A COMMIT with no open transaction just leaves the count at 0; SQL Server raises error
        ' 3902 there.
        If TranCount = 1 Then Exec0("COMMIT")
        TranCount = Math.Max(0, TranCount - 1)
      Case "RollbackTransactionStatement"
        ' Every ROLLBACK undoes the whole transaction, including one that names a savepoint, since
        ' SAVE TRANSACTION is ignored below. In SQL Server, rolling back to a savepoint keeps the
        ' transaction open.
        If TranCount > 0 Then Exec0("ROLLBACK")
        TranCount = 0
      Case "DeclareCursorStatement"
        Dim dc = DirectCast(st, DeclareCursorStatement)
        Cursors(dc.Name.Value) = Tuple.Create(dc.CursorDefinition.Select, New List(Of Object()), New Integer() {0})
      Case "OpenCursorStatement"
        Dim c = Cursor(DirectCast(st, OpenCursorStatement).Cursor)
        Dim tr As New Tr(Me, f)
        Dim sql = tr.Query(c.Item1.QueryExpression, New List(Of ColMeta), False)
        c.Item2.Clear() : c.Item2.AddRange(ReadAll(Cmd(sql, tr, f), Nothing)) : c.Item3(0) = 0
      Case "FetchCursorStatement"
        ' Each FETCH takes the next row whatever direction it names (PRIOR, FIRST, ABSOLUTE and so
        ' on). CLOSE does nothing here, so fetching from a closed cursor still returns rows,
        ' whereas SQL Server honours the direction and raises an error for a closed cursor.
        Dim fc = DirectCast(st, FetchCursorStatement)
        Dim c = Cursor(fc.Cursor)
        If c.Item3(0) >= c.Item2.Count Then
          FetchStatus = -1
        Else
          Dim row = c.Item2(c.Item3(0))
          c.Item3(0) += 1
          FetchStatus = 0
          For i = 0 To fc.IntoVariables.Count - 1
            Dim v = f.GetVar(fc.IntoVariables(i).Name)
            If v Is Nothing Then Throw New SqlError("Must declare the scalar variable """ & fc.IntoVariables(i).Name & """.", 137)
            v.Value = Coerce(row(i), v.Type)
          Next
        End If
      Case "CloseCursorStatement"
      Case "DeallocateCursorStatement"
        Cursors.Remove(DirectCast(st, DeallocateCursorStatement).Cursor.Name.Value)
      ' SAVE TRANSACTION, USE, WAITFOR, SET command forms and CHECKPOINT are accepted and do
      ' nothing; a WAITFOR DELAY does not wait.
      Case "SaveTransactionStatement", "UseStatement", "WaitForStatement", "SetCommandStatement", "CheckpointStatement"
      Case "PrintStatement"
        Dim t As String = Nothing
        Dim v = Eval(DirectCast(st, PrintStatement).Expression, f, t)
        If Not f.IsFunc Then Out?.ErrorToken(ToStr(v, t), 0, 1, 0)
      Case "RaiseErrorStatement"
        Dim r = DirectCast(st, RaiseErrorStatement)
        Dim t As String = Nothing
        ' The first parameter is always used as message text; a numeric message id is not looked
        ' up in sys.messages as SQL Server does.
        Dim msg = ToStr(Eval(r.FirstParameter, f, t))
        Dim sev = CInt(ToLng(Eval(r.SecondParameter, f, t)))
        ' Each placeholder is taken as % plus one character and replaced by the argument's text.
        ' Width and precision forms such as %5d or %-10s, and the %% escape, are not handled as
        ' SQL Server handles them.
        For Each a In r.OptionalParameters
          Dim k = msg.IndexOf("%"c)
          If k < 0 OrElse k + 1 >= msg.Length Then Exit For
          msg = msg.Substring(0, k) & ToStr(Eval(a, f, t)) & msg.Substring(k + 2)
        Next
        ' Severity above 10 throws, which ends the batch unless a TRY is open. In SQL Server,
        ' RAISERROR outside TRY reports the error and the next statement still runs.
        If sev > 10 Then Throw New SqlError(msg, 50000)
        If Not f.IsFunc Then Out?.ErrorToken(msg, 50000, 1, sev)
      Case "ThrowStatement"
        Dim th = DirectCast(st, ThrowStatement)
        Dim t As String = Nothing
        If th.Message Is Nothing Then Throw New SqlError(ToStr(f.ErrMsg), CInt(ToLng(If(IsNull(f.ErrNum), 50000L, f.ErrNum))))
        Throw New SqlError(ToStr(Eval(th.Message, f, t)), CInt(ToLng(Eval(th.ErrorNumber, f, t))))
      Case "TryCatchStatement"
        Dim tc = DirectCast(st, TryCatchStatement)
        Try
          TryDepth += 1
          Try
            For Each s In tc.TryStatements.Statements
              Dim r = Exec(s, f)
              If r <> Flow.Normal Then Return r
            Next
          Finally
            TryDepth -= 1
          End Try
        Catch ex As Exception When TypeOf ex Is SqlError OrElse TypeOf ex Is SqliteException
          ' Only SqlError and SqliteException reach CATCH. Conversion errors such as
          ' InvalidCastException, FormatException or OverflowException leave the TRY block and end
          ' the batch, where SQL Server would run the CATCH block.
          Dim m = ex.Message, n = 50000
          If TypeOf ex Is SqlError Then n = DirectCast(ex, SqlError).Number
          If TypeOf ex Is SqliteException Then MapSqlite(DirectCast(ex, SqliteException), m, n)
          f.ErrMsg = m : f.ErrNum = CLng(n)
          For Each s In tc.CatchStatements.Statements
            Dim r = Exec(s, f)
            If r <> Flow.Normal Then Return r
          Next
        End Try
      Case Else
        ' Any other SET statement is accepted with no effect, including SET IDENTITY_INSERT.
        ' SQLite stores an explicit value for an identity column in every case, where SQL Server
        ' rejects one while IDENTITY_INSERT is OFF.
        If name.StartsWith("Set") AndAlso name.EndsWith("Statement") Then Return Flow.Normal
        Throw New SqlError("The SQL Server stand-in does not support " & name & ".", 50001)
    End Select
    Return Flow.Normal
  End Function

  Function Cursor(id As CursorId) As Tuple(Of SelectStatement, List(Of Object()), Integer())
    Dim c As Tuple(Of SelectStatement, List(Of Object()), Integer()) = Nothing
    If Not Cursors.TryGetValue(id.Name.Value, c) Then Throw New SqlError("A cursor with the name '" & id.Name.Value & "' does not exist.", 16916)
    Return c
  End Function

  Sub SendResult(cols As List(Of ColMeta), rows As List(Of Object()), f As Frame)
    If f.IsFunc Then Return
    Out?.Result(cols, rows)
    Out?.StatementDone(rows.Count, &HC1, f.InProc)
  End Sub
  Sub SendCount(n As Long, curCmd As Integer, f As Frame)
    If f.IsFunc Then Return
    Out?.StatementDone(n, curCmd, f.InProc)
  End Sub

  Sub DoSelect(ss As SelectStatement, f As Frame)
    Dim tr As New Tr(Me, f)
    Dim cols As New List(Of ColMeta), assign As New List(Of String)
    Dim sql = tr.WithClause(ss.WithCtesAndXmlNamespaces) & tr.Query(ss.QueryExpression, cols, False, assign)
    If ss.Into IsNot Nothing Then
      Dim n = Tr.ObjName(ss.Into)
      Dim ti As New TableInfo With {.Name = n, .Temp = n.StartsWith("#")}
      For Each c In cols
        ' An unnamed column gets the name Column plus its position here; SQL Server rejects SELECT
        ' INTO when a column has no name.
        ti.Cols.Add(New ColInfo With {.Name = If(c.Name = "", "Column" & ti.Cols.Count, c.Name), .Type = c.Type})
      Next
      Exec0(ti.Ddl())
      RegisterTable(ti, f)
      Dim k = NonQuery("INSERT INTO " & Tr.Q(n) & " " & sql, tr, f)
      f.RowCount = k
      SendCount(k, &HC3, f)
      Return
    End If
    If assign.Count > 0 AndAlso assign.Any(Function(a) tr.Params.Contains(Tr.PName(a))) Then
      tr = New Tr(Me, f) With {.AccVars = New HashSet(Of String)(assign.Select(Function(a) Tr.PName(a)))}
      sql = tr.WithClause(ss.WithCtesAndXmlNamespaces) & tr.Query(ss.QueryExpression, New List(Of ColMeta), False, New List(Of String))
      Dim saved = AccFrame
      AccFrame = f
      Try
        f.RowCount = ReadAll(Cmd(sql, tr, f), Nothing).Count
      Finally
        AccFrame = saved
      End Try
      Return
    End If
    Dim names As New List(Of String)
    Dim rows = ReadAll(Cmd(sql, tr, f), names)
    f.RowCount = rows.Count
    If assign.Count > 0 Then
      If rows.Count > 0 Then
        Dim last = rows(rows.Count - 1)
        For i = 0 To assign.Count - 1
          Dim v = f.GetVar(assign(i))
          v.Value = Coerce(last(i), v.Type, 0, cols(i).Type)
        Next
      End If
      Return
    End If
    If cols.Count <> names.Count OrElse cols.Any(Function(c) c.Name = "*") Then
      cols = names.Select(Function(n) New ColMeta(n, Nothing)).ToList()
    End If
    SendResult(cols, rows, f)
  End Sub

  Sub RegisterTable(ti As TableInfo, f As Frame)
    If ti.Temp Then
      TempTables(ti.Name) = ti
      ' a #table made inside a procedure goes away when the procedure ends
      If f.Depth > 0 Then f.TempTables.Add(ti.Name)
    Else
      Cat.SaveTable(Conn, ti)
    End If
  End Sub

  ' Table named by an INSERT/UPDATE/DELETE target.
  Function TargetTable(t As TableReference, f As Frame, ByRef als As String) As TableInfo
    Dim nt = TryCast(t, NamedTableReference)
    If nt IsNot Nothing Then
      als = If(nt.Alias?.Value, Tr.ObjName(nt.SchemaObject))
      Dim ti = FindTable(Tr.ObjName(nt.SchemaObject))
      Return ti
    End If
    Dim vt = TryCast(t, VariableTableReference)
    If vt IsNot Nothing Then
      als = If(vt.Alias?.Value, vt.Variable.Name)
      Dim v = f.GetVar(vt.Variable.Name)
      If v Is Nothing OrElse v.Table Is Nothing Then Throw New SqlError("Must declare the table variable """ & vt.Variable.Name & """.", 1087)
      Return v.Table
    End If
    Throw New SqlError("The SQL Server stand-in does not support this DML target.", 50001)
  End Function
  Sub DoInsert(ins As InsertSpecification, f As Frame, w As WithCtesAndXmlNamespaces)
    Dim tr As New Tr(Me, f)
    Dim als As String = Nothing
    Dim ti = TargetTable(ins.Target, f, als)
    If ti Is Nothing Then Throw New SqlError("Invalid object name '" & als & "'.", 208)
    Dim target = ti
    Dim colNames As List(Of String)
    If ins.Columns IsNot Nothing AndAlso ins.Columns.Count > 0 Then
      colNames = ins.Columns.Select(Function(c) c.MultiPartIdentifier.Identifiers.Last().Value).ToList()
    Else
      colNames = ti.Cols.Where(Function(c) Not c.Identity AndAlso c.ComputedSql Is Nothing).Select(Function(c) c.Name).ToList()
    End If
    If ti.IsView Then
      Dim vb = ViewBase(ti, colNames)
      target = vb.Item1
      colNames = colNames.Select(Function(c) vb.Item2(c)).ToList()
    End If
    Dim types = colNames.Select(Function(c)
      Dim ci = target.Col(c)
      If ci Is Nothing Then Throw New SqlError("Invalid column name '" & c & "'.", 207)
      Return ci.Type
    End Function).ToList()
    Dim withSql = tr.WithClause(w)
    Dim src As String
    Select Case ins.InsertSource.GetType().Name
      Case "ValuesInsertSource"
        Dim vs = DirectCast(ins.InsertSource, ValuesInsertSource)
        If vs.IsDefaultValues Then
          src = "DEFAULT VALUES"
        Else
          Dim rowsSql As New List(Of String)
          Dim keep = Enumerable.Range(0, colNames.Count).ToList()
          If vs.RowValues.Count = 1 Then keep = keep.Where(Function(i) Not TypeOf vs.RowValues(0).ColumnValues(i) Is DefaultLiteral).ToList()
          For Each rv In vs.RowValues
            If rv.ColumnValues.Count <> colNames.Count Then Throw New SqlError("There are fewer columns in the INSERT statement than values specified in the VALUES clause, or the reverse.", 109)
            rowsSql.Add("(" & String.Join(", ", keep.Select(Function(i)
              If TypeOf rv.ColumnValues(i) Is DefaultLiteral Then Return If(target.Col(colNames(i)).DefaultSql, "NULL")
              Return Tr.CoerceSql(tr.Ex(rv.ColumnValues(i)), types(i))
            End Function)) & ")")
          Next
          colNames = keep.Select(Function(i) colNames(i)).ToList()
          src = If(colNames.Count = 0, "DEFAULT VALUES", "VALUES " & String.Join(", ", rowsSql))
        End If
      Case "SelectInsertSource"
        Dim qc As New List(Of ColMeta)
        Dim inner = tr.Query(DirectCast(ins.InsertSource, SelectInsertSource).Select, qc, True)
        src = inner
        If qc.Count = types.Count Then
          Dim nm = Enumerable.Range(0, qc.Count).Select(Function(i) "c" & i).ToList()
          Dim conv = Enumerable.Range(0, qc.Count).Select(Function(i) Tr.CoerceSql(New X(nm(i), qc(i).Type), types(i))).ToList()
          If Enumerable.Range(0, conv.Count).Any(Function(i) conv(i) <> nm(i)) Then
            src = "WITH __s(" & String.Join(",", nm) & ") AS (" & inner & ") SELECT " & String.Join(", ", conv) & " FROM __s"
          End If
        End If
      Case Else
        Throw New SqlError("The SQL Server stand-in does not support this INSERT source.", 50001)
    End Select
    Dim sql = withSql & "INSERT INTO " & Tr.Q(target.Name) & If(colNames.Count > 0 AndAlso src <> "DEFAULT VALUES", " (" & String.Join(", ", colNames.Select(Function(c) Tr.Q(c))) & ") ", " ") & src
    Dim n = NonQuery(sql, tr, f)
    AfterInsert(target, n, f)
  End Sub

  Sub AfterInsert(ti As TableInfo, n As Integer, f As Frame)
    If ti.IdentityCol IsNot Nothing AndAlso n > 0 Then
      Dim id = Scalar0("SELECT last_insert_rowid()")
      f.ScopeIdentity = id : LastIdentity = id
    End If
    f.RowCount = n
    SendCount(n, &HC3, f)
  End Sub

  ' For a view over one base table column set: the base table and view column -> base column map.
  Function ViewBase(v As TableInfo, cols As IEnumerable(Of String), Optional ByRef baseAlias As String = Nothing) As Tuple(Of TableInfo, Dictionary(Of String, String))
    Dim cv = TryCast(ParseScript(v.Sql).Batches(0).Statements(0), ViewStatementBody)
    Dim qs = TryCast(cv?.SelectStatement.QueryExpression, QuerySpecification)
    If qs Is Nothing Then Throw New SqlError("View '" & v.Name & "' is not updatable.", 4405)
    ' sources of the view's FROM: als -> table
    Dim srcs As New List(Of Tuple(Of String, TableInfo))
    Dim walk As Action(Of TableReference) = Nothing
    walk = Sub(t As TableReference)
      Dim nt = TryCast(t, NamedTableReference)
      If nt IsNot Nothing Then srcs.Add(Tuple.Create(If(nt.Alias?.Value, Tr.ObjName(nt.SchemaObject)), FindTable(Tr.ObjName(nt.SchemaObject))))
      Dim j = TryCast(t, JoinTableReference)
      If j IsNot Nothing Then walk(j.FirstTableReference) : walk(j.SecondTableReference)
      Dim jp = TryCast(t, JoinParenthesisTableReference)
      If jp IsNot Nothing Then walk(jp.Join)
    End Sub
    For Each t In qs.FromClause.TableReferences
      walk(t)
    Next
    Dim map As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Dim baseSrc As Tuple(Of String, TableInfo) = Nothing
    For Each c In cols
      Dim found = False
      For Each el In qs.SelectElements.OfType(Of SelectScalarExpression)()
        Dim cr = TryCast(el.Expression, ColumnReferenceExpression)
        If cr Is Nothing OrElse cr.MultiPartIdentifier Is Nothing Then Continue For
        Dim ids = cr.MultiPartIdentifier.Identifiers
        Dim outName = If(el.ColumnName?.Value, ids.Last().Value)
        If Not String.Equals(outName, c, StringComparison.OrdinalIgnoreCase) Then Continue For
        Dim s As Tuple(Of String, TableInfo)
        If ids.Count >= 2 Then
          s = srcs.FirstOrDefault(Function(k) String.Equals(k.Item1, ids(ids.Count - 2).Value, StringComparison.OrdinalIgnoreCase))
        Else
          s = srcs.FirstOrDefault(Function(k) k.Item2 IsNot Nothing AndAlso k.Item2.Col(ids.Last().Value) IsNot Nothing)
        End If
        If s Is Nothing OrElse s.Item2 Is Nothing OrElse (baseSrc IsNot Nothing AndAlso baseSrc.Item1 <> s.Item1) Then Throw New SqlError("View or function '" & v.Name & "' is not updatable because the modification affects multiple base tables.", 4405)
        baseSrc = s : map(c) = ids.Last().Value : found = True
        Exit For
      Next
      If Not found Then Throw New SqlError("Invalid column name '" & c & "'.", 207)
    Next
    If baseSrc Is Nothing Then
      baseSrc = srcs.FirstOrDefault(Function(k) k.Item2 IsNot Nothing)
      If baseSrc Is Nothing Then Throw New SqlError("View '" & v.Name & "' is not updatable.", 4405)
    End If
    baseAlias = baseSrc.Item1
    Return Tuple.Create(baseSrc.Item2, map)
  End Function

  ' FROM text for UPDATE/DELETE; views named in it become derived tables carrying the base row id as __rid.
  Function DmlFrom(tr As Tr, fc As FromClause, target As TableReference, viewName As String, baseAlias As String) As String
    Dim refs As IList(Of TableReference) = If(fc IsNot Nothing, fc.TableReferences, New List(Of TableReference) From {target})
    tr.ViewRowid = viewName : tr.ViewRowidAlias = baseAlias
    Try
      Return String.Join(", ", refs.Select(Function(t) tr.TableRef(t)))
    Finally
      tr.ViewRowid = Nothing
    End Try
  End Function

  Sub DoUpdate(us As UpdateSpecification, f As Frame, w As WithCtesAndXmlNamespaces)
    If us.TopRowFilter IsNot Nothing OrElse us.OutputClause IsNot Nothing Then Throw New SqlError("The SQL Server stand-in does not support UPDATE TOP/OUTPUT.", 50001)
    Dim tr As New Tr(Me, f)
    Dim withSql = tr.WithClause(w)
    Dim als As String = Nothing
    Dim ti = TargetTable(us.Target, f, als)
    Dim setCols = us.SetClauses.Select(Function(sc)
      Dim a = TryCast(sc, AssignmentSetClause)
      If a Is Nothing OrElse a.Column Is Nothing Then Throw New SqlError("The SQL Server stand-in does not support this SET clause.", 50001)
      Return a.Column.MultiPartIdentifier.Identifiers.Last().Value
    End Function).ToList()
    Dim sql As String
    Dim sets As Func(Of TableInfo, Dictionary(Of String, String), String) =
        Function(tbl, map) String.Join(", ", us.SetClauses.Cast(Of AssignmentSetClause)().Select(Function(a, i)
      Dim cn = If(map IsNot Nothing, map(setCols(i)), setCols(i))
      Dim ci = tbl.Col(cn)
      If ci Is Nothing Then Throw New SqlError("Invalid column name '" & cn & "'.", 207)
      Dim x = tr.Ex(a.NewValue)
      If a.AssignmentKind <> AssignmentKind.Equals Then x = Tr.CompoundAssign(New X(Tr.Q(ci.Name), ci.Type), a.AssignmentKind, x)
      Return Tr.Q(ci.Name) & " = " & Tr.CoerceSql(x, ci.Type)
    End Function))
    If us.FromClause Is Nothing AndAlso ti IsNot Nothing AndAlso Not ti.IsView Then
      tr.AddSrc(New Src With {.Key = als, .Qual = ti.Name, .Cols = ti.Meta(), .Table = ti})
      sql = withSql & "UPDATE " & Tr.Q(ti.Name) & " SET " & sets(ti, Nothing) & If(us.WhereClause IsNot Nothing, " WHERE " & tr.Bool(us.WhereClause.SearchCondition), "")
    Else
      Dim src As Src = Nothing
      Dim baseT As TableInfo = Nothing, map As Dictionary(Of String, String) = Nothing, baseAlias As String = Nothing
      ' find the target among the FROM sources (by als or table name)
      Dim tname = If(TryCast(us.Target, NamedTableReference) IsNot Nothing, Tr.ObjName(DirectCast(us.Target, NamedTableReference).SchemaObject), als)
      Dim tview As TableInfo = If(ti IsNot Nothing AndAlso ti.IsView, ti, Nothing)
      If tview Is Nothing AndAlso ti Is Nothing Then
        ' target is an als: look it up in the FROM clause before translating
        tview = AliasTable(us.FromClause, tname)
        If tview IsNot Nothing AndAlso Not tview.IsView Then tview = Nothing
      End If
      If tview IsNot Nothing Then
        Dim vb = ViewBase(tview, setCols, baseAlias)
        baseT = vb.Item1 : map = vb.Item2
      End If
      Dim fromSql = DmlFrom(tr, us.FromClause, us.Target, tview?.Name, baseAlias)
      src = tr.FindSrcPublic(tname)
      If src Is Nothing AndAlso ti IsNot Nothing AndAlso Not ti.IsView Then
        ' target not named in FROM: join it in
        src = New Src With {.Key = tname, .Qual = tname, .Cols = ti.Meta(), .Table = ti}
        tr.AddSrc(src) : fromSql &= ", " & Tr.Q(ti.Name) & " AS " & Tr.Q(tname)
      End If
      If src Is Nothing OrElse src.Table Is Nothing Then Throw New SqlError("Invalid object name '" & tname & "'.", 208)
      If baseT Is Nothing Then baseT = src.Table
      Dim rid = If(tview IsNot Nothing, Tr.Q(src.Qual) & ".[__rid]", Tr.Q(src.Qual) & ".rowid")
      Dim setSql = sets(baseT, map)
      Dim where = If(us.WhereClause IsNot Nothing, " AND " & tr.Bool(us.WhereClause.SearchCondition), "")
      sql = withSql & "UPDATE " & Tr.Q(baseT.Name) & " AS [__u] SET " & setSql & " FROM " & fromSql & " WHERE [__u].rowid = " & rid & where
    End If
    Dim n = NonQuery(sql, tr, f)
    f.RowCount = n
    SendCount(n, &HC5, f)
  End Sub

  Function AliasTable(fc As FromClause, name As String) As TableInfo
    If fc Is Nothing Then Return Nothing
    Dim res As TableInfo = Nothing
    Dim walk As Action(Of TableReference) = Nothing
    walk = Sub(t As TableReference)
      Dim nt = TryCast(t, NamedTableReference)
      If nt IsNot Nothing AndAlso String.Equals(If(nt.Alias?.Value, Tr.ObjName(nt.SchemaObject)), name, StringComparison.OrdinalIgnoreCase) Then res = FindTable(Tr.ObjName(nt.SchemaObject))
      Dim j = TryCast(t, JoinTableReference)
      If j IsNot Nothing Then walk(j.FirstTableReference) : walk(j.SecondTableReference)
      Dim jp = TryCast(t, JoinParenthesisTableReference)
      If jp IsNot Nothing Then walk(jp.Join)
    End Sub
    For Each t In fc.TableReferences
      walk(t)
    Next
    Return res
  End Function

  Sub DoDelete(ds As DeleteSpecification, f As Frame, w As WithCtesAndXmlNamespaces)
    If ds.TopRowFilter IsNot Nothing OrElse ds.OutputClause IsNot Nothing Then Throw New SqlError("The SQL Server stand-in does not support DELETE TOP/OUTPUT.", 50001)
    Dim tr As New Tr(Me, f)
    Dim withSql = tr.WithClause(w)
    Dim als As String = Nothing
    Dim ti = TargetTable(ds.Target, f, als)
    Dim sql As String
    If ds.FromClause Is Nothing AndAlso ti IsNot Nothing AndAlso Not ti.IsView Then
      tr.AddSrc(New Src With {.Key = als, .Qual = ti.Name, .Cols = ti.Meta(), .Table = ti})
      sql = withSql & "DELETE FROM " & Tr.Q(ti.Name) & If(ds.WhereClause IsNot Nothing, " WHERE " & tr.Bool(ds.WhereClause.SearchCondition), "")
    Else
      Dim tname = If(TryCast(ds.Target, NamedTableReference) IsNot Nothing, Tr.ObjName(DirectCast(ds.Target, NamedTableReference).SchemaObject), als)
      Dim tview As TableInfo = If(ti IsNot Nothing AndAlso ti.IsView, ti, Nothing)
      If tview Is Nothing AndAlso ti Is Nothing Then
        tview = AliasTable(ds.FromClause, tname)
        If tview IsNot Nothing AndAlso Not tview.IsView Then tview = Nothing
      End If
      Dim baseT As TableInfo = Nothing, baseAlias As String = Nothing
      If tview IsNot Nothing Then baseT = ViewBase(tview, New String() {}, baseAlias).Item1
      Dim fromSql = DmlFrom(tr, ds.FromClause, ds.Target, tview?.Name, baseAlias)
      Dim src = tr.FindSrcPublic(tname)
      If src Is Nothing AndAlso ti IsNot Nothing AndAlso Not ti.IsView Then
        ' target not named in FROM: join it in
        src = New Src With {.Key = tname, .Qual = tname, .Cols = ti.Meta(), .Table = ti}
        tr.AddSrc(src) : fromSql &= ", " & Tr.Q(ti.Name) & " AS " & Tr.Q(tname)
      End If
      If src Is Nothing OrElse src.Table Is Nothing Then Throw New SqlError("Invalid object name '" & tname & "'.", 208)
      If baseT Is Nothing Then baseT = src.Table
      Dim rid = If(tview IsNot Nothing, Tr.Q(src.Qual) & ".[__rid]", Tr.Q(src.Qual) & ".rowid")
      sql = withSql & "DELETE FROM " & Tr.Q(baseT.Name) & " WHERE rowid IN (SELECT " & rid & " FROM " & fromSql &
          If(ds.WhereClause IsNot Nothing, " WHERE " & tr.Bool(ds.WhereClause.SearchCondition), "") & ")"
    End If
    Dim n = NonQuery(sql, tr, f)
    f.RowCount = n
    SendCount(n, &HC4, f)
  End Sub

  ' ---- EXEC
  Sub DoExecute(es As ExecuteStatement, f As Frame)
    Dim spec = es.ExecuteSpecification
    Dim sl = TryCast(spec.ExecutableEntity, ExecutableStringList)
    If sl IsNot Nothing Then
      Dim t As String = Nothing
      Dim sql = String.Concat(sl.Strings.Select(Function(s) ToStr(Eval(s, f, t))))
      Dim nf As New Frame With {.InProc = f.InProc, .Depth = f.Depth + 1, .IsFunc = f.IsFunc}
      RunNested(sql, nf)
      Return
    End If
    Dim pr = TryCast(spec.ExecutableEntity, ExecutableProcedureReference)
    If pr Is Nothing OrElse pr.ProcedureReference.ProcedureReference Is Nothing Then Throw New SqlError("The SQL Server stand-in does not support this EXEC form.", 50001)
    Dim pname = Tr.ObjName(pr.ProcedureReference.ProcedureReference.Name)
    Dim args As New List(Of ArgVal)
    For Each p In pr.Parameters
      Dim t As String = Nothing
      Dim a As New ArgVal With {.Name = p.Variable?.Name}
      If TypeOf p.ParameterValue Is DefaultLiteral Then
        a.Value = Nothing
      Else
        a.Value = Eval(p.ParameterValue, f, t)
        a.Type = t
      End If
      If p.IsOutput Then
        Dim vr = TryCast(p.ParameterValue, VariableReference)
        If vr IsNot Nothing Then a.OutVar = f.GetVar(vr.Name)
      End If
      args.Add(a)
    Next
    If pname.ToLowerInvariant() = "sp_executesql" Then
      Dim nf As New Frame With {.InProc = True, .Depth = f.Depth + 1}
      Dim ps = args.Skip(2).ToList()
      Dim decl = If(args.Count > 1, ToStr(args(1).Value), "")
      Dim declTypes = ParseParamDecl(decl)
      For i = 0 To ps.Count - 1
        Dim nm = If(ps(i).Name, If(i < declTypes.Count, declTypes(i).Item1, "@p" & i))
        Dim dt = declTypes.FirstOrDefault(Function(d) String.Equals(d.Item1, nm, StringComparison.OrdinalIgnoreCase))
        Dim v = nf.Decl(nm, If(dt?.Item2, ps(i).Type))
        v.Value = Coerce(If(ps(i).Value, DBNull.Value), v.Type)
      Next
      RunNested(ToStr(args(0).Value), nf)
      For i = 0 To ps.Count - 1
        If ps(i).OutVar IsNot Nothing Then
          Dim nm = If(ps(i).Name, If(i < declTypes.Count, declTypes(i).Item1, "@p" & i))
          ps(i).OutVar.Value = Coerce(nf.GetVar(nm).Value, ps(i).OutVar.Type)
        End If
      Next
      Return
    End If
    Dim m = Cat.GetModule(pname)
    If m Is Nothing OrElse m.Kind <> "P" Then
      ' Any unknown procedure whose name starts with sp_ is skipped without error, so system
      ' procedures have no effect here. SQL Server runs them, or raises 2812 when none exists.
      If pname.StartsWith("sp_", StringComparison.OrdinalIgnoreCase) Then Return ' system procedures: nothing to do here
      Throw New SqlError("Could not find stored procedure '" & pname & "'.", 2812)
    End If
    Dim rc = CallProc(m, args, f)
    If spec.Variable IsNot Nothing Then
      Dim v = f.GetVar(spec.Variable.Name)
      If v IsNot Nothing Then v.Value = Coerce(rc, v.Type)
    End If
  End Sub

  Shared Function ParseParamDecl(decl As String) As List(Of Tuple(Of String, String))
    Dim res As New List(Of Tuple(Of String, String))
    If decl.Trim() = "" Then Return res
    Try
      For Each d In ModuleInfo.FromSql("CREATE PROCEDURE __p " & decl & " AS RETURN").Params
        res.Add(Tuple.Create(d.VariableName.Value, Tr.TypeText(d.DataType)))
      Next
    Catch
    End Try
    Return res
  End Function

  Sub RunNested(sql As String, nf As Frame)
    nf.Text = sql
    Try
      For Each b In ParseScript(sql).Batches
        For Each st In b.Statements
          If Exec(st, nf) = Flow.Return Then Exit For
        Next
      Next
    Finally
      DropFrameTables(nf)
    End Try
  End Sub

  Sub BindParams(m As ModuleInfo, nf As Frame, args As List(Of ArgVal), caller As Frame)
    ' A parameter that is not passed keeps its declared default, or NULL when it has none; SQL
    ' Server raises error 201 for a missing parameter with no default.
    For Each p In m.Params
      Dim tt = Tr.TypeText(p.DataType)
      Dim v = nf.Decl(p.VariableName.Value, tt)
      If p.Value IsNot Nothing Then
        Dim t As String = Nothing
        v.Value = Coerce(Eval(p.Value, nf, t), tt, 0, t)
      End If
    Next
    Dim pos = 0
    For Each a In args
      Dim p As ProcedureParameter
      If a.Name IsNot Nothing Then
        p = m.Params.FirstOrDefault(Function(k) String.Equals(k.VariableName.Value, If(a.Name.StartsWith("@"), a.Name, "@" & a.Name), StringComparison.OrdinalIgnoreCase))
        If p Is Nothing Then Throw New SqlError(a.Name & " is not a parameter for procedure " & m.Name & ".", 8145)
      Else
        If pos >= m.Params.Count Then Throw New SqlError("Procedure or function " & m.Name & " has too many arguments specified.", 8144)
        p = m.Params(pos)
      End If
      pos += 1
      If a.Value Is Nothing Then Continue For ' DEFAULT
      Dim v = nf.GetVar(p.VariableName.Value)
      v.Value = Coerce(a.Value, v.Type, 0, a.Type)
    Next
  End Sub

  Public Function CallProc(m As ModuleInfo, args As List(Of ArgVal), f As Frame) As Integer
    If f.Depth > 30 Then Throw New SqlError("Maximum stored procedure nesting level exceeded (limit 32).", 217)
    Dim nf As New Frame With {.InProc = True, .Depth = f.Depth + 1, .IsFunc = f.IsFunc, .Text = m.Sql}
    BindParams(m, nf, args, f)
    Dim savedNoCount = NoCount
    Try
      RunList(m.Statements, nf)
    Finally
      DropFrameTables(nf)
      NoCount = savedNoCount
      If Out IsNot Nothing Then Out.NoCount = NoCount
    End Try
    ' The value is copied back to any argument the caller marked OUTPUT, whether or not the
    ' procedure declares that parameter OUTPUT. SQL Server raises an error when only the caller
    ' marks it.
    For Each a In args.Where(Function(k) k.OutVar IsNot Nothing)
      Dim idx = args.IndexOf(a)
      Dim p = If(a.Name IsNot Nothing, m.Params.FirstOrDefault(Function(k) String.Equals(k.VariableName.Value, If(a.Name.StartsWith("@"), a.Name, "@" & a.Name), StringComparison.OrdinalIgnoreCase)), If(idx < m.Params.Count, m.Params(idx), Nothing))
      If p Is Nothing Then Continue For
      a.OutVar.Value = Coerce(nf.GetVar(p.VariableName.Value).Value, a.OutVar.Type)
    Next
    f.RowCount = nf.RowCount
    Return If(IsNull(nf.ReturnValue), 0, CInt(ToLng(nf.ReturnValue)))
  End Function

  Public Function CallFunc(m As ModuleInfo, a As Object()) As Object
    Dim nf As New Frame With {.InProc = True, .IsFunc = True, .Depth = 1, .Text = m.Sql}
    BindParams(m, nf, a.Select(Function(v) New ArgVal With {.Value = If(v, DBNull.Value)}).ToList(), Nothing)
    Try
      RunList(m.Statements, nf)
    Finally
      DropFrameTables(nf)
    End Try
    Return ToDb(Coerce(If(nf.ReturnValue, DBNull.Value), m.ReturnType))
  End Function

  ' ---- DDL
  Public Shared Function TableFromDef(name As String, def As TableDefinition, temp As Boolean, tr As Tr) As TableInfo
    Dim ti As New TableInfo With {.Name = name, .Temp = temp}
    For Each cd In def.ColumnDefinitions
      Dim c As New ColInfo With {.Name = cd.ColumnIdentifier.Value, .Type = Tr.TypeText(cd.DataType)}
      If cd.ComputedColumnExpression IsNot Nothing Then
        Dim x = tr.Ex(cd.ComputedColumnExpression)
        c.ComputedSql = x.S : c.Type = x.T
      End If
      If cd.IdentityOptions IsNot Nothing Then
        c.Identity = True
        ' Only the seed is read; the increment is ignored, so ids always go up by 1 here, unlike
        ' SQL Server's IDENTITY(seed, increment).
        If cd.IdentityOptions.IdentitySeed IsNot Nothing Then c.Seed = CLng(DirectCast(cd.IdentityOptions.IdentitySeed, Literal).Value)
      End If
      ' Only NOT NULL, PRIMARY KEY and UNIQUE column constraints are kept, and only PRIMARY KEY,
      ' UNIQUE and DEFAULT table constraints below. CHECK and FOREIGN KEY constraints are
      ' therefore not enforced, unlike in SQL Server.
      For Each k In cd.Constraints
        Dim nc = TryCast(k, NullableConstraintDefinition)
        If nc IsNot Nothing AndAlso Not nc.Nullable Then c.NotNull = True
        Dim uc = TryCast(k, UniqueConstraintDefinition)
        If uc IsNot Nothing Then
          If uc.IsPrimaryKey Then c.PK = Not c.Identity Else c.Unique = True
        End If
      Next
      If cd.DefaultConstraint IsNot Nothing AndAlso tr IsNot Nothing Then c.DefaultSql = Tr.CoerceSql(tr.Ex(cd.DefaultConstraint.Expression), c.Type)
      ti.Cols.Add(c)
    Next
    For Each k In def.TableConstraints
      Dim uc = TryCast(k, UniqueConstraintDefinition)
      If uc IsNot Nothing Then
        ti.Constraints.Add(If(uc.IsPrimaryKey, "PRIMARY KEY", "UNIQUE") & " (" & String.Join(", ", uc.Columns.Select(Function(cc) Tr.Q(cc.Column.MultiPartIdentifier.Identifiers.Last().Value))) & ")")
      End If
      Dim dc = TryCast(k, DefaultConstraintDefinition)
      If dc IsNot Nothing AndAlso dc.Column IsNot Nothing AndAlso tr IsNot Nothing Then
        Dim c = ti.Col(dc.Column.Value)
        If c IsNot Nothing Then c.DefaultSql = Tr.CoerceSql(tr.Ex(dc.Expression), c.Type)
      End If
    Next
    Return ti
  End Function

  Sub DoCreateTable(ct As CreateTableStatement, f As Frame)
    Dim name = Tr.ObjName(ct.SchemaObjectName)
    If ct.Definition Is Nothing Then Throw New SqlError("The SQL Server stand-in does not support CREATE TABLE AS SELECT.", 50001)
    Dim temp = name.StartsWith("#")
    If FindTable(name) IsNot Nothing Then Throw New SqlError("There is already an object named '" & name & "' in the database.", 2714)
    Dim ti = TableFromDef(name, ct.Definition, temp, New Tr(Me, f))
    Exec0(ti.Ddl())
    Dim ic = ti.IdentityCol
    If ic IsNot Nothing AndAlso ic.Seed <> 1 Then Exec0("INSERT INTO sqlite_sequence (name, seq) VALUES (" & Tr.Lit(name) & ", " & (ic.Seed - 1) & ")")
    RegisterTable(ti, f)
  End Sub

  Sub DoAlterAdd(st As AlterTableAddTableElementStatement, f As Frame)
    Dim name = Tr.ObjName(st.SchemaObjectName)
    Dim ti = FindTable(name)
    If ti Is Nothing Then Throw New SqlError("Invalid object name '" & name & "'.", 208)
    Dim add = TableFromDef(name, st.Definition, ti.Temp, New Tr(Me, f))
    Dim rebuild = False
    For Each c In add.Cols
      ti.Cols.Add(c)
      Dim one As New TableInfo With {.Name = name}
      one.Cols.Add(c)
      Dim d = one.Ddl()
      ' Each new column goes through SQLite's ADD COLUMN, which rejects a NOT NULL column without
      ' a default even on an empty table. It also rejects a PRIMARY KEY, UNIQUE or identity
      ' column; SQL Server accepts all of these on an empty table.
      Exec0("ALTER TABLE " & Tr.Q(name) & " ADD COLUMN " & d.Substring(d.IndexOf("("c) + 1).TrimEnd(")"c))
    Next
    For Each k In st.Definition.TableConstraints
      Dim dc = TryCast(k, DefaultConstraintDefinition)
      If dc IsNot Nothing AndAlso dc.Column IsNot Nothing Then
        Dim c = ti.Col(dc.Column.Value)
        If c IsNot Nothing Then c.DefaultSql = Tr.CoerceSql(New Tr(Me, f).Ex(dc.Expression), c.Type) : rebuild = True
      End If
      Dim uc = TryCast(k, UniqueConstraintDefinition)
      If uc IsNot Nothing Then
        Dim cols = String.Join(", ", uc.Columns.Select(Function(cc) Tr.Q(cc.Column.MultiPartIdentifier.Identifiers.Last().Value)))
        Dim ident = ti.IdentityCol
        If Not (uc.IsPrimaryKey AndAlso ident IsNot Nothing AndAlso cols = Tr.Q(ident.Name)) Then
          ti.Constraints.Add(If(uc.IsPrimaryKey, "PRIMARY KEY", "UNIQUE") & " (" & cols & ")")
          rebuild = True
        End If
      End If
    Next
    If rebuild Then
      Dim tmp = "__rebuild_" & name
      Dim colList = String.Join(", ", ti.Cols.Where(Function(c) c.ComputedSql Is Nothing).Select(Function(c) Tr.Q(c.Name)))
      Exec0("PRAGMA legacy_alter_table=ON")
      Try
        Exec0("ALTER TABLE " & Tr.Q(name) & " RENAME TO " & Tr.Q(tmp))
        Exec0(ti.Ddl())
        Exec0("INSERT INTO " & Tr.Q(name) & " (" & colList & ") SELECT " & colList & " FROM " & Tr.Q(tmp))
        Exec0("DROP TABLE " & Tr.Q(tmp))
      Finally
        Exec0("PRAGMA legacy_alter_table=OFF")
      End Try
    End If
    RegisterTable(ti, f)
  End Sub

  Sub DoCreateView(vs As ViewStatementBody, f As Frame)
    Dim tr As New Tr(Me, f)
    Dim name = Tr.ObjName(vs.SchemaObjectName)
    Dim cols As New List(Of ColMeta)
    Dim sql = tr.WithClause(vs.SelectStatement.WithCtesAndXmlNamespaces) & tr.Query(vs.SelectStatement.QueryExpression, cols, True)
    If tr.Params.Count > 0 Then Throw New SqlError("Variables are not allowed in a view.", 4121)
    If vs.Columns IsNot Nothing AndAlso vs.Columns.Count > 0 Then
      For i = 0 To Math.Min(cols.Count, vs.Columns.Count) - 1
        cols(i).Name = vs.Columns(i).Value
      Next
    End If
    ' An ALTER VIEW on a view that does not exist creates it here, where SQL Server raises error
    ' 208.
    If Not TypeOf vs Is CreateViewStatement OrElse Cat.GetTable(name) IsNot Nothing Then
      If Cat.GetTable(name) IsNot Nothing AndAlso TypeOf vs Is CreateViewStatement Then Throw New SqlError("There is already an object named '" & name & "' in the database.", 2714)
      Exec0("DROP VIEW IF EXISTS " & Tr.Q(name))
    End If
    Dim known = Not cols.Any(Function(c) c.Name = "*" OrElse c.Name = "")
    Exec0("CREATE VIEW " & Tr.Q(name) & If(known, " (" & String.Join(", ", cols.Select(Function(c) Tr.Q(c.Name))) & ")", "") & " AS " & sql)
    Dim ti As New TableInfo With {.Name = name, .IsView = True, .Sql = f.Text.Substring(vs.StartOffset, vs.FragmentLength)}
    If known Then
      ti.Cols.AddRange(cols.Select(Function(c) New ColInfo With {.Name = c.Name, .Type = c.Type}))
    Else
      For Each r In ReadAll(New SqliteCommand("PRAGMA table_info(" & Tr.Q(name) & ")", Conn), Nothing)
        ti.Cols.Add(New ColInfo With {.Name = ToStr(r(1))})
      Next
    End If
    Cat.SaveTable(Conn, ti)
  End Sub
End Class
