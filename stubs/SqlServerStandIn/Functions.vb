' Stand-in for SQL Server (SQLite underneath): T-SQL built-in functions written in .NET and
' registered with SQLite (Mono.Data.Sqlite SqliteFunction). The translator calls them as tsql_*.
' UPPER, LOWER, LIKE and the NOCASE collation are replaced by case-insensitive .NET versions,
' as a SQL Server database with a case-insensitive collation behaves.
Imports System.Text.RegularExpressions

Friend MustInherit Class TFn
    Inherits SqliteFunction

    ' An exception can't pass through SQLite; it is kept here and thrown by the runner afterwards.
    <ThreadStatic> Public Shared Pending As Exception

    Public Overrides Function Invoke(args As Object()) As Object
        Try
            Return ToDb(F(args))
        Catch ex As Exception
            If Pending Is Nothing Then Pending = ex
            Return DBNull.Value
        End Try
    End Function

    Protected MustOverride Function F(a As Object()) As Object

    Public Shared Sub RegisterAll()
        For Each t In GetType(TFn).Assembly.GetTypes()
            If t.GetCustomAttributes(GetType(SqliteFunctionAttribute), False).Length > 0 Then SqliteFunction.RegisterFunction(t)
        Next
    End Sub

    Protected Shared Function AnyNull(a As Object()) As Boolean
        Return a.Any(Function(x) IsNull(x))
    End Function

    Protected Shared Function S(v As Object) As String
        Return AsText(v)
    End Function

    Protected Shared Function N(v As Object) As Integer
        Return CInt(ToLong(v))
    End Function
End Class

