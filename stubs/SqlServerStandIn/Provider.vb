' Stand-in for SQL Server: an ADO.NET provider (System.Data.Common) that runs the program's T-SQL
' on a SQLite database file through Mono.Data.Sqlite. Register it in app.config:
'   <system.data><DbProviderFactories>
'     <add name="SQL Server stand-in" invariant="TORTERIO.SqlServerStandIn" description="T-SQL on SQLite"
'          type="SqlServerStandIn.SqlStandInFactory, SqlServerStandIn" />
'   </DbProviderFactories></system.data>
' Connection string: "Data Source=/path/db.sqlite".

Public NotInheritable Class SqlStandInFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New SqlStandInFactory

    Public Overrides Function CreateConnection() As DbConnection
        Return New SqlStandInConnection
    End Function

    Public Overrides Function CreateCommand() As DbCommand
        Return New SqlStandInCommand
    End Function

    Public Overrides Function CreateParameter() As DbParameter
        Return New SqlStandInParameter
    End Function

    Public Overrides Function CreateDataAdapter() As DbDataAdapter
        Return New SqlStandInDataAdapter
    End Function
End Class

Public Class SqlStandInException
    Inherits DbException

    Public Sub New(message As String, Optional inner As Exception = Nothing)
        MyBase.New(message, inner)
    End Sub
End Class

