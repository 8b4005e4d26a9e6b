' Stand-in for SQL Server used to run draraVel on this machine: T-SQL types, value conversions and the T-SQL functions registered in SQLite.
Imports System.Globalization
Imports System.Text
Imports Microsoft.Data.Sqlite

Public Class SqlError
  Inherits Exception
  Public Number As Integer
  Public Sub New(msg As String, Optional num As Integer = 50000)
    MyBase.New(msg)
    Number = num
  End Sub
End Class

Public Module Funcs
  ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
  Public Const DtFmt As String = "yyyy-MM-dd HH:mm:ss.fff"
  Public ReadOnly Null As Object = DBNull.Value

  ' ---- type names (lower-case T-SQL names, e.g. "nvarchar(50)", "decimal(18,2)")
  Public Function BaseOf(t As String) As String
    If t Is Nothing Then Return ""
    Dim i = t.IndexOf("("c)
    Return If(i < 0, t, t.Substring(0, i)).Trim().ToLowerInvariant()
  End Function
  Public Function IsStr(t As String) As Boolean
    Select Case BaseOf(t)
      Case "char", "varchar", "nchar", "nvarchar", "text", "ntext", "xml", "sysname", "sql_variant" : Return True
    End Select
    Return False
  End Function
  Public Function IsInt(t As String) As Boolean
    Select Case BaseOf(t)
      Case "int", "bigint", "smallint", "tinyint", "integer" : Return True
    End Select
    Return False
  End Function
  Public Function IsDec(t As String) As Boolean
    Select Case BaseOf(t)
      Case "decimal", "numeric", "money", "smallmoney" : Return True
    End Select
    Return False
  End Function
  Public Function IsFloat(t As String) As Boolean
    Dim b = BaseOf(t)
    Return b = "float" OrElse b = "real"
  End Function
  Public Function IsBit(t As String) As Boolean
    Return BaseOf(t) = "bit"
  End Function
  Public Function IsNum(t As String) As Boolean
    Return IsInt(t) OrElse IsDec(t) OrElse IsFloat(t) OrElse IsBit(t)
  End Function
  Public Function IsDate(t As String) As Boolean
    Select Case BaseOf(t)
      Case "datetime", "smalldatetime", "date", "datetime2", "time", "datetimeoffset" : Return True
    End Select
    Return False
  End Function
  Public Function IsBin(t As String) As Boolean
    Select Case BaseOf(t)
      Case "binary", "varbinary", "image", "timestamp", "rowversion" : Return True
    End Select
    Return False
  End Function
  Public Function IsGuid(t As String) As Boolean
    Return BaseOf(t) = "uniqueidentifier"
  End Function
  Public Function TypeArgs(t As String) As String()
    Dim i = t.IndexOf("("c)
    If i < 0 Then Return New String() {}
    Return t.Substring(i + 1).TrimEnd(")"c).Split(","c).Select(Function(s) s.Trim()).ToArray()
  End Function
  Public Function ScaleOf(t As String) As Integer
    Select Case BaseOf(t)
      Case "money", "smallmoney" : Return 4
    End Select
    Dim a = TypeArgs(t)
    If a.Length >= 2 Then Return CInt(a(1))
    Return 0
  End Function
  Public Function StrLen(t As String) As Integer   ' declared max length of a string type, -1 = max / unknown
    Dim a = TypeArgs(t)
    If a.Length = 0 Then Return -1
    If a(0).ToLowerInvariant() = "max" Then Return -1
    Return CInt(a(0))
  End Function

  ' ---- values: stored in SQLite as Long, Double, String (datetimes as ISO text), Byte() or DBNull
  Public Function IsNull(v As Object) As Boolean
    Return v Is Nothing OrElse TypeOf v Is DBNull
  End Function

  Public Function ParseDt(v As Object, Optional style As Integer = 0) As DateTime?
    If IsNull(v) Then Return Nothing
    If TypeOf v Is DateTime Then Return CType(v, DateTime)
    If TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Double OrElse TypeOf v Is Decimal Then
      Return New DateTime(1900, 1, 1).AddDays(Convert.ToDouble(v))
    End If
    Dim s = Convert.ToString(v, Inv).Trim()
    If s = "" Then Return New DateTime(1900, 1, 1)
    Dim d As DateTime
    Dim iso = {"yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.fff", "yyyy-MM-ddTHH:mm:ss",
        "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm", "yyyy/MM/dd", "yyyy/MM/dd HH:mm:ss"}
    If DateTime.TryParseExact(s, iso, Inv, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
    Dim dmy = {"d/M/yyyy", "d/M/yyyy H:m", "d/M/yyyy H:m:s", "d/M/yyyy h:m tt", "d/M/yyyy h:m:s tt", "d-M-yyyy", "d.M.yyyy", "d/M/yy"}
    Dim mdy = {"M/d/yyyy", "M/d/yyyy H:m", "M/d/yyyy H:m:s", "M/d/yyyy h:m tt", "M/d/yyyy h:m:s tt", "M-d-yyyy", "M.d.yyyy", "M/d/yy"}
    Dim first = If(style = 103 OrElse style = 104 OrElse style = 105 OrElse style = 3, dmy, mdy)
    Dim second = If(first Is dmy, mdy, dmy)
    If DateTime.TryParseExact(s, first, Inv, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
    If DateTime.TryParseExact(s, second, Inv, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
    Dim named = {"d MMM yyyy", "d MMM yyyy H:m", "d MMM yyyy H:m:s", "d MMM yyyy H:m:s.fff", "d MMM yyyy H:m:s:fff", "d MMM yyyy h:mtt", "d MMM yyyy h:m tt",
        "d MMMM yyyy", "MMM d yyyy", "MMM d yyyy h:mtt", "MMM d yyyy h:m tt", "MMM d, yyyy", "MMMM d, yyyy", "d-MMM-yyyy", "d MMM yy", "dd-MMM-yy"}
    If DateTime.TryParseExact(System.Text.RegularExpressions.Regex.Replace(s, "\s+", " "), named, Inv, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
    If DateTime.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
    Return Nothing
  End Function
  Public Function DtText(d As DateTime) As String
    Return d.ToString(DtFmt, Inv)
  End Function
  Public Function ToDtText(v As Object) As Object
    If IsNull(v) Then Return Null
    Dim d = ParseDt(v)
    If Not d.HasValue Then Throw New SqlError("Conversion failed when converting date and/or time from character string.", 241)
    Return DtText(d.Value)
  End Function

  Public Function ToDbl(v As Object) As Double
    If TypeOf v Is String Then
      Dim s = CStr(v).Trim()
      Dim r As Double
      If s = "" Then Return 0
      If Double.TryParse(s, NumberStyles.Float, Inv, r) Then Return r
      Throw New SqlError("Error converting data type nvarchar to numeric.", 8114)
    End If
    If TypeOf v Is Byte() Then Return 0
    Return Convert.ToDouble(v, Inv)
  End Function
  Public Function ToLng(v As Object, Optional tname As String = "int") As Long
    If TypeOf v Is String Then
      Dim s = CStr(v).Trim()
      Dim r As Long
      If s = "" Then Return 0
      If Long.TryParse(s, NumberStyles.Integer, Inv, r) Then Return r
      Throw New SqlError("Conversion failed when converting the nvarchar value '" & s & "' to data type " & tname & ".", 245)
    End If
    If TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then Return CLng(Math.Truncate(Convert.ToDouble(v)))
    If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
    Return Convert.ToInt64(v, Inv)
  End Function
  Public Function ToStr(v As Object, Optional srcType As String = Nothing, Optional style As Integer = 0) As String
    If TypeOf v Is String Then
      If srcType IsNot Nothing AndAlso IsDate(srcType) Then
        Dim d = ParseDt(v)
        If d.HasValue Then Return FormatDt(d.Value, style, BaseOf(srcType))
      End If
      Return CStr(v)
    End If
    If TypeOf v Is Double Then
      Dim x = CDbl(v)
      If srcType IsNot Nothing AndAlso IsDec(srcType) Then Return x.ToString("F" & ScaleOf(srcType), Inv)
      If srcType IsNot Nothing AndAlso IsInt(srcType) Then Return CLng(Math.Truncate(x)).ToString(Inv)
      ' Floats print with up to 15 significant digits here; SQL Server's default float-to-string
      ' conversion keeps at most 6 and may switch to scientific notation.
      Return x.ToString("G15", Inv)
    End If
    If TypeOf v Is Long AndAlso srcType IsNot Nothing AndAlso IsDec(srcType) AndAlso ScaleOf(srcType) > 0 Then Return CDbl(v).ToString("F" & ScaleOf(srcType), Inv)
    If TypeOf v Is Byte() Then Return Encoding.Unicode.GetString(CType(v, Byte()))
    Return Convert.ToString(v, Inv)
  End Function

  Public Function FormatDt(d As DateTime, style As Integer, Optional srcBase As String = "datetime") As String
    If style = 0 OrElse style = 100 Then Return d.ToString("MMM", Inv) & " " & d.Day.ToString().PadLeft(2) & " " & d.Year & " " & (((d.Hour + 11) Mod 12) + 1).ToString().PadLeft(2) & ":" & d.ToString("mmtt", Inv)
    ' CONVERT styles n (two-digit year) and 100 + n (four-digit year)
    Dim fmts = {"", "MM/dd/yy", "yy.MM.dd", "dd/MM/yy", "dd.MM.yy", "dd-MM-yy", "dd MMM yy", "MMM dd, yy", "HH:mm:ss", "MMM dd yy hh:mm:ss:ffftt", "MM-dd-yy", "yy/MM/dd", "yyMMdd", "dd MMM yy HH:mm:ss:fff", "HH:mm:ss:fff"}
    Dim f = "yyyy-MM-dd HH:mm:ss"
    Select Case style
      Case 1 To 14 : f = fmts(style)
      Case 101 To 114 : f = fmts(style - 100).Replace("yy", "yyyy")
      Case 21, 121 : f = "yyyy-MM-dd HH:mm:ss.fff"
      Case 126 : f = "yyyy-MM-ddTHH:mm:ss.fff"
    End Select
    Return d.ToString(f, Inv)
  End Function

  ' Converts a value to the storage form of a declared T-SQL type (variables, parameters, CAST/CONVERT).
  Public Function Coerce(v As Object, t As String, Optional style As Integer = 0, Optional srcType As String = Nothing) As Object
    If IsNull(v) OrElse t Is Nothing Then Return If(v Is Nothing, Null, v)
    If TypeOf v Is Boolean Then v = If(CBool(v), 1L, 0L)
    If TypeOf v Is DateTime Then v = DtText(CType(v, DateTime))
    If TypeOf v Is Guid Then v = v.ToString().ToUpperInvariant()
    If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then v = Convert.ToInt64(v)
    If TypeOf v Is Decimal OrElse TypeOf v Is Single Then v = Convert.ToDouble(v)
    Dim b = BaseOf(t)
    ' Integer types are not range-checked here, so a value too big for int, smallint or tinyint
    ' stays a Long; SQL Server raises an arithmetic overflow error instead.
    If IsInt(b) Then Return ToLng(v, b)
    If b = "bit" Then
      If TypeOf v Is String Then
        Dim s = CStr(v).Trim().ToLowerInvariant()
        If s = "true" Then Return 1L
        If s = "false" Then Return 0L
      End If
      Return If(ToDbl(v) <> 0, 1L, 0L)
    End If
    If IsDec(b) Then
      ' Decimals become a rounded Double with no precision check here, unlike SQL Server, which
      ' keeps an exact decimal and raises an overflow error when the value exceeds the declared
      ' precision.
      Dim x = Math.Round(ToDbl(v), ScaleOf(t), MidpointRounding.AwayFromZero)
      Return x
    End If
    If IsFloat(b) Then Return ToDbl(v)
    If IsDate(b) Then
      Dim d = ParseDt(v, style)
      If Not d.HasValue Then Throw New SqlError("Conversion failed when converting date and/or time from character string.", 241)
      If b = "date" Then Return DtText(d.Value.Date)
      ' Seconds are dropped here, whereas SQL Server rounds smalldatetime to the nearest minute;
      ' plain datetime also keeps exact milliseconds rather than SQL Server's .000/.003/.007
      ' steps.
      If b = "smalldatetime" Then Return DtText(New DateTime(d.Value.Year, d.Value.Month, d.Value.Day, d.Value.Hour, d.Value.Minute, 0))
      ' time and datetimeoffset also come back as full date-and-time text here, keeping a date
      ' part and losing any offset, unlike SQL Server.
      Return DtText(d.Value)
    End If
    If IsStr(b) Then
      Dim s = ToStr(v, srcType, style)
      Dim n = StrLen(t)
      If n > 0 AndAlso s.Length > n Then s = s.Substring(0, n)
      Return s
    End If
    If IsBin(b) Then
      If TypeOf v Is Byte() Then Return v
      If TypeOf v Is String Then Return Encoding.Unicode.GetBytes(CStr(v))
      ' Numbers give the 8 little-endian bytes of a Long here, while SQL Server's CAST(1 AS
      ' varbinary) gives the 4 big-endian bytes of an int.
      Return BitConverter.GetBytes(ToLng(v))
    End If
    If IsGuid(b) Then
      Dim g As Guid
      If TypeOf v Is Byte() AndAlso CType(v, Byte()).Length = 16 Then Return New Guid(CType(v, Byte())).ToString().ToUpperInvariant()
      If Guid.TryParse(ToStr(v), g) Then Return g.ToString().ToUpperInvariant()
      Throw New SqlError("Conversion failed when converting from a character string to uniqueidentifier.", 8169)
    End If
    Return v
  End Function

  ' Value to bind as a SQLite parameter.
  Public Function ToDb(v As Object) As Object
    If v Is Nothing Then Return Null
    If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
    If TypeOf v Is DateTime Then Return DtText(CType(v, DateTime))
    If TypeOf v Is Decimal Then Return CDbl(CDec(v))
    If TypeOf v Is Guid Then Return v.ToString().ToUpperInvariant()
    Return v
  End Function

  ' ---- date parts
  Private Function NormPart(p As String) As String
    Select Case p.ToLowerInvariant().Trim("'"c, "["c, "]"c)
      Case "year", "yy", "yyyy" : Return "year"
      Case "quarter", "qq", "q" : Return "quarter"
      Case "month", "mm", "m" : Return "month"
      Case "dayofyear", "dy", "y" : Return "dayofyear"
      Case "day", "dd", "d" : Return "day"
      Case "week", "wk", "ww" : Return "week"
      Case "weekday", "dw", "w" : Return "weekday"
      Case "hour", "hh" : Return "hour"
      Case "minute", "mi", "n" : Return "minute"
      Case "second", "ss", "s" : Return "second"
      Case "millisecond", "ms" : Return "millisecond"
    End Select
    ' Dateparts such as microsecond, nanosecond, iso_week and tzoffset throw here, though SQL
    ' Server accepts them.
    Throw New SqlError("'" & p & "' is not a recognized datepart option.", 155)
  End Function
  Public Function DateAdd(part As String, n As Object, d As Object) As Object
    If IsNull(n) OrElse IsNull(d) Then Return Null
    Dim dt = ParseDt(d)
    If Not dt.HasValue Then Throw New SqlError("Conversion failed when converting date and/or time from character string.", 241)
    Dim k = CInt(Math.Truncate(ToDbl(n)))
    Dim x = dt.Value
    Select Case NormPart(part)
      Case "year" : x = x.AddYears(k)
      Case "quarter" : x = x.AddMonths(3 * k)
      Case "month" : x = x.AddMonths(k)
      Case "dayofyear", "day", "weekday" : x = x.AddDays(k)
      Case "week" : x = x.AddDays(7 * k)
      Case "hour" : x = x.AddHours(k)
      Case "minute" : x = x.AddMinutes(k)
      Case "second" : x = x.AddSeconds(k)
      Case "millisecond" : x = x.AddMilliseconds(k)
    End Select
    Return DtText(x)
  End Function
  Public Function DateDiff(part As String, a As Object, b As Object) As Object
    If IsNull(a) OrElse IsNull(b) Then Return Null
    Dim x = ParseDt(a), y = ParseDt(b)
    If Not x.HasValue OrElse Not y.HasValue Then Throw New SqlError("Conversion failed when converting date and/or time from character string.", 241)
    Dim p = x.Value, q = y.Value
    Select Case NormPart(part)
      Case "year" : Return CLng(q.Year - p.Year)
      Case "quarter" : Return CLng((q.Year * 4 + (q.Month - 1) \ 3) - (p.Year * 4 + (p.Month - 1) \ 3))
      Case "month" : Return CLng((q.Year * 12 + q.Month) - (p.Year * 12 + p.Month))
      Case "dayofyear", "day", "weekday" : Return CLng((q.Date - p.Date).TotalDays)
      Case "week"
        Dim wp = Math.Floor((p.Date - New DateTime(1899, 12, 31)).TotalDays / 7), wq = Math.Floor((q.Date - New DateTime(1899, 12, 31)).TotalDays / 7)
        Return CLng(wq - wp)
      Case "hour" : Return CLng(Math.Floor((q - New DateTime(1900, 1, 1)).TotalHours) - Math.Floor((p - New DateTime(1900, 1, 1)).TotalHours))
      Case "minute" : Return CLng(Math.Floor((q - New DateTime(1900, 1, 1)).TotalMinutes) - Math.Floor((p - New DateTime(1900, 1, 1)).TotalMinutes))
      Case "second" : Return CLng(Math.Floor((q - New DateTime(1900, 1, 1)).TotalSeconds) - Math.Floor((p - New DateTime(1900, 1, 1)).TotalSeconds))
      Case Else : Return CLng((q - p).TotalMilliseconds)
    End Select
  End Function
  Public Function DatePart(part As String, d As Object) As Object
    If IsNull(d) Then Return Null
    Dim dt = ParseDt(d)
    If Not dt.HasValue Then Throw New SqlError("Conversion failed when converting date and/or time from character string.", 241)
    Dim x = dt.Value
    Select Case NormPart(part)
      Case "year" : Return CLng(x.Year)
      Case "quarter" : Return CLng((x.Month - 1) \ 3 + 1)
      Case "month" : Return CLng(x.Month)
      Case "dayofyear" : Return CLng(x.DayOfYear)
      Case "day" : Return CLng(x.Day)
      ' Week and weekday assume SET DATEFIRST 7 (Sunday first) and ignore any other setting,
      ' unlike SQL Server.
      Case "week" : Return CLng((x.DayOfYear + CInt(New DateTime(x.Year, 1, 1).DayOfWeek) - 1) \ 7 + 1)
      Case "weekday" : Return CLng(CInt(x.DayOfWeek) + 1)
      Case "hour" : Return CLng(x.Hour)
      Case "minute" : Return CLng(x.Minute)
      Case "second" : Return CLng(x.Second)
      Case Else : Return CLng(x.Millisecond)
    End Select
  End Function

  Private Function A(args As Object(), i As Integer) As Object
    Return If(i < args.Length, args(i), Null)
  End Function
  Private Function S(v As Object) As String
    Return ToStr(v)
  End Function
  Private Function AnyNull(args As Object()) As Boolean
    Return args.Any(Function(x) IsNull(x))
  End Function

  ' Registers the T-SQL built-ins that SQLite lacks (named t_*) on a connection.
  Public Sub RegisterBuiltins(c As SqliteConnection)
    Dim reg = Sub(name As String, f As Func(Of Object(), Object), det As Boolean)
      c.CreateFunction(Of Object)(name, Function(args As Object()) As Object
        Dim r = f(args)
        Return If(r Is Nothing, Null, r)
      End Function, det)
    End Sub
    reg("t_dateadd", Function(a0) DateAdd(S(a0(0)), a0(1), a0(2)), True)
    reg("t_datediff", Function(a0) DateDiff(S(a0(0)), a0(1), a0(2)), True)
    reg("t_datepart", Function(a0) DatePart(S(a0(0)), a0(1)), True)
    reg("t_datename", Function(a0)
      If IsNull(a0(1)) Then Return Null
      Dim p = NormPart(S(a0(0)))
      Dim d = ParseDt(a0(1)).Value
      If p = "month" Then Return d.ToString("MMMM", Inv)
      If p = "weekday" Then Return d.ToString("dddd", Inv)
      Return ToStr(DatePart(p, a0(1)))
    End Function, True)
    reg("t_dt", Function(a0) ToDtText(a0(0)), True)
    reg("t_convert", Function(a0)
      ' (targetType, value, style, sourceType)
      Dim st = If(IsNull(A(a0, 2)), 0, CInt(ToLng(a0(2))))
      Dim src = If(IsNull(A(a0, 3)), Nothing, S(a0(3)))
      Return Coerce(a0(1), S(a0(0)), st, src)
    End Function, True)
    reg("t_len", Function(a0) If(IsNull(a0(0)), Null, CObj(CLng(S(a0(0)).TrimEnd(" "c).Length))), True)
    reg("t_left", Function(a0)
      If AnyNull(a0) Then Return Null
      Dim s0 = S(a0(0)), n = CInt(ToLng(a0(1)))
      If n < 0 Then Throw New SqlError("Invalid length parameter passed to the left function.", 536)
      Return s0.Substring(0, Math.Min(n, s0.Length))
    End Function, True)
    reg("t_right", Function(a0)
      If AnyNull(a0) Then Return Null
      Dim s0 = S(a0(0)), n = CInt(ToLng(a0(1)))
      If n < 0 Then Throw New SqlError("Invalid length parameter passed to the right function.", 536)
      Return s0.Substring(s0.Length - Math.Min(n, s0.Length))
    End Function, True)
    reg("t_substring", Function(a0)
      If AnyNull(a0) Then Return Null
      Dim s0 = S(a0(0)), st = CInt(ToLng(a0(1))), n = CInt(ToLng(a0(2)))
      If n < 0 Then Throw New SqlError("Invalid length parameter passed to the substring function.", 537)
      Dim e = Math.Min(s0.Length + 1, st + n)
      st = Math.Max(1, st)
      If e <= st Then Return ""
      Return s0.Substring(st - 1, e - st)
    End Function, True)
    reg("t_charindex", Function(a0)
      If IsNull(a0(0)) OrElse IsNull(a0(1)) Then Return Null
      Dim st = If(a0.Length > 2 AndAlso Not IsNull(a0(2)), Math.Max(1, CInt(ToLng(a0(2)))), 1)
      Dim h = S(a0(1))
      If st > h.Length Then Return 0L
      ' Matching is ordinal and case-insensitive whatever the collation, as in t_replace; SQL
      ' Server follows the collation, which may be case-sensitive or accent-insensitive.
      Return CLng(h.IndexOf(S(a0(0)), st - 1, StringComparison.OrdinalIgnoreCase) + 1)
    End Function, True)
    reg("t_replace", Function(a0)
      If AnyNull(a0) Then Return Null
      If S(a0(1)) = "" Then Return S(a0(0))
      Return S(a0(0)).Replace(S(a0(1)), S(a0(2)), StringComparison.OrdinalIgnoreCase)
    End Function, True)
    reg("t_concat", Function(a0) String.Concat(a0.Select(Function(x) If(IsNull(x), "", S(x)))), True)
    reg("t_add", Function(a0)
      ' '+' whose operand types are unknown: string concatenation if either side is text.
      If IsNull(a0(0)) OrElse IsNull(a0(1)) Then Return Null
      If TypeOf a0(0) Is String OrElse TypeOf a0(1) Is String Then Return S(a0(0)) & S(a0(1))
      If TypeOf a0(0) Is Long AndAlso TypeOf a0(1) Is Long Then Return CLng(a0(0)) + CLng(a0(1))
      Return ToDbl(a0(0)) + ToDbl(a0(1))
    End Function, True)
    reg("t_newid", Function(a0) Guid.NewGuid().ToString().ToUpperInvariant(), False)
    reg("t_isnumeric", Function(a0)
      If IsNull(a0(0)) Then Return 0L
      If TypeOf a0(0) Is Long OrElse TypeOf a0(0) Is Double Then Return 1L
      Dim s0 = S(a0(0)).Trim(), r As Double
      If s0 = "" OrElse s0 = "." Then Return 0L
      Return If(Double.TryParse(s0, NumberStyles.Float Or NumberStyles.AllowThousands Or NumberStyles.AllowCurrencySymbol, Inv, r) OrElse s0 = "-" OrElse s0 = "+" OrElse s0 = "$", 1L, 0L)
    End Function, True)
    reg("t_ceiling", Function(a0) If(IsNull(a0(0)), Null, If(TypeOf a0(0) Is Long, a0(0), CObj(Math.Ceiling(ToDbl(a0(0)))))), True)
    reg("t_floor", Function(a0) If(IsNull(a0(0)), Null, If(TypeOf a0(0) Is Long, a0(0), CObj(Math.Floor(ToDbl(a0(0)))))), True)
    reg("t_round", Function(a0)
      If IsNull(a0(0)) Then Return Null
      ' ROUND's optional third argument, which makes SQL Server truncate instead of round, is
      ' ignored here.
      Dim n = If(a0.Length > 1, CInt(ToLng(a0(1))), 0)
      If TypeOf a0(0) Is Long AndAlso n >= 0 Then Return a0(0)
      Dim f = Math.Pow(10, n)
      Return Math.Round(ToDbl(a0(0)) * f, MidpointRounding.AwayFromZero) / f
    End Function, True)
    ' Negative counts give an empty string here and in t_replicate, whereas SQL Server's SPACE and
    ' REPLICATE return NULL.
    reg("t_space", Function(a0) If(AnyNull(a0), Null, CObj(New String(" "c, Math.Max(0, CInt(ToLng(a0(0))))))), True)
    reg("t_replicate", Function(a0) If(AnyNull(a0), Null, CObj(String.Concat(Enumerable.Repeat(S(a0(0)), Math.Max(0, CInt(ToLng(a0(1)))))))), True)
    reg("t_reverse", Function(a0) If(AnyNull(a0), Null, CObj(New String(S(a0(0)).Reverse().ToArray()))), True)
    reg("t_stuff", Function(a0)
      If AnyNull(a0.Take(3).ToArray()) Then Return Null
      Dim s0 = S(a0(0)), st = CInt(ToLng(a0(1))), n = CInt(ToLng(a0(2)))
      If st < 1 OrElse st > s0.Length + 1 Then Return Null
      Return s0.Substring(0, st - 1) & If(IsNull(a0(3)), "", S(a0(3))) & s0.Substring(Math.Min(s0.Length, st - 1 + n))
    End Function, True)
    reg("t_like", Function(a0)
      ' LIKE with [] character classes (SQLite's LIKE lacks them)
      If IsNull(a0(0)) OrElse IsNull(a0(1)) Then Return Null
      Return If(System.Text.RegularExpressions.Regex.IsMatch(S(a0(0)), "^" & LikeToRegex(S(a0(1))) & "$", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline), 1L, 0L)
    End Function, True)
    ' Any UTF-16 code unit is produced here, as NCHAR does; SQL Server's CHAR returns NULL outside
    ' 0 to 255.
    reg("t_char", Function(a0) If(IsNull(a0(0)), Null, CObj(ChrW(CInt(ToLng(a0(0)))).ToString())), True)
    reg("t_ascii", Function(a0) If(IsNull(a0(0)) OrElse S(a0(0)) = "", Null, CObj(CLng(AscW(S(a0(0))(0))))), True)
  End Sub

  Public Function LikeToRegex(p As String) As String
    Dim sb As New StringBuilder()
    Dim i = 0
    While i < p.Length
      Dim ch = p(i)
      Select Case ch
        Case "%"c : sb.Append(".*")
        Case "_"c : sb.Append(".")
        Case "["c
          Dim j = p.IndexOf("]"c, i + 1)
          If j < 0 Then
            sb.Append("\[")
          Else
            Dim cls = p.Substring(i + 1, j - i - 1)
            If cls.StartsWith("^") Then cls = "^" & cls.Substring(1).Replace("\", "\\") Else cls = cls.Replace("\", "\\")
            sb.Append("[").Append(cls).Append("]")
            i = j
          End If
        Case Else : sb.Append(System.Text.RegularExpressions.Regex.Escape(ch.ToString()))
      End Select
      i += 1
    End While
    Return sb.ToString()
  End Function
End Module
