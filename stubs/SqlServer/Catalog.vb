' Stand-in for SQL Server used to run draraVel on this machine: side catalog of T-SQL declared types, views, procedures and functions.
Imports System.IO
Imports Microsoft.Data.Sqlite
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Public Class ColInfo
  Public Name As String
  Public Type As String
  Public Identity As Boolean
  Public Seed As Long = 1
  Public NotNull As Boolean
  Public DefaultSql As String
  Public PK As Boolean
  Public Unique As Boolean
  Public ComputedSql As String
End Class

Public Class TableInfo
  Public Name As String
  Public Cols As New List(Of ColInfo)
  Public Constraints As New List(Of String)
  Public IsView As Boolean
  Public Sql As String
  Public Temp As Boolean
  Public Function Meta() As List(Of ColMeta)
    Return Cols.Select(Function(c) New ColMeta(c.Name, c.Type)).ToList()
  End Function
  Public Function Col(n As String) As ColInfo
    Return Cols.FirstOrDefault(Function(c) String.Equals(c.Name, n, StringComparison.OrdinalIgnoreCase))
  End Function
  <System.Text.Json.Serialization.JsonIgnore>
  Public ReadOnly Property IdentityCol As ColInfo
    Get
      Return Cols.FirstOrDefault(Function(c) c.Identity)
    End Get
  End Property

  ' SQLite DDL for this table.
  Public Function Ddl() As String
    Dim parts As New List(Of String)
    Dim ident = IdentityCol
    For Each c In Cols
      If c.ComputedSql IsNot Nothing Then
        parts.Add(Tr.Q(c.Name) & " AS (" & c.ComputedSql & ")")
        Continue For
      End If
      If c.Identity Then
        ' An identity column always becomes SQLite's INTEGER PRIMARY KEY AUTOINCREMENT, so it is
        ' also the row key and holds 64-bit integers whatever T-SQL type it was declared with. SQL
        ' Server keeps the declared type and lets an identity be a non-key column.
        parts.Add(Tr.Q(c.Name) & " INTEGER PRIMARY KEY AUTOINCREMENT")
        Continue For
      End If
      Dim s = Tr.Q(c.Name) & " " & If(c.Type Is Nothing, "", BaseOf(c.Type).ToUpperInvariant())
      ' NOCASE folds only ASCII letters, so other letters in these columns still compare
      ' case-sensitively, unlike a case-insensitive SQL Server collation.
      If IsStr(c.Type) OrElse IsGuid(c.Type) Then s &= " COLLATE NOCASE"
      If c.NotNull Then s &= " NOT NULL"
      If c.DefaultSql IsNot Nothing Then s &= " DEFAULT (" & c.DefaultSql & ")"
      If c.PK Then s &= If(ident Is Nothing, " PRIMARY KEY", " UNIQUE")
      If c.Unique Then s &= " UNIQUE"
      parts.Add(s)
    Next
    For Each k In Constraints
      If ident IsNot Nothing AndAlso k.StartsWith("PRIMARY KEY") Then
        If k = "PRIMARY KEY (" & Tr.Q(ident.Name) & ")" Then Continue For
        parts.Add("UNIQUE" & k.Substring(11))
      Else
        parts.Add(k)
      End If
    Next
    Return "CREATE " & If(Temp, "TEMP ", "") & "TABLE " & Tr.Q(Name) & " (" & String.Join(", ", parts) & ")"
  End Function

  Public Shared ReadOnly Json As New System.Text.Json.JsonSerializerOptions With {.IncludeFields = True}
End Class

Public Class ModuleInfo
  Public Name As String
  Public Kind As String ' P, FN (scalar), IF (inline table), TF (multi-statement table)
  Public Sql As String
  Public Params As IList(Of ProcedureParameter) = New List(Of ProcedureParameter)
  Public Statements As IList(Of TSqlStatement) = New List(Of TSqlStatement)
  Public ReturnType As String
  Public ReturnTable As TableInfo
  Public ReturnVar As String
  Public InlineQuery As QueryExpression
  Public ReturnTableDef As TableDefinition

  Public Shared Function FromSql(sql As String) As ModuleInfo
    Dim stmt = Engine.ParseScript(sql).Batches(0).Statements(0)
    Dim m As New ModuleInfo With {.Sql = sql}
    Dim pb = TryCast(stmt, ProcedureStatementBody)
    If pb IsNot Nothing Then
      m.Kind = "P" : m.Name = Tr.ObjName(pb.ProcedureReference.Name) : m.Params = pb.Parameters
      m.Statements = If(pb.StatementList?.Statements, New List(Of TSqlStatement))
      Return m
    End If
    Dim fb = TryCast(stmt, FunctionStatementBody)
    If fb Is Nothing Then Throw New SqlError("not a procedure or function", 50000)
    m.Name = Tr.ObjName(fb.Name) : m.Params = fb.Parameters
    m.Statements = If(fb.StatementList?.Statements, New List(Of TSqlStatement))
    Select Case fb.ReturnType.GetType().Name
      Case "ScalarFunctionReturnType"
        m.Kind = "FN" : m.ReturnType = Tr.TypeText(DirectCast(fb.ReturnType, ScalarFunctionReturnType).DataType)
      Case "SelectFunctionReturnType"
        m.Kind = "IF" : m.InlineQuery = DirectCast(fb.ReturnType, SelectFunctionReturnType).SelectStatement.QueryExpression
      Case "TableValuedFunctionReturnType"
        m.Kind = "TF"
        Dim body = DirectCast(fb.ReturnType, TableValuedFunctionReturnType).DeclareTableVariableBody
        m.ReturnVar = body.VariableName.Value
        m.ReturnTableDef = body.Definition
        m.ReturnTable = Engine.TableFromDef(m.Name, body.Definition, True, Nothing)
      Case Else
        Throw New SqlError("unsupported function kind", 50000)
    End Select
    Return m
  End Function
