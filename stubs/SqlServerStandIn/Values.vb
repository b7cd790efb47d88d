' Stand-in for SQL Server (SQLite underneath): how values are stored and read back. Dates are
' stored as text "yyyy-MM-dd HH:mm:ss.fff", GUIDs as upper-case text, BIT as 0/1, decimals as
' reals; reading maps them back by the declared T-SQL column type.
Imports System.Data.SqlTypes
Imports System.Text.RegularExpressions

Friend Module Values
    Public Const DateFmt As String = "yyyy-MM-dd HH:mm:ss.fff"
    Public ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly CanonDate As New Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$")
    Private ReadOnly DateFormats As String() = {DateFmt, "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss",
        "yyyy-MM-dd HH:mm", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFFK", "yyyy-MM-dd", "yyyyMMdd", "yyyyMMdd HH:mm:ss",
        "yyyyMMdd HH:mm", "dd.MM.yyyy HH:mm:ss", "dd.MM.yyyy HH:mm", "dd.MM.yyyy", "d.M.yyyy", "d.M.yyyy H:mm:ss", "d.M.yyyy H:mm",
        "yyyy.MM.dd", "dd/MM/yyyy", "dd/MM/yyyy HH:mm:ss"}

    Public Function IsNull(v As Object) As Boolean
        Return v Is Nothing OrElse v Is DBNull.Value
    End Function

    ''' <summary>
    ''' Always keeps exactly three fraction digits, whereas SQL Server's DATETIME rounds
    ''' milliseconds to steps of .000, .003 and .007, and DATETIME2 keeps up to seven digits.
    ''' </summary>
    Public Function DateText(d As Date) As String
        Return d.ToString(DateFmt, Inv)
    End Function

    ' A .NET value as SQLite stores it.
    Public Function ToDb(v As Object) As Object
        If IsNull(v) Then Return DBNull.Value
        Select Case True
            Case TypeOf v Is String, TypeOf v Is Long, TypeOf v Is Double, TypeOf v Is Byte() : Return v
            Case TypeOf v Is Boolean : Return If(CBool(v), 1L, 0L)
            Case TypeOf v Is Date : Return DateText(CDate(v))
            ' The offset is dropped and only the clock time is kept; SQL Server's DATETIMEOFFSET
            ' keeps the offset.
            Case TypeOf v Is DateTimeOffset : Return DateText(CType(v, DateTimeOffset).DateTime)
            Case TypeOf v Is Guid : Return CType(v, Guid).ToString("D").ToUpperInvariant()
            Case TypeOf v Is TimeSpan : Return CType(v, TimeSpan).ToString("c", Inv)
            ' Decimals become doubles, so they keep only double precision, unlike SQL Server's
            ' exact DECIMAL and MONEY.
            Case TypeOf v Is Decimal, TypeOf v Is Single : Return Convert.ToDouble(v, Inv)
            Case TypeOf v Is [Enum] : Return Convert.ToInt64(v, Inv)
            Case TypeOf v Is Integer, TypeOf v Is Short, TypeOf v Is Byte, TypeOf v Is SByte, TypeOf v Is UShort, TypeOf v Is UInteger, TypeOf v Is ULong
                Return Convert.ToInt64(v, Inv)
            Case TypeOf v Is Char : Return v.ToString()
            Case TypeOf v Is INullable
                Dim sv = CType(v, INullable)
                If sv.IsNull Then Return DBNull.Value
                Return ToDb(v.GetType().GetProperty("Value").GetValue(v, Nothing))
        End Select
        Return Convert.ToString(v, Inv)
    End Function

    Public Function TryDate(v As Object, ByRef d As Date) As Boolean
        If IsNull(v) Then Return False
        If TypeOf v Is Date Then d = CDate(v) : Return True
        If TypeOf v Is Long OrElse TypeOf v Is Double Then d = New Date(1900, 1, 1).AddDays(Convert.ToDouble(v)) : Return True
        If TypeOf v Is String Then Return TryParseDate(CStr(v), d)
        Return False
    End Function

    Public Function TryParseDate(s As String, ByRef d As Date) As Boolean
        s = s.Trim()
        If s.Length = 0 Then Return False
        ' Text dates are read by this fixed format list and then by German and invariant culture,
        ' not by the session's DATEFORMAT and language as in SQL Server.
        If Date.TryParseExact(s, DateFormats, Inv, DateTimeStyles.AllowWhiteSpaces, d) Then Return True
        Return Date.TryParse(s, CultureInfo.GetCultureInfo("de-DE"), DateTimeStyles.AllowWhiteSpaces, d) OrElse
               Date.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, d)
    End Function

    Public Function AsDate(v As Object) As Date
        Dim d As Date
        If Not TryDate(v, d) Then Throw New InvalidCastException("Conversion failed when converting date and/or time from character string: " & Convert.ToString(v, Inv))
        Return d
    End Function

    Public Function IsCanonDate(v As Object) As Boolean
        Return TypeOf v Is String AndAlso CanonDate.IsMatch(CStr(v))
    End Function

    Public Function TryNumber(v As Object, ByRef d As Double) As Boolean
        If TypeOf v Is Long OrElse TypeOf v Is Double OrElse TypeOf v Is Integer OrElse TypeOf v Is Decimal Then d = Convert.ToDouble(v, Inv) : Return True
        If TypeOf v Is String Then Return Double.TryParse(CStr(v).Trim(), NumberStyles.Float, Inv, d)
        Return False
    End Function

    Public Function ToLong(v As Object) As Long
        If TypeOf v Is Long Then Return CLng(v)
        If TypeOf v Is Double Then Return CLng(Math.Truncate(CDbl(v)))
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        Dim l As Long
        If Long.TryParse(CStr(v).Trim(), NumberStyles.Integer, Inv, l) Then Return l
        Throw New InvalidCastException("Conversion failed when converting the value '" & CStr(v) & "' to data type int.")
    End Function

    Public Function ToDbl(v As Object) As Double
        Dim d As Double
        If TryNumber(v, d) Then Return d
        If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
        Throw New InvalidCastException("Error converting data type nvarchar to numeric: '" & Convert.ToString(v, Inv) & "'")
    End Function

    ' BIT: 'true'/'false' as text, else a number that is not 0.
    Private Function ToBool(v As Object) As Boolean
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim()
            If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return True
            If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return False
        End If
        Return ToDbl(v) <> 0
    End Function

    Public Function AsText(v As Object) As String
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
        If TypeOf v Is Byte() Then Return Encoding.Unicode.GetString(CType(v, Byte()))
        Return Convert.ToString(v, Inv)
    End Function

    ' First word of a type name, upper case: "nvarchar(50)" -> "NVARCHAR".
    Public Function BaseType(decl As String) As String
        If String.IsNullOrEmpty(decl) Then Return ""
        Dim p = decl.IndexOfAny({"("c, " "c})
        Return If(p < 0, decl, decl.Substring(0, p)).Trim().ToUpperInvariant()
    End Function

    ' Length/precision arguments of a type name: "decimal(18,2)" -> {18, 2}; "max" -> -1.
    Public Function TypeArgs(decl As String) As Integer()
        Dim p = decl.IndexOf("("c)
        If p < 0 Then Return New Integer() {}
        Return decl.Substring(p + 1).TrimEnd(")"c, " "c).Split(","c).Select(Function(x) If(x.Trim().ToUpperInvariant() = "MAX", -1, CInt(Val(x)))).ToArray()
    End Function

    ' .NET type of a declared T-SQL column type; Nothing when unknown.
    Public Function NetType(decl As String) As Type
        Select Case BaseType(decl)
            Case "INT", "INTEGER" : Return GetType(Integer)
            Case "BIGINT" : Return GetType(Long)
            Case "SMALLINT" : Return GetType(Short)
            Case "TINYINT" : Return GetType(Byte)
            Case "BIT", "BOOLEAN" : Return GetType(Boolean)
            ' DATETIMEOFFSET is read back as Date here, while SqlClient gives a DateTimeOffset for
            ' it.
            Case "DATETIME", "DATETIME2", "SMALLDATETIME", "DATE", "DATETIMEOFFSET" : Return GetType(Date)
            Case "TIME" : Return GetType(TimeSpan)
            Case "UNIQUEIDENTIFIER" : Return GetType(Guid)
            Case "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY" : Return GetType(Decimal)
            Case "FLOAT", "REAL", "DOUBLE" : Return GetType(Double)
            Case "CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "NTEXT", "XML", "SYSNAME" : Return GetType(String)
            Case "BINARY", "VARBINARY", "IMAGE", "TIMESTAMP", "ROWVERSION", "BLOB" : Return GetType(Byte())
        End Select
        Return Nothing
    End Function

    ' Type of a column without a known declared type, from the values it holds.
    Public Function GuessType(values As IEnumerable(Of Object)) As Type
        Dim ints = 0, bigs = 0, dbls = 0, dates = 0, strs = 0, blobs = 0, others = 0
        Dim other As Type = Nothing
        For Each v In values
            If IsNull(v) Then Continue For
            If TypeOf v Is Long Then
                Dim l = CLng(v)
                If l >= Integer.MinValue AndAlso l <= Integer.MaxValue Then ints += 1 Else bigs += 1
            ElseIf TypeOf v Is Double Then
                dbls += 1
            ElseIf TypeOf v Is String Then
                If IsCanonDate(v) Then dates += 1 Else strs += 1
            ElseIf TypeOf v Is Byte() Then
                blobs += 1
            Else
                If other Is Nothing OrElse other Is v.GetType() Then other = v.GetType() Else others += 1
            End If
        Next
        If strs > 0 OrElse others > 0 OrElse (dates > 0 AndAlso (ints + bigs + dbls + blobs > 0 OrElse other IsNot Nothing)) Then Return GetType(String)
        If other IsNot Nothing Then Return If(ints + bigs + dbls + blobs = 0, other, GetType(String))
        If dates > 0 Then Return GetType(Date)
        If blobs > 0 Then Return If(ints + bigs + dbls = 0, GetType(Byte()), GetType(String))
        If dbls > 0 Then Return GetType(Double)
        If bigs > 0 Then Return GetType(Long)
        If ints > 0 Then Return GetType(Integer)
        Return GetType(String)
    End Function

    ' A value read from SQLite as the .NET type of its column.
    Public Function ToNet(v As Object, t As Type) As Object
        If IsNull(v) Then Return DBNull.Value
        If v.GetType() Is t Then Return v
        Try
            Select Case True
                Case t Is GetType(Boolean)
                    Return ToBool(v)
                Case t Is GetType(Date)
                    If TypeOf v Is String AndAlso CStr(v).Trim() = "" Then Return New Date(1900, 1, 1)
                    Return AsDate(v)
                Case t Is GetType(Guid)
                    If TypeOf v Is Byte() AndAlso CType(v, Byte()).Length = 16 Then Return New Guid(CType(v, Byte()))
                    Return New Guid(AsText(v))
                Case t Is GetType(TimeSpan)
                    If TypeOf v Is String AndAlso TimeSpan.TryParse(CStr(v), Inv, Nothing) Then Return TimeSpan.Parse(CStr(v), Inv)
                    Return AsDate(v).TimeOfDay
                Case t Is GetType(String)
                    If TypeOf v Is Guid Then Return CType(v, Guid).ToString("D").ToUpperInvariant()
                    If TypeOf v Is Date Then Return DateText(CDate(v))
                    If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
                    Return AsText(v)
                Case t Is GetType(Byte())
                    If TypeOf v Is String Then Return Encoding.Unicode.GetBytes(CStr(v))
                    If TypeOf v Is Guid Then Return CType(v, Guid).ToByteArray()
                    Return BitConverter.GetBytes(Convert.ToInt64(v, Inv))
                Case t Is GetType(Integer), t Is GetType(Long), t Is GetType(Short), t Is GetType(Byte)
                    If TypeOf v Is String OrElse TypeOf v Is Double Then Return Convert.ChangeType(Math.Round(ToDbl(v)), t, Inv)
                    Return Convert.ChangeType(v, t, Inv)
                Case t Is GetType(Decimal)
                    If TypeOf v Is Double Then Return CDec(CDbl(v))
                    If TypeOf v Is String Then Return Decimal.Parse(CStr(v), NumberStyles.Float, Inv)
                    Return Convert.ToDecimal(v, Inv)
                Case t Is GetType(Double), t Is GetType(Single)
                    Return Convert.ChangeType(ToDbl(v), t, Inv)
            End Select
            Return Convert.ChangeType(v, t, Inv)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            Throw New InvalidCastException("Value '" & AsText(v) & "' can't be read as " & t.Name, ex)
        End Try
    End Function

    ' CONVERT/CAST: value (as SQLite stores it) to the given T-SQL type, again as stored.
    Public Function ConvertTo(typeName As String, v As Object, style As Object, tryMode As Boolean) As Object
        If IsNull(v) Then Return DBNull.Value
        Dim base = BaseType(typeName), args = TypeArgs(typeName)
        Dim st = If(IsNull(style), -1, CInt(ToLong(style)))
        Try
            Select Case base
                Case "INT", "INTEGER", "BIGINT", "SMALLINT", "TINYINT"
                    ' There is no range check here: CAST(300 AS TINYINT) gives 300, where SQL
                    ' Server raises an arithmetic overflow error.
                    Return ToLong(v)
                Case "BIT"
                    Return If(ToBool(v), 1L, 0L)
                Case "FLOAT", "REAL", "DOUBLE"
                    Return ToDbl(v)
                Case "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY"
                    ' The precision args(0) is ignored, so a value too wide for it is not rejected
                    ' as SQL Server would reject it with an arithmetic overflow, and the result
                    ' stays a double.
                    Dim scale = If(base.EndsWith("MONEY"), 4, If(args.Length > 1, args(1), 0))
                    Return Math.Round(ToDbl(v), scale, MidpointRounding.AwayFromZero)
                Case "DATETIME", "DATETIME2", "SMALLDATETIME", "DATE", "DATETIMEOFFSET"
                    Dim d As Date
                    If Not (TypeOf v Is String AndAlso st > 0 AndAlso Date.TryParseExact(CStr(v).Trim(), StyleFormat(st), Inv, DateTimeStyles.AllowWhiteSpaces, d)) Then d = AsDate(v)
                    Return DateText(If(base = "DATE", d.Date, d))
                Case "TIME"
                    Return AsDate(v).ToString("HH:mm:ss.fffffff", Inv)
                Case "UNIQUEIDENTIFIER"
                    Return New Guid(AsText(v).Trim()).ToString("D").ToUpperInvariant()
                Case "CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "TEXT", "NTEXT", "SYSNAME", "XML"
                    Dim s As String
                    Dim d As Date
                    If st >= 0 AndAlso TypeOf v Is String AndAlso TryParseDate(CStr(v), d) AndAlso Not IsPlainNumber(CStr(v)) Then
                        s = FormatStyle(d, st)
                    ElseIf TypeOf v Is Byte() AndAlso Not base.StartsWith("N") Then
                        s = Encoding.Default.GetString(CType(v, Byte()))
                    Else
                        s = AsText(v)
                    End If
                    Dim n = If(args.Length > 0, args(0), If(base = "TEXT" OrElse base = "NTEXT" OrElse base = "XML", -1, 30))
                    If n > 0 AndAlso s.Length > n Then s = s.Substring(0, n)
                    If n > 0 AndAlso base.EndsWith("CHAR") AndAlso Not base.Contains("VAR") Then s = s.PadRight(n)
                    Return s
                Case "VARBINARY", "BINARY", "IMAGE"
                    If TypeOf v Is Byte() Then Return v
                    ' Text always becomes UTF-16 bytes, where SQL Server gives one byte per
                    ' character for VARCHAR text.
                    If TypeOf v Is String Then Return Encoding.Unicode.GetBytes(CStr(v))
                    ' Numbers become eight big-endian bytes, because they are stored as longs; SQL
                    ' Server gives four bytes for an INT, so 1 becomes 0x00000001.
                    Return BitConverter.GetBytes(ToLong(v)).Reverse().ToArray()
            End Select
            Return v
        Catch ex As Exception When tryMode
            Return DBNull.Value
        End Try
    End Function

    Private Function IsPlainNumber(s As String) As Boolean
        Dim d As Double
        Return Double.TryParse(s, NumberStyles.Float, Inv, d)
    End Function

    Private Function StyleFormat(st As Integer) As String
        Select Case st Mod 100
            Case 0 : Return "MMM d yyyy h:mmtt"
            Case 1 : Return If(st >= 100, "MM/dd/yyyy", "MM/dd/yy")
            Case 2 : Return If(st >= 100, "yyyy.MM.dd", "yy.MM.dd")
            Case 3 : Return If(st >= 100, "dd/MM/yyyy", "dd/MM/yy")
            Case 4 : Return If(st >= 100, "dd.MM.yyyy", "dd.MM.yy")
            Case 5 : Return If(st >= 100, "dd-MM-yyyy", "dd-MM-yy")
            Case 6 : Return If(st >= 100, "dd MMM yyyy", "dd MMM yy")
            Case 7 : Return If(st >= 100, "MMM dd, yyyy", "MMM dd, yy")
            Case 8 : Return "HH:mm:ss"
            Case 10 : Return If(st >= 100, "MM-dd-yyyy", "MM-dd-yy")
            Case 11 : Return If(st >= 100, "yyyy/MM/dd", "yy/MM/dd")
            Case 12 : Return If(st >= 100, "yyyyMMdd", "yyMMdd")
            Case 13 : Return "dd MMM yyyy HH:mm:ss:fff"
            Case 14 : Return "HH:mm:ss:fff"
            Case 20 : Return "yyyy-MM-dd HH:mm:ss"
            Case 21 : Return "yyyy-MM-dd HH:mm:ss.fff"
            Case 23 : Return "yyyy-MM-dd"
            Case 26, 27 : Return "yyyy-MM-ddTHH:mm:ss.fff"
        End Select
        ' Style numbers that are not listed fall back to DateFmt, where SQL Server rejects an
        ' unsupported style with an error.
        Return DateFmt
    End Function

    Public Function FormatStyle(d As Date, st As Integer) As String
        If st Mod 100 = 0 Then
            Return d.ToString("MMM", Inv) & " " & d.Day.ToString().PadLeft(2) & " " & d.ToString("yyyy h:mmtt", Inv)
        End If
        Return d.ToString(StyleFormat(st), Inv)
    End Function
End Module
