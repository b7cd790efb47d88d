' Stand-in for SQL Server (SQLite underneath): rewrites one T-SQL statement into SQLite.
' Names: [x] and "x" are quoted identifiers; dbo.x is x; other schemas (RKV, di, BGH,
' TORTERIO_DOX, sys, INFORMATION_SCHEMA and those made by CREATE SCHEMA) are part of the table
' name: RKV.x is the table [RKV.x]. #t is the temporary table [#t]; a table variable @t is the
' temporary table [@t]; other @names are bound parameters. T-SQL functions become SQLite or
' .NET (tsql_*) functions; "+" and "-" become tsql_add/tsql_sub, which concatenate strings and
' add numbers or days as SQL Server does by type. A statement that can't be rewritten throws.

Friend Class Translator
    Private ReadOnly R As Runner
    Public ReadOnly Used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Public Hints As String()
    Private applyN As Integer
    Private joinGroup As Boolean ' the next Tokens call is a parenthesized join in FROM: (a JOIN b ON ...)

    Private Const NowExpr As String = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"
    Private Const UtcExpr As String = "strftime('%Y-%m-%d %H:%M:%f','now')"
    Private Shared ReadOnly Hint As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "NOLOCK", "READUNCOMMITTED", "UPDLOCK", "ROWLOCK", "HOLDLOCK", "INDEX", "READPAST", "TABLOCK", "TABLOCKX", "XLOCK",
        "PAGLOCK", "NOWAIT", "SERIALIZABLE", "REPEATABLEREAD", "READCOMMITTED", "FORCESEEK", "FORCESCAN", "NOEXPAND"}
    Private Shared ReadOnly TextTypes As String() = {"CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "TEXT", "NTEXT", "SYSNAME", "UNIQUEIDENTIFIER", "XML"}

    Public Sub New(r As Runner)
        Me.R = r
    End Sub

#Region "Helpers"
    Private Shared Function W(s As String) As Tok
        Return New Tok(TK.Word, s)
    End Function

    Private Shared Function Raw(s As String) As Tok
        Return New Tok(TK.Raw, s)
    End Function

    Private Shared Function Sq(s As String) As Tok
        Return New Tok(TK.Str, "'" & s.Replace("'", "''") & "'")
    End Function

    Private Shared Function Grp(kids As IEnumerable(Of Tok)) As Tok
        Return New Tok(TK.Group, "(", kids.ToList())
    End Function

    Private Shared Function Comma() As Tok
        Return New Tok(TK.Op, ",")
    End Function

    Private Shared Function Join(parts As IEnumerable(Of List(Of Tok))) As List(Of Tok)
        Dim r As New List(Of Tok)
        For Each p In parts
            If r.Count > 0 Then r.Add(Comma())
            r.AddRange(p)
        Next
        Return r
    End Function

    Private Function Fn(name As String, args As IEnumerable(Of List(Of Tok))) As List(Of Tok)
        Return New List(Of Tok) From {W(name), Grp(Join(args))}
    End Function

    Public Shared Function SplitArgs(n As List(Of Tok)) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok))
        If n.Count = 0 Then Return r
        Dim cur As New List(Of Tok)
        For Each t In n
            If t.IsOp(",") Then r.Add(cur) : cur = New List(Of Tok) Else cur.Add(t)
        Next
        r.Add(cur)
        Return r
    End Function

    Private Shared Function FindTop(n As List(Of Tok), word As String, Optional start As Integer = 0) As Integer
        For i = start To n.Count - 1
            If n(i).IsWord(word) Then Return i
        Next
        Return -1
    End Function

    Private Shared Function Slice(n As List(Of Tok), a As Integer, b As Integer) As List(Of Tok)
        Return n.GetRange(a, Math.Max(0, b - a))
    End Function

    Private Function NeedNot(what As String) As Exception
        Return New NotSupportedException(what & " is not supported by the SQL Server stand-in")
    End Function

    ' "nvarchar(36)", "decimal(18,2)", "varchar(max)"
    Public Shared Function TypeText(n As IEnumerable(Of Tok)) As String
        Dim sb As New StringBuilder
        For Each t In n
            If t.Kind = TK.Group Then
                sb.Append("(").Append(String.Join(",", SplitArgs(t.Kids).Select(Function(x) Lexer.Render(x)))).Append(")")
            Else
                If sb.Length > 0 Then sb.Append(" ")
                sb.Append(t.Text)
            End If
        Next
        Return sb.ToString().ToLowerInvariant()
    End Function

    Private Function IsAliasTok(t As Tok) As Boolean
        Return t.Kind = TK.Ident OrElse t.Kind = TK.Str OrElse (t.Kind = TK.Word AndAlso Not Keywords.Contains(t.Text))
    End Function

    ' Reads a dotted name at i (a.b, [a].[b], a..b, t.*). Returns the index after it.
    Private Shared Function Chain(n As List(Of Tok), i As Integer, parts As List(Of Tok)) As Integer
        parts.Add(n(i))
        Dim j = i + 1
        While j + 1 < n.Count AndAlso n(j).IsOp(".")
            Dim x = n(j + 1)
            If x.IsOp(".") Then
                parts.Add(Nothing) : j += 1
            ElseIf x.Name IsNot Nothing Then
                parts.Add(x) : j += 2
            ElseIf x.IsOp("*") Then
                parts.Add(x) : j += 2 : Exit While
            Else
                Exit While
            End If
        End While
        Return j
    End Function

    ' Object name of a dotted name: dbo.x -> x, RKV.x -> RKV.x, db.schema.x -> schema.x, tempdb..#t -> #t.
    Private Function ObjName(parts As List(Of Tok)) As String
        If parts.Contains(Nothing) Then Return parts.Last().Text
        Return ObjectName(parts.Select(Function(p) p.Text).ToList())
    End Function

    ' Name of a table reference at i (dotted name, #temp or @table variable); returns the index after it.
    Private Function TableName(n As List(Of Tok), i As Integer, ByRef name As String) As Integer
        If n(i).Kind = TK.Var Then name = n(i).Text : Return i + 1
        Dim parts As New List(Of Tok)
        Dim j = Chain(n, i, parts)
        name = ObjName(parts)
        Return j
    End Function
#End Region

