' Stand-in for SQL Server used to run draraVel on this machine: the TDS protocol (PRELOGIN, LOGIN7, SQL batch, RPC, ATTENTION) as SqlClient speaks it.
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text

''' <summary>
''' Implements the server side of TDS over one socket. TdsConn reads whole messages and dispatches
''' PRELOGIN, LOGIN7, SQL batches, RPC calls and attention, handing SQL to the Engine. TdsOut
''' buffers the reply tokens in memory, and Send splits them into packets of the negotiated size.
''' Result converts stored row values to a small fixed set of wire types, and falls back to a type
''' guessed from the values when conversion fails. RPC parameters are decoded into RpcParam with
''' T-SQL type names.
''' </summary>
Public Class ColMeta
  Public Name As String
  Public Type As String
  Public Sub New(n As String, t As String)
    Name = n : Type = t
  End Sub
End Class

Public Class RpcParam
  Public Name As String
  Public Type As String
  Public Value As Object
  Public IsOutput As Boolean
End Class

' Collects the token stream of one response and sends it in packets.
Public Class TdsOut
  Public Ms As New MemoryStream()
  Public W As New BinaryWriter(Ms, Encoding.Unicode)
  Public HasError As Boolean
  Public NoCount As Boolean

  Sub BVarchar(s As String)
    s = If(s, "")
    If s.Length > 255 Then s = s.Substring(0, 255)
    W.Write(CByte(s.Length)) : W.Write(Encoding.Unicode.GetBytes(s))
  End Sub

  Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
    W.Write(token) : W.Write(CUShort(status)) : W.Write(CUShort(curCmd)) : W.Write(count)
  End Sub
  ' A statement finished: DONE (top level) or DONEINPROC (inside a procedure / RPC); curCmd 0xC1 = SELECT (its count is not "rows affected").
  Public Sub StatementDone(count As Long, curCmd As Integer, inProc As Boolean)
    Dim st = &H1
    If count >= 0 AndAlso Not NoCount Then st = st Or &H10
    Done(If(inProc, CByte(&HFF), CByte(&HFD)), st, curCmd, Math.Max(0, count))
  End Sub

  Public Sub ErrorToken(msg As String, number As Integer, Optional state As Integer = 1, Optional cls As Integer = 16, Optional proc As String = "", Optional line As Integer = 1)
    If cls > 10 Then HasError = True
    Dim body As New MemoryStream(), bw As New BinaryWriter(body)
    bw.Write(number) : bw.Write(CByte(state)) : bw.Write(CByte(cls))
    msg = If(msg, "")
    bw.Write(CUShort(msg.Length)) : bw.Write(Encoding.Unicode.GetBytes(msg))
    ' The server name in every error is this fixed text, whereas SQL Server sends its own instance
    ' name.
    Dim srv = "SQLSTANDIN"
    bw.Write(CByte(srv.Length)) : bw.Write(Encoding.Unicode.GetBytes(srv))
    proc = If(proc, "")
    bw.Write(CByte(proc.Length)) : bw.Write(Encoding.Unicode.GetBytes(proc))
    bw.Write(line)
    W.Write(If(cls > 10, CByte(&HAA), CByte(&HAB))) : W.Write(CUShort(body.Length)) : W.Write(body.ToArray())
  End Sub

  Public Sub EnvChange(type As Byte, newV As String, oldV As String)
    Dim b As New MemoryStream(), bw As New BinaryWriter(b)
    bw.Write(type)
    bw.Write(CByte(newV.Length)) : bw.Write(Encoding.Unicode.GetBytes(newV))
    bw.Write(CByte(oldV.Length)) : bw.Write(Encoding.Unicode.GetBytes(oldV))
    W.Write(CByte(&HE3)) : W.Write(CUShort(b.Length)) : W.Write(b.ToArray())
  End Sub

  Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

  ' Maps a T-SQL type to the type sent to the client.
  Public Shared Function WireType(t As String) As String
    Dim b = BaseOf(t)
    Select Case b
      Case "tinyint", "smallint", "int", "bigint", "bit", "money", "smallmoney", "float", "real", "uniqueidentifier" : Return b
      Case "integer" : Return "int"
      Case "decimal", "numeric" : Return "decimal(38," & ScaleOf(t) & ")"
      ' date, datetime2, datetimeoffset and smalldatetime all go out as datetime (0x6F), and time
      ' goes out as text. SQL Server sends each of these with its own type and precision.
      Case "datetime", "smalldatetime", "date", "datetime2", "datetimeoffset" : Return "datetime"
      Case "text", "ntext", "xml" : Return "nvarchar(max)"
      Case "image" : Return "varbinary(max)"
      Case "binary", "varbinary", "timestamp", "rowversion" : Return If(StrLen(t) = -1 AndAlso t.Contains("("), "varbinary(max)", "varbinary(8000)")
    End Select
    If IsStr(b) OrElse b = "time" Then Return If(StrLen(t) = -1 AndAlso t.Contains("("), "nvarchar(max)", "nvarchar(4000)")
    Return "nvarchar(4000)"
  End Function

  Sub TypeInfo(wt As String)
    Select Case BaseOf(wt)
      Case "tinyint" : W.Write(CByte(&H26)) : W.Write(CByte(1))
      Case "smallint" : W.Write(CByte(&H26)) : W.Write(CByte(2))
      Case "int" : W.Write(CByte(&H26)) : W.Write(CByte(4))
      Case "bigint" : W.Write(CByte(&H26)) : W.Write(CByte(8))
      Case "bit" : W.Write(CByte(&H68)) : W.Write(CByte(1))
      Case "money" : W.Write(CByte(&H6E)) : W.Write(CByte(8))
      Case "smallmoney" : W.Write(CByte(&H6E)) : W.Write(CByte(4))
      Case "float" : W.Write(CByte(&H6D)) : W.Write(CByte(8))
      Case "real" : W.Write(CByte(&H6D)) : W.Write(CByte(4))
      Case "uniqueidentifier" : W.Write(CByte(&H24)) : W.Write(CByte(16))
      ' Precision is always sent as 38, whereas SQL Server sends the column's declared precision.
      Case "decimal" : W.Write(CByte(&H6A)) : W.Write(CByte(17)) : W.Write(CByte(38)) : W.Write(CByte(ScaleOf(wt)))
      Case "datetime" : W.Write(CByte(&H6F)) : W.Write(CByte(8))
      Case "varbinary" : W.Write(CByte(&HA5)) : W.Write(If(wt.Contains("max"), &HFFFFUS, 8000US))
      Case Else : W.Write(CByte(&HE7)) : W.Write(If(wt.Contains("max"), &HFFFFUS, 8000US)) : W.Write(Collation)
    End Select
  End Sub

  ' Writes a value already converted by WireValue (Nothing = NULL).
  Sub Value(wt As String, v As Object)
    Dim b = BaseOf(wt)
    Dim isMax = wt.Contains("max")
    If v Is Nothing Then
      If b = "nvarchar" OrElse b = "varbinary" Then
        If isMax Then W.Write(&HFFFFFFFFFFFFFFFFUL) Else W.Write(&HFFFFUS)
      Else
        W.Write(CByte(0))
      End If
      Return
    End If
    Select Case b
      Case "tinyint" : W.Write(CByte(1)) : W.Write(CByte(CLng(v)))
      Case "smallint" : W.Write(CByte(2)) : W.Write(CShort(CLng(v)))
      Case "int" : W.Write(CByte(4)) : W.Write(CInt(CLng(v)))
      Case "bigint" : W.Write(CByte(8)) : W.Write(CLng(v))
      Case "bit" : W.Write(CByte(1)) : W.Write(CByte(If(CLng(v) <> 0, 1, 0)))
      Case "float" : W.Write(CByte(8)) : W.Write(CDbl(v))
      Case "real" : W.Write(CByte(4)) : W.Write(CSng(CDbl(v)))
      Case "money", "smallmoney"
        Dim m = CLng(Math.Round(CDec(v) * 10000D))
        If b = "smallmoney" Then
          W.Write(CByte(4)) : W.Write(CInt(m))
        Else
          W.Write(CByte(8)) : W.Write(CInt(m >> 32)) : W.Write(CUInt(m And &HFFFFFFFFL))
        End If
      Case "uniqueidentifier" : W.Write(CByte(16)) : W.Write(CType(v, Guid).ToByteArray())
      Case "decimal"
        Dim d = CDec(v), sc = ScaleOf(wt)
        Dim bi = BigInteger.Abs(New BigInteger(Math.Round(d, sc, MidpointRounding.AwayFromZero) * CDec(Math.Pow(10, sc))))
        Dim bytes = bi.ToByteArray()
        Dim buf(15) As Byte
        Array.Copy(bytes, buf, Math.Min(16, bytes.Length))
        W.Write(CByte(17)) : W.Write(CByte(If(d < 0, 0, 1))) : W.Write(buf)
      Case "datetime"
        Dim d = CType(v, DateTime)
        Dim days = (d.Date - New DateTime(1900, 1, 1)).Days
        Dim ticks = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
        If ticks >= 25920000L Then days += 1 : ticks = 0
        W.Write(CByte(8)) : W.Write(days) : W.Write(CUInt(ticks))
      Case Else
        Dim bytes = If(b = "varbinary", CType(v, Byte()), Encoding.Unicode.GetBytes(CStr(v)))
        If isMax Then
          W.Write(CULng(bytes.Length))
          If bytes.Length > 0 Then W.Write(bytes.Length) : W.Write(bytes)
          W.Write(0)
        Else
          W.Write(CUShort(bytes.Length)) : W.Write(bytes)
        End If
    End Select
  End Sub

  ' Converts a stored value to what Value() writes for a wire type; throws if it can't.
  Shared Function WireValue(wt As String, v As Object) As Object
    If IsNull(v) Then Return Nothing
    Dim b = BaseOf(wt)
    Select Case b
      Case "tinyint", "smallint", "int", "bigint"
        Dim x = ToLng(v)
        Dim ok = Select_Range(b, x)
        If Not ok Then Throw New OverflowException()
        Return x
      Case "bit" : Return Coerce(v, "bit")
      Case "float", "real" : Return ToDbl(v)
      Case "money", "smallmoney", "decimal" : Return CDec(ToDbl(v))
      Case "uniqueidentifier"
        If TypeOf v Is Byte() Then Return New Guid(CType(v, Byte()))
        Return Guid.Parse(ToStr(v))
      Case "datetime"
        Dim d = ParseDt(v)
        If Not d.HasValue Then Throw New FormatException()
        Return d.Value
      Case "varbinary"
        If TypeOf v Is Byte() Then Return v
        Throw New FormatException()
    End Select
    Return ToStr(v)
  End Function
  Shared Function Select_Range(b As String, x As Long) As Boolean
    Select Case b
      Case "tinyint" : Return x >= 0 AndAlso x <= 255
      Case "smallint" : Return x >= Short.MinValue AndAlso x <= Short.MaxValue
      Case "int" : Return x >= Integer.MinValue AndAlso x <= Integer.MaxValue
    End Select
    Return True
  End Function

  ' Type to send for a column whose declared type is unknown (or whose values don't fit it), from its values.
  Shared Function TypeFromValues(rows As List(Of Object()), i As Integer) As String
    Dim t As String = Nothing
    For Each r In rows
      Dim v = r(i)
      If IsNull(v) Then Continue For
      Dim vt As String
      If TypeOf v Is Long Then
        vt = If(CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue, "int", "bigint")
      ElseIf TypeOf v Is Double Then
        vt = "float"
      ElseIf TypeOf v Is Byte() Then
        vt = "varbinary"
      Else
        vt = "nvarchar"
      End If
      If t Is Nothing OrElse t = vt Then
        t = vt
      ElseIf (t = "int" OrElse t = "bigint") AndAlso (vt = "int" OrElse vt = "bigint") Then
        t = "bigint"
      ElseIf (t = "int" OrElse t = "bigint" OrElse t = "float") AndAlso (vt = "int" OrElse vt = "bigint" OrElse vt = "float") Then
        t = "float"
      Else
        t = "nvarchar"
      End If
    Next
    If t Is Nothing Then t = "int"
    If t = "nvarchar" AndAlso rows.Any(Function(r) TypeOf r(i) Is String AndAlso CStr(r(i)).Length > 4000) Then Return "nvarchar(max)"
    If t = "nvarchar" Then Return "nvarchar(4000)"
    If t = "varbinary" Then Return If(rows.Any(Function(r) TypeOf r(i) Is Byte() AndAlso CType(r(i), Byte()).Length > 8000), "varbinary(max)", "varbinary(8000)")
    Return t
  End Function

  ' COLMETADATA + ROWs for one result set.
  Public Sub Result(cols As List(Of ColMeta), rows As List(Of Object()))
    Dim n = cols.Count
    Dim wts(n - 1) As String
    Dim conv As New List(Of Object())(rows.Count)
    For Each r In rows
      conv.Add(New Object(n - 1) {})
    Next
    For i = 0 To n - 1
      Dim ci = i
      Dim wt = If(cols(i).Type Is Nothing, TypeFromValues(rows, i), WireType(cols(i).Type))
      If BaseOf(wt) = "nvarchar" AndAlso Not wt.Contains("max") AndAlso rows.Any(Function(r) Not IsNull(r(ci)) AndAlso ToStr(r(ci)).Length > 4000) Then wt = "nvarchar(max)"
      If BaseOf(wt) = "varbinary" AndAlso Not wt.Contains("max") AndAlso rows.Any(Function(r) TypeOf r(ci) Is Byte() AndAlso CType(r(ci), Byte()).Length > 8000) Then wt = "varbinary(max)"
      Dim ok = True
      Try
        For k = 0 To rows.Count - 1
          conv(k)(i) = WireValue(wt, rows(k)(i))
        Next
      Catch
        ok = False
      End Try
      If Not ok Then
        wt = TypeFromValues(rows, i)
        For k = 0 To rows.Count - 1
          conv(k)(i) = WireValue(wt, rows(k)(i))
        Next
      End If
      wts(i) = wt
    Next
    W.Write(CByte(&H81)) : W.Write(CUShort(n))
    For i = 0 To n - 1
      ' Every column is flagged nullable whatever the schema says, while SQL Server reports each
      ' column's real nullability.
      W.Write(0UI) : W.Write(CUShort(&H9)) ' UserType; Flags: nullable | updateable-unknown
      TypeInfo(wts(i))
      BVarchar(cols(i).Name)
    Next
    For Each r In conv
      W.Write(CByte(&HD1))
      For i = 0 To n - 1
        Value(wts(i), r(i))
      Next
    Next
  End Sub

  Public Sub ReturnStatus(v As Integer)
    W.Write(CByte(&H79)) : W.Write(v)
  End Sub
  Public Sub ReturnValue(ordinal As Integer, name As String, t As String, v As Object)
    Dim wt = WireType(If(t, "nvarchar(4000)"))
    Dim wv As Object
    Try
      wv = WireValue(wt, v)
    Catch
      wt = "nvarchar(4000)" : wv = WireValue(wt, v)
    End Try
    W.Write(CByte(&HAC)) : W.Write(CUShort(ordinal)) : BVarchar(If(name.StartsWith("@"), name, "@" & name))
    W.Write(CByte(1)) : W.Write(0UI) : W.Write(CUShort(&H9))
    TypeInfo(wt) : Value(wt, wv)
  End Sub