<SqliteFunction(Name:="tsql_add", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnAdd : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        Return Funcs.Arith(a(0), a(1), 1)
    End Function
End Class

<SqliteFunction(Name:="tsql_sub", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnSub : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        Return Funcs.Arith(a(0), a(1), -1)
    End Function
End Class

<SqliteFunction(Name:="tsql_len", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnLen : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Return CLng(S(a(0)).TrimEnd(" "c).Length)
    End Function
End Class

<SqliteFunction(Name:="tsql_datalength", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnDataLength : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        If TypeOf a(0) Is Byte() Then Return CLng(CType(a(0), Byte()).Length)
        If TypeOf a(0) Is String Then Return CLng(S(a(0)).Length * 2)
        ' Any value that is neither binary nor text gives 8, and text counts 2 bytes per
        ' character; SQL Server gives 4 for an int and 1 byte per character for varchar.
        Return 8L
    End Function
End Class

<SqliteFunction(Name:="tsql_left", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnLeft : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Dim x = S(a(0))
        Return x.Substring(0, Math.Min(x.Length, N(a(1))))
    End Function
End Class

<SqliteFunction(Name:="tsql_right", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnRight : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Dim x = S(a(0)), k = Math.Min(x.Length, N(a(1)))
        Return x.Substring(x.Length - k)
    End Function
End Class

<SqliteFunction(Name:="tsql_charindex", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnCharIndex : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Dim what = S(a(0)), inText = S(a(1))
        Dim st = If(a.Length > 2, Math.Max(N(a(2)), 1), 1)
        If what.Length = 0 OrElse st > inText.Length Then Return 0L
        Return CLng(inText.IndexOf(what, st - 1, StringComparison.OrdinalIgnoreCase) + 1)
    End Function
End Class

<SqliteFunction(Name:="tsql_patindex", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnPatIndex : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Dim p = S(a(0))
        Dim rx = Funcs.LikeRegex(p.TrimStart("%"c).TrimEnd("%"c), Nothing, False)
        Dim m = rx.Match(S(a(1)))
        ' Only leading and trailing % are stripped, and the match may stop before the end, so a
        ' pattern of ab in abc gives 1 here; SQL Server gives 0, because without a trailing % the
        ' pattern must reach the end of the text.
        If Not m.Success OrElse (Not p.StartsWith("%") AndAlso m.Index > 0) Then Return 0L
        Return CLng(m.Index + 1)
    End Function
End Class

<SqliteFunction(Name:="tsql_replace", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class FnReplace : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        If S(a(1)).Length = 0 Then Return S(a(0))
        Return Regex.Replace(S(a(0)), Regex.Escape(S(a(1))), S(a(2)).Replace("$", "$$"), RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    End Function
End Class

<SqliteFunction(Name:="tsql_replicate", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnReplicate : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) OrElse N(a(1)) < 0 Then Return Nothing
        Return String.Concat(Enumerable.Repeat(S(a(0)), N(a(1))))
    End Function
End Class

<SqliteFunction(Name:="tsql_reverse", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnReverse : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Return New String(S(a(0)).Reverse().ToArray())
    End Function
End Class

<SqliteFunction(Name:="tsql_space", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnSpace : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) OrElse N(a(0)) < 0 Then Return Nothing
        Return New String(" "c, N(a(0)))
    End Function
End Class

<SqliteFunction(Name:="tsql_str", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnStr : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Dim len = If(a.Length > 1, N(a(1)), 10), dec = If(a.Length > 2, N(a(2)), 0)
        Dim r = Math.Round(ToDbl(a(0)), dec, MidpointRounding.AwayFromZero).ToString("F" & dec, Inv)
        Return If(r.Length > len, New String("*"c, len), r.PadLeft(len))
    End Function
End Class

<SqliteFunction(Name:="tsql_stuff", Arguments:=4, FuncType:=FunctionType.Scalar)>
Friend Class FnStuff : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If IsNull(a(0)) OrElse IsNull(a(1)) OrElse IsNull(a(2)) Then Return Nothing
        Dim x = S(a(0)), st = N(a(1)), ln = N(a(2))
        If st < 1 OrElse st > x.Length OrElse ln < 0 Then Return Nothing
        Return x.Substring(0, st - 1) & If(IsNull(a(3)), "", S(a(3))) & x.Substring(Math.Min(x.Length, st - 1 + ln))
    End Function
End Class

<SqliteFunction(Name:="tsql_concat", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnConcat : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        Return String.Concat(a.Select(Function(x) If(IsNull(x), "", S(x))))
    End Function
End Class

<SqliteFunction(Name:="tsql_concat_ws", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnConcatWs : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        Return String.Join(If(IsNull(a(0)), "", S(a(0))), a.Skip(1).Where(Function(x) Not IsNull(x)).Select(Function(x) S(x)))
    End Function
End Class

<SqliteFunction(Name:="tsql_quotename", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnQuoteName : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Dim q = If(a.Length > 1, S(a(1)), "[")
        ' Any string is taken as the quote character, and { closes with { instead of }; SQL Server
        ' closes { with } and returns NULL for input over 128 characters or an unsupported quote
        ' character.
        Dim close = If(q = "[", "]", If(q = "(", ")", If(q = "<", ">", q)))
        Return q & S(a(0)).Replace(close, close & close) & close
    End Function
End Class

<SqliteFunction(Name:="tsql_format", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnFormat : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If IsNull(a(0)) OrElse IsNull(a(1)) Then Return Nothing
        Dim c = If(a.Length > 2 AndAlso Not IsNull(a(2)), CultureInfo.GetCultureInfo(S(a(2))), CultureInfo.CurrentCulture)
        Dim v = a(0), d As Date
        ' Text that parses as a date is formatted as a date, and other non-Long values as Double,
        ' and the default culture is the process culture. SQL Server rejects character input to
        ' FORMAT, uses the session language, and returns NULL for an invalid format string, which
        ' throws here.
        If TypeOf v Is String AndAlso TryParseDate(CStr(v), d) Then Return d.ToString(S(a(1)), c)
        If TypeOf v Is Long Then Return CLng(v).ToString(S(a(1)), c)
        Return ToDbl(v).ToString(S(a(1)), c)
    End Function
End Class

<SqliteFunction(Name:="tsql_isnumeric", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnIsNumeric : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        Dim d As Double
        If TypeOf a(0) Is Long OrElse TypeOf a(0) Is Double Then Return 1L
        Return If(TypeOf a(0) Is String AndAlso Double.TryParse(S(a(0)), NumberStyles.Any, Inv, d), 1L, 0L)
    End Function
End Class

<SqliteFunction(Name:="tsql_isdate", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnIsDate : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        Dim d As Date
        Return If(TypeOf a(0) Is String AndAlso TryParseDate(S(a(0)), d), 1L, 0L)
    End Function
End Class

<SqliteFunction(Name:="tsql_choose", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnChoose : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If IsNull(a(0)) Then Return Nothing
        Dim i = N(a(0))
        Return If(i >= 1 AndAlso i < a.Length, a(i), Nothing)
    End Function
End Class

<SqliteFunction(Name:="tsql_round", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnRound : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If IsNull(a(0)) OrElse IsNull(a(1)) Then Return Nothing
        Dim digits = N(a(1)), trunc = a.Length > 2 AndAlso Not IsNull(a(2)) AndAlso ToLong(a(2)) <> 0
        Dim x = ToDbl(a(0)), p = Math.Pow(10, digits)
        Dim r = If(trunc, Math.Truncate(x * p) / p, If(digits >= 0 AndAlso digits <= 15, Math.Round(x, digits, MidpointRounding.AwayFromZero), Math.Round(x * p, MidpointRounding.AwayFromZero) / p))
        If TypeOf a(0) Is Long Then Return CLng(r)
        Return r
    End Function
End Class

<SqliteFunction(Name:="tsql_square", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnSquare : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Return ToDbl(a(0)) * ToDbl(a(0))
    End Function
End Class

<SqliteFunction(Name:="upper", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnUpper : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Return S(a(0)).ToUpperInvariant()
    End Function
End Class

<SqliteFunction(Name:="lower", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnLower : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Return S(a(0)).ToLowerInvariant()
    End Function
End Class

<SqliteFunction(Name:="like", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnLike : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Return If(Funcs.LikeRegex(S(a(0)), Nothing, True).IsMatch(S(a(1))), 1L, 0L)
    End Function
End Class

<SqliteFunction(Name:="like", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class FnLikeEscape : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If IsNull(a(0)) OrElse IsNull(a(1)) Then Return Nothing
        Return If(Funcs.LikeRegex(S(a(0)), If(IsNull(a(2)), Nothing, S(a(2))), True).IsMatch(S(a(1))), 1L, 0L)
    End Function
End Class

' Case-insensitive comparison that ignores trailing blanks, as SQL Server's default collation.
<SqliteFunction(Name:="NOCASE", FuncType:=FunctionType.Collation)>
Friend Class CollNoCase : Inherits SqliteFunction
    Public Overrides Function Compare(param1 As String, param2 As String) As Integer
        Return String.Compare(param1.TrimEnd(" "c), param2.TrimEnd(" "c), CultureInfo.InvariantCulture, CompareOptions.IgnoreCase)
    End Function
End Class

' DATETIME columns compare as dates, so '20240305', '05.03.2024' or '2024-03-05' match the stored text.
<SqliteFunction(Name:="TSQLDATE", FuncType:=FunctionType.Collation)>
Friend Class CollDate : Inherits SqliteFunction
    Public Overrides Function Compare(param1 As String, param2 As String) As Integer
        If param1.Length = 23 AndAlso param2.Length = 23 Then Return String.CompareOrdinal(param1, param2)
        Dim a, b As Date
        If TryParseDate(param1, a) AndAlso TryParseDate(param2, b) Then Return a.CompareTo(b)
        Return String.CompareOrdinal(param1, param2)
    End Function
End Class

<SqliteFunction(Name:="tsql_datepart", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnDatePart : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Return Funcs.DatePart(S(a(0)), AsDate(a(1)))
    End Function
End Class

<SqliteFunction(Name:="tsql_datename", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnDateName : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Dim d = AsDate(a(1))
        Select Case Funcs.Part(S(a(0)))
            ' Month and weekday names come from the process culture; SQL Server takes them from
            ' the session language.
            Case "m" : Return d.ToString("MMMM", CultureInfo.CurrentCulture)
            Case "dw" : Return d.ToString("dddd", CultureInfo.CurrentCulture)
        End Select
        Return Funcs.DatePart(S(a(0)), d).ToString(Inv)
    End Function
End Class

<SqliteFunction(Name:="tsql_dateadd", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class FnDateAdd : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Dim d = AsDate(a(2)), k = CInt(Math.Truncate(ToDbl(a(1))))
        Select Case Funcs.Part(S(a(0)))
            Case "y" : d = d.AddYears(k)
            Case "q" : d = d.AddMonths(3 * k)
            Case "m" : d = d.AddMonths(k)
            Case "d", "dy", "dw" : d = d.AddDays(k)
            Case "wk" : d = d.AddDays(7 * k)
            Case "h" : d = d.AddHours(k)
            Case "mi" : d = d.AddMinutes(k)
            Case "s" : d = d.AddSeconds(k)
            Case "ms" : d = d.AddMilliseconds(k)
            Case Else : Throw New ArgumentException("DATEADD: unknown date part " & S(a(0)))
        End Select
        Return d
    End Function
End Class

<SqliteFunction(Name:="tsql_datediff", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class FnDateDiff : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Return Funcs.DateDiff(S(a(0)), AsDate(a(1)), AsDate(a(2)))
    End Function
End Class

<SqliteFunction(Name:="tsql_eomonth", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnEoMonth : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If IsNull(a(0)) Then Return Nothing
        Dim d = AsDate(a(0)).Date.AddMonths(If(a.Length > 1 AndAlso Not IsNull(a(1)), N(a(1)), 0))
        Return New Date(d.Year, d.Month, Date.DaysInMonth(d.Year, d.Month))
    End Function
End Class

<SqliteFunction(Name:="tsql_datefromparts", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class FnDateFromParts : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Return New Date(N(a(0)), N(a(1)), N(a(2)))
    End Function
End Class

<SqliteFunction(Name:="tsql_convert", Arguments:=4, FuncType:=FunctionType.Scalar)>
Friend Class FnConvert : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        Return ConvertTo(S(a(0)), a(1), a(2), Not IsNull(a(3)) AndAlso ToLong(a(3)) <> 0)
    End Function
End Class

<SqliteFunction(Name:="tsql_newid", Arguments:=0, FuncType:=FunctionType.Scalar)>
Friend Class FnNewId : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        Return Guid.NewGuid()
    End Function
End Class

' The parts of a delimited string as a JSON array, for json_each (stands in for dbo.spSplitString).
<SqliteFunction(Name:="tsql_splitjson", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnSplitJson : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If IsNull(a(0)) Then Return "[]"
        Dim sep = If(IsNull(a(1)) OrElse S(a(1)).Length = 0, ",", S(a(1)))
        Dim parts = S(a(0)).Split({sep}, StringSplitOptions.None).Select(Function(p) p.Trim()).Where(Function(p) p.Length > 0)
        Return "[" & String.Join(",", parts.Select(Function(p) Funcs.JsonString(p))) & "]"
    End Function
End Class

<SqliteFunction(Name:="tsql_xmlescape", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnXmlEscape : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If AnyNull(a) Then Return Nothing
        Return S(a(0)).Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace(vbCr, "&#x0D;")
    End Function
End Class

' Scalar functions defined by CREATE FUNCTION: tsql_udf('schema.name', args...).
<SqliteFunction(Name:="tsql_udf", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnUdf : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        Return Runner.CallFunction(S(a(0)), a.Skip(1).ToArray())
    End Function
End Class

<SqliteFunction(Name:="tsql_objectid", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Friend Class FnObjectId : Inherits TFn
    Protected Overrides Function F(a As Object()) As Object
        If IsNull(a(0)) Then Return Nothing
        Return Runner.ObjectId(S(a(0)))
    End Function
End Class

Friend Module Funcs
    Private ReadOnly LikeCache As New Dictionary(Of String, Regex)

    ' T-SQL "+" and "-": numbers add, strings concatenate, a date and a number shift by days.
    Public Function Arith(a As Object, b As Object, sign As Integer) As Object
        If IsNull(a) OrElse IsNull(b) Then Return DBNull.Value
        If sign > 0 AndAlso TypeOf a Is String AndAlso TypeOf b Is String Then Return CStr(a) & CStr(b)
        If sign > 0 AndAlso TypeOf a Is Byte() AndAlso TypeOf b Is Byte() Then Return CType(a, Byte()).Concat(CType(b, Byte())).ToArray()
        Dim x, y As Double
        Dim na = TryNumber(a, x), nb = TryNumber(b, y)
        If na AndAlso nb Then
            Dim la, lb As Long
            If IsInt(a, la) AndAlso IsInt(b, lb) Then
                ' If the Long result overflows, it falls back to Double arithmetic; SQL Server
                ' raises an arithmetic overflow error instead.
                Try
                    Return If(sign > 0, la + lb, la - lb)
                Catch ex As OverflowException
                End Try
            End If
            Return If(sign > 0, x + y, x - y)
        End If
        Dim d, d2 As Date
        If nb AndAlso TryDate(a, d) Then Return DateText(d.AddDays(sign * y))
        If sign > 0 AndAlso na AndAlso TryDate(b, d) Then Return DateText(d.AddDays(x))
        If sign < 0 Then
            If TryDate(a, d) AndAlso TryDate(b, d2) Then Return DateText(New Date(1900, 1, 1) + (d - d2))
            Throw New InvalidCastException("Operand type clash: can't subtract '" & AsText(b) & "' from '" & AsText(a) & "'")
        End If
        Return AsText(a) & AsText(b)
    End Function

    Private Function IsInt(v As Object, ByRef l As Long) As Boolean
        If TypeOf v Is Long Then l = CLng(v) : Return True
        Return TypeOf v Is String AndAlso Long.TryParse(CStr(v).Trim(), NumberStyles.Integer, Inv, l)
    End Function

    Public Function JsonString(p As String) As String
        Dim sb As New StringBuilder("""")
        For Each c In p
            Select Case c
                Case """"c : sb.Append("\""")
                Case "\"c : sb.Append("\\")
                Case Else
                    If AscW(c) < 32 Then sb.Append("\u").Append(AscW(c).ToString("x4")) Else sb.Append(c)
            End Select
        Next
        Return sb.Append("""").ToString()
    End Function

    ' T-SQL LIKE pattern (%, _, [set], [^set], ESCAPE) as a case-insensitive regular expression.
    Public Function LikeRegex(pattern As String, esc As String, anchored As Boolean) As Regex
        Dim key = If(anchored, "A", "U") & If(esc, "") & ChrW(1) & pattern
        SyncLock LikeCache
            Dim r As Regex = Nothing
            If LikeCache.TryGetValue(key, r) Then Return r
            Dim sb As New StringBuilder(If(anchored, "^", ""))
            Dim i = 0
            While i < pattern.Length
                Dim c = pattern(i)
                If esc IsNot Nothing AndAlso esc.Length > 0 AndAlso c = esc(0) AndAlso i + 1 < pattern.Length Then
                    sb.Append(Regex.Escape(pattern(i + 1).ToString())) : i += 2 : Continue While
                End If
                Select Case c
                    Case "%"c : sb.Append(".*")
                    Case "_"c : sb.Append(".")
                    Case "["c
                        Dim close = pattern.IndexOf("]"c, i + 1)
                        If close < 0 Then
                            sb.Append("\[")
                        Else
                            Dim body = pattern.Substring(i + 1, close - i - 1)
                            Dim neg = body.StartsWith("^")
                            If neg Then body = body.Substring(1)
                            sb.Append("[").Append(If(neg, "^", "")).Append(body.Replace("\", "\\").Replace("[", "\[")).Append("]")
                            i = close
                        End If
                    Case Else : sb.Append(Regex.Escape(c.ToString()))
                End Select
                i += 1
            End While
            If anchored Then sb.Append("$")
            r = New Regex(sb.ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
            If LikeCache.Count > 2000 Then LikeCache.Clear()
            LikeCache(key) = r
            Return r
        End SyncLock
    End Function

    ''' <summary>
    ''' microsecond, mcs, nanosecond and ns are not listed, so they throw here, while SQL Server's
    ''' DATEPART, DATEADD and DATEDIFF accept them.
    ''' </summary>
    Public Function Part(p As String) As String
        Select Case p.Trim().Trim("'"c).ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return "y"
            Case "quarter", "qq", "q" : Return "q"
            Case "month", "mm", "m" : Return "m"
            Case "dayofyear", "dy", "y" : Return "dy"
            Case "day", "dd", "d" : Return "d"
            Case "week", "wk", "ww" : Return "wk"
            Case "weekday", "dw", "w" : Return "dw"
            Case "hour", "hh" : Return "h"
            Case "minute", "mi", "n" : Return "mi"
            Case "second", "ss", "s" : Return "s"
            Case "millisecond", "ms" : Return "ms"
            Case "iso_week", "isowk", "isoww" : Return "isowk"
        End Select
        Throw New ArgumentException("Unknown date part " & p)
    End Function

    Private Function Sunday(d As Date) As Date
        Return d.Date.AddDays(-CInt(d.DayOfWeek))
    End Function

    Public Function DatePart(p As String, d As Date) As Long
        Select Case Part(p)
            Case "y" : Return d.Year
            Case "q" : Return (d.Month - 1) \ 3 + 1
            Case "m" : Return d.Month
            Case "dy" : Return d.DayOfYear
            Case "d" : Return d.Day
            ' Weeks and weekdays always count from Sunday (Sunday gives dw 1); SQL Server follows
            ' SET DATEFIRST, whose us_english default gives the same numbers.
            Case "wk" : Return (Sunday(d) - Sunday(New Date(d.Year, 1, 1))).Days \ 7 + 1
            Case "dw" : Return CInt(d.DayOfWeek) + 1
            Case "h" : Return d.Hour
            Case "mi" : Return d.Minute
            Case "s" : Return d.Second
            Case "ms" : Return d.Millisecond
            Case Else
                Dim thu = d.Date.AddDays(3 - ((CInt(d.DayOfWeek) + 6) Mod 7))
                Return (thu.DayOfYear - 1) \ 7 + 1
        End Select
    End Function

    ''' <summary>
    ''' Returns a Long with no range check; SQL Server's DATEDIFF returns int and raises an overflow
    ''' error when the difference does not fit.
    ''' </summary>
    Public Function DateDiff(p As String, a As Date, b As Date) As Long
        Select Case Part(p)
            Case "y" : Return b.Year - a.Year
            Case "q" : Return (b.Year * 4 + (b.Month - 1) \ 3) - (a.Year * 4 + (a.Month - 1) \ 3)
            Case "m" : Return (b.Year * 12 + b.Month) - (a.Year * 12 + a.Month)
            Case "d", "dy", "dw" : Return (b.Date - a.Date).Days
            Case "wk", "isowk" : Return (Sunday(b) - Sunday(a)).Days \ 7
            Case "h" : Return CLng(Math.Floor((b - a.Date).TotalHours) - Math.Floor((a - a.Date).TotalHours))
            Case "mi" : Return CLng(Math.Floor((b - a.Date).TotalMinutes) - Math.Floor((a - a.Date).TotalMinutes))
            Case "s" : Return CLng(Math.Floor((b - a.Date).TotalSeconds) - Math.Floor((a - a.Date).TotalSeconds))
            Case Else : Return CLng(Math.Floor((b - a).TotalMilliseconds))
        End Select
    End Function
End Module