#Region "Statements"
    Public Function Statement(flat As List(Of Tok)) As String
        Return StatementNodes(Lexer.Tree(flat))
    End Function

    Public Function Expr(flat As List(Of Tok)) As String
        Return Lexer.Render(Level(Lexer.Tree(flat)))
    End Function

    Public Function StatementNodes(n As List(Of Tok)) As String
        Select Case n(0).U
            Case "SELECT" : Return SelectStmt(n)
            Case "WITH"
                Dim m = n.FindIndex(1, Function(t) t.IsWord("SELECT", "INSERT", "UPDATE", "DELETE"))
                If m < 0 Then Throw NeedNot("WITH without a statement")
                Return Lexer.Render(Level(Slice(n, 0, m))) & " " & StatementNodes(Slice(n, m, n.Count))
            Case "INSERT" : Return Insert(n)
            Case "UPDATE" : Return Update(n)
            Case "DELETE" : Return Delete(n)
            ' TRUNCATE becomes an unconditional DELETE. In SQL Server, TRUNCATE TABLE also resets
            ' the identity seed. Here, an AUTOINCREMENT column keeps counting from its last value
            ' after the DELETE.
            Case "TRUNCATE"
                Dim name As String = Nothing
                TableName(n, 2, name)
                Return "DELETE FROM " & Quote(name)
            Case "CREATE" : Return Create(n)
            Case "ALTER" : Return AlterTable(n)
            Case "DROP" : Return Drop(n)
        End Select
        Throw NeedNot("Statement " & n(0).Text)
    End Function

    Private Function SelectStmt(n As List(Of Tok)) As String
        n = SelectItems(n)
        Hints = ItemHints(n)
        Dim prefix = ""
        Dim iInto = FindTop(n, "INTO")
        If iInto > 0 Then
            Dim name As String = Nothing
            Dim j = TableName(n, iInto + 1, name)
            prefix = "CREATE " & If(name.StartsWith("#"), "TEMP ", "") & "TABLE " & Quote(name) & " AS "
            n = Slice(n, 0, iInto).Concat(Slice(n, j, n.Count)).ToList()
        End If
        Return prefix & Lexer.Render(Level(n))
    End Function

    ' Removes OUTPUT INSERTED.x, ... and returns the items for RETURNING.
    Private Function TakeOutput(n As List(Of Tok)) As List(Of Tok)
        Dim k = FindTop(n, "OUTPUT")
        If k < 0 Then Return Nothing
        Dim e = n.FindIndex(k + 1, Function(t) t.IsWord("VALUES", "SELECT", "DEFAULT", "WHERE", "FROM", "INTO"))
        If e < 0 Then e = n.Count
        If n(Math.Min(e, n.Count - 1)).IsWord("INTO") Then Throw NeedNot("OUTPUT ... INTO")
        Dim items As New List(Of Tok)
        Dim i = k + 1
        While i < e
            ' The INSERTED. and DELETED. prefixes are both dropped, and SQLite's RETURNING reports
            ' the row as it is after an UPDATE. So in an UPDATE, OUTPUT DELETED.x gives the new
            ' value here, where SQL Server gives the value from before the change.
            If n(i).IsWord("INSERTED", "DELETED") AndAlso i + 2 < e AndAlso n(i + 1).IsOp(".") Then i += 2
            items.Add(n(i))
            i += 1
        End While
        n.RemoveRange(k, e - k)
        Return items
    End Function

    Private Function Insert(src As List(Of Tok)) As String
        Dim n As New List(Of Tok)(src)
        If Not n(1).IsWord("INTO") Then n.Insert(1, W("INTO"))
        If FindTop(n, "EXEC") > 0 OrElse FindTop(n, "EXECUTE") > 0 Then Throw NeedNot("INSERT ... EXEC")
        Dim ret = TakeOutput(n)
        Dim s = Lexer.Render(Level(n))
        If ret IsNot Nothing Then s &= " RETURNING " & Lexer.Render(Level(ret))
        Return s
    End Function

    Private Class FromItem
        Public Start, NameEnd, [End] As Integer
        Public Name, [Alias] As String
    End Class

    ' The table references of a FROM clause with their aliases.
    Private Function FromItems(n As List(Of Tok)) As List(Of FromItem)
        Dim r As New List(Of FromItem)
        Dim i = 0
        Dim expect = True
        While i < n.Count
            If expect AndAlso (n(i).Name IsNot Nothing OrElse n(i).Kind = TK.Var OrElse n(i).Kind = TK.Group) Then
                Dim it As New FromItem With {.Start = i}
                If n(i).Kind = TK.Group Then
                    i += 1
                Else
                    i = TableName(n, i, it.Name)
                End If
                it.NameEnd = i
                If i < n.Count AndAlso n(i).Kind = TK.Group AndAlso IsHint(n(i)) Then i += 1
                If i + 1 < n.Count AndAlso n(i).IsWord("WITH") AndAlso n(i + 1).Kind = TK.Group Then i += 2
                If i < n.Count AndAlso n(i).IsWord("AS") Then i += 1
                If i < n.Count AndAlso IsAliasTok(n(i)) AndAlso n(i).Kind <> TK.Str Then it.Alias = n(i).Text : i += 1
                it.End = i
                r.Add(it)
                expect = False
            Else
                expect = n(i).IsWord("JOIN", "APPLY") OrElse n(i).IsOp(",")
                i += 1
            End If
        End While
        Return r
    End Function

    Private Shared Function ItemKey(it As FromItem) As String
        If it.Alias IsNot Nothing Then Return it.Alias
        If it.Name Is Nothing Then Return ""
        Return it.Name.Substring(it.Name.LastIndexOf("."c) + 1)
    End Function

    ' Replaces alias.x by newAlias.x (also inside groups).
    Private Shared Function Realias(n As List(Of Tok), oldA As String, newA As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        For i = 0 To n.Count - 1
            Dim t = n(i)
            If t.Kind = TK.Group OrElse t.Kind = TK.CaseBlk Then
                r.Add(New Tok(t.Kind, t.Text, Realias(t.Kids, oldA, newA)))
            ElseIf t.Name IsNot Nothing AndAlso String.Equals(t.Text, oldA, StringComparison.OrdinalIgnoreCase) AndAlso i + 1 < n.Count AndAlso n(i + 1).IsOp(".") AndAlso (i = 0 OrElse Not n(i - 1).IsOp(".")) Then
                r.Add(New Tok(TK.Ident, newA))
            Else
                r.Add(t)
            End If
        Next
        Return r
    End Function

    Private Function Update(src As List(Of Tok)) As String
        Dim n As New List(Of Tok)(src)
        If n(1).IsWord("TOP") Then Throw NeedNot("UPDATE TOP")
        Dim ret = TakeOutput(n)
        Dim iSet = FindTop(n, "SET")
        If iSet < 0 Then Throw NeedNot("UPDATE without SET")
        Dim iFrom = FindTop(n, "FROM", iSet)
        Dim iWhere = FindTop(n, "WHERE", iSet)
        Dim setEnd = If(iFrom > 0, iFrom, If(iWhere > 0, iWhere, n.Count))
        Dim target = Slice(n, 1, iSet)
        ' SET a.x = ... -> x = ...; x += y -> x = x + y
        Dim items As New List(Of List(Of Tok))
        For Each it In SplitArgs(Slice(n, iSet + 1, setEnd))
            Dim eq = it.FindIndex(Function(t) t.Kind = TK.Op AndAlso (t.Text = "=" OrElse t.Text.Length = 2 AndAlso t.Text(1) = "="c AndAlso "+-*/".Contains(t.Text(0))))
            If eq < 1 Then Throw NeedNot("SET item " & Lexer.Render(it))
            Dim lhs = it(eq - 1)
            Dim rhs = Slice(it, eq + 1, it.Count)
            If it(eq).Text <> "=" Then rhs = New List(Of Tok) From {lhs, New Tok(TK.Op, it(eq).Text.Substring(0, 1)), Grp(rhs)}
            Dim x As New List(Of Tok) From {lhs, New Tok(TK.Op, "=")}
            x.AddRange(rhs)
            items.Add(x)
        Next
        Dim whereN = If(iWhere > 0, Slice(n, iWhere + 1, n.Count), Nothing)
        Dim o As New List(Of Tok) From {W("UPDATE")}
        If iFrom < 0 Then
            o.AddRange(target)
        Else
            Dim fromN = Slice(n, iFrom + 1, If(iWhere > 0, iWhere, n.Count))
            Dim tName As String = Nothing
            TableName(target, 0, tName)
            Dim key = tName.Substring(tName.LastIndexOf("."c) + 1)
            Dim fi = FromItems(fromN)
            Dim hit = fi.FirstOrDefault(Function(f) String.Equals(ItemKey(f), key, StringComparison.OrdinalIgnoreCase) AndAlso f.Name IsNot Nothing)
            If hit Is Nothing Then
                o.AddRange(target)
                fromN.Insert(0, W("FROM"))
            Else
                o.AddRange(Slice(fromN, hit.Start, hit.NameEnd))
                o.Add(W("AS")) : o.Add(New Tok(TK.Ident, key))
                If fi.Count = 1 Then
                    fromN = New List(Of Tok)
                Else
                    Dim repl As New List(Of Tok) From {Grp({W("SELECT"), Raw("rowid AS __rid"), Comma(), New Tok(TK.Op, "*"), W("FROM")}.Concat(Slice(fromN, hit.Start, hit.NameEnd))), W("AS"), Raw("__u")}
                    fromN = Realias(Slice(fromN, 0, hit.Start).Concat(repl).Concat(Slice(fromN, hit.End, fromN.Count)).ToList(), key, "__u")
                    fromN.Insert(0, W("FROM"))
                    Dim cond As New List(Of Tok) From {New Tok(TK.Ident, key), New Tok(TK.Op, "."), Raw("rowid = __u.__rid")}
                    If whereN IsNot Nothing Then cond.Add(W("AND")) : cond.Add(Grp(whereN))
                    whereN = cond
                End If
            End If
            o.Add(W("SET")) : o.AddRange(Join(items))
            o.AddRange(fromN)
            items = Nothing
        End If
        If items IsNot Nothing Then o.Add(W("SET")) : o.AddRange(Join(items))
        If whereN IsNot Nothing Then o.Add(W("WHERE")) : o.AddRange(whereN)
        Dim s = Lexer.Render(Level(o))
        If ret IsNot Nothing Then s &= " RETURNING " & Lexer.Render(Level(ret))
        Return s
    End Function

    Private Function Delete(src As List(Of Tok)) As String
        Dim n As New List(Of Tok)(src)
        If n(1).IsWord("TOP") Then Throw NeedNot("DELETE TOP")
        Dim ret = TakeOutput(n)
        Dim i = If(n(1).IsWord("FROM"), 2, 1)
        Dim tName As String = Nothing
        Dim j = TableName(n, i, tName)
        Dim iFrom = FindTop(n, "FROM", j)
        Dim s As String
        If iFrom < 0 Then
            Dim o As New List(Of Tok) From {W("DELETE"), W("FROM")}
            o.AddRange(Slice(n, i, n.Count))
            s = Lexer.Render(Level(o))
        Else
            Dim iWhere = FindTop(n, "WHERE", iFrom)
            Dim fromN = Slice(n, iFrom + 1, If(iWhere > 0, iWhere, n.Count))
            Dim key = tName.Substring(tName.LastIndexOf("."c) + 1)
            Dim hit = FromItems(fromN).FirstOrDefault(Function(f) String.Equals(ItemKey(f), key, StringComparison.OrdinalIgnoreCase) AndAlso f.Name IsNot Nothing)
            If hit Is Nothing Then Throw NeedNot("DELETE ... FROM without the target in the FROM clause")
            Dim o As New List(Of Tok) From {W("DELETE"), W("FROM")}
            o.AddRange(Slice(fromN, hit.Start, hit.NameEnd))
            Dim inner As New List(Of Tok) From {W("SELECT"), New Tok(TK.Ident, key), New Tok(TK.Op, "."), Raw("rowid"), W("FROM")}
            inner.AddRange(fromN)
            If iWhere > 0 Then inner.AddRange(Slice(n, iWhere, n.Count))
            o.Add(W("WHERE")) : o.Add(Raw("rowid")) : o.Add(W("IN")) : o.Add(Grp(inner))
            s = Lexer.Render(Level(o))
        End If
        If ret IsNot Nothing Then s &= " RETURNING " & Lexer.Render(Level(ret))
        Return s
    End Function
#End Region

#Region "DDL"
    Private Function Create(n As List(Of Tok)) As String
        Dim k = If(n(1).IsWord("OR"), 3, 1)
        Select Case n(k).U
            Case "TABLE"
                Dim name As String = Nothing
                Dim j = TableName(n, k + 1, name)
                If j >= n.Count OrElse n(j).Kind <> TK.Group Then Throw NeedNot("CREATE TABLE without columns")
                Return CreateTable(name, n(j).Kids, name.StartsWith("#"))
            Case "UNIQUE", "CLUSTERED", "NONCLUSTERED", "INDEX"
                Dim iIdx = FindTop(n, "INDEX")
                Dim iOn = FindTop(n, "ON", iIdx)
                Dim tName As String = Nothing
                Dim j = TableName(n, iOn + 1, tName)
                Dim s = "CREATE " & If(FindTop(n, "UNIQUE") > 0 AndAlso FindTop(n, "UNIQUE") < iIdx, "UNIQUE ", "") & "INDEX IF NOT EXISTS " &
                    Quote(tName & "." & n(iIdx + 1).Text) & " ON " & Quote(tName) & Lexer.Render({Grp(Level(n(j).Kids))})
                Dim iWhere = FindTop(n, "WHERE", j)
                If iWhere > 0 Then
                    Dim e = n.FindIndex(iWhere, Function(t) t.IsWord("WITH", "ON"))
                    s &= " WHERE " & Lexer.Render(Level(Slice(n, iWhere + 1, If(e < 0, n.Count, e))))
                End If
                Return s
            Case "VIEW"
                Dim name As String = Nothing
                Dim j = TableName(n, k + 1, name)
                Dim cols = ""
                If n(j).Kind = TK.Group Then cols = Lexer.Render({Grp(Level(n(j).Kids))}) : j += 1
                Dim iAs = FindTop(n, "AS", j)
                Return If(k = 3 OrElse n(0).IsWord("ALTER"), "DROP VIEW IF EXISTS " & Quote(name) & ";", "") &
                    "CREATE VIEW " & Quote(name) & cols & " AS " & StatementNodes(Slice(n, iAs + 1, n.Count))
            ' These CREATE kinds give an empty SQLite statement, so nothing is created in the
            ' database for them. SQL Server creates the schema, type, synonym, statistics, login,
            ' user or role.
            Case "SCHEMA", "TYPE", "SYNONYM", "STATISTICS", "LOGIN", "USER", "ROLE"
                Return ""
        End Select
        Throw NeedNot("CREATE " & n(k).Text)
    End Function

    ' Column and constraint list of CREATE TABLE / DECLARE @t TABLE.
    Public Function CreateTable(name As String, defs As List(Of Tok), temp As Boolean) As String
        Dim items = SplitArgs(defs)
        Dim pk As New List(Of String)
        Dim identity As String = Nothing
        For Each it In items
            If it(0).IsWord("CONSTRAINT", "PRIMARY") Then
                Dim p = FindTop(it, "PRIMARY")
                If p >= 0 Then pk.AddRange(it.Skip(p).First(Function(t) t.Kind = TK.Group).Kids.Where(Function(t) t.Name IsNot Nothing AndAlso Not t.IsWord("ASC", "DESC")).Select(Function(t) t.Text))
            ElseIf it(0).Name IsNot Nothing AndAlso Not it(0).IsWord("UNIQUE", "FOREIGN", "CHECK", "INDEX") Then
                If FindTop(it, "PRIMARY") > 0 Then pk.Add(it(0).Text)
                If FindTop(it, "IDENTITY") > 0 Then identity = it(0).Text
            End If
        Next
        Dim identityPk = identity IsNot Nothing AndAlso (pk.Count = 0 OrElse (pk.Count = 1 AndAlso pk(0).Equals(identity, StringComparison.OrdinalIgnoreCase)))
        Dim cols As New List(Of String), extra As New List(Of String)
        For Each it In items
            If it(0).IsWord("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX") Then
                Dim c = Constraint(it, name, identityPk)
                If c.StartsWith("CREATE") Then extra.Add(c) Else If c <> "" Then cols.Add(c)
            Else
                cols.Add(ColumnDef(it, identityPk))
            End If
        Next
        Dim s = "CREATE " & If(temp, "TEMP ", "") & "TABLE " & Quote(name) & " (" & String.Join(", ", cols) & ")"
        If identity IsNot Nothing AndAlso Not identityPk Then
            Dim q = Quote(identity), tq = Quote(name)
            extra.Add("CREATE " & If(temp, "TEMP ", "") & "TRIGGER " & Quote(name & ".identity") & " AFTER INSERT ON " & tq & " WHEN NEW." & q & " IS NULL BEGIN UPDATE " & tq &
                      " SET " & q & " = (SELECT ifnull(max(" & q & "), 0) + 1 FROM " & tq & ") WHERE rowid = NEW.rowid; END")
        End If
        Return String.Join(";" & vbLf, {s}.Concat(extra))
    End Function

    Private Function Constraint(it As List(Of Tok), table As String, identityPk As Boolean) As String
        Dim i = If(it(0).IsWord("CONSTRAINT"), 2, 0)
        Dim cols = it.Skip(i).FirstOrDefault(Function(t) t.Kind = TK.Group)
        Select Case it(i).U
            Case "PRIMARY"
                If identityPk Then Return ""
                Return "PRIMARY KEY " & Lexer.Render({Grp(Level(cols.Kids))})
            Case "UNIQUE"
                Return "UNIQUE " & Lexer.Render({Grp(Level(cols.Kids))})
            Case "CHECK"
                Return "CHECK " & Lexer.Render({Grp(Level(cols.Kids))})
            Case "INDEX"
                Return "CREATE INDEX IF NOT EXISTS " & Quote(table & "." & it(i + 1).Text) & " ON " & Quote(table) & Lexer.Render({Grp(Level(cols.Kids))})
        End Select
        ' FOREIGN KEY table constraints end here with an empty result and are left out of the
        ' table, so references are not checked. SQL Server enforces them on insert, update and
        ' delete.
        Return ""
    End Function

    Private Function ColumnDef(it As List(Of Tok), identityPk As Boolean) As String
        Dim sb As New StringBuilder(Quote(it(0).Text))
        If it.Count > 1 AndAlso it(1).IsWord("AS") Then
            Return sb.Append(" GENERATED ALWAYS AS ").Append(Lexer.Render({Grp(Level(it(2).Kids))})).ToString()
        End If
        Dim i = 1
        Dim typeToks As New List(Of Tok)
        While i < it.Count AndAlso (it(i).Kind = TK.Group OrElse (it(i).Kind = TK.Ident AndAlso typeToks.Count = 0) OrElse (it(i).Kind = TK.Word AndAlso Not Keywords.Contains(it(i).Text) AndAlso Not it(i).IsWord("ROWGUIDCOL", "SPARSE")))
            typeToks.Add(it(i)) : i += 1
        End While
        Dim decl = TypeText(typeToks).ToUpperInvariant().Replace("(MAX)", "").Replace("(-1)", "")
        If decl = "" Then decl = "SQL_VARIANT"
        ' SQL Server gives a rowversion/timestamp column a new, database-wide increasing value on
        ' every insert and every update. Here it only gets a random 8-byte default at insert, and
        ' updates leave it unchanged.
        If decl = "TIMESTAMP" OrElse decl = "ROWVERSION" Then Return sb.Append(" BLOB DEFAULT (randomblob(8))").ToString()
        Dim collate = If(TextTypes.Contains(BaseType(decl)), " COLLATE NOCASE", "")
        ' dates are text: "DATETIME TEXT" keeps '20240305' from turning into a number; they compare as dates
        If NetType(decl) Is GetType(Date) Then decl = BaseType(decl) & " TEXT" : collate = " COLLATE TSQLDATE"
        ' The IDENTITY seed and increment in the group after IDENTITY are ignored. IDENTITY(100,5)
        ' numbers rows 1, 2, 3 here, through AUTOINCREMENT or the max+1 trigger, where SQL Server
        ' gives 100, 105, 110.
        If FindTop(it, "IDENTITY") > 0 Then
            Return sb.Append(If(identityPk, " INTEGER PRIMARY KEY AUTOINCREMENT", " INTEGER")).ToString()
        End If
        sb.Append(" ").Append(decl)
        While i < it.Count
            Dim t = it(i)
            Select Case t.U
                Case "NOT" : sb.Append(" NOT NULL") : i += 1
                Case "CONSTRAINT" : i += 1
                Case "DEFAULT"
                    i += 1
                    Dim e = i + 1
                    If it(i).IsOp("-") OrElse it(i).IsOp("+") Then e += 1
                    If e < it.Count AndAlso it(e).Kind = TK.Group AndAlso it(e - 1).Kind = TK.Word Then e += 1
                    sb.Append(" DEFAULT (").Append(Lexer.Render(Level(Slice(it, i, e)))).Append(")")
                    i = e - 1
                Case "PRIMARY" : sb.Append(" PRIMARY KEY") : i += 1
                Case "UNIQUE" : sb.Append(" UNIQUE")
                Case "CHECK" : sb.Append(" CHECK ").Append(Lexer.Render({Grp(Level(it(i + 1).Kids))})) : i += 1
                ' Only "_CS" in the collation name matters: it gives BINARY, and any other name
                ' gives NOCASE. SQLite's NOCASE folds only ASCII letters and still tells accented
                ' letters apart. SQL Server folds case by its collation and treats é and e as
                ' equal under an accent-insensitive (_AI) one.
                Case "COLLATE" : collate = If(it(i + 1).Text.ToUpperInvariant().Contains("_CS"), " COLLATE BINARY", " COLLATE NOCASE") : i += 1
                ' REFERENCES, its target and any trailing referential words are skipped, so the
                ' column gets no foreign key. SQL Server checks that the referenced row exists.
                Case "REFERENCES"
                    i += 1
                    While i + 1 < it.Count AndAlso Not it(i + 1).IsWord("NOT", "NULL", "DEFAULT", "CONSTRAINT", "PRIMARY", "UNIQUE", "CHECK", "COLLATE")
                        i += 1
                    End While
                Case "INDEX" : i += 1
            End Select
            i += 1
        End While
        Return sb.Append(collate).ToString()
    End Function

    Private Function AlterTable(n As List(Of Tok)) As String
        If Not n(1).IsWord("TABLE") Then Throw NeedNot("ALTER " & n(1).Text)
        Dim name As String = Nothing
        Dim j = TableName(n, 2, name)
        If n(j).IsWord("WITH") Then j += 2
        Dim r As New List(Of String)
        Select Case n(j).U
            Case "ADD"
                For Each it In SplitArgs(Slice(n, j + 1, n.Count))
                    If it(0).IsWord("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX") Then
                        If FindTop(it, "DEFAULT") > 0 Then Throw NeedNot("ALTER TABLE ADD CONSTRAINT ... DEFAULT")
                        Dim p = FindTop(it, "PRIMARY"), u = FindTop(it, "UNIQUE")
                        ' Only PRIMARY KEY and UNIQUE constraints produce a statement, a unique
                        ' index. FOREIGN KEY and CHECK constraints added with ALTER TABLE give
                        ' nothing, where SQL Server adds and enforces them.
                        If p >= 0 OrElse u >= 0 Then
                            Dim cn = If(it(0).IsWord("CONSTRAINT"), it(1).Text, "key")
                            r.Add("CREATE UNIQUE INDEX IF NOT EXISTS " & Quote(name & "." & cn) & " ON " & Quote(name) & Lexer.Render({Grp(Level(it.Last(Function(t) t.Kind = TK.Group).Kids))}))
                        End If
                    Else
                        If FindTop(it, "IDENTITY") > 0 Then Throw NeedNot("ALTER TABLE ADD ... IDENTITY")
                        r.Add("ALTER TABLE " & Quote(name) & " ADD COLUMN " & ColumnDef(it, False))
                    End If
                Next
            Case "DROP"
                ' Only DROP COLUMN produces statements. ALTER TABLE ... DROP CONSTRAINT gives an
                ' empty result here, whereas SQL Server removes the constraint.
                If n(j + 1).IsWord("COLUMN") Then
                    For Each it In SplitArgs(Slice(n, j + 2, n.Count))
                        r.Add("ALTER TABLE " & Quote(name) & " DROP COLUMN " & Quote(it.Last().Text))
                    Next
                End If
            ' These are accepted and do nothing. In SQL Server, CHECK/NOCHECK CONSTRAINT turns
            ' constraint checking on or off, and ENABLE/DISABLE TRIGGER does the same for
            ' triggers.
            Case "CHECK", "NOCHECK", "ENABLE", "DISABLE"
            Case Else
                Throw NeedNot("ALTER TABLE ... " & n(j).Text)
        End Select
        Return String.Join(";" & vbLf, r)
    End Function

    Private Function Drop(n As List(Of Tok)) As String
        Dim kind = n(1).U
        Dim i = 2
        Dim ifExists = ""
        If n(i).IsWord("IF") Then ifExists = "IF EXISTS " : i += 2
        Dim r As New List(Of String)
        Select Case kind
            Case "TABLE", "VIEW", "TRIGGER"
                For Each it In SplitArgs(Slice(n, i, n.Count))
                    Dim name As String = Nothing
                    TableName(it, 0, name)
                    r.Add("DROP " & kind & " " & ifExists & Quote(name))
                Next
            Case "INDEX"
                For Each it In SplitArgs(Slice(n, i, n.Count))
                    Dim name As String = Nothing
                    Dim j = TableName(it, 0, name)
                    If j < it.Count AndAlso it(j).IsWord("ON") Then
                        Dim t As String = Nothing
                        TableName(it, j + 1, t)
                        name = t & "." & name
                    End If
                    r.Add("DROP INDEX " & ifExists & Quote(name))
                Next
        End Select
        Return String.Join(";" & vbLf, r)
    End Function
#End Region

#Region "SELECT structure"
    ' Start and end of the select list of the SELECT at s (after DISTINCT/TOP).
    Private Shared Function ItemsRange(n As List(Of Tok), s As Integer, ByRef a As Integer, ByRef b As Integer) As Boolean
        a = s + 1
        If a < n.Count AndAlso n(a).IsWord("DISTINCT", "ALL") Then a += 1
        If a < n.Count AndAlso n(a).IsWord("TOP") Then
            a += 2
            If a < n.Count AndAlso n(a).IsWord("PERCENT") Then a += 1
            If a + 1 < n.Count AndAlso n(a).IsWord("WITH") AndAlso n(a + 1).IsWord("TIES") Then a += 2
        End If
        b = n.FindIndex(a, Function(t) t.IsWord("FROM", "INTO", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "EXCEPT", "INTERSECT", "FOR", "OPTION"))
        If b < 0 Then b = n.Count
        Return a <= b
    End Function

    ' SELECT alias = expr -> SELECT expr AS alias; SELECT t.col -> SELECT t.col AS col (ORDER BY col then means this
    ' output column, as in SQL Server, not an ambiguous column of the tables)
    Private Function SelectItems(src As List(Of Tok)) As List(Of Tok)
        Dim n = src
        Dim s = FindTop(n, "SELECT")
        While s >= 0
            Dim a, b As Integer
            ItemsRange(n, s, a, b)
            Dim items = SplitArgs(Slice(n, a, b))
            Dim changed = False
            For k = 0 To items.Count - 1
                Dim it = items(k)
                If it.Count > 2 AndAlso it(1).IsOp("=") AndAlso IsAliasTok(it(0)) Then
                    items(k) = Slice(it, 2, it.Count).Concat({W("AS"), it(0)}).ToList()
                    changed = True
                ElseIf it.Count = 3 AndAlso it(0).Name IsNot Nothing AndAlso it(1).IsOp(".") AndAlso it(2).Name IsNot Nothing AndAlso Not R.IsSchema(it(0).Text) Then
                    items(k) = it.Concat({W("AS"), New Tok(TK.Ident, it(2).Text)}).ToList()
                    changed = True
                End If
            Next
            If changed Then
                Dim j = Join(items)
                n = Slice(n, 0, a).Concat(j).Concat(Slice(n, b, n.Count)).ToList()
                b = a + j.Count
            End If
            s = FindTop(n, "SELECT", b)
        End While
        Return n
    End Function

    ' T-SQL types of the first SELECT's items where CONVERT/CAST or a typed variable says so.
    Private Function ItemHints(n As List(Of Tok)) As String()
        Dim s = FindTop(n, "SELECT")
        If s < 0 Then Return Nothing
        Dim a, b As Integer
        ItemsRange(n, s, a, b)
        Dim r As New List(Of String)
        Dim literals = n.FindIndex(Function(t) t.IsWord("UNION", "EXCEPT", "INTERSECT")) < 0
        For Each it In SplitArgs(Slice(n, a, b))
            If it.Count = 0 OrElse it.Last().IsOp("*") Then Exit For
            If it.Count >= 3 AndAlso it(it.Count - 2).IsWord("AS") Then
                it = Slice(it, 0, it.Count - 2)
            ElseIf it.Count >= 2 AndAlso IsAliasTok(it.Last()) AndAlso it(it.Count - 2).Kind <> TK.Op Then
                it = Slice(it, 0, it.Count - 1)
            End If
            r.Add(ItemType(it, literals))
        Next
        Return r.ToArray()
    End Function

    Private Function ItemType(it As List(Of Tok), literals As Boolean) As String
        If it.Count = 1 AndAlso it(0).Kind = TK.Var Then Return R.VarType(it(0).Text)
        If it.Count = 1 AndAlso it(0).Kind = TK.Num AndAlso literals Then Return If(it(0).Text.Contains(".") OrElse it(0).Text.Contains("e") OrElse it(0).Text.Contains("E"), "float", If(it(0).Text.Length > 9, "bigint", "int"))
        If it.Count = 1 AndAlso it(0).Kind = TK.Str AndAlso Not it(0).Text.StartsWith("x") AndAlso literals Then Return "varchar"
        If it.Count = 4 AndAlso it(0).Kind = TK.Word AndAlso it(2).IsWord("OVER") Then Return If(it(0).IsWord("ROW_NUMBER", "RANK", "DENSE_RANK", "NTILE", "COUNT"), "int", Nothing)
        If it.Count <> 2 OrElse it(0).Kind <> TK.Word OrElse it(1).Kind <> TK.Group Then Return Nothing
        Dim args = SplitArgs(it(1).Kids)
        Select Case it(0).U
            Case "CONVERT", "TRY_CONVERT" : Return TypeText(args(0))
            Case "CAST", "TRY_CAST"
                Dim k = it(1).Kids.FindLastIndex(Function(t) t.IsWord("AS"))
                Return If(k < 0, Nothing, TypeText(Slice(it(1).Kids, k + 1, it(1).Kids.Count)))
            Case "ISNULL", "COALESCE" : Return ItemType(args(0), literals)
            Case "GETDATE", "SYSDATETIME", "GETUTCDATE", "DATEADD", "EOMONTH", "DATEFROMPARTS" : Return "datetime"
            Case "NEWID" : Return "uniqueidentifier"
            Case "COUNT", "LEN", "CHARINDEX", "PATINDEX", "DATEDIFF", "DATEPART", "YEAR", "MONTH", "DAY", "ISNUMERIC", "ISDATE", "DATALENGTH" : Return "int"
            Case "COUNT_BIG" : Return "bigint"
            Case "LEFT", "RIGHT", "SUBSTRING", "REPLACE", "UPPER", "LOWER", "LTRIM", "RTRIM", "TRIM", "STUFF", "CONCAT", "FORMAT", "DATENAME", "REPLICATE", "REVERSE", "STRING_AGG"
                Return "nvarchar"
        End Select
        Return Nothing
    End Function

    ' TOP n -> LIMIT n; OFFSET n ROWS FETCH NEXT m ROWS ONLY -> LIMIT m OFFSET n.
    Private Function TopLimit(n As List(Of Tok)) As List(Of Tok)
        If FindTop(n, "TOP") < 0 AndAlso FindTop(n, "OFFSET") < 0 Then Return n
        ' split into the parts of a UNION/EXCEPT/INTERSECT
        Dim segs As New List(Of List(Of Tok)), seps As New List(Of List(Of Tok))
        Dim cur As New List(Of Tok)
        Dim i = 0
        While i < n.Count
            If n(i).IsWord("UNION", "EXCEPT", "INTERSECT") Then
                segs.Add(cur) : cur = New List(Of Tok)
                Dim sep As New List(Of Tok) From {n(i)}
                If i + 1 < n.Count AndAlso n(i + 1).IsWord("ALL") Then sep.Add(n(i + 1)) : i += 1
                seps.Add(sep)
            Else
                cur.Add(n(i))
            End If
            i += 1
        End While
        segs.Add(cur)
        Dim o As New List(Of Tok)
        For k = 0 To segs.Count - 1
            Dim seg = segs(k)
            Dim limit As List(Of Tok) = Nothing, offset As List(Of Tok) = Nothing
            Dim s = FindTop(seg, "SELECT")
            If s >= 0 AndAlso s + 2 < seg.Count Then
                Dim t = s + 1
                If seg(t).IsWord("DISTINCT", "ALL") Then t += 1
                If seg(t).IsWord("TOP") Then
                    limit = New List(Of Tok) From {seg(t + 1)}
                    Dim e = t + 2
                    ' TOP n PERCENT removes the limit altogether, so every row comes back, where
                    ' SQL Server returns that percentage of the rows. WITH TIES is dropped too, so
                    ' rows tied with the last one on ORDER BY are not added as SQL Server adds
                    ' them.
                    If e < seg.Count AndAlso seg(e).IsWord("PERCENT") Then limit = Nothing : e += 1
                    If e + 1 < seg.Count AndAlso seg(e).IsWord("WITH") AndAlso seg(e + 1).IsWord("TIES") Then e += 2
                    seg = Slice(seg, 0, t).Concat(Slice(seg, e, seg.Count)).ToList()
                End If
            End If
            Dim iOff = FindTop(seg, "OFFSET")
            If iOff > 0 Then
                Dim e = iOff + 2
                offset = New List(Of Tok) From {seg(iOff + 1)}
                If e < seg.Count AndAlso seg(e).IsWord("ROWS", "ROW") Then e += 1
                If e < seg.Count AndAlso seg(e).IsWord("FETCH") Then
                    limit = New List(Of Tok) From {seg(e + 2)}
                    e += 5
                End If
                seg = Slice(seg, 0, iOff).Concat(Slice(seg, e, seg.Count)).ToList()
            End If
            If limit IsNot Nothing OrElse offset IsNot Nothing Then
                seg.Add(W("LIMIT"))
                If limit IsNot Nothing Then seg.AddRange(limit) Else seg.Add(New Tok(TK.Num, "-1"))
                If offset IsNot Nothing Then seg.Add(W("OFFSET")) : seg.AddRange(offset)
                If segs.Count > 1 Then seg = New List(Of Tok) From {W("SELECT"), New Tok(TK.Op, "*"), W("FROM"), Grp(seg)}
            End If
            If k > 0 Then o.AddRange(seps(k - 1))
            o.AddRange(seg)
        Next
        Return o
    End Function

    ' (SELECT x AS [text()] FROM ... FOR XML PATH('')) -> (SELECT group_concat(__x,'') FROM (SELECT x AS __x FROM ...))
    Private Function ForXml(n As List(Of Tok)) As List(Of Tok)
        Dim k = FindTop(n, "FOR")
        If k < 0 OrElse k + 2 >= n.Count OrElse Not n(k + 1).IsWord("XML") Then Return n
        If Not n(k + 2).IsWord("PATH") OrElse k + 3 >= n.Count OrElse Lexer.Render(n(k + 3).Kids) <> "''" Then Throw NeedNot("FOR XML other than PATH('')")
        Dim typed = FindTop(n, "TYPE", k) > 0
        Dim s = FindTop(n, "SELECT")
        Dim a, b As Integer
        ItemsRange(n, s, a, b)
        Dim pieces As New List(Of List(Of Tok))
        Dim sep = "''"
        For Each it In SplitArgs(Slice(n, a, b))
            Dim aliasName As String = Nothing
            If it.Count >= 3 AndAlso it(it.Count - 2).IsWord("AS") Then
                aliasName = it.Last().Text.Trim("'"c) : it = Slice(it, 0, it.Count - 2)
            ElseIf it.Count >= 2 AndAlso IsAliasTok(it.Last()) AndAlso it(it.Count - 2).Kind <> TK.Op Then
                aliasName = it.Last().Text.Trim("'"c) : it = Slice(it, 0, it.Count - 1)
            ElseIf it.All(Function(t) t.Name IsNot Nothing OrElse t.IsOp(".")) Then
                aliasName = it.Last().Text
            End If
            If aliasName = "data()" Then sep = "' '"
            Dim v = If(typed, it, New List(Of Tok) From {W("tsql_xmlescape"), Grp(it)})
            If aliasName IsNot Nothing AndAlso aliasName <> "text()" AndAlso aliasName <> "data()" AndAlso Not typed Then
                v = New List(Of Tok) From {Sq("<" & aliasName & ">"), Comma()}.Concat(v).Concat({Comma(), Sq("</" & aliasName & ">")}).ToList()
                v = New List(Of Tok) From {W("tsql_concat"), Grp(v)}
            End If
            pieces.Add(v)
        Next
        Dim rowExpr = If(pieces.Count = 1, pieces(0), New List(Of Tok) From {W("tsql_concat"), Grp(Join(pieces))})
        Dim inner = Slice(n, 0, a).Concat(rowExpr).Concat({W("AS"), Raw("__x")}).Concat(Slice(n, b, k)).ToList()
        Return New List(Of Tok) From {W("SELECT"), W("group_concat"), Grp({Raw("__x"), Comma(), New Tok(TK.Str, sep)}), W("FROM"), Grp(inner)}
    End Function

    ' src [AS] a PIVOT (agg(col) FOR pcol IN ([v1],[v2])) [AS] p -> a grouped subquery with one column per value.
    Private Function Pivot(n As List(Of Tok)) As List(Of Tok)
        Dim k = FindTop(n, "PIVOT")
        If k < 0 Then
            If FindTop(n, "UNPIVOT") >= 0 Then Throw NeedNot("UNPIVOT")
            Return n
        End If
        Dim st = k - 1
        If st > 0 AndAlso IsAliasTok(n(st)) AndAlso (n(st - 1).Kind = TK.Group OrElse n(st - 1).IsWord("AS")) Then st -= 1
        If n(st).IsWord("AS") Then st -= 1
        Dim src = Slice(n, st, k)
        Dim body = n(k + 1).Kids
        Dim iFor = FindTop(body, "FOR"), iIn = FindTop(body, "IN")
        Dim agg = body(0)
        Dim valCol = body(1).Kids
        Dim pcol = Slice(body, iFor + 1, iIn)
        Dim values = SplitArgs(body(iIn + 1).Kids)
        Dim e = k + 2
        If e < n.Count AndAlso n(e).IsWord("AS") Then e += 1
        Dim pAlias = n(e) : e += 1
        Dim srcSql = Lexer.Render(Level(src))
        Dim lastName = Function(x As List(Of Tok)) x.Last().Text
        Dim cols = R.Columns("SELECT * FROM " & srcSql & " LIMIT 0", Used).
            Where(Function(c) Not c.Equals(lastName(valCol), StringComparison.OrdinalIgnoreCase) AndAlso Not c.Equals(lastName(pcol), StringComparison.OrdinalIgnoreCase)).ToList()
        Dim sel As New List(Of Tok) From {W("SELECT")}
        For Each c In cols
            sel.Add(New Tok(TK.Ident, c)) : sel.Add(Comma())
        Next
        For Each v In values
            Dim vt = v(0).Text.Trim("'"c)
            Dim d As Double
            Dim test As List(Of Tok)
            If Double.TryParse(vt, NumberStyles.Float, Inv, d) Then
                test = pcol.Concat({W("IN"), Grp({New Tok(TK.Num, vt), Comma(), Sq(vt)})}).ToList()
            Else
                test = pcol.Concat({New Tok(TK.Op, "="), Sq(vt)}).ToList()
            End If
            Dim cas = New Tok(TK.CaseBlk, "CASE", {W("WHEN")}.Concat(test).Concat({W("THEN")}).Concat(valCol).ToList())
            sel.Add(agg) : sel.Add(Grp({cas})) : sel.Add(W("AS")) : sel.Add(New Tok(TK.Ident, vt)) : sel.Add(Comma())
        Next
        sel.RemoveAt(sel.Count - 1)
        sel.Add(W("FROM")) : sel.AddRange(src)
        If cols.Count > 0 Then
            sel.Add(W("GROUP")) : sel.Add(W("BY"))
            sel.AddRange(Join(cols.Select(Function(c) New List(Of Tok) From {New Tok(TK.Ident, c)})))
        End If
        Return Slice(n, 0, st).Concat({Grp(sel), W("AS"), pAlias}).Concat(Slice(n, e, n.Count)).ToList()
    End Function
#End Region

#Region "Tokens and expressions"
    Private Shared Function IsHint(g As Tok) As Boolean
        Return g.Kind = TK.Group AndAlso g.Kids.Count > 0 AndAlso g.Kids(0).Kind = TK.Word AndAlso Hint.Contains(g.Kids(0).Text)
    End Function

    ' Rewrites one level (the inside of a pair of parentheses, or a whole statement).
    Public Function Level(src As List(Of Tok)) As List(Of Tok)
        Dim n = src
        If FindTop(n, "SELECT") >= 0 Then
            n = ForXml(n)
            n = SelectItems(n)
            n = TopLimit(n)
        End If
        n = Pivot(n)
        Return Arith(Tokens(n))
    End Function

    Private Function Tokens(n As List(Of Tok)) As List(Of Tok)
        Dim o As New List(Of Tok)
        Dim clause = If(joinGroup, "FROM", "")
        joinGroup = False
        Dim i = 0
        While i < n.Count
            Dim t = n(i)
            Dim prev = If(i > 0, n(i - 1), Nothing)
            Dim ctx = If(i = 0 AndAlso clause = "FROM", "FROM", "")
            If prev IsNot Nothing Then
                If prev.IsWord("FROM", "JOIN", "APPLY") OrElse (prev.IsOp(",") AndAlso clause = "FROM") Then ctx = "FROM"
                If prev.IsWord("INTO", "UPDATE", "TABLE", "DELETE") OrElse (clause = "WITH" AndAlso (prev.IsWord("WITH") OrElse prev.IsOp(","))) Then ctx = "TARGET"
            End If
            Select Case t.Kind
                Case TK.Word, TK.Ident, TK.Temp
                    Dim u = t.U
                    Select Case u
                        Case "FROM", "JOIN", "APPLY" : clause = "FROM"
                        Case "SELECT", "WHERE", "GROUP", "ORDER", "HAVING", "SET", "VALUES", "ON", "UNION", "EXCEPT", "INTERSECT" : clause = u
                        Case "WITH" : If i = 0 Then clause = u
                    End Select
                    Dim nx = If(i + 1 < n.Count, n(i + 1), Nothing)
                    If (u = "HASH" OrElse u = "LOOP" OrElse u = "MERGE" OrElse u = "REMOTE") AndAlso nx IsNot Nothing AndAlso nx.IsWord("JOIN") Then
                        i += 1 : Continue While
                    ElseIf (u = "OPTION" AndAlso nx IsNot Nothing AndAlso nx.Kind = TK.Group) OrElse (u = "WITH" AndAlso nx IsNot Nothing AndAlso IsHint(nx)) Then
                        ' Table hints such as NOLOCK or UPDLOCK and OPTION (...) query hints are
                        ' discarded. Locking and isolation follow SQLite's own transaction rules,
                        ' not the hint as in SQL Server.
                        i += 2 : Continue While
                    ElseIf u = "WITHIN" AndAlso nx IsNot Nothing AndAlso nx.IsWord("GROUP") Then
                        i += 3 : Continue While
                    ElseIf (u = "CROSS" OrElse u = "OUTER") AndAlso nx IsNot Nothing AndAlso nx.IsWord("APPLY") Then
                        i = Apply(n, i, o) : clause = "FROM" : Continue While
                    ElseIf u = "COLLATE" AndAlso nx IsNot Nothing Then
                        o.Add(t) : o.Add(W(If(nx.Text.ToUpperInvariant().Contains("_CS"), "BINARY", "NOCASE")))
                        i += 2 : Continue While
                    ElseIf u = "CURRENT_TIMESTAMP" Then
                        o.Add(Raw(NowExpr)) : i += 1 : Continue While
                    End If
                    i = NameOrCall(n, i, o, ctx)
                    Continue While
                Case TK.Var
                    o.Add(VarTok(t.Text))
                Case TK.Group
                    If IsHint(t) AndAlso prev IsNot Nothing AndAlso (prev.Name IsNot Nothing OrElse prev.Kind = TK.Var) Then i += 1 : Continue While
                    ' (subquery) alias (a, b) -> (WITH __c(a, b) AS (subquery) SELECT * FROM __c) alias
                    Dim j = i + 1
                    If j < n.Count AndAlso n(j).IsWord("AS") Then j += 1
                    If clause = "FROM" AndAlso j + 1 < n.Count AndAlso IsAliasTok(n(j)) AndAlso n(j + 1).Kind = TK.Group AndAlso n(j + 1).Kids.All(Function(x) x.Name IsNot Nothing OrElse x.IsOp(",")) Then
                        o.Add(Grp({W("WITH"), Raw("__c"), Grp(Level(n(j + 1).Kids)), W("AS"), Grp(Level(t.Kids)), W("SELECT"), New Tok(TK.Op, "*"), W("FROM"), Raw("__c")}))
                        o.Add(W("AS")) : o.Add(New Tok(TK.Ident, n(j).Text))
                        i = j + 2 : Continue While
                    End If
                    joinGroup = clause = "FROM" AndAlso t.Kids.Count > 0 AndAlso t.Kids(0).Name IsNot Nothing AndAlso Not t.Kids(0).IsWord("SELECT", "WITH")
                    o.Add(Grp(Level(t.Kids)))
                    If i + 3 < n.Count AndAlso n(i + 1).IsOp(".") AndAlso n(i + 2).IsWord("VALUE") AndAlso n(i + 3).Kind = TK.Group Then i += 3
                Case TK.CaseBlk
                    o.Add(New Tok(TK.CaseBlk, "CASE", Level(t.Kids)))
                Case TK.Op
                    o.Add(If(t.Text = "!<", New Tok(TK.Op, ">="), If(t.Text = "!>", New Tok(TK.Op, "<="), t)))
                Case Else
                    o.Add(t)
            End Select
            i += 1
        End While
        Return o
    End Function

    Private Function VarTok(name As String) As Tok
        If name.StartsWith("@@") Then
            Select Case name.ToUpperInvariant()
                ' @@IDENTITY becomes last_insert_rowid(), the rowid of this connection's latest
                ' insert. For a table whose IDENTITY column is not the key, that column is filled
                ' by the max+1 trigger, so the two can differ. SQL Server returns the identity
                ' value itself.
                Case "@@IDENTITY" : Return Raw("last_insert_rowid()")
                Case "@@ROWCOUNT" : Used.Add("__rowcount") : Return New Tok(TK.Var, "@__rowcount")
                Case "@@TRANCOUNT" : Used.Add("__trancount") : Return New Tok(TK.Var, "@__trancount")
                ' @@ERROR and @@SPID are always 0 here. SQL Server gives the error number of the
                ' previous statement (0 only after success) and the session id, which is positive.
                Case "@@ERROR", "@@SPID" : Return New Tok(TK.Num, "0")
                ' @@FETCH_STATUS is fixed at -1. SQL Server reports the outcome of the latest
                ' cursor FETCH, with 0 for a row fetched.
                Case "@@FETCH_STATUS" : Return New Tok(TK.Num, "-1")
                ' @@DATEFIRST is fixed at 7. In SQL Server it follows SET DATEFIRST and the
                ' session language, and it is 7 only for languages such as us_english.
                Case "@@DATEFIRST" : Return New Tok(TK.Num, "7")
                Case "@@VERSION", "@@SERVERNAME" : Return Sq("SqlServerStandIn (SQLite " & SqliteConnection.SQLiteVersion & ")")
            End Select
            Throw NeedNot(name)
        End If
        If R.IsTableVar(name) Then Return New Tok(TK.Ident, name)
        Dim k = name.Substring(1).ToLowerInvariant()
        Used.Add(k)
        Return New Tok(TK.Var, "@" & k)
    End Function

    ' A name, dotted name or function call at i; writes the SQLite tokens to o and returns the next index.
    Private Function NameOrCall(n As List(Of Tok), i As Integer, o As List(Of Tok), ctx As String) As Integer
        Dim parts As New List(Of Tok)
        Dim j = Chain(n, i, parts)
        Dim nx = If(j < n.Count, n(j), Nothing)
        Dim isCall = nx IsNot Nothing AndAlso nx.Kind = TK.Group AndAlso Not IsHint(nx) AndAlso ctx <> "TARGET"
        If parts.Count = 1 Then
            Dim t = parts(0)
            If isCall AndAlso t.Kind = TK.Word AndAlso ctx = "" AndAlso (Not Keywords.Contains(t.Text) OrElse t.IsWord("LEFT", "RIGHT")) Then
                o.AddRange([Call](t, nx))
                Return j + 1
            End If
            ' FROM fn(args): a table function of the default schema
            If isCall AndAlso ctx = "FROM" AndAlso R.Routine(t.Text) IsNot Nothing Then
                QualifiedCall(t.Text, nx, True, o)
                Return j + 1
            End If
            If t.Kind = TK.Word AndAlso Keywords.Contains(t.Text) Then o.Add(t) Else o.Add(New Tok(TK.Ident, t.Text))
            Return j
        End If
        Dim schemaAt = If(parts(0) IsNot Nothing AndAlso R.IsSchema(parts(0).Text), 0, If(parts.Count >= 3 AndAlso parts(1) IsNot Nothing AndAlso R.IsSchema(parts(1).Text), 1, -1))
        If parts.Contains(Nothing) OrElse schemaAt >= 0 Then
            Dim objEnd = If(parts.Contains(Nothing), parts.Count, schemaAt + 2)
            Dim name = ObjName(parts.Take(objEnd).ToList())
            If objEnd = parts.Count AndAlso isCall Then
                QualifiedCall(name, nx, ctx = "FROM", o)
                Return j + 1
            End If
            ' schema.table.column: the table under the name that FROM gives it (see below)
            o.Add(New Tok(TK.Ident, If(objEnd < parts.Count AndAlso ctx = "", name.Substring(name.LastIndexOf("."c) + 1), name)))
            For Each p In parts.Skip(objEnd)
                o.Add(New Tok(TK.Op, ".")) : o.Add(If(p.IsOp("*"), p, New Tok(TK.Ident, p.Text)))
            Next
            If ctx = "FROM" AndAlso objEnd = parts.Count AndAlso name.Contains(".") AndAlso Not (nx IsNot Nothing AndAlso (nx.IsWord("AS") OrElse IsAliasTok(nx) AndAlso nx.Kind <> TK.Str)) Then
                o.Add(W("AS")) : o.Add(New Tok(TK.Ident, name.Substring(name.LastIndexOf("."c) + 1)))
            End If
            Return j
        End If
        For k = 0 To parts.Count - 1
            If k > 0 Then o.Add(New Tok(TK.Op, "."))
            o.Add(If(parts(k).IsOp("*"), parts(k), New Tok(TK.Ident, parts(k).Text)))
        Next
        Return j
    End Function

    Private Function Tr(n As List(Of Tok)) As List(Of Tok)
        Return Level(n)
    End Function

    ' T-SQL built-in function call -> SQLite.
    Private Function [Call](nameTok As Tok, g As Tok) As List(Of Tok)
        Dim u = nameTok.U
        Dim a = SplitArgs(g.Kids)
        Dim lower = u.ToLowerInvariant()
        Select Case u
            Case "ISNULL"
                ' ISNULL(x, 'text') compares as SQL Server's text (no case, no trailing blanks), as the column would
                Dim r = Fn("ifnull", a.Select(AddressOf Tr))
                If a.Count = 2 AndAlso a(1).Count = 1 AndAlso a(1)(0).Kind = TK.Str Then r = New List(Of Tok) From {Grp(r.Concat({Raw("COLLATE NOCASE")}))}
                Return r
            Case "LEN", "LEFT", "RIGHT", "CHARINDEX", "PATINDEX", "REPLACE", "REPLICATE", "REVERSE", "SPACE", "STR", "STUFF", "CONCAT",
                 "CONCAT_WS", "QUOTENAME", "FORMAT", "ISNUMERIC", "ISDATE", "CHOOSE", "DATALENGTH", "SQUARE", "EOMONTH", "DATEFROMPARTS", "ROUND"
                Return Fn("tsql_" & lower, a.Select(AddressOf Tr))
            Case "NCHAR" : Return Fn("char", a.Select(AddressOf Tr))
            Case "ASCII" : Return Fn("unicode", a.Select(AddressOf Tr))
            Case "LOG" : Return Fn("ln", a.Select(AddressOf Tr))
            ' SYSDATETIMEOFFSET gets the same local time text as GETDATE, without the time-zone
            ' offset that SQL Server's datetimeoffset carries.
            Case "GETDATE", "SYSDATETIME", "SYSDATETIMEOFFSET" : Return New List(Of Tok) From {Raw(NowExpr)}
            Case "GETUTCDATE", "SYSUTCDATETIME" : Return New List(Of Tok) From {Raw(UtcExpr)}
            Case "NEWID", "NEWSEQUENTIALID" : Return Fn("tsql_newid", New List(Of List(Of Tok)))
            Case "YEAR", "MONTH", "DAY" : Return Fn("tsql_datepart", {New List(Of Tok) From {Sq(lower)}, Tr(a(0))})
            Case "DATEPART", "DATENAME", "DATEADD", "DATEDIFF", "DATEDIFF_BIG"
                Return Fn("tsql_" & lower.Replace("_big", ""), {New List(Of Tok) From {Sq(a(0)(0).Text)}}.Concat(a.Skip(1).Select(AddressOf Tr)))
            Case "CONVERT", "TRY_CONVERT"
                Return Fn("tsql_convert", {New List(Of Tok) From {Sq(TypeText(a(0)))}, Tr(a(1)),
                    If(a.Count > 2, Tr(a(2)), New List(Of Tok) From {W("NULL")}), New List(Of Tok) From {New Tok(TK.Num, If(u.StartsWith("TRY"), "1", "0"))}})
            Case "CAST", "TRY_CAST"
                Dim k = g.Kids.FindLastIndex(Function(t) t.IsWord("AS"))
                Return Fn("tsql_convert", {New List(Of Tok) From {Sq(TypeText(Slice(g.Kids, k + 1, g.Kids.Count)))}, Tr(Slice(g.Kids, 0, k)),
                    New List(Of Tok) From {W("NULL")}, New List(Of Tok) From {New Tok(TK.Num, If(u.StartsWith("TRY"), "1", "0"))}})
            Case "STRING_AGG" : Return Fn("group_concat", a.Select(AddressOf Tr))
            Case "COUNT_BIG" : Return Fn("count", a.Select(AddressOf Tr))
            Case "OBJECT_ID" : Return Fn("tsql_objectid", a.Take(1).Select(AddressOf Tr))
            ' SCOPE_IDENTITY is the same last_insert_rowid() as @@IDENTITY. SQL Server limits it
            ' to the current scope, gives NULL when no identity value was inserted there, and
            ' returns the identity column's value rather than a rowid.
            Case "SCOPE_IDENTITY" : Return New List(Of Tok) From {Raw("last_insert_rowid()")}
            Case "ERROR_MESSAGE" : Used.Add("__errmsg") : Return New List(Of Tok) From {New Tok(TK.Var, "@__errmsg")}
            ' ERROR_NUMBER is fixed at 50000, the number SQL Server uses for RAISERROR with a
            ' message text. For any other error, SQL Server reports that error's own number.
            Case "ERROR_NUMBER" : Return New List(Of Tok) From {New Tok(TK.Num, "50000")}
            ' All of these give the OS user name of this process, except HOST_NAME, which gives
            ' the machine name. SQL Server gives the login or database user, and APP_NAME gives
            ' the application name set on the connection.
            Case "USER_NAME", "SUSER_NAME", "SUSER_SNAME", "HOST_NAME", "APP_NAME"
                Return New List(Of Tok) From {Sq(If(u = "HOST_NAME", Environment.MachineName, Environment.UserName))}
            ' DB_NAME is always 'main', SQLite's name for the main database, and any argument is
            ' ignored. SQL Server returns the current database name, or the name for a given
            ' database id.
            Case "DB_NAME" : Return New List(Of Tok) From {Sq("main")}
            Case "JSON_VALUE" : Return Fn("json_extract", a.Select(AddressOf Tr))
            Case "ISJSON" : Return Fn("json_valid", a.Select(AddressOf Tr))
            ' GREATEST and LEAST become SQLite's multi-argument max and min, which return NULL if
            ' any argument is NULL. SQL Server's GREATEST and LEAST skip NULL arguments and give
            ' NULL only when all of them are NULL.
            Case "GREATEST" : Return Fn("max", a.Select(AddressOf Tr))
            Case "LEAST" : Return Fn("min", a.Select(AddressOf Tr))
        End Select
        Return New List(Of Tok) From {W(nameTok.Text), Grp(Level(g.Kids))}
    End Function

    ' schema.name(args): dbo.spSplitString, inline table functions, scalar functions.
    Private Sub QualifiedCall(name As String, g As Tok, fromCtx As Boolean, o As List(Of Tok))
        Dim a = SplitArgs(g.Kids)
        If name.Equals("spSplitString", StringComparison.OrdinalIgnoreCase) Then
            If Not fromCtx Then Throw NeedNot("dbo.spSplitString outside FROM")
            o.Add(Grp({Raw("SELECT value AS PNR FROM json_each"), Grp(Fn("tsql_splitjson", a.Select(AddressOf Tr)))}))
            Return
        End If
        Dim rt = R.Routine(name)
        If rt Is Nothing OrElse rt.Kind <> "FUNCTION" Then Throw New InvalidOperationException("Unknown function " & name)
        If rt.Inline IsNot Nothing Then
            If Not fromCtx Then Throw NeedNot("Table function " & name & " outside FROM")
            o.Add(Grp(Level(Substitute(Lexer.Tree(rt.Inline), rt, a))))
        ElseIf rt.Returns = "TABLE" Then
            Throw NeedNot("Multi-statement table function " & name)
        Else
            Dim args As New List(Of List(Of Tok)) From {New List(Of Tok) From {Sq(name)}}
            args.AddRange(a.Select(AddressOf Tr))
            o.AddRange(Fn("tsql_udf", args))
        End If
    End Sub

    ' Body of an inline table function with its parameters replaced by the argument expressions.
    Private Function Substitute(n As List(Of Tok), rt As Routine, args As List(Of List(Of Tok))) As List(Of Tok)
        Dim r As New List(Of Tok)
        For Each t In n
            If t.Kind = TK.Group OrElse t.Kind = TK.CaseBlk Then
                r.Add(New Tok(t.Kind, t.Text, Substitute(t.Kids, rt, args)))
            ElseIf t.Kind = TK.Var Then
                Dim k = rt.Params.FindIndex(Function(p) p.Name.Equals(t.Text, StringComparison.OrdinalIgnoreCase))
                If k < 0 Then
                    r.Add(t)
                ElseIf k < args.Count AndAlso Not (args(k).Count = 1 AndAlso args(k)(0).IsWord("DEFAULT")) Then
                    r.Add(Grp(args(k)))
                Else
                    r.Add(Grp(rt.Params(k).Def))
                End If
            Else
                r.Add(t)
            End If
        Next
        Return r
    End Function

    ' CROSS APPLY dbo.spSplitString(x, sep) [AS] a -> JOIN __split AS a ON a.__src = tsql_splitjson(x, sep)
    Private Function Apply(n As List(Of Tok), i As Integer, o As List(Of Tok)) As Integer
        If n(i).IsWord("OUTER") Then Throw NeedNot("OUTER APPLY")
        Dim parts As New List(Of Tok)
        Dim j = Chain(n, i + 2, parts)
        If j >= n.Count OrElse n(j).Kind <> TK.Group OrElse Not ObjName(parts).Equals("spSplitString", StringComparison.OrdinalIgnoreCase) Then
            Throw NeedNot("CROSS APPLY other than dbo.spSplitString")
        End If
        Dim g = n(j)
        j += 1
        If j < n.Count AndAlso n(j).IsWord("AS") Then j += 1
        Dim aliasName As String
        If j < n.Count AndAlso IsAliasTok(n(j)) AndAlso n(j).Kind <> TK.Str Then
            aliasName = n(j).Text : j += 1
        Else
            applyN += 1 : aliasName = "__apply" & applyN
        End If
        o.Add(W("JOIN")) : o.Add(Raw("__split")) : o.Add(W("AS")) : o.Add(New Tok(TK.Ident, aliasName)) : o.Add(W("ON"))
        o.Add(New Tok(TK.Ident, aliasName)) : o.Add(New Tok(TK.Op, ".")) : o.Add(Raw("__src")) : o.Add(New Tok(TK.Op, "="))
        ' A bare pnr in the arguments is the left table's column (T-SQL), not the PNR of __split: qualify it
        Dim leftName = o.LastOrDefault(Function(t) t.Kind = TK.Ident)
        Dim args = SplitArgs(g.Kids).Select(Function(a) If(a.Count = 1 AndAlso a(0).Name IsNot Nothing AndAlso a(0).Text.Equals("PNR", StringComparison.OrdinalIgnoreCase) AndAlso leftName IsNot Nothing,
                                                          New List(Of Tok) From {New Tok(TK.Ident, leftName.Text), New Tok(TK.Op, "."), New Tok(TK.Ident, a(0).Text)}, Tr(a)))
        o.AddRange(Fn("tsql_splitjson", args))
        Return j
    End Function

    ' Binary + and - -> tsql_add / tsql_sub (left to right, * / % bind tighter).
    Private Function Arith(n As List(Of Tok)) As List(Of Tok)
        If Not n.Any(Function(t) t.IsOp("+") OrElse t.IsOp("-")) Then Return n
        Dim o As New List(Of Tok)
        Dim i = 0
        While i < n.Count
            If StartsOperand(n, i) Then
                Dim terms As New List(Of List(Of Tok)), ops As New List(Of String)
                Dim j = ReadTerm(n, i, terms)
                While j + 1 < n.Count AndAlso (n(j).IsOp("+") OrElse n(j).IsOp("-")) AndAlso StartsOperand(n, j + 1)
                    ops.Add(n(j).Text)
                    j = ReadTerm(n, j + 1, terms)
                End While
                Dim acc = terms(0)
                For k = 0 To ops.Count - 1
                    acc = Fn(If(ops(k) = "+", "tsql_add", "tsql_sub"), {acc, terms(k + 1)})
                Next
                o.AddRange(acc)
                i = j
            Else
                o.Add(n(i)) : i += 1
            End If
        End While
        Return o
    End Function

    Private Function Primary(n As List(Of Tok), i As Integer) As Integer
        If i >= n.Count Then Return -1
        Dim t = n(i)
        Select Case t.Kind
            Case TK.Group, TK.CaseBlk, TK.Str, TK.Num, TK.Var, TK.Raw
                Return i + 1
            Case TK.Word, TK.Ident, TK.Temp
                If t.Kind = TK.Word AndAlso Keywords.Contains(t.Text) AndAlso Not t.IsWord("NULL", "LEFT", "RIGHT") Then Return -1
                Dim j = i + 1
                While j + 1 < n.Count AndAlso n(j).IsOp(".") AndAlso (n(j + 1).Name IsNot Nothing OrElse n(j + 1).IsOp("*") OrElse n(j + 1).Kind = TK.Raw)
                    j += 2
                End While
                If j < n.Count AndAlso n(j).Kind = TK.Group Then j += 1
                If j + 1 < n.Count AndAlso n(j).IsWord("OVER") AndAlso n(j + 1).Kind = TK.Group Then j += 2
                If j + 1 < n.Count AndAlso n(j).IsWord("COLLATE") Then j += 2
                Return j
        End Select
        Return -1
    End Function

    Private Function StartsOperand(n As List(Of Tok), i As Integer) As Boolean
        If i >= n.Count Then Return False
        If n(i).IsOp("-") OrElse n(i).IsOp("+") OrElse n(i).IsOp("~") Then Return StartsOperand(n, i + 1)
        Return Primary(n, i) >= 0
    End Function

    Private Function ReadFactor(n As List(Of Tok), i As Integer) As Integer
        While n(i).IsOp("-") OrElse n(i).IsOp("+") OrElse n(i).IsOp("~")
            i += 1
        End While
        Return Primary(n, i)
    End Function

    Private Function ReadTerm(n As List(Of Tok), i As Integer, terms As List(Of List(Of Tok))) As Integer
        Dim j = ReadFactor(n, i)
        While j + 1 < n.Count AndAlso (n(j).IsOp("*") OrElse n(j).IsOp("/") OrElse n(j).IsOp("%")) AndAlso StartsOperand(n, j + 1)
            j = ReadFactor(n, j + 1)
        End While
        terms.Add(Slice(n, i, j))
        Return j
    End Function
#End Region
End Class
