' Stand-in for SQL Server (SQLite underneath): runs a T-SQL script statement by statement.
' DECLARE/SET variables, SELECT @v = ..., IF/ELSE, WHILE, BEGIN ... END, TRY/CATCH, RETURN,
' BEGIN TRAN/COMMIT/ROLLBACK, EXEC of stored procedures and table variables are done here;
' every other statement is rewritten by the Translator and run by SQLite with the variables
' bound as parameters. Procedures and functions made by CREATE PROCEDURE/FUNCTION are kept as
' T-SQL text in the table __tsql_objects and run by this interpreter when called.

Friend Class VarSlot
    Public Value As Object = DBNull.Value
    Public Type As String
End Class

Friend Class ResultSet
    Public Names As String()
    Public Decl As String()
    Public Types As Type()
    Public Rows As New List(Of Object())
End Class

Friend Class RParam
    Public Name, Type As String
    Public Def As List(Of Tok)
    Public IsOut As Boolean
End Class

Friend Class Routine
    Public Name, Kind, Returns As String
    Public Params As New List(Of RParam)
    Public Body As List(Of Stmt)
    Public Inline As List(Of Tok)
End Class

Friend Class Runner
    Public ReadOnly Conn As SqlStandInConnection
    Public ReadOnly Vars As New Dictionary(Of String, VarSlot)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Results As New List(Of ResultSet)
    Public Affected As Integer = -1
    Public ReturnValue As Object = DBNull.Value
    Private ReadOnly TableVars As New List(Of String)
    Private RowCount As Long
    Private ErrMsg As Object = DBNull.Value
    Private Returned, Breaking, Continuing, NoCount As Boolean

    Public Sub New(conn As SqlStandInConnection)
        Me.Conn = conn
    End Sub

    Private Shared Function Fail(ex As Exception, tsql As String, sqlite As String) As Exception
        If TypeOf ex Is SqlStandInException Then Return ex
        Return New SqlStandInException(ex.Message & vbLf & "T-SQL: " & tsql & If(sqlite Is Nothing, "", vbLf & "SQLite: " & sqlite), ex)
    End Function

#Region "Script"
    Public Sub RunScript(text As String)
        Try
            ' Scalar variables in Vars and the table variables in TableVars are kept across GO
            ' batches and cleared only when the whole script ends, whereas SQL Server scopes local
            ' and table variables to a single batch.
            For Each batch In StmtParser.Batches(text)
                Dim stmts As List(Of Stmt)
                Try
                    stmts = StmtParser.Parse(Lexer.Tokenize(batch))
                Catch ex As FormatException
                    Throw Fail(ex, batch, Nothing)
                End Try
                RunList(stmts)
                Returned = False
            Next
        Finally
            DropTableVars()
        End Try
    End Sub

    Public Sub RunList(stmts As List(Of Stmt))
        For Each s In stmts
            Run(s)
            If Returned OrElse Breaking OrElse Continuing Then Exit For
        Next
    End Sub

    Private Sub Run(s As Stmt)
        Select Case s.Kind
            Case "SQL" : RunSql(s)
            Case "DECLARE" : Guard(s, Sub() DeclareVars(s.Toks))
            Case "SET" : Guard(s, Sub() SetStmt(s.Toks))
            Case "IF"
                If Cond(s.Toks) Then
                    RunList(s.Body)
                ElseIf s.Alt IsNot Nothing Then
                    RunList(s.Alt)
                End If
            Case "WHILE"
                While Not Returned AndAlso Cond(s.Toks)
                    RunList(s.Body)
                    Continuing = False
                    If Breaking Then Breaking = False : Exit While
                End While
            Case "BLOCK" : RunList(s.Body)
            Case "TRY"
                Try
                    RunList(s.Body)
                Catch ex As Exception When s.Alt IsNot Nothing
                    ErrMsg = If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message)
                    RunList(s.Alt)
                End Try
            Case "EXEC" : Guard(s, Sub() Exec(s.Toks))
            Case "RETURN"
                If s.Toks.Count > 1 Then ReturnValue = Eval(s.Toks.Skip(1).ToList())
                Returned = True
            Case "TRAN" : Conn.Tran(s.Toks(0).U)
            Case "ROUTINE" : Guard(s, Sub() Conn.DefineRoutine(s.Toks))
            Case "BREAK" : Breaking = True
            Case "CONTINUE" : Continuing = True
            ' THROW and RAISERROR both land here and always throw. The message is only the first
            ' string literal as written, with no %s substitution, and a bare THROW or a variable
            ' message gives the statement text instead. SQL Server rethrows the caught error for a
            ' bare THROW, uses the variable's value as the message, and does not throw for
            ' RAISERROR at severity 10 or below.
            Case "THROW"
                Dim msg = s.Text
                Dim strs = s.Toks.Where(Function(t) t.Kind = TK.Str).ToList()
                If strs.Count > 0 Then msg = strs(0).Text.Trim("'"c).Replace("''", "'")
                Throw New SqlStandInException(msg)
        End Select
    End Sub

    Private Sub Guard(s As Stmt, a As Action)
        Try
            a()
        Catch ex As Exception
            Throw Fail(ex, s.Text, Nothing)
        End Try
    End Sub

    Private Sub DropTableVars()
        For Each t In TableVars
            Conn.ExecRaw("DROP TABLE IF EXISTS temp." & Quote(t))
        Next
        TableVars.Clear()
    End Sub
