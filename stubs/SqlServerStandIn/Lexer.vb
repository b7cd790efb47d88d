' Stand-in for SQL Server (SQLite underneath): splits T-SQL text into tokens, groups them by
' parentheses and CASE ... END, and writes token lists back out as SQLite text.

Friend Enum TK
    Word    ' unquoted name or keyword
    Ident   ' [name] or "name"; Text holds the plain name
    Str     ' string literal as written, quotes included (N prefix dropped)
    Num
    Var     ' @name or @@name
    Temp    ' #name
    Op
    Group   ' ( Kids )
    CaseBlk ' CASE Kids END
    Raw     ' SQLite text that is written out as it is
End Enum

Friend Class Tok
    Public Kind As TK
    Public Text As String
    Public Kids As List(Of Tok)

    Public Sub New(k As TK, t As String, Optional kids As List(Of Tok) = Nothing)
        Kind = k : Text = t : Me.Kids = kids
    End Sub

    Public ReadOnly Property U As String
        Get
            Return If(Kind = TK.Word, Text.ToUpperInvariant(), "")
        End Get
    End Property

    Public Function IsWord(ParamArray ws As String()) As Boolean
        Return Kind = TK.Word AndAlso (ws.Length = 0 OrElse Array.IndexOf(ws, U) >= 0)
    End Function

    Public Function IsOp(s As String) As Boolean
        Return Kind = TK.Op AndAlso Text = s
    End Function

    ' Name of a Word, Ident or Temp token, else Nothing.
    Public ReadOnly Property Name As String
        Get
            Return If(Kind = TK.Word OrElse Kind = TK.Ident OrElse Kind = TK.Temp, Text, Nothing)
        End Get
    End Property
End Class

