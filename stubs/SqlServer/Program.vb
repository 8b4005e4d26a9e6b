' Stand-in for SQL Server used to run draraVel on this machine: entry point (listens on 127.0.0.1, creates the database from the schema scripts).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Creates the SQLite database from the .sql scripts, in file-name order, only when the file is
''' new, then serves each loopback client on its own background thread.
''' </summary>
Module Program
  Function Main(args As String()) As Integer
    Dim port = 1433
    Dim db = "draraVel.db"
    Dim schema As String = Nothing
    Dim cfg As New ServerConfig()
    Dim i = 0
    While i < args.Length
      Select Case args(i)
        Case "--port" : i += 1 : port = CInt(args(i))
        Case "--db" : i += 1 : db = args(i)
        Case "--schema" : i += 1 : schema = args(i)
        Case "--verbose" : cfg.Verbose = True
        Case Else
          Console.Error.WriteLine("usage: SqlServer [--port 1433] --db <sqlite file> [--schema <folder of .sql scripts>] [--verbose]")
          Return 2
      End Select
      i += 1
    End While
    SQLitePCL.Batteries_V2.Init()
    cfg.DbPath = Path.GetFullPath(db)
    Dim isNew = Not File.Exists(cfg.DbPath)
    Dim boot As New Engine(cfg)
    cfg.Cat.Load(boot.Conn)
    If isNew AndAlso schema IsNot Nothing Then
      Dim errors = 0
      For Each f In Directory.GetFiles(schema, "*.sql").OrderBy(Function(k) Path.GetFileName(k), StringComparer.OrdinalIgnoreCase)
        errors += boot.RunScript(File.ReadAllText(f), Path.GetFileName(f))
      Next
      Console.Error.WriteLine("database created from " & schema & If(errors > 0, " with " & errors & " failed batch(es)", ""))
    End If
    boot.Close()
    Dim listener As New TcpListener(IPAddress.Loopback, port)
    listener.Start()
    Console.Error.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port & ", database " & cfg.DbPath)
    Do
      Dim s = listener.AcceptSocket()
      s.NoDelay = True
      Dim t As New Thread(Sub() Call New TdsConn(s, cfg).Run()) With {.IsBackground = True}
      t.Start()
    Loop
  End Function
End Module