#End Region

#Region "Context for the translator"
    Public Function IsTableVar(name As String) As Boolean
        Return TableVars.Contains(name, StringComparer.OrdinalIgnoreCase)
    End Function

    Public Function IsSchema(name As String) As Boolean
        Return Conn.Schemas.Contains(name)
    End Function

    Public Function VarType(name As String) As String
        Dim v As VarSlot = Nothing
        Return If(Vars.TryGetValue(name.Substring(1), v), v.Type, Nothing)
    End Function

    Public Function Routine(name As String) As Routine
        Return Conn.GetRoutine(name)
    End Function

    Public Function Columns(sql As String, used As IEnumerable(Of String)) As List(Of String)
        Using cmd = Prepare(sql, used)
            Using r = cmd.ExecuteReader()
                Return Enumerable.Range(0, r.FieldCount).Select(Function(i) r.GetName(i)).ToList()
            End Using
        End Using
    End Function
#End Region

#Region "Running SQLite"
    Private Function Prepare(sql As String, used As IEnumerable(Of String)) As SqliteCommand
        Dim cmd = Conn.Inner.CreateCommand()
        cmd.CommandText = sql
        For Each name In used
            cmd.Parameters.Add(New SqliteParameter("@" & name, ParamValue(name)))
        Next
        Return cmd
    End Function

    Private Function ParamValue(name As String) As Object
        Select Case name
            Case "__rowcount" : Return RowCount
            Case "__trancount" : Return CLng(Conn.TranCount)
            Case "__errmsg" : Return ErrMsg
        End Select
        Dim v As VarSlot = Nothing
        If Not Vars.TryGetValue(name, v) Then Throw New InvalidOperationException("Must declare the scalar variable ""@" & name & """.")
        Return v.Value
    End Function

    ' Runs SQLite text; returns its rows (Nothing when it has no columns). raw: values as stored.
    Public Function Execute(sql As String, used As IEnumerable(Of String), hints As String(), raw As Boolean, ByRef changes As Integer) As ResultSet
        Dim prev = SqlStandInConnection.Current
        SqlStandInConnection.Current = Conn
        TFn.Pending = Nothing
        Try
            Using cmd = Prepare(sql, used)
                Dim rs As ResultSet = Nothing
                Using r = cmd.ExecuteReader()
                    If r.FieldCount > 0 Then rs = Read(r, hints, raw)
                    r.Close()
                    changes = r.RecordsAffected
                End Using
                If TFn.Pending IsNot Nothing Then Throw TFn.Pending
                Return rs
            End Using
        Finally
            TFn.Pending = Nothing
            SqlStandInConnection.Current = prev
        End Try
    End Function

    Private Shared Function RawValue(r As SqliteDataReader, i As Integer) As Object
        Try
            Return r.GetValue(i)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            Return r.GetString(i)
        End Try
    End Function

    Private Shared Function Read(r As SqliteDataReader, hints As String(), raw As Boolean) As ResultSet
        Dim n = r.FieldCount
        Dim rs As New ResultSet With {.Names = New String(n - 1) {}, .Decl = New String(n - 1) {}, .Types = New Type(n - 1) {}}
        For i = 0 To n - 1
            rs.Names(i) = r.GetName(i)
            rs.Decl(i) = If(hints IsNot Nothing AndAlso i < hints.Length AndAlso hints(i) IsNot Nothing, hints(i), r.GetDataTypeName(i))
        Next
        While r.Read()
            Dim row(n - 1) As Object
            For i = 0 To n - 1
                row(i) = If(r.IsDBNull(i), DBNull.Value, RawValue(r, i))
                If raw Then row(i) = ToDb(row(i))
            Next
            rs.Rows.Add(row)
        End While
        If raw Then Return rs
        For i = 0 To n - 1
            Dim k = i
            Dim t = NetType(rs.Decl(i))
            If t Is GetType(Integer) AndAlso rs.Rows.Any(Function(x) TypeOf x(k) Is Long AndAlso (CLng(x(k)) > Integer.MaxValue OrElse CLng(x(k)) < Integer.MinValue)) Then t = GetType(Long)
            If t Is Nothing Then t = GuessType(rs.Rows.Select(Function(x) x(k)))
            rs.Types(i) = t
            For Each row In rs.Rows
                row(i) = ToNet(row(i), t)
            Next
            If NetType(rs.Decl(i)) Is Nothing Then rs.Decl(i) = SqlTypeName(t)
        Next
        Return rs
    End Function

    Private Shared Function SqlTypeName(t As Type) As String
        Select Case True
            Case t Is GetType(Integer) : Return "int"
            Case t Is GetType(Long) : Return "bigint"
            Case t Is GetType(Double) : Return "float"
            Case t Is GetType(Date) : Return "datetime"
            Case t Is GetType(Boolean) : Return "bit"
            Case t Is GetType(Guid) : Return "uniqueidentifier"
            Case t Is GetType(Decimal) : Return "decimal"
            Case t Is GetType(Byte()) : Return "varbinary"
        End Select
        Return "nvarchar"
    End Function

    ' Value of a T-SQL expression (as stored).
    Private Function Eval(expr As List(Of Tok)) As Object
        Dim tr As New Translator(Me)
        Dim sql = "SELECT " & tr.Expr(expr)
        Try
            Dim ch As Integer
            Dim rs = Execute(sql, tr.Used, Nothing, True, ch)
            Return rs.Rows(0)(0)
        Catch ex As Exception
            Throw Fail(ex, Lexer.Render(expr), sql)
        End Try
    End Function

    Private Function Cond(expr As List(Of Tok)) As Boolean
        Dim tr As New Translator(Me)
        Dim sql As String = Nothing
        Try
            sql = "SELECT CASE WHEN " & tr.Expr(expr) & " THEN 1 ELSE 0 END"
            Dim ch As Integer
            Return CLng(Execute(sql, tr.Used, Nothing, True, ch).Rows(0)(0)) = 1
        Catch ex As Exception
            Throw Fail(ex, "IF " & Lexer.Render(expr), sql)
        End Try
    End Function
#End Region

#Region "Statements"
    Private Sub RunSql(s As Stmt)
        Dim toks = s.Toks
        Dim sql As String = Nothing
        Try
            Dim w0 = toks(0).U, w1 = If(toks.Count > 1, toks(1).U, "")
            If w0 = "CREATE" AndAlso w1 = "SCHEMA" Then Conn.AddSchema(toks(2).Text) : Return
            If w0 = "DROP" AndAlso (w1 = "PROCEDURE" OrElse w1 = "PROC" OrElse w1 = "FUNCTION") Then Conn.DropRoutine(toks) : Return
            If w0 = "SELECT" AndAlso AssignSelect(toks) Then Return
            Dim tr As New Translator(Me)
            sql = tr.Statement(toks)
            If sql.Trim() = "" Then Return
            Dim changes As Integer
            Dim rs = Execute(sql, tr.Used, tr.Hints, False, changes)
            Dim dml = {"INSERT", "UPDATE", "DELETE", "MERGE"}.Contains(w0) OrElse (w0 = "WITH" AndAlso toks.Any(Function(t) t.IsWord("INSERT", "UPDATE", "DELETE")))
            If rs IsNot Nothing Then Results.Add(rs) : RowCount = rs.Rows.Count
            If dml Then
                RowCount = Math.Max(changes, 0)
                If Not NoCount Then Affected = Math.Max(Affected, 0) + CInt(RowCount)
            End If
        Catch ex As Exception
            Throw Fail(ex, s.Text, sql)
        End Try
    End Sub

    ' SELECT @a = x, @b = y FROM ... : the variables take the values of the last row.
    Private Function AssignSelect(toks As List(Of Tok)) As Boolean
        Dim n = Lexer.Tree(toks)
        Dim a = 1
        If n(a).IsWord("DISTINCT", "ALL") Then a += 1
        If n(a).IsWord("TOP") Then a += 2
        If Not (n(a).Kind = TK.Var AndAlso a + 1 < n.Count AndAlso n(a + 1).IsOp("=")) Then Return False
        Dim b = n.FindIndex(a, Function(t) t.IsWord("FROM", "WHERE", "GROUP", "ORDER", "HAVING", "UNION"))
        If b < 0 Then b = n.Count
        Dim names As New List(Of String)
        Dim items As New List(Of List(Of Tok))
        For Each it In Translator.SplitArgs(n.GetRange(a, b - a))
            If it.Count < 3 OrElse it(0).Kind <> TK.Var OrElse Not it(1).IsOp("=") Then Throw New NotSupportedException("SELECT mixing variable assignment and columns")
            names.Add(it(0).Text.Substring(1))
            Dim x = it.Skip(2).ToList()
            x.Add(New Tok(TK.Word, "AS")) : x.Add(New Tok(TK.Ident, "__v" & items.Count))
            items.Add(x)
        Next
        Dim q = n.Take(a).ToList()
        For Each it In items
            If q.Count > a Then q.Add(New Tok(TK.Op, ","))
            q.AddRange(it)
        Next
        q.AddRange(n.Skip(b))
        Dim tr As New Translator(Me)
        Dim sql = tr.StatementNodes(q)
        Dim ch As Integer
        Dim before = names.Select(Function(nm) ParamValue(nm)).ToList()
        Dim rs = Execute(sql, tr.Used, Nothing, True, ch)
        RowCount = rs.Rows.Count
        If rs.Rows.Count > 0 Then
            Dim last = rs.Rows(rs.Rows.Count - 1)
            For k = 0 To names.Count - 1
                Assign(names(k), last(k))
            Next
        End If
        ' SELECT @s = @s + x FROM ...: a variable read by the items goes through the rows one by one
        If RowCount > 1 AndAlso items.Any(Function(it) ReadsVar(it, names)) Then
            Dim count = RowCount
            For k = 0 To names.Count - 1
                Assign(names(k), before(k))
            Next
            For Each k In Enumerable.Range(0, CInt(count))
                Dim row = Execute("SELECT * FROM (" & sql & ") LIMIT 1 OFFSET " & k, tr.Used, Nothing, True, ch).Rows(0)
                For j = 0 To names.Count - 1
                    Assign(names(j), row(j))
                Next
            Next
            RowCount = count
        End If
        Return True
    End Function

    Private Shared Function ReadsVar(toks As IEnumerable(Of Tok), names As List(Of String)) As Boolean
        Return toks.Any(Function(t) (t.Kind = TK.Var AndAlso names.Contains(t.Text.Substring(1), StringComparer.OrdinalIgnoreCase)) OrElse (t.Kids IsNot Nothing AndAlso ReadsVar(t.Kids, names)))
    End Function

    Private Sub Assign(name As String, value As Object)
        Dim v As VarSlot = Nothing
        If Not Vars.TryGetValue(name, v) Then Throw New InvalidOperationException("Must declare the scalar variable ""@" & name & """.")
        v.Value = If(v.Type Is Nothing, ToDb(value), ConvertTo(v.Type, ToDb(value), Nothing, False))
    End Sub

    Private Sub DeclareVars(toks As List(Of Tok))
        Dim n = Lexer.Tree(toks)
        For Each it In Translator.SplitArgs(n.Skip(1).ToList())
            Dim name = it(0).Text
            Dim i = 1
            If it(i).IsWord("AS") Then i += 1
            If it(i).IsWord("TABLE") Then
                Dim tr As New Translator(Me)
                Dim ddl = tr.CreateTable(name, it(i + 1).Kids, True)
                Conn.ExecRaw("DROP TABLE IF EXISTS temp." & Quote(name))
                Conn.ExecRaw(ddl)
                TableVars.Add(name)
                Continue For
            End If
            Dim eq = it.FindIndex(Function(t) t.IsOp("="))
            Dim typ = Translator.TypeText(it.GetRange(i, If(eq < 0, it.Count, eq) - i))
            ' Cursor declarations throw here, though SQL Server supports them. Declaring a name
            ' that already exists silently replaces its slot, whereas SQL Server rejects a second
            ' DECLARE of the same variable in a batch.
            If typ.StartsWith("cursor") Then Throw New NotSupportedException("Cursors are not supported by the SQL Server stand-in")
            Vars(name.Substring(1)) = New VarSlot With {.Type = typ}
            If eq > 0 Then Assign(name.Substring(1), Eval(Flat(it.Skip(eq + 1))))
        Next
    End Sub

    Private Shared Function Flat(n As IEnumerable(Of Tok)) As List(Of Tok)
        Dim r As New List(Of Tok)
        For Each t In n
            If t.Kind = TK.Group Then
                r.Add(New Tok(TK.Op, "(")) : r.AddRange(Flat(t.Kids)) : r.Add(New Tok(TK.Op, ")"))
            ElseIf t.Kind = TK.CaseBlk Then
                r.Add(New Tok(TK.Word, "CASE")) : r.AddRange(Flat(t.Kids)) : r.Add(New Tok(TK.Word, "END"))
            Else
                r.Add(t)
            End If
        Next
        Return r
    End Function

    Private Sub SetStmt(toks As List(Of Tok))
        If toks(1).Kind <> TK.Var Then
            ' Only NOCOUNT is honoured here. Every other SET option, such as XACT_ABORT or
            ' ANSI_NULLS, is accepted and ignored, whereas SQL Server applies it.
            If toks(1).IsWord("NOCOUNT") Then NoCount = toks(2).IsWord("ON")
            Return
        End If
        Dim op = toks(2).Text
        Dim expr = toks.Skip(3).ToList()
        If op <> "=" Then
            Dim e As New List(Of Tok) From {toks(1), New Tok(TK.Op, op.Substring(0, 1)), New Tok(TK.Op, "(")}
            e.AddRange(expr) : e.Add(New Tok(TK.Op, ")"))
            expr = e
        End If
        Assign(toks(1).Text.Substring(1), Eval(expr))
    End Sub

    Private Sub Exec(toks As List(Of Tok))
        Dim n = Lexer.Tree(toks)
        Dim i = 1
        Dim retVar As String = Nothing
        If n(i).Kind = TK.Var AndAlso n(i + 1).IsOp("=") Then retVar = n(i).Text.Substring(1) : i += 2
        If n(i).Kind = TK.Group Then
            Dim dyn As New Runner(Conn)
            dyn.RunScript(AsText(Eval(Flat(n(i).Kids))))
            Merge(dyn)
            Return
        End If
        Dim parts As New List(Of String)
        While i < n.Count AndAlso (n(i).Name IsNot Nothing OrElse n(i).IsOp("."))
            If n(i).Name IsNot Nothing Then parts.Add(n(i).Text)
            i += 1
        End While
        Dim name = ObjectName(parts)
        Dim positional As New List(Of Object), named As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim outs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim k = 0
        For Each it In Translator.SplitArgs(n.Skip(i).ToList())
            If it.Count = 0 Then Continue For
            Dim pname As String = Nothing
            If it.Count > 2 AndAlso it(0).Kind = TK.Var AndAlso it(1).IsOp("=") Then pname = it(0).Text : it = it.Skip(2).ToList()
            Dim isOut = it.Last().IsWord("OUTPUT", "OUT")
            If isOut Then it = it.Take(it.Count - 1).ToList()
            Dim v = Eval(Flat(it))
            If isOut AndAlso it(0).Kind = TK.Var Then outs(If(pname, "#" & k)) = it(0).Text.Substring(1)
            If pname Is Nothing Then positional.Add(v) Else named(pname) = v
            k += 1
        Next
        Dim sub_ = CallProcedure(name, positional, named)
        For Each o In outs
            Dim p = If(o.Key.StartsWith("#"), Conn.GetRoutine(name).Params(CInt(o.Key.Substring(1))).Name, o.Key)
            Assign(o.Value, sub_.Vars(p.Substring(1)).Value)
        Next
        If retVar IsNot Nothing Then Assign(retVar, sub_.ReturnValue)
    End Sub

    Private Sub Merge(other As Runner)
        Results.AddRange(other.Results)
        If other.Affected >= 0 Then Affected = Math.Max(Affected, 0) + other.Affected
    End Sub

    ' Runs a stored procedure; its result sets and counts become this runner's.
    Public Function CallProcedure(name As String, positional As List(Of Object), named As Dictionary(Of String, Object)) As Runner
        Dim rt = Conn.GetRoutine(name)
        If rt Is Nothing OrElse rt.Kind <> "PROCEDURE" Then Throw New InvalidOperationException("Could not find stored procedure '" & name & "'.")
        Dim rn As New Runner(Conn)
        rn.Bind(rt, positional, named)
        Try
            rn.RunList(rt.Body)
        Catch ex As Exception
            Throw Fail(ex, "EXEC " & name, Nothing)
        Finally
            rn.DropTableVars()
        End Try
        Merge(rn)
        Return rn
    End Function

    Private Sub Bind(rt As Routine, positional As IList(Of Object), named As Dictionary(Of String, Object))
        For k = 0 To rt.Params.Count - 1
            Dim p = rt.Params(k)
            Dim key = p.Name.Substring(1)
            Vars(key) = New VarSlot With {.Type = p.Type}
            Dim v As Object = Nothing
            If named IsNot Nothing AndAlso (named.TryGetValue(p.Name, v) OrElse named.TryGetValue(key, v)) Then
            ElseIf k < positional.Count Then
                v = positional(k)
            ElseIf p.Def IsNot Nothing Then
                v = Eval(p.Def)
            ElseIf Not p.IsOut Then
                Throw New InvalidOperationException(rt.Name & " expects parameter '" & p.Name & "', which was not supplied.")
            End If
            Assign(key, v)
        Next
    End Sub

    ' Called by SQLite (tsql_udf) for a scalar function made by CREATE FUNCTION.
    Public Shared Function CallFunction(name As String, args As Object()) As Object
        Dim conn = SqlStandInConnection.Current
        Dim rt = conn.GetRoutine(name)
        If rt Is Nothing OrElse rt.Kind <> "FUNCTION" OrElse rt.Body Is Nothing Then Throw New InvalidOperationException("Unknown scalar function " & name)
        Dim rn As New Runner(conn)
        rn.Bind(rt, args, Nothing)
        Try
            rn.RunList(rt.Body)
        Finally
            rn.DropTableVars()
        End Try
        Return ConvertTo(rt.Returns, rn.ReturnValue, Nothing, False)
    End Function

    ' OBJECT_ID: a number when a table, view, procedure or function of that name exists.
    Public Shared Function ObjectId(name As String) As Object
        Dim conn = SqlStandInConnection.Current
        Dim toks = Lexer.Tokenize(name).Where(Function(t) t.Name IsNot Nothing OrElse t.IsOp(".")).ToList()
        Dim parts = toks.Where(Function(t) t.Name IsNot Nothing).Select(Function(t) t.Text).ToList()
        If parts.Count = 0 Then Return Nothing
        Dim obj = parts.Last()
        If parts.Count >= 2 AndAlso Not parts(parts.Count - 2).Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso Not obj.StartsWith("#") AndAlso
           Not parts(parts.Count - 2).Equals("tempdb", StringComparison.OrdinalIgnoreCase) Then obj = parts(parts.Count - 2) & "." & obj
        Return conn.ObjectId(obj)
    End Function
#End Region
End Class