End Class

' One client connection.
Public Class TdsConn
  ReadOnly Sock As Socket
  ReadOnly Ns As NetworkStream
  Dim PacketSize As Integer = 4096
  Dim TdsVersion As UInteger = &H74000004UI
  Dim Session As Engine
  ReadOnly Srv As ServerConfig

  Public Sub New(s As Socket, cfg As ServerConfig)
    Sock = s : Ns = New NetworkStream(s, True) : Srv = cfg
  End Sub

  Function ReadExact(n As Integer) As Byte()
    Dim buf(n - 1) As Byte
    Dim got = 0
    While got < n
      Dim k = Ns.Read(buf, got, n - got)
      If k <= 0 Then Return Nothing
      got += k
    End While
    Return buf
  End Function

  ' Reads one message (all its packets); returns type or -1 at end of stream.
  Function ReadMessage(ByRef data As Byte(), ByRef resetConn As Boolean) As Integer
    Dim ms As New MemoryStream()
    Dim type = -1
    resetConn = False
    Do
      Dim h = ReadExact(8)
      If h Is Nothing Then Return -1
      Dim len = (CInt(h(2)) << 8) Or h(3)
      Dim body = ReadExact(len - 8)
      If body Is Nothing Then Return -1
      If type = -1 Then type = h(0)
      If (h(1) And &H8) <> 0 OrElse (h(1) And &H10) <> 0 Then resetConn = True
      ms.Write(body, 0, body.Length)
      If (h(1) And 1) <> 0 Then Exit Do
    Loop
    data = ms.ToArray()
    Return type
  End Function

  Sub Send(type As Byte, payload As Byte())
    Dim max = PacketSize - 8
    Dim off = 0, pid = 1
    Do
      Dim n = Math.Min(max, payload.Length - off)
      Dim last = off + n >= payload.Length
      Dim pk(n + 7) As Byte
      pk(0) = type : pk(1) = If(last, CByte(1), CByte(0))
      pk(2) = CByte((n + 8) >> 8) : pk(3) = CByte((n + 8) And &HFF)
      ' Bytes 4–5 and byte 7 of the header stay zero, while SQL Server puts the session id in
      ' bytes 4–5.
      pk(6) = CByte(pid And &HFF)
      Array.Copy(payload, off, pk, 8, n)
      Ns.Write(pk, 0, pk.Length)
      off += n : pid += 1
      If last Then Exit Do
    Loop
  End Sub

  Public Sub Run()
    Try
      Do
        Dim data As Byte() = Nothing, reset As Boolean
        Dim t = ReadMessage(data, reset)
        If t < 0 Then Exit Do
        If reset AndAlso Session IsNot Nothing Then Session.ResetSession()
        Select Case t
          Case &H12 : PreLogin()
          Case &H10 : Login(data)
          Case &H1 : Batch(data)
          Case &H3 : Rpc(data)
          ' Attention only gets a DONE with the attention flag. Batches run to completion on this
          ' thread before the next message is read, so nothing is cancelled.
          Case &H6
            Dim o As New TdsOut()
            o.Done(&HFD, &H20, 0, 0)
            Send(4, o.Ms.ToArray())
          Case Else
            Dim o As New TdsOut()
            o.ErrorToken("Unsupported TDS message type " & t, 50000)
            o.Done(&HFD, 2, 0, 0)
            Send(4, o.Ms.ToArray())
        End Select
      Loop
    Catch ex As IOException
    Catch ex As SocketException
    Catch ex As Exception
      Console.Error.WriteLine("connection error: " & ex.ToString())
    Finally
      Try
        Session?.Close()
      Catch
      End Try
      Try
        Sock.Close()
      Catch
      End Try
    End Try
  End Sub

  Sub PreLogin()
    ' VERSION, ENCRYPTION (NOT_SUP), INSTOPT, THREADID, MARS
    Dim opts As New List(Of (Byte, Byte()))
    opts.Add((0, New Byte() {11, 0, 0, 0, 0, 0}))
    ' Encryption is answered as not supported, so SqlClient must be allowed an unencrypted
    ' connection. SQL Server can negotiate TLS at this point.
    opts.Add((1, New Byte() {2}))
    opts.Add((2, New Byte() {0}))
    opts.Add((3, New Byte() {}))
    opts.Add((4, New Byte() {0}))
    Dim ms As New MemoryStream()
    Dim off = opts.Count * 5 + 1
    For Each o In opts
      ms.WriteByte(o.Item1) : ms.WriteByte(CByte(off >> 8)) : ms.WriteByte(CByte(off And &HFF))
      ms.WriteByte(CByte(o.Item2.Length >> 8)) : ms.WriteByte(CByte(o.Item2.Length And &HFF))
      off += o.Item2.Length
    Next
    ms.WriteByte(&HFF)
    For Each o In opts
      ms.Write(o.Item2, 0, o.Item2.Length)
    Next
    Send(4, ms.ToArray())
  End Sub

  Shared Function LoginStr(d As Byte(), pos As Integer) As String
    Dim ib = BitConverter.ToUInt16(d, pos), cch = BitConverter.ToUInt16(d, pos + 2)
    If cch = 0 OrElse ib + cch * 2 > d.Length Then Return ""
    Return Encoding.Unicode.GetString(d, ib, cch * 2)
  End Function

  ''' <summary>
  ''' User name and password in LOGIN7 are never read, so every login succeeds. Each session opens
  ''' the one configured database, whatever name the client asked for. SQL Server authenticates the
  ''' login and switches to the requested database or fails the login.
  ''' </summary>
  Sub Login(d As Byte())
    TdsVersion = BitConverter.ToUInt32(d, 4)
    Dim reqPkt = BitConverter.ToInt32(d, 8)
    Dim db = LoginStr(d, 68)
    If db = "" Then db = "master"
    Dim o As New TdsOut()
    Try
      Session = New Engine(Srv)
    Catch ex As Exception
      o.ErrorToken("Cannot open database: " & ex.Message, 4060, 1, 14)
      o.Done(&HFD, 2, 0, 0)
      Send(4, o.Ms.ToArray())
      Return
    End Try
    o.EnvChange(1, db, "master")
    ' collation
    o.W.Write(CByte(&HE3)) : o.W.Write(CUShort(1 + 1 + 5 + 1)) : o.W.Write(CByte(7)) : o.W.Write(CByte(5)) : o.W.Write(TdsOut.Collation) : o.W.Write(CByte(0))
    o.EnvChange(2, "us_english", "")
    ' LOGINACK
    Dim prog = "Microsoft SQL Server"
    o.W.Write(CByte(&HAD)) : o.W.Write(CUShort(1 + 4 + 1 + prog.Length * 2 + 4))
    o.W.Write(CByte(1))
    o.W.Write(CByte((TdsVersion >> 24) And &HFF)) : o.W.Write(CByte((TdsVersion >> 16) And &HFF)) : o.W.Write(CByte((TdsVersion >> 8) And &HFF)) : o.W.Write(CByte(TdsVersion And &HFF))
    o.BVarchar(prog)
    ' The server version in LOGINACK is fixed at 11.0, unlike SQL Server, which reports its own
    ' version.
    o.W.Write(CByte(11)) : o.W.Write(CByte(0)) : o.W.Write(CByte(8)) : o.W.Write(CByte(&H34))
    If reqPkt >= 512 AndAlso reqPkt <= 32767 Then PacketSize = reqPkt
    o.EnvChange(4, PacketSize.ToString(), "4096")
    o.Done(&HFD, 0, 0, 0)
    Send(4, o.Ms.ToArray())
  End Sub

  Shared Function SkipHeaders(d As Byte()) As Integer
    If d.Length >= 4 Then
      Dim total = BitConverter.ToInt32(d, 0)
      If total >= 4 AndAlso total <= d.Length AndAlso total < 1000 Then Return total
    End If
    Return 0
  End Function

  Sub Batch(d As Byte())
    Dim p = SkipHeaders(d)
    Dim sql = Encoding.Unicode.GetString(d, p, d.Length - p)
    Dim o As New TdsOut()
    Session.RunBatch(sql, o, Nothing, False)
    o.Done(&HFD, If(o.HasError, 2, 0), 0, 0)
    Send(4, o.Ms.ToArray())
  End Sub

  ' ---- RPC
  Class Rd
    Public D As Byte()
    Public P As Integer
    Function B() As Byte
      P += 1 : Return D(P - 1)
    End Function
    Function U16() As Integer
      P += 2 : Return BitConverter.ToUInt16(D, P - 2)
    End Function
    Function I32() As Integer
      P += 4 : Return BitConverter.ToInt32(D, P - 4)
    End Function
    Function Bytes(n As Integer) As Byte()
      Dim r(n - 1) As Byte
      Array.Copy(D, P, r, 0, n) : P += n : Return r
    End Function
    Function UStr(nChars As Integer) As String
      Dim s = Encoding.Unicode.GetString(D, P, nChars * 2) : P += nChars * 2 : Return s
    End Function
    Function Plp() As Byte()
      Dim total = BitConverter.ToUInt64(D, P) : P += 8
      If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
      Dim ms As New MemoryStream()
      Do
        Dim n = I32()
        If n = 0 Then Exit Do
        ms.Write(D, P, n) : P += n
      Loop
      Return ms.ToArray()
    End Function
  End Class

  Shared Function LeNum(b As Byte()) As BigInteger
    Dim x(b.Length) As Byte
    Array.Copy(b, x, b.Length)
    Return New BigInteger(x)
  End Function

  ' Reads TYPE_INFO and the value of one RPC parameter.
  Shared Sub ReadParam(r As Rd, prm As RpcParam)
    Dim tb = r.B()
    Dim v As Object = Nothing
    Select Case tb
      Case &H26, &H68, &H6D, &H6E, &H6F, &H24
        Dim ml = r.B()
        Dim n = r.B()
        Select Case tb
          Case &H26 : prm.Type = If(ml = 1, "tinyint", If(ml = 2, "smallint", If(ml = 4, "int", "bigint")))
          Case &H68 : prm.Type = "bit"
          Case &H6D : prm.Type = If(ml = 4, "real", "float")
          Case &H6E : prm.Type = If(ml = 4, "smallmoney", "money")
          Case &H6F : prm.Type = If(ml = 4, "smalldatetime", "datetime")
          Case &H24 : prm.Type = "uniqueidentifier"
        End Select
        If n > 0 Then
          Dim b = r.Bytes(n)
          Select Case tb
            Case &H26 : v = If(n = 1, CLng(b(0)), If(n = 2, CLng(BitConverter.ToInt16(b, 0)), If(n = 4, CLng(BitConverter.ToInt32(b, 0)), BitConverter.ToInt64(b, 0))))
            Case &H68 : v = If(b(0) <> 0, 1L, 0L)
            Case &H6D : v = If(n = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H6E
              If n = 4 Then
                v = BitConverter.ToInt32(b, 0) / 10000.0
              Else
                v = ((CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000.0
              End If
            Case &H6F
              If n = 4 Then
                v = DtText(New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2)))
              Else
                v = DtText(New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3)))
              End If
            Case &H24 : v = New Guid(b).ToString().ToUpperInvariant()
          End Select
        End If
      Case &H6A, &H6C, &H37, &H3F
        r.B() : Dim prec = r.B(), sc = r.B()
        prm.Type = "decimal(" & prec & "," & sc & ")"
        Dim n = r.B()
        If n > 0 Then
          Dim sign = r.B()
          Dim mag = LeNum(r.Bytes(n - 1))
          Dim x = CDbl(mag) / Math.Pow(10, sc)
          v = If(sign = 0, -x, x)
        End If
      Case &HA5, &HA7, &HAD, &HAF, &HE7, &HEF
        Dim ml = r.U16()
        Dim isChar = tb = &HA7 OrElse tb = &HAF OrElse tb = &HE7 OrElse tb = &HEF
        If isChar Then r.Bytes(5)
        Dim uni = tb = &HE7 OrElse tb = &HEF
        prm.Type = If(isChar, "nvarchar", "varbinary") & If(ml = &HFFFF, "(max)", "(" & If(uni, ml \ 2, ml) & ")")
        Dim b As Byte()
        If ml = &HFFFF Then
          b = r.Plp()
        Else
          Dim n = r.U16()
          b = If(n = &HFFFF, Nothing, r.Bytes(n))
        End If
        ' Non-Unicode strings are decoded as Latin-1 whatever collation the client sent, while SQL
        ' Server uses that collation's code page.
        If b IsNot Nothing Then v = If(isChar, CObj(If(uni, Encoding.Unicode.GetString(b), Encoding.Latin1.GetString(b))), b)
      Case Else
        ' Parameters of other types, such as date, time, datetime2, xml or table-valued ones, are
        ' refused here, although SQL Server accepts them.
        Throw New SqlError("Unsupported parameter type 0x" & tb.ToString("X2"), 8016)
    End Select
    prm.Value = If(v, Null)
  End Sub

  Sub Rpc(d As Byte())
    Dim o As New TdsOut()
    Dim r As New Rd With {.D = d, .P = SkipHeaders(d)}
    Do While r.P < d.Length
      Dim procName As String
      Dim nl = r.U16()
      If nl = &HFFFF Then
        Dim id = r.U16()
        procName = If(id = 10, "sp_executesql", If(id = 13, "sp_prepexec", "proc#" & id))
      Else
        procName = r.UStr(nl)
      End If
      r.U16() ' option flags
      Dim ps As New List(Of RpcParam)
      Try
        While r.P < d.Length AndAlso r.D(r.P) <> &H80 AndAlso r.D(r.P) <> &HFF AndAlso r.D(r.P) <> &HFE
          Dim p As New RpcParam()
          Dim n = r.B()
          p.Name = r.UStr(n)
          Dim st = r.B()
          p.IsOutput = (st And 1) <> 0
          ReadParam(r, p)
          ps.Add(p)
        End While
      Catch ex As SqlError
        o.ErrorToken(ex.Message, ex.Number)
        o.Done(&HFE, 2, 0, 0)
        Exit Do
      End Try
      Session.RunRpc(procName, ps, o)
      If r.P < d.Length Then r.B() ' batch separator
    Loop
    Send(4, o.Ms.ToArray())
  End Sub
End Class
