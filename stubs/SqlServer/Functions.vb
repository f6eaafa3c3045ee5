' Stand-in for SQL Server: the T-SQL built-in functions, conversions and date handling that
' SQLite lacks, registered on each SQLite connection as user-defined functions.
Imports System.Text.RegularExpressions

Public Class TSqlError
    Inherits Exception
    Public Number As Integer, Level As Integer
    Public Sub New(number As Integer, message As String, Optional level As Integer = 16)
        MyBase.New(message)
        Me.Number = number : Me.Level = level
    End Sub
End Class

Public Module Funcs
    Public ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Public Const Canon As String = "yyyy-MM-dd HH:mm:ss.fff"
    ReadOnly ReCanon As New Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$", RegexOptions.Compiled)
    ReadOnly ReYmd As New Regex("^(\d{4})[-/.](\d{1,2})[-/.](\d{1,2})(?:[ T]+(.+))?$", RegexOptions.Compiled)
    ReadOnly ReDmy As New Regex("^(\d{1,2})[-/.](\d{1,2})[-/.](\d{4}|\d{2})(?:\s+(.+))?$", RegexOptions.Compiled)
    ReadOnly ReIso As New Regex("^(\d{4})(\d\d)(\d\d)(?:\s+(.+))?$", RegexOptions.Compiled)
    ReadOnly ReTime As New Regex("^(\d{1,2}):(\d{1,2})(?::(\d{1,2})(?:[.:](\d{1,7}))?)?\s*([AaPp][Mm])?$", RegexOptions.Compiled)
    ReadOnly Base1900 As New DateTime(1900, 1, 1)

    Public Function IsNull(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function

    Public Function ToCanon(d As DateTime) As String
        Return d.ToString(Canon, Inv)
    End Function

    Public Function IsCanonDate(v As Object) As Boolean
        Return TypeOf v Is String AndAlso ReCanon.IsMatch(DirectCast(v, String))
    End Function

    ' Parses a value as SQL Server would for datetime: strings in ymd, mdy/dmy (by the session's
    ' date format or the CONVERT style), yyyymmdd or month-name forms; numbers as days since 1900.
    Public Function ToDate(v As Object, dmy As Boolean, Optional style As Integer = 0) As Object
        If IsNull(v) Then Return Nothing
        If TypeOf v Is DateTime Then Return v
        If TypeOf v Is Long OrElse TypeOf v Is Double Then Return Base1900.AddDays(CDbl(v))
        If TypeOf v Is Byte() Then Throw New TSqlError(241, "Conversion failed when converting date and/or time from binary.")
        Dim s = CStr(v).Trim()
        If s = "" Then Return Base1900
        If ReCanon.IsMatch(s) Then Return DateTime.ParseExact(s, Canon, Inv)
        Select Case style
            Case 1, 101, 10, 110 : dmy = False
            Case 3, 103, 4, 104, 5, 105, 6, 106, 13, 113 : dmy = True
        End Select
        Dim y, m, d As Integer, rest As String = Nothing
        Dim mt = ReYmd.Match(s)
        If mt.Success Then
            y = mt.Groups(1).Value : m = mt.Groups(2).Value : d = mt.Groups(3).Value : rest = mt.Groups(4).Value
        Else
            mt = ReDmy.Match(s)
            If mt.Success Then
                Dim a As Integer = mt.Groups(1).Value, b As Integer = mt.Groups(2).Value
                If dmy Then d = a : m = b Else m = a : d = b
                y = mt.Groups(3).Value : rest = mt.Groups(4).Value
                If mt.Groups(3).Value.Length = 2 Then y += If(y < 50, 2000, 1900)
            Else
                mt = ReIso.Match(s)
                If mt.Success Then
                    y = mt.Groups(1).Value : m = mt.Groups(2).Value : d = mt.Groups(3).Value : rest = mt.Groups(4).Value
                ElseIf ReTime.IsMatch(s) Then
                    y = 1900 : m = 1 : d = 1 : rest = s
                Else
                    Dim r As DateTime
                    If DateTime.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, r) Then Return r
                    Throw New TSqlError(241, "Conversion failed when converting date and/or time from character string.")
                End If
            End If
        End If
        Try
            Dim dt As New DateTime(y, m, d)
            If Not String.IsNullOrEmpty(rest) Then
                Dim tm = ReTime.Match(rest.Trim())
                If Not tm.Success Then Throw New FormatException()
                Dim h As Integer = tm.Groups(1).Value
                Dim ap = tm.Groups(5).Value.ToUpperInvariant()
                If ap = "PM" AndAlso h < 12 Then h += 12
                If ap = "AM" AndAlso h = 12 Then h = 0
                Dim frac = tm.Groups(4).Value
                ' Times are rounded to whole milliseconds here, whereas SQL Server's datetime
                ' rounds them to .000, .003 or .007 seconds.
                Dim ms = If(frac = "", 0, CInt(Math.Round(CDbl("0." & frac) * 1000, 0)))
                dt = dt.AddHours(h).AddMinutes(CInt(tm.Groups(2).Value)).AddSeconds(If(tm.Groups(3).Value = "", 0, CInt(tm.Groups(3).Value))).AddMilliseconds(ms)
            End If
            Return dt
        Catch ex As Exception When Not TypeOf ex Is TSqlError
            Throw New TSqlError(241, "Conversion failed when converting date and/or time from character string.")
        End Try
    End Function

    Public Function DateText(v As Object, dmy As Boolean, Optional style As Integer = 0) As Object
        Dim d = ToDate(v, dmy, style)
        Return If(d Is Nothing, Nothing, ToCanon(d))
    End Function

    ' CONVERT(varchar, datetime, style)
    Public Function FormatDate(d As DateTime, style As Integer) As String
        Dim f As String
        Select Case style
            Case 1 : f = "MM/dd/yy"
            Case 101 : f = "MM/dd/yyyy"
            Case 2 : f = "yy.MM.dd"
            Case 102 : f = "yyyy.MM.dd"
            Case 3 : f = "dd/MM/yy"
            Case 103 : f = "dd/MM/yyyy"
            Case 4 : f = "dd.MM.yy"
            Case 104 : f = "dd.MM.yyyy"
            Case 5 : f = "dd-MM-yy"
            Case 105 : f = "dd-MM-yyyy"
            Case 6 : f = "dd MMM yy"
            Case 106 : f = "dd MMM yyyy"
            Case 7 : f = "MMM dd, yy"
            Case 107 : f = "MMM dd, yyyy"
            Case 8, 108 : f = "HH:mm:ss"
            Case 10 : f = "MM-dd-yy"
            Case 110 : f = "MM-dd-yyyy"
            Case 11 : f = "yy/MM/dd"
            Case 111 : f = "yyyy/MM/dd"
            Case 12 : f = "yyMMdd"
            Case 112 : f = "yyyyMMdd"
            Case 13, 113 : f = "dd MMM yyyy HH:mm:ss:fff"
            Case 14, 114 : f = "HH:mm:ss:fff"
            Case 20, 120 : f = "yyyy-MM-dd HH:mm:ss"
            Case 21, 121 : f = Canon
            Case 126, 127 : f = "yyyy-MM-ddTHH:mm:ss.fff"
            Case 9, 109
                Return d.ToString("MMM ", Inv) & d.Day.ToString().PadLeft(2) & d.ToString(" yyyy ", Inv) & d.ToString("h:mm:ss:ffftt", Inv).PadLeft(14)
            ' Any style not listed falls back to the default format here, whereas SQL Server
            ' raises an error for a style number it does not support.
            Case Else ' 0, 100
                Return d.ToString("MMM ", Inv) & d.Day.ToString().PadLeft(2) & d.ToString(" yyyy ", Inv) & d.ToString("h:mmtt", Inv).PadLeft(7)
        End Select
        Return d.ToString(f, Inv)
    End Function

    Public Function Part(p As Object) As String
        Select Case CStr(p).ToLowerInvariant()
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
        ' iso_week, microsecond and nanosecond are not recognized here, though SQL Server accepts
        ' them.
        Throw New TSqlError(155, "'" & CStr(p) & "' is not a recognized datepart option.")
    End Function

    Public Function DateAdd(p As String, n As Double, d As DateTime) As DateTime
        Dim k = CInt(Math.Truncate(n))
        Select Case Part(p)
            Case "year" : Return d.AddYears(k)
            Case "quarter" : Return d.AddMonths(3 * k)
            Case "month" : Return d.AddMonths(k)
            Case "week" : Return d.AddDays(7 * k)
            Case "hour" : Return d.AddHours(k)
            Case "minute" : Return d.AddMinutes(k)
            Case "second" : Return d.AddSeconds(k)
            Case "millisecond" : Return d.AddMilliseconds(k)
            Case Else : Return d.AddDays(k)
        End Select
    End Function

    ' DATEDIFF counts the boundaries crossed between the two dates.
    Public Function DateDiff(p As String, a As DateTime, b As DateTime) As Long
        Select Case Part(p)
            Case "year" : Return b.Year - a.Year
            Case "quarter" : Return (b.Year * 4 + (b.Month - 1) \ 3) - (a.Year * 4 + (a.Month - 1) \ 3)
            Case "month" : Return (b.Year * 12 + b.Month) - (a.Year * 12 + a.Month)
            Case "week" : Return Math.Floor((b.Date - Base1900.AddDays(-1)).Days / 7) - Math.Floor((a.Date - Base1900.AddDays(-1)).Days / 7)
            Case "hour" : Return CLng((Trunc(b, TimeSpan.TicksPerHour) - Trunc(a, TimeSpan.TicksPerHour)).TotalHours)
            Case "minute" : Return CLng((Trunc(b, TimeSpan.TicksPerMinute) - Trunc(a, TimeSpan.TicksPerMinute)).TotalMinutes)
            Case "second" : Return CLng((Trunc(b, TimeSpan.TicksPerSecond) - Trunc(a, TimeSpan.TicksPerSecond)).TotalSeconds)
            ' Results come back as Long with no overflow check, whereas SQL Server's DATEDIFF
            ' returns int and raises an error when the count overflows.
            Case "millisecond" : Return CLng((b - a).TotalMilliseconds)
            Case Else : Return (b.Date - a.Date).Days
        End Select
    End Function

    Function Trunc(d As DateTime, unit As Long) As DateTime
        Return New DateTime(d.Ticks - d.Ticks Mod unit)
    End Function

    Public Function DatePart(p As String, d As DateTime) As Long
        Select Case Part(p)
            Case "year" : Return d.Year
            Case "quarter" : Return (d.Month - 1) \ 3 + 1
            Case "month" : Return d.Month
            Case "dayofyear" : Return d.DayOfYear
            ' Weeks and weekdays assume Sunday is the first day, which matches SQL Server's
            ' default DATEFIRST of 7, but SET DATEFIRST has no effect here.
            Case "week" : Return (d.DayOfYear + CInt(New DateTime(d.Year, 1, 1).DayOfWeek) - 1) \ 7 + 1
            Case "weekday" : Return CInt(d.DayOfWeek) + 1
            Case "hour" : Return d.Hour
            Case "minute" : Return d.Minute
            Case "second" : Return d.Second
            Case "millisecond" : Return d.Millisecond
            Case Else : Return d.Day
        End Select
    End Function

    Public Function ToLong(v As Object) As Object
        If IsNull(v) Then Return Nothing
        Select Case True
            Case TypeOf v Is Long : Return v
            Case TypeOf v Is Double : Return CLng(Math.Truncate(CDbl(v)))
            Case TypeOf v Is Boolean : Return If(CBool(v), 1L, 0L)
            Case TypeOf v Is String
                Dim s = CStr(v).Trim(), r As Long
                If s = "" Then Return 0L
                If Long.TryParse(s, NumberStyles.AllowLeadingSign, Inv, r) Then Return r
                Throw New TSqlError(245, "Conversion failed when converting the varchar value '" & CStr(v) & "' to data type int.")
        End Select
        Return Convert.ToInt64(v, Inv)
    End Function

    Public Function ToDbl(v As Object) As Object
        If IsNull(v) Then Return Nothing
        Select Case True
            Case TypeOf v Is Double : Return v
            Case TypeOf v Is Long : Return CDbl(v)
            Case TypeOf v Is String
                Dim s = CStr(v).Trim(), r As Double
                If s = "" Then Return 0.0
                If Double.TryParse(s.TrimStart("$"c), NumberStyles.Float, Inv, r) Then Return r
                Throw New TSqlError(8114, "Error converting data type varchar to numeric.")
        End Select
        Return Convert.ToDouble(v, Inv)
    End Function

    Public Function ToBit(v As Object) As Object
        If IsNull(v) Then Return Nothing
        If TypeOf v Is String Then
            Select Case CStr(v).Trim().ToLowerInvariant()
                Case "true" : Return 1L
                Case "false" : Return 0L
            End Select
        End If
        Return If(CDbl(ToDbl(v)) <> 0, 1L, 0L)
    End Function

    Public Function ToGuid(v As Object) As Object
        If IsNull(v) Then Return Nothing
        If TypeOf v Is Guid Then Return v.ToString().ToUpperInvariant()
        If TypeOf v Is Byte() AndAlso DirectCast(v, Byte()).Length = 16 Then Return New Guid(DirectCast(v, Byte())).ToString("D").ToUpperInvariant()
        Dim g As Guid
        If Guid.TryParse(CStr(v).Trim(), g) Then Return g.ToString("D").ToUpperInvariant()
        Throw New TSqlError(8169, "Conversion failed when converting from a character string to uniqueidentifier.")
    End Function

    ' CONVERT/CAST to a character type; kind is the source type category ("d" for datetime).
    Public Function ToStr(v As Object, style As Integer, len As Integer, kind As String, dmy As Boolean) As Object
        If IsNull(v) Then Return Nothing
        Dim s As String
        If kind = "d" OrElse (kind = "" AndAlso IsCanonDate(v)) Then
            s = FormatDate(ToDate(v, dmy), style)
        ElseIf TypeOf v Is Double Then
            ' Floats show up to 15 significant digits here, while SQL Server's default style shows
            ' at most 6 digits and switches to scientific notation.
            s = If(kind = "m", CDbl(v).ToString("0.00", Inv), CDbl(v).ToString("G15", Inv))
        ElseIf TypeOf v Is Byte() Then
            s = Encoding.Latin1.GetString(DirectCast(v, Byte()))
        Else
            s = Convert.ToString(v, Inv)
        End If
        ' Longer values are cut to len here, whereas SQL Server gives * when an int is too long
        ' for the target length.
        If len > 0 AndAlso s.Length > len Then s = s.Substring(0, len)
        Return s
    End Function

    ReadOnly LikeCache As New Concurrent.ConcurrentDictionary(Of String, Regex)

    ' T-SQL LIKE: case-insensitive, with [] character classes and an optional escape character
    Function LikeRegex(pattern As String, esc As String) As Regex
        Return LikeCache.GetOrAdd(pattern & ChrW(0) & esc, Function(k) New Regex("^" & LikeBody(pattern, esc) & "$", RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant))
    End Function

    Function LikeBody(pattern As String, esc As String) As String
        Dim sb As New StringBuilder(), i = 0
        While i < pattern.Length
            Dim c = pattern(i), j = If(c = "["c, pattern.IndexOf("]"c, i + 1), -1)
            If esc <> "" AndAlso c = esc(0) AndAlso i + 1 < pattern.Length Then
                i += 1 : sb.Append(Regex.Escape(pattern(i)))
            ElseIf c = "%"c Then
                sb.Append(".*")
            ElseIf c = "_"c Then
                sb.Append(".")
            ElseIf j > i + 1 Then
                Dim body = pattern.Substring(i + 1, j - i - 1)
                Dim neg = body.StartsWith("^")
                sb.Append("[" & If(neg, "^", "") & body.Substring(If(neg, 1, 0)).Replace("\", "\\").Replace("[", "\[") & "]")
                i = j
            Else
                sb.Append(Regex.Escape(c))
            End If
            i += 1
        End While
        Return sb.ToString()
    End Function

    Function Str(v As Object) As String
        If TypeOf v Is Double Then Return CDbl(v).ToString("G15", Inv)
        Return Convert.ToString(v, Inv)
    End Function

    Function AnyNull(a As Object()) As Boolean
        Return a.Any(Function(x) IsNull(x))
    End Function

    Function Num(v As Object) As Integer
        Return CInt(ToLong(v))
    End Function

    ' + : numbers add, strings concatenate, a string beside a number is converted to the number
    Function Add(a As Object(), dmy As Boolean) As Object
        If AnyNull(a) OrElse TypeOf a(0) Is Byte() OrElse TypeOf a(1) Is Byte() Then Return Nothing
        If TypeOf a(0) Is String AndAlso TypeOf a(1) Is String Then Return CStr(a(0)) & CStr(a(1))
        If IsCanonDate(a(0)) Then Return ToCanon(CDate(ToDate(a(0), dmy)).AddDays(ToDbl(a(1))))
        ' A string beside an integer becomes a Double here, so '5' + 1 gives 6.0, whereas SQL
        ' Server converts the string to int and gives 6.
        Dim x = If(TypeOf a(0) Is String, ToDbl(a(0)), a(0)), y = If(TypeOf a(1) Is String, ToDbl(a(1)), a(1))
        If TypeOf x Is Long AndAlso TypeOf y Is Long Then Return CLng(x) + CLng(y)
        Return CDbl(x) + CDbl(y)
    End Function

    Function DateName(p As Object, d As DateTime) As String
        Select Case Part(p)
            Case "month" : Return d.ToString("MMMM", Inv)
            Case "weekday" : Return d.ToString("dddd", Inv)
        End Select
        Return DatePart(p, d).ToString()
    End Function

    Function IsDate(v As Object, dmy As Boolean) As Long
        Try
            Return If(TypeOf v Is String AndAlso ToDate(v, dmy) IsNot Nothing, 1L, 0L)
        Catch
            Return 0L
        End Try
    End Function

    Function SubString(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Dim s = Str(a(0)), st = Num(a(1)) - 1, en = Math.Min(st + Num(a(2)), s.Length)
        st = Math.Max(0, st)
        Return If(en <= st, "", s.Substring(st, en - st))
    End Function

    Function CharIndex(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Dim st = If(a.Length > 2, Math.Max(0, Num(a(2)) - 1), 0), s = Str(a(1))
        Return If(st > s.Length, 0L, CLng(s.IndexOf(Str(a(0)), st, StringComparison.OrdinalIgnoreCase) + 1))
    End Function

    Function PatIndex(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        ' % is stripped from both ends and the match is not anchored, so a pattern is found
        ' anywhere, whereas SQL Server needs a match at the start unless the pattern begins with
        ' %.
        Dim m = Regex.Match(Str(a(1)), LikeBody(Str(a(0)).Trim("%"c), ""), RegexOptions.IgnoreCase)
        Return If(m.Success, CLng(m.Index + 1), 0L)
    End Function

    Function Stuff(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Dim s = Str(a(0)), st = Num(a(1)) - 1
        ' A start one past the end appends the replacement here, so STUFF('abc', 4, 0, 'x') gives
        ' 'abcx', whereas SQL Server returns NULL when start exceeds the length.
        If st < 0 OrElse st > s.Length Then Return Nothing
        Return s.Substring(0, st) & Str(a(3)) & s.Substring(Math.Min(s.Length, st + Num(a(2))))
    End Function

    Function StrFn(a As Object()) As Object
        If IsNull(a(0)) Then Return Nothing
        Dim w = If(a.Length > 1, Num(a(1)), 10), s = CDbl(ToDbl(a(0))).ToString("F" & If(a.Length > 2, Num(a(2)), 0), Inv)
        Return If(s.Length > w, New String("*"c, w), s.PadLeft(w))
    End Function

    Function IsNumeric(v As Object) As Long
        Dim r As Double
        Return If(Not IsNull(v) AndAlso (TypeOf v IsNot String OrElse Double.TryParse(CStr(v), NumberStyles.Float Or NumberStyles.AllowThousands Or NumberStyles.AllowCurrencySymbol, Inv, r)), 1L, 0L)
    End Function

    Function Math1(v As Object, f As Func(Of Double, Double)) As Object
        If IsNull(v) Then Return Nothing
        If TypeOf v Is Long Then Return CLng(f(CDbl(v)))
        Return f(CDbl(ToDbl(v)))
    End Function

    ' Registers the functions on a connection; dmy gives the session's current date order.
    Public Sub Register(c As SqliteConnection, dmy As Func(Of Boolean))
        c.CreateCollation("CI", Function(a, b) String.Compare(a.TrimEnd(" "c), b.TrimEnd(" "c), StringComparison.OrdinalIgnoreCase))
        Dim F = Sub(name As String, fn As Func(Of Object(), Object)) c.CreateFunction(name, fn, Not name.StartsWith("t_get") AndAlso name <> "t_newid" AndAlso name <> "t_rand")
        Dim D = Function(v As Object) CDate(ToDate(v, dmy()))
        F("t_getdate", Function(a) ToCanon(DateTime.Now))
        F("t_getutcdate", Function(a) ToCanon(DateTime.UtcNow))
        F("t_newid", Function(a) Guid.NewGuid().ToString("D").ToUpperInvariant())
        ' Any seed argument is ignored, so t_rand(seed) does not repeat its values the way SQL
        ' Server's RAND(seed) does.
        F("t_rand", Function(a) Random.Shared.NextDouble())
        F("t_dateadd", Function(a) If(IsNull(a(1)) OrElse IsNull(a(2)), Nothing, ToCanon(DateAdd(a(0), ToDbl(a(1)), D(a(2))))))
        F("t_datediff", Function(a) If(IsNull(a(1)) OrElse IsNull(a(2)), Nothing, CObj(DateDiff(a(0), D(a(1)), D(a(2))))))
        F("t_datepart", Function(a) If(IsNull(a(1)), Nothing, CObj(DatePart(a(0), D(a(1))))))
        F("t_datename", Function(a) If(IsNull(a(1)), Nothing, DateName(a(0), D(a(1)))))
        F("t_todate", Function(a) If(IsNull(a(0)), Nothing, ToCanon(ToDate(a(0), dmy(), If(a.Length > 1, Num(a(1)), 0)))))
        F("t_isdate", Function(a) IsDate(a(0), dmy()))
        F("t_int", Function(a) ToLong(a(0)))
        F("t_num", Function(a) If(a.Length > 1 AndAlso Not IsNull(a(0)), Math.Round(CDbl(ToDbl(a(0))), Num(a(1)), MidpointRounding.AwayFromZero), ToDbl(a(0))))
        F("t_bit", Function(a) ToBit(a(0)))
        F("t_guid", Function(a) ToGuid(a(0)))
        F("t_tostr", Function(a) ToStr(a(0), Num(a(1)), Num(a(2)), CStr(a(3)), dmy()))
        F("t_isnumeric", Function(a) IsNumeric(a(0)))
        F("t_add", Function(a) Add(a, dmy()))
        F("t_len", Function(a) If(IsNull(a(0)), Nothing, CObj(CLng(Str(a(0)).TrimEnd(" "c).Length))))
        F("t_datalength", Function(a) If(IsNull(a(0)), Nothing, CObj(If(TypeOf a(0) Is Byte(), DirectCast(a(0), Byte()).LongLength, If(TypeOf a(0) Is String, CLng(CStr(a(0)).Length * 2), 8L)))))
        ' A negative length gives an empty string here, whereas SQL Server's LEFT and RIGHT raise
        ' an invalid length error.
        F("t_left", Function(a) If(AnyNull(a), Nothing, Str(a(0)).Substring(0, Math.Max(0, Math.Min(Num(a(1)), Str(a(0)).Length)))))
        F("t_right", Function(a) If(AnyNull(a), Nothing, Str(a(0)).Substring(Str(a(0)).Length - Math.Max(0, Math.Min(Num(a(1)), Str(a(0)).Length)))))
        F("t_substring", AddressOf SubString)
        F("t_charindex", AddressOf CharIndex)
        F("t_patindex", AddressOf PatIndex)
        F("t_replace", Function(a) If(AnyNull(a), Nothing, If(Str(a(1)) = "", Str(a(0)), Str(a(0)).Replace(Str(a(1)), Str(a(2)), StringComparison.OrdinalIgnoreCase))))
        ' A negative count gives an empty string here, whereas SQL Server's REPLICATE returns
        ' NULL.
        F("t_replicate", Function(a) If(AnyNull(a), Nothing, String.Concat(Enumerable.Repeat(Str(a(0)), Math.Max(0, Num(a(1)))))))
        F("t_reverse", Function(a) If(AnyNull(a), Nothing, New String(Str(a(0)).Reverse().ToArray())))
        F("t_stuff", AddressOf Stuff)
        F("t_str", AddressOf StrFn)
        F("t_concat", Function(a) String.Concat(a.Select(Function(x) If(IsNull(x), "", Str(x)))))
        F("t_floor", Function(a) Math1(a(0), AddressOf Math.Floor))
        F("t_ceiling", Function(a) Math1(a(0), AddressOf Math.Ceiling))
        F("t_sign", Function(a) Math1(a(0), Function(x) Math.Sign(x)))
        ' The result is always a float here, whereas SQL Server's POWER returns the type of its
        ' first argument, so POWER(2, -1) is 0.
        F("t_power", Function(a) If(AnyNull(a), Nothing, CObj(Math.Pow(ToDbl(a(0)), ToDbl(a(1))))))
        ' A negative input gives NaN here, whereas SQL Server raises an invalid floating point
        ' operation error.
        F("t_sqrt", Function(a) If(IsNull(a(0)), Nothing, CObj(Math.Sqrt(ToDbl(a(0))))))
        F("t_ascii", Function(a) If(IsNull(a(0)) OrElse Str(a(0)) = "", Nothing, CObj(CLng(AscW(Str(a(0))(0))))))
        ' Codes outside 0 to 255 still give a character here, whereas SQL Server's CHAR returns
        ' NULL for them.
        F("t_char", Function(a) If(IsNull(a(0)), Nothing, CStr(ChrW(Num(a(0))))))
        Dim lk = Function(p As Object, v As Object, e As Object) As Object
                     If IsNull(p) OrElse IsNull(v) Then Return Nothing
                     Return If(LikeRegex(Str(p), If(IsNull(e), "", Str(e))).IsMatch(Str(v)), 1L, 0L)
                 End Function
        c.CreateFunction(Of Object, Object, Object)("like", Function(p, v) lk(p, v, Nothing), True)
        c.CreateFunction(Of Object, Object, Object, Object)("like", Function(p, v, e) lk(p, v, e), True)
    End Sub
End Module