Public Class SqlStandInConnection
    Inherits DbConnection

    <ThreadStatic> Friend Shared Current As SqlStandInConnection
    Private _cs As String = ""
    Private _state As ConnectionState = ConnectionState.Closed
    Friend Inner As SqliteConnection
    Friend TranCount As Integer
    Friend ReadOnly Schemas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Routines As New Dictionary(Of String, Routine)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' These sys and INFORMATION_SCHEMA views carry only a few of SQL Server's columns. sys.objects
    ''' types every function as FN, where SQL Server uses IF or TF for table-valued functions.
    ''' Routines get negative rowids as object_id, while SQL Server gives user objects positive ids.
    ''' </summary>
    Private Const Catalog As String =
        "CREATE TABLE IF NOT EXISTS __tsql_objects (name TEXT PRIMARY KEY COLLATE NOCASE, kind TEXT, definition TEXT);" &
        "CREATE VIEW IF NOT EXISTS main.__split AS SELECT value AS PNR, json AS __src FROM json_each;" &
        "CREATE TEMP VIEW IF NOT EXISTS __names AS SELECT rowid AS object_id, type, name AS full," &
        " CASE WHEN instr(name, '.') > 0 THEN substr(name, 1, instr(name, '.') - 1) ELSE 'dbo' END COLLATE NOCASE AS schema_name," &
        " CASE WHEN instr(name, '.') > 0 THEN substr(name, instr(name, '.') + 1) ELSE name END COLLATE NOCASE AS name" &
        " FROM main.sqlite_master WHERE type IN ('table', 'view') AND substr(name, 1, 2) <> '__' AND substr(name, 1, 7) <> 'sqlite_';" &
        "CREATE TEMP VIEW IF NOT EXISTS [sys.tables] AS SELECT name, object_id, 'U' AS type FROM __names WHERE type = 'table';" &
        "CREATE TEMP VIEW IF NOT EXISTS [sys.views] AS SELECT name, object_id, 'V' AS type FROM __names WHERE type = 'view';" &
        "CREATE TEMP VIEW IF NOT EXISTS [sys.procedures] AS SELECT CASE WHEN instr(name, '.') > 0 THEN substr(name, instr(name, '.') + 1) ELSE name END COLLATE NOCASE AS name," &
        " -rowid AS object_id, 'P' AS type FROM main.__tsql_objects WHERE kind = 'PROCEDURE';" &
        "CREATE TEMP VIEW IF NOT EXISTS [sys.objects] AS SELECT name, object_id, CASE type WHEN 'table' THEN 'U' ELSE 'V' END AS type FROM __names" &
        " UNION ALL SELECT CASE WHEN instr(name, '.') > 0 THEN substr(name, instr(name, '.') + 1) ELSE name END COLLATE NOCASE, -rowid," &
        " CASE kind WHEN 'PROCEDURE' THEN 'P' ELSE 'FN' END FROM main.__tsql_objects WHERE kind <> 'SCHEMA';" &
        "CREATE TEMP VIEW IF NOT EXISTS [sys.all_objects] AS SELECT * FROM [sys.objects];" &
        "CREATE TEMP VIEW IF NOT EXISTS [sys.all_columns] AS SELECT p.name COLLATE NOCASE AS name, n.object_id, p.cid + 1 AS column_id FROM __names n JOIN pragma_table_info(n.full) p;" &
        "CREATE TEMP VIEW IF NOT EXISTS [INFORMATION_SCHEMA.TABLES] AS SELECT 'main' AS TABLE_CATALOG, schema_name AS TABLE_SCHEMA, name AS TABLE_NAME," &
        " CASE type WHEN 'table' THEN 'BASE TABLE' ELSE 'VIEW' END AS TABLE_TYPE FROM __names;" &
        "CREATE TEMP VIEW IF NOT EXISTS [INFORMATION_SCHEMA.COLUMNS] AS SELECT 'main' AS TABLE_CATALOG, n.schema_name AS TABLE_SCHEMA, n.name AS TABLE_NAME," &
        " p.name COLLATE NOCASE AS COLUMN_NAME, p.cid + 1 AS ORDINAL_POSITION, p.dflt_value AS COLUMN_DEFAULT, CASE WHEN p.[notnull] THEN 'NO' ELSE 'YES' END AS IS_NULLABLE," &
        " lower(CASE WHEN instr(p.type, '(') > 0 THEN substr(p.type, 1, instr(p.type, '(') - 1) ELSE p.type END) AS DATA_TYPE FROM __names n JOIN pragma_table_info(n.full) p;"

    Shared Sub New()
        TFn.RegisterAll()
    End Sub

    Public Sub New()
    End Sub

    Public Sub New(connectionString As String)
        _cs = connectionString
    End Sub

    Public Overrides Property ConnectionString As String
        Get
            Return _cs
        End Get
        Set(value As String)
            _cs = If(value, "")
        End Set
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Dim b As New DbConnectionStringBuilder With {.ConnectionString = _cs}
            Dim v As Object = Nothing
            If b.TryGetValue("Data Source", v) OrElse b.TryGetValue("DataSource", v) OrElse b.TryGetValue("Filename", v) Then Return CStr(v)
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            ' Always main, whatever the connection string names, where SqlConnection returns the
            ' current database.
            Return "main"
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            ' A fixed version string, where SqlConnection reports the version of the server it
            ' reached.
            Return "13.00.0000"
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return _state
        End Get
    End Property

    Protected Overrides ReadOnly Property DbProviderFactory As DbProviderFactory
        Get
            Return SqlStandInFactory.Instance
        End Get
    End Property

    ''' <summary>
    ''' Does nothing, where SqlConnection switches the session to the named database.
    ''' </summary>
    Public Overrides Sub ChangeDatabase(databaseName As String)
    End Sub

    Public Overrides Sub Open()
        If _state = ConnectionState.Open Then Throw New InvalidOperationException("The connection is already open.")
        If DataSource = "" Then Throw New InvalidOperationException("The connection string names no database file (Data Source=...).")
        Dim cs As New SqliteConnectionStringBuilder With {.DataSource = DataSource}
        Inner = New SqliteConnection(cs.ConnectionString)
        Inner.Open()
        ExecRaw(Catalog)
        Schemas.Clear()
        Schemas.UnionWith({"dbo", "RKV", "di", "BGH", "TORTERIO_DOX", "sys", "INFORMATION_SCHEMA"})
        Using cmd = Inner.CreateCommand()
            cmd.CommandText = "SELECT name FROM __tsql_objects WHERE kind = 'SCHEMA'"
            Using r = cmd.ExecuteReader()
                While r.Read() : Schemas.Add(r.GetString(0)) : End While
            End Using
        End Using
        _state = ConnectionState.Open
        OnStateChange(New StateChangeEventArgs(ConnectionState.Closed, ConnectionState.Open))
    End Sub

    Public Overrides Sub Close()
        If _state = ConnectionState.Closed Then Return
        Inner.Close()
        Inner.Dispose()
        Inner = Nothing
        TranCount = 0
        Routines.Clear()
        _state = ConnectionState.Closed
        OnStateChange(New StateChangeEventArgs(ConnectionState.Open, ConnectionState.Closed))
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Close()
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        ' The isolation level is only stored for the IsolationLevel property and nothing applies
        ' it, while SqlConnection sets it on the server.
        Tran("BEGIN")
        Return New SqlStandInTransaction(Me, isolationLevel)
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New SqlStandInCommand With {.Connection = Me}
    End Function

    Friend Sub ExecRaw(sql As String)
        Using cmd = Inner.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' BEGIN TRAN / COMMIT / ROLLBACK with SQL Server's nesting count.
    Friend Sub Tran(word As String)
        Select Case word
            Case "BEGIN"
                If TranCount = 0 Then ExecRaw("BEGIN")
                TranCount += 1
            Case "COMMIT"
                If TranCount = 0 Then Throw New SqlStandInException("The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
                TranCount -= 1
                If TranCount = 0 Then ExecRaw("COMMIT")
            Case "ROLLBACK"
                If TranCount = 0 Then Throw New SqlStandInException("The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
                TranCount = 0
                ExecRaw("ROLLBACK")
        End Select
    End Sub

    Friend Sub AddSchema(name As String)
        Using cmd = Inner.CreateCommand()
            cmd.CommandText = "INSERT OR REPLACE INTO __tsql_objects (name, kind, definition) VALUES (@n, 'SCHEMA', NULL)"
            cmd.Parameters.Add(New SqliteParameter("@n", name))
            cmd.ExecuteNonQuery()
        End Using
        Schemas.Add(name)
    End Sub

    ' Name of the routine in CREATE/ALTER/DROP PROCEDURE|FUNCTION name ...; returns the index after it.
    Private Shared Function RoutineName(toks As List(Of Tok), i As Integer, ByRef name As String) As Integer
        Dim parts As New List(Of String)
        While i < toks.Count AndAlso (toks(i).Name IsNot Nothing OrElse toks(i).IsOp("."))
            If toks(i).Name IsNot Nothing Then parts.Add(toks(i).Text)
            i += 1
            If i < toks.Count AndAlso toks(i - 1).Name IsNot Nothing AndAlso Not toks(i).IsOp(".") Then Exit While
        End While
        name = ObjectName(parts)
        Return i
    End Function

    Friend Sub DefineRoutine(toks As List(Of Tok))
        Dim i = If(toks(1).IsWord("OR"), 3, 1)
        Dim kind = toks(i).U
        If kind = "PROC" Then kind = "PROCEDURE"
        ' Triggers are refused here, though SQL Server supports CREATE TRIGGER.
        If kind = "TRIGGER" Then Throw New NotSupportedException("CREATE TRIGGER is not supported by the SQL Server stand-in")
        Dim name As String = Nothing
        RoutineName(toks, i + 1, name)
        Dim def = Lexer.Render(toks)
        ParseRoutine(name, kind, def)
        Using cmd = Inner.CreateCommand()
            cmd.CommandText = "INSERT OR REPLACE INTO __tsql_objects (name, kind, definition) VALUES (@n, @k, @d)"
            cmd.Parameters.Add(New SqliteParameter("@n", name))
            cmd.Parameters.Add(New SqliteParameter("@k", kind))
            cmd.Parameters.Add(New SqliteParameter("@d", def))
            cmd.ExecuteNonQuery()
        End Using
        Routines.Remove(name)
    End Sub

    Friend Sub DropRoutine(toks As List(Of Tok))
        Dim i = 2
        Dim ifExists = toks(i).IsWord("IF")
        If ifExists Then i += 2
        Dim name As String = Nothing
        RoutineName(toks, i, name)
        Using cmd = Inner.CreateCommand()
            cmd.CommandText = "DELETE FROM __tsql_objects WHERE name = @n AND kind <> 'SCHEMA'"
            cmd.Parameters.Add(New SqliteParameter("@n", name))
            If cmd.ExecuteNonQuery() = 0 AndAlso Not ifExists Then Throw New SqlStandInException("Cannot drop '" & name & "', because it does not exist.")
        End Using
        Routines.Remove(name)
    End Sub

    Friend Function GetRoutine(name As String) As Routine
        Dim r As Routine = Nothing
        If Routines.TryGetValue(name, r) Then Return r
        Using cmd = Inner.CreateCommand()
            cmd.CommandText = "SELECT kind, definition FROM __tsql_objects WHERE name = @n AND kind <> 'SCHEMA'"
            cmd.Parameters.Add(New SqliteParameter("@n", name))
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Return Nothing
                r = ParseRoutine(name, rd.GetString(0), rd.GetString(1))
            End Using
        End Using
        Routines(name) = r
        Return r
    End Function

    ' Parameters, return type and body of CREATE PROCEDURE / CREATE FUNCTION text.
    Private Shared Function ParseRoutine(name As String, kind As String, def As String) As Routine
        Dim t = Lexer.Tokenize(def)
        Dim rt As New Routine With {.Name = name, .Kind = kind}
        Dim i = If(t(1).IsWord("OR"), 3, 1)
        i = RoutineName(t, i + 1, Nothing)
        ' parameter list: in parentheses, or up to AS/WITH for procedures
        Dim pEnd As Integer
        Dim pStart = i
        If i < t.Count AndAlso t(i).IsOp("(") Then
            Dim depth = 0
            pEnd = i
            Do
                If t(pEnd).IsOp("(") Then depth += 1
                If t(pEnd).IsOp(")") Then depth -= 1
                pEnd += 1
            Loop While depth > 0
            pStart = i + 1
            i = pEnd
            pEnd -= 1
        Else
            pEnd = t.FindIndex(i, Function(x) x.IsWord("AS", "WITH", "RETURNS"))
            i = pEnd
        End If
        For Each it In Translator.SplitArgs(Lexer.Tree(t.GetRange(pStart, pEnd - pStart)))
            If it.Count = 0 Then Continue For
            Dim p As New RParam With {.Name = it(0).Text}
            Dim k = 1
            If it(k).IsWord("AS") Then k += 1
            Dim e = it.FindIndex(k, Function(x) x.IsOp("=") OrElse x.IsWord("OUTPUT", "OUT", "READONLY"))
            If e < 0 Then e = it.Count
            p.Type = Translator.TypeText(it.GetRange(k, e - k))
            If e < it.Count AndAlso it(e).IsOp("=") Then
                Dim d = it.FindIndex(e + 1, Function(x) x.IsWord("OUTPUT", "OUT", "READONLY"))
                p.Def = Lexer.Tokenize(Lexer.Render(it.GetRange(e + 1, If(d < 0, it.Count, d) - e - 1)))
            End If
            p.IsOut = it.Any(Function(x) x.IsWord("OUTPUT", "OUT"))
            rt.Params.Add(p)
        Next
        If kind = "FUNCTION" Then
            i += 1
            If t(i).Kind = TK.Var OrElse t(i).IsWord("TABLE") Then
                rt.Returns = "TABLE"
            Else
                Dim e = t.FindIndex(i, Function(x) x.IsWord("AS", "WITH", "BEGIN", "RETURN"))
                rt.Returns = Translator.TypeText(Lexer.Tree(t.GetRange(i, e - i)))
            End If
        End If
        Dim body = t.FindIndex(i, Function(x) x.IsWord("AS") OrElse (kind = "FUNCTION" AndAlso x.IsWord("BEGIN", "RETURN")))
        If t(body).IsWord("AS") Then body += 1
        Dim rest = t.GetRange(body, t.Count - body)
        If kind = "FUNCTION" AndAlso rt.Returns = "TABLE" AndAlso rest(0).IsWord("RETURN") Then
            rest.RemoveAt(0)
            If rest(0).IsOp("(") AndAlso rest.Last().IsOp(")") Then rest = rest.GetRange(1, rest.Count - 2)
            rt.Inline = rest
        Else
            rt.Body = StmtParser.Parse(rest)
        End If
        Return rt
    End Function

    Friend Function ObjectId(obj As String) As Object
        Using cmd = Inner.CreateCommand()
            cmd.CommandText = If(obj.StartsWith("#"), "SELECT rowid FROM sqlite_temp_master WHERE type = 'table' AND name = @n COLLATE NOCASE",
                "SELECT rowid FROM main.sqlite_master WHERE type IN ('table', 'view') AND name = @n COLLATE NOCASE UNION ALL " &
                "SELECT -rowid FROM main.__tsql_objects WHERE name = @n AND kind <> 'SCHEMA' LIMIT 1")
            cmd.Parameters.Add(New SqliteParameter("@n", obj))
            Dim v = cmd.ExecuteScalar()
            Return If(v Is Nothing OrElse v Is DBNull.Value, Nothing, v)
        End Using
    End Function
End Class

Public Class SqlStandInTransaction
    Inherits DbTransaction

    Private ReadOnly _conn As SqlStandInConnection
    Private ReadOnly _level As IsolationLevel
    Private _done As Boolean

    Friend Sub New(conn As SqlStandInConnection, level As IsolationLevel)
        _conn = conn : _level = level
    End Sub

    Protected Overrides ReadOnly Property DbConnection As DbConnection
        Get
            Return _conn
        End Get
    End Property

    Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
        Get
            Return _level
        End Get
    End Property

    Public Overrides Sub Commit()
        Finish("COMMIT")
    End Sub

    Public Overrides Sub Rollback()
        Finish("ROLLBACK")
    End Sub

    ' COMMIT or ROLLBACK of the whole transaction, however deep BEGIN TRAN has nested it since.
    Private Sub Finish(word As String)
        If _done Then Throw New InvalidOperationException("This transaction has completed; it is no longer usable.")
        _done = True
        If _conn.TranCount > 0 Then
            _conn.TranCount = 0
            _conn.ExecRaw(word)
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso Not _done AndAlso _conn.State = ConnectionState.Open Then Rollback()
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class SqlStandInParameter
    Inherits DbParameter

    Public Overrides Property DbType As DbType = DbType.Object
    Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
    Public Overrides Property IsNullable As Boolean = True
    Public Overrides Property ParameterName As String = ""
    Public Overrides Property Size As Integer
    Public Overrides Property SourceColumn As String = ""
    Public Overrides Property SourceColumnNullMapping As Boolean
    Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
    Public Overrides Property Value As Object

    Public Overrides Sub ResetDbType()
        DbType = DbType.Object
    End Sub
End Class

' Takes any DbParameter, also System.Data.SqlClient.SqlParameter.
Public Class SqlStandInParameterCollection
    Inherits DbParameterCollection

    Private ReadOnly L As New List(Of DbParameter)

    Public Overrides ReadOnly Property Count As Integer
        Get
            Return L.Count
        End Get
    End Property

    Public Overrides ReadOnly Property SyncRoot As Object
        Get
            Return L
        End Get
    End Property

    Public Overrides Function Add(value As Object) As Integer
        L.Add(CType(value, DbParameter))
        Return L.Count - 1
    End Function

    Public Overrides Sub AddRange(values As Array)
        For Each v In values : Add(v) : Next
    End Sub

    Public Overrides Sub Clear()
        L.Clear()
    End Sub

    Public Overrides Function Contains(value As Object) As Boolean
        Return L.Contains(TryCast(value, DbParameter))
    End Function

    Public Overrides Function Contains(value As String) As Boolean
        Return IndexOf(value) >= 0
    End Function

    Public Overrides Sub CopyTo(array As Array, index As Integer)
        CType(L, ICollection).CopyTo(array, index)
    End Sub

    Public Overrides Function GetEnumerator() As IEnumerator
        Return L.GetEnumerator()
    End Function

    Protected Overrides Function GetParameter(index As Integer) As DbParameter
        Return L(index)
    End Function

    Protected Overrides Function GetParameter(parameterName As String) As DbParameter
        ' An unknown name makes IndexOf return -1 and so gives ArgumentOutOfRangeException from
        ' the list, where SqlParameterCollection throws IndexOutOfRangeException. RemoveAt and
        ' SetParameter by name behave the same way.
        Return L(IndexOf(parameterName))
    End Function

    Public Overrides Function IndexOf(value As Object) As Integer
        Return L.IndexOf(TryCast(value, DbParameter))
    End Function

    Public Overrides Function IndexOf(parameterName As String) As Integer
        Dim n = parameterName.TrimStart("@"c)
        Return L.FindIndex(Function(p) String.Equals(p.ParameterName.TrimStart("@"c), n, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Overrides Sub Insert(index As Integer, value As Object)
        L.Insert(index, CType(value, DbParameter))
    End Sub

    Public Overrides Sub Remove(value As Object)
        L.Remove(CType(value, DbParameter))
    End Sub

    Public Overrides Sub RemoveAt(index As Integer)
        L.RemoveAt(index)
    End Sub

    Public Overrides Sub RemoveAt(parameterName As String)
        L.RemoveAt(IndexOf(parameterName))
    End Sub

    Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
        L(index) = value
    End Sub

    Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
        L(IndexOf(parameterName)) = value
    End Sub
End Class

Public Class SqlStandInCommand
    Inherits DbCommand

    Private _conn As SqlStandInConnection
    Private _tran As DbTransaction
    Private ReadOnly _params As New SqlStandInParameterCollection

    Public Overrides Property CommandText As String = ""
    ''' <summary>
    ''' Kept only as a value that RunAll never reads, so no command times out, unlike SqlCommand,
    ''' which stops after that many seconds.
    ''' </summary>
    Public Overrides Property CommandTimeout As Integer = 30
    Public Overrides Property CommandType As CommandType = CommandType.Text
    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource = UpdateRowSource.None

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return _conn
        End Get
        Set(value As DbConnection)
            _conn = CType(value, SqlStandInConnection)
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return _params
        End Get
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return _tran
        End Get
        Set(value As DbTransaction)
            _tran = value
        End Set
    End Property

    ''' <summary>
    ''' Empty, where SqlCommand tries to cancel the running command.
    ''' </summary>
    Public Overrides Sub Cancel()
    End Sub

    ''' <summary>
    ''' Empty, where SqlCommand prepares the statement on the server.
    ''' </summary>
    Public Overrides Sub Prepare()
    End Sub

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return New SqlStandInParameter
    End Function

    ' Runs the whole command text (or the stored procedure) and keeps its results.
    Private Function RunAll() As Runner
        If _conn Is Nothing OrElse _conn.State <> ConnectionState.Open Then Throw New InvalidOperationException("The command needs an open connection.")
        Dim rn As New Runner(_conn)
        For Each p As DbParameter In _params
            If p.Direction = ParameterDirection.ReturnValue Then Continue For
            rn.Vars(p.ParameterName.TrimStart("@"c)) = New VarSlot With {.Value = If(p.Direction = ParameterDirection.Output, DBNull.Value, ToDb(p.Value))}
        Next
        If CommandType = CommandType.StoredProcedure Then
            Dim named As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each p As DbParameter In _params
                If p.Direction <> ParameterDirection.ReturnValue Then named(p.ParameterName.TrimStart("@"c)) = rn.Vars(p.ParameterName.TrimStart("@"c)).Value
            Next
            Dim name = ObjectName(Lexer.Tokenize(CommandText).Where(Function(t) t.Name IsNot Nothing).Select(Function(t) t.Text).ToList())
            Dim sp = rn.CallProcedure(name, New List(Of Object), named)
            Dim rt = _conn.GetRoutine(name)
            For Each p As DbParameter In _params
                If p.Direction = ParameterDirection.ReturnValue Then
                    p.Value = If(IsNull(sp.ReturnValue), CObj(0), ToNet(sp.ReturnValue, GetType(Integer)))
                ElseIf p.Direction <> ParameterDirection.Input Then
                    Dim rp = rt.Params.FirstOrDefault(Function(x) x.Name.TrimStart("@"c).Equals(p.ParameterName.TrimStart("@"c), StringComparison.OrdinalIgnoreCase))
                    If rp IsNot Nothing Then
                        Dim v = sp.Vars(rp.Name.Substring(1)).Value
                        Dim t = NetType(rp.Type)
                        p.Value = If(t Is Nothing OrElse IsNull(v), v, ToNet(v, t))
                    End If
                End If
            Next
        Else
            rn.RunScript(CommandText)
        End If
        Return rn
    End Function

    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Dim rn = RunAll()
        Return New SqlStandInDataReader(rn.Results, rn.Affected, If((behavior And CommandBehavior.CloseConnection) <> 0, _conn, Nothing))
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Return RunAll().Affected
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Dim rn = RunAll()
        If rn.Results.Count = 0 OrElse rn.Results(0).Rows.Count = 0 Then Return Nothing
        Return rn.Results(0).Rows(0)(0)
    End Function
End Class

Public Class SqlStandInDataAdapter
    Inherits DbDataAdapter

    Public Sub New()
    End Sub

    Public Sub New(selectCommand As SqlStandInCommand)
        Me.SelectCommand = selectCommand
    End Sub
End Class