Friend Module Lexer

    Private Function IsNameChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "$"c OrElse c = "#"c OrElse c = "@"c
    End Function

    Public Function Tokenize(s As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0, n = s.Length
        While i < n
            Dim c = s(i)
            Dim c2 = If(i + 1 < n, s(i + 1), ControlChars.NullChar)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso c2 = "-"c Then
                While i < n AndAlso s(i) <> ControlChars.Lf : i += 1 : End While
            ElseIf c = "/"c AndAlso c2 = "*"c Then
                Dim depth = 0
                Do
                    If i + 1 < n AndAlso s(i) = "/"c AndAlso s(i + 1) = "*"c Then
                        depth += 1 : i += 2
                    ElseIf i + 1 < n AndAlso s(i) = "*"c AndAlso s(i + 1) = "/"c Then
                        depth -= 1 : i += 2
                    Else
                        i += 1
                    End If
                Loop While depth > 0 AndAlso i < n
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso c2 = "'"c) Then
                If c <> "'"c Then i += 1
                Dim st = i
                i += 1
                While i < n
                    If s(i) = "'"c Then
                        If i + 1 < n AndAlso s(i + 1) = "'"c Then i += 2 Else Exit While
                    Else
                        i += 1
                    End If
                End While
                If i >= n Then Throw New FormatException("Unclosed quotation mark in: " & s)
                i += 1
                r.Add(New Tok(TK.Str, s.Substring(st, i - st)))
            ElseIf c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, """"c)
                Dim sb As New StringBuilder
                i += 1
                While i < n
                    If s(i) = close Then
                        If i + 1 < n AndAlso s(i + 1) = close Then
                            sb.Append(close) : i += 2
                        Else
                            Exit While
                        End If
                    Else
                        sb.Append(s(i)) : i += 1
                    End If
                End While
                ' An unclosed [ or " is not reported, and the rest of the text becomes the name,
                ' while SQL Server raises an unclosed quotation mark error.
                i += 1
                r.Add(New Tok(TK.Ident, sb.ToString()))
            ElseIf c = "0"c AndAlso (c2 = "x"c OrElse c2 = "X"c) Then
                Dim st = i + 2
                i += 2
                While i < n AndAlso Uri.IsHexDigit(s(i)) : i += 1 : End While
                Dim hex = s.Substring(st, i - st)
                r.Add(New Tok(TK.Str, "x'" & If(hex.Length Mod 2 = 1, "0", "") & hex & "'"))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(c2)) Then
                Dim st = i
                While i < n AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c) : i += 1 : End While
                If i < n AndAlso (s(i) = "e"c OrElse s(i) = "E"c) AndAlso i + 1 < n AndAlso (Char.IsDigit(s(i + 1)) OrElse ((s(i + 1) = "+"c OrElse s(i + 1) = "-"c) AndAlso i + 2 < n AndAlso Char.IsDigit(s(i + 2)))) Then
                    i += 2
                    While i < n AndAlso Char.IsDigit(s(i)) : i += 1 : End While
                End If
                r.Add(New Tok(TK.Num, s.Substring(st, i - st)))
            ElseIf c = "@"c OrElse c = "#"c Then
                Dim st = i
                i += 1
                While i < n AndAlso IsNameChar(s(i)) : i += 1 : End While
                r.Add(New Tok(If(c = "@"c, TK.Var, TK.Temp), s.Substring(st, i - st)))
            ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                Dim st = i
                While i < n AndAlso IsNameChar(s(i)) : i += 1 : End While
                r.Add(New Tok(TK.Word, s.Substring(st, i - st)))
            Else
                Dim two = If(i + 1 < n, s.Substring(i, 2), "")
                If Array.IndexOf({"<=", ">=", "<>", "!=", "!<", "!>", "+=", "-=", "*=", "/=", "||", "::"}, two) >= 0 Then
                    r.Add(New Tok(TK.Op, two)) : i += 2
                Else
                    r.Add(New Tok(TK.Op, c.ToString())) : i += 1
                End If
            End If
        End While
        Return r
    End Function

    ' Groups a flat token list by parentheses and CASE ... END.
    Public Function Tree(flat As List(Of Tok)) As List(Of Tok)
        Dim stack As New Stack(Of Tok)
        Dim root As New Tok(TK.Group, "", New List(Of Tok))
        Dim cur = root
        For Each t In flat
            If t.IsOp("(") Then
                Dim g As New Tok(TK.Group, "(", New List(Of Tok))
                cur.Kids.Add(g) : stack.Push(cur) : cur = g
            ElseIf t.IsOp(")") Then
                While cur.Kind = TK.CaseBlk AndAlso stack.Count > 0 : cur = stack.Pop() : End While
                If stack.Count = 0 Then Throw New FormatException("Unbalanced ')'")
                cur = stack.Pop()
            ElseIf t.IsWord("CASE") Then
                Dim g As New Tok(TK.CaseBlk, "CASE", New List(Of Tok))
                cur.Kids.Add(g) : stack.Push(cur) : cur = g
            ElseIf t.IsWord("END") AndAlso cur.Kind = TK.CaseBlk Then
                cur = stack.Pop()
            Else
                cur.Kids.Add(t)
            End If
        Next
        ' Only an unclosed ( at the innermost level is reported. A CASE with no END, or a ( left
        ' open around it, passes silently, where SQL Server reports a syntax error.
        If stack.Count > 0 AndAlso cur.Kind = TK.Group Then Throw New FormatException("Unbalanced '('")
        Return root.Kids
    End Function

    ' Object name of the parts of a dotted name: dbo.x -> x, RKV.x -> RKV.x, db.schema.x -> schema.x.
    Public Function ObjectName(parts As IList(Of String)) As String
        ' The database part of a three-part name is dropped rather than resolved, so db.schema.x
        ' from any database maps to the same object, unlike SQL Server.
        If parts.Count >= 2 AndAlso parts(parts.Count - 2).Equals("dbo", StringComparison.OrdinalIgnoreCase) Then Return parts.Last()
        Return String.Join(".", parts.Skip(Math.Max(0, parts.Count - 2)))
    End Function

    Public Function Quote(name As String) As String
        If name.Contains("]") Then Return """" & name.Replace("""", """""") & """"
        Return "[" & name & "]"
    End Function

    Public Function Render(nodes As IEnumerable(Of Tok)) As String
        Dim sb As New StringBuilder
        Dim prev As Tok = Nothing
        For Each t In nodes
            If prev IsNot Nothing AndAlso Not (t.IsOp(".") OrElse t.IsOp(",") OrElse prev.IsOp(".") OrElse
                (t.Kind = TK.Group AndAlso (prev.Kind = TK.Word OrElse prev.Kind = TK.Ident) AndAlso Not Keywords.Contains(prev.U))) Then sb.Append(" "c)
            Select Case t.Kind
                Case TK.Group : sb.Append("(").Append(Render(t.Kids)).Append(")")
                Case TK.CaseBlk : sb.Append("CASE ").Append(Render(t.Kids)).Append(" END")
                Case TK.Ident, TK.Temp : sb.Append(Quote(t.Text))
                Case Else : sb.Append(t.Text)
            End Select
            prev = t
        Next
        Return sb.ToString()
    End Function

    ' Reserved words: never a column name or alias, never a function name (except LEFT/RIGHT).
    Public ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "IS", "NULL", "IN", "LIKE", "BETWEEN", "ON", "AS", "WHEN", "THEN", "ELSE",
        "END", "CASE", "JOIN", "INNER", "LEFT", "RIGHT", "FULL", "OUTER", "CROSS", "APPLY", "GROUP", "ORDER", "BY", "HAVING",
        "UNION", "ALL", "DISTINCT", "TOP", "SET", "VALUES", "INTO", "INSERT", "UPDATE", "DELETE", "EXISTS", "ASC", "DESC",
        "OVER", "PARTITION", "OFFSET", "FETCH", "ESCAPE", "COLLATE", "WITH", "EXCEPT", "INTERSECT", "FOR", "PIVOT", "UNPIVOT",
        "OPTION", "OUTPUT", "DEFAULT", "PRIMARY", "KEY", "FOREIGN", "REFERENCES", "CONSTRAINT", "UNIQUE", "CHECK", "TABLE",
        "VIEW", "INDEX", "CREATE", "DROP", "ALTER", "DECLARE", "IF", "WHILE", "BEGIN", "RETURN", "EXEC", "EXECUTE", "LIMIT",
        "RETURNING", "ANY", "SOME", "USING", "WITHIN", "HASH", "LOOP", "MERGE", "PROCEDURE", "PROC", "FUNCTION", "TRIGGER",
        "OF", "TO", "ADD", "COLUMN", "CLUSTERED", "NONCLUSTERED", "IDENTITY", "PRINT", "RAISERROR", "THROW", "COMMIT",
        "ROLLBACK", "TRUNCATE", "USE", "GOTO", "BREAK", "CONTINUE", "ROWS", "ONLY", "NEXT"}

End Module