End Class

Public Class Catalog
  Public Tables As New Dictionary(Of String, TableInfo)(StringComparer.OrdinalIgnoreCase)
  Public Modules As New Dictionary(Of String, ModuleInfo)(StringComparer.OrdinalIgnoreCase)
  Public Version As Integer
  ReadOnly Lock As New Object()

  Public Sub Load(c As SqliteConnection)
    Using cmd = c.CreateCommand()
      cmd.CommandText = "CREATE TABLE IF NOT EXISTS __tsql_catalog (name TEXT PRIMARY KEY COLLATE NOCASE, kind TEXT, def TEXT)"
      cmd.ExecuteNonQuery()
      cmd.CommandText = "SELECT name, kind, def FROM __tsql_catalog ORDER BY rowid"
      Using r = cmd.ExecuteReader()
        While r.Read()
          Dim name = r.GetString(0), kind = r.GetString(1), def = r.GetString(2)
          Try
            If kind = "U" OrElse kind = "V" Then
              Tables(name) = System.Text.Json.JsonSerializer.Deserialize(Of TableInfo)(def, TableInfo.Json)
            Else
              Modules(name) = ModuleInfo.FromSql(def)
            End If
          Catch ex As Exception
            Console.Error.WriteLine("catalog entry " & name & ": " & ex.Message)
          End Try
        End While
      End Using
    End Using
    Version += 1
  End Sub

  Sub Store(c As SqliteConnection, name As String, kind As String, def As String)
    Using cmd = c.CreateCommand()
      cmd.CommandText = "INSERT OR REPLACE INTO __tsql_catalog (name, kind, def) VALUES (@n, @k, @d)"
      cmd.Parameters.AddWithValue("@n", name) : cmd.Parameters.AddWithValue("@k", kind) : cmd.Parameters.AddWithValue("@d", def)
      cmd.ExecuteNonQuery()
    End Using
  End Sub
  Public Sub SaveTable(c As SqliteConnection, ti As TableInfo)
    SyncLock Lock
      Store(c, ti.Name, If(ti.IsView, "V", "U"), System.Text.Json.JsonSerializer.Serialize(ti, TableInfo.Json))
      Tables(ti.Name) = ti
      Version += 1
    End SyncLock
  End Sub
  Public Sub SaveModule(c As SqliteConnection, m As ModuleInfo)
    SyncLock Lock
      Store(c, m.Name, m.Kind, m.Sql)
      Modules(m.Name) = m
      Version += 1
    End SyncLock
  End Sub
  Public Sub Remove(c As SqliteConnection, name As String)
    SyncLock Lock
      Using cmd = c.CreateCommand()
        cmd.CommandText = "DELETE FROM __tsql_catalog WHERE name = @n"
        cmd.Parameters.AddWithValue("@n", name)
        cmd.ExecuteNonQuery()
      End Using
      Tables.Remove(name) : Modules.Remove(name)
      Version += 1
    End SyncLock
  End Sub
  Public Function GetModule(name As String) As ModuleInfo
    Dim m As ModuleInfo = Nothing
    Modules.TryGetValue(name, m)
    Return m
  End Function
  Public Function GetTable(name As String) As TableInfo
    Dim t As TableInfo = Nothing
    Tables.TryGetValue(name, t)
    Return t
  End Function
  Public Function AllObjects() As List(Of Tuple(Of String, String))
    Dim l = Tables.Values.Select(Function(t) Tuple.Create(t.Name, If(t.IsView, "V", "U"))).ToList()
    l.AddRange(Modules.Values.Select(Function(m) Tuple.Create(m.Name, m.Kind)))
    Return l
  End Function
  ''' <summary>
  ''' Object ids here are a hash of the lowercased name plus 1000, so they stay the same across runs
  ''' and two names can get the same id. SQL Server instead assigns each object its own id when it
  ''' is created.
  ''' </summary>
  Public Shared Function ObjectId(name As String) As Integer
    Dim h As UInteger = 2166136261UI
    For Each ch In name.ToLowerInvariant()
      h = CUInt((CULng(h Xor CUInt(AscW(ch))) * 16777619UL) And &HFFFFFFFFUL)
    Next
    Return CInt(h And &H3FFFFFFFUI) + 1000
  End Function
End Class
