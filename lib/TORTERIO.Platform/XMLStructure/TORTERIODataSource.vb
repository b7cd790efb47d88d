Imports System.Configuration
Imports System.Data.Common

Namespace TORTERIO.XMLStructure

    ''' <summary>
    ''' Datenquelle des Programms über ADO.NET. Provider (Invariant Name) und Connection String kommen aus den
    ''' Einstellungen des Programms; mit "System.Data.SqlClient" läuft derselbe Code gegen einen SQL Server.
    ''' Ist die Verbindung beim Aufruf geschlossen, wird sie für den Befehl geöffnet und danach wieder geschlossen;
    ''' OpenConnection hält sie offen, bis CloseConnection gerufen wird. Fehler werden geloggt und weitergegeben.
    ''' </summary>
    Public Class TORTERIODataSource

        Private ReadOnly m_Factory As DbProviderFactory
        Private m_Connection As DbConnection
        Private m_Transaction As DbTransaction

        Public ReadOnly Property Name As String
        Public ReadOnly Property ProviderName As String
        Public ReadOnly Property ConnectionString As String
        ''' <summary>Befehls-Timeout in Sekunden für alle Befehle ohne eigenes Timeout.</summary>
        Public Property CommandTimeout As Integer = 30

        Public Sub New(name As String, providerName As String, connectionString As String)
            Me.Name = name
            Me.ProviderName = providerName
            Me.ConnectionString = connectionString
            m_Factory = DbProviderFactories.GetFactory(providerName)
        End Sub

        ''' <summary>Die (einmal angelegte) Verbindung dieser Datenquelle; sie wird hier nicht geöffnet.</summary>
        Public ReadOnly Property Connection As DbConnection
            Get
                If m_Connection Is Nothing Then
                    m_Connection = m_Factory.CreateConnection()
                    m_Connection.ConnectionString = ConnectionString
                End If
                Return m_Connection
            End Get
        End Property

        Public Sub OpenConnection()
            If Connection.State <> ConnectionState.Open Then Connection.Open()
        End Sub

        ''' <summary>Schließt die Verbindung, außer eine Transaktion ist offen.</summary>
        Public Sub CloseConnection()
            If m_Transaction Is Nothing AndAlso m_Connection IsNot Nothing AndAlso m_Connection.State <> ConnectionState.Closed Then m_Connection.Close()
        End Sub

        Public Function GetNewParameter(name As String, value As Object) As DbParameter
            Dim p As DbParameter = m_Factory.CreateParameter()
            p.ParameterName = name
            p.Value = If(value Is Nothing, DBNull.Value, value)
            Return p
        End Function

        Public Function GetDataAdapter(cmd As DbCommand) As DbDataAdapter
            Dim da As DbDataAdapter = m_Factory.CreateDataAdapter()
            If cmd.Transaction Is Nothing Then cmd.Transaction = m_Transaction
            da.SelectCommand = cmd
            Return da
        End Function

#Region "Transaktionen"
        Public ReadOnly Property HasTransaction As Boolean
            Get
                Return m_Transaction IsNot Nothing
            End Get
        End Property

        Public Function BeginTransaction() As DbTransaction
            OpenConnection()
            m_Transaction = Connection.BeginTransaction()
            Return m_Transaction
        End Function

        Public Sub CommitTransaction()
            If m_Transaction Is Nothing Then Return
            m_Transaction.Commit()
            EndTransaction()
        End Sub

        Public Sub RollbackTransaction()
            If m_Transaction Is Nothing Then Return
            m_Transaction.Rollback()
            EndTransaction()
        End Sub

        Private Sub EndTransaction()
            m_Transaction.Dispose()
            m_Transaction = Nothing
            CloseConnection()
        End Sub
#End Region

#Region "Befehle"
        Public Function RunQuery(sql As String, ParamArray params() As DbParameter) As DataTable
            Return RunQueryTimeOut(sql, CommandTimeout, params)
        End Function

        Public Function RunQueryTimeOut(sql As String, timeOut As Integer, ParamArray params() As DbParameter) As DataTable
            Return Execute(sql, CommandType.Text, timeOut, params, Function(cmd) FillTable(cmd))
        End Function

        Public Function GetValue(sql As String, ParamArray params() As DbParameter) As Object
            Return Execute(sql, CommandType.Text, CommandTimeout, params, Function(cmd) cmd.ExecuteScalar())
        End Function

        ''' <summary>Wert der Spalte in der ersten Zeile des Ergebnisses, Nothing ohne Zeile.</summary>
        Public Function GetValue(sql As String, columnName As String) As Object
            Dim row As DataRow = GetFirstRow(sql)
            Return If(row Is Nothing, Nothing, row(columnName))
        End Function

        ''' <summary>Erste Zeile des Ergebnisses oder Nothing.</summary>
        Public Function GetFirstRow(sql As String, ParamArray params() As DbParameter) As DataRow
            Dim dt As DataTable = RunQuery(sql, params)
            Return If(dt.Rows.Count > 0, dt.Rows(0), Nothing)
        End Function

        ''' <summary>Gibt die Anzahl der betroffenen Zeilen zurück.</summary>
        Public Function ExcecuteNonQuery(sql As String, ParamArray params() As DbParameter) As Integer
            Return Execute(sql, CommandType.Text, CommandTimeout, params, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        Public Function ExcecuteProcedure(procedure As String, ParamArray params() As DbParameter) As Integer
            Return Execute(procedure, CommandType.StoredProcedure, CommandTimeout, params, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        Public Function ExcecuteProcedureQuery(procedure As String, ParamArray params() As DbParameter) As DataTable
            Return Execute(procedure, CommandType.StoredProcedure, CommandTimeout, params, Function(cmd) FillTable(cmd))
        End Function

        Public Function ExcecuteProcedureQuerySet(procedure As String, ParamArray params() As DbParameter) As DataSet
            Return ExcecuteProcedureQuerySetTimeOut(procedure, CommandTimeout * 1000, params)
        End Function

        ''' <summary>Wie ExcecuteProcedureQuerySet, das Timeout in Millisekunden.</summary>
        Public Function ExcecuteProcedureQuerySetTimeOut(procedure As String, timeOutMs As Integer, ParamArray params() As DbParameter) As DataSet
            Return Execute(procedure, CommandType.StoredProcedure, Math.Max(1, timeOutMs \ 1000), params,
                           Function(cmd)
                               Dim dset As New DataSet
                               GetDataAdapter(cmd).Fill(dset)
                               Return dset
                           End Function)
        End Function

        Private Function FillTable(cmd As DbCommand) As DataTable
            Dim dt As New DataTable
            GetDataAdapter(cmd).Fill(dt)
            Return dt
        End Function

        ''' <summary>Legt den Befehl an (mit offener Transaktion), öffnet die Verbindung bei Bedarf und schließt sie wieder.</summary>
        Private Function Execute(Of T)(text As String, type As CommandType, timeOut As Integer, params() As DbParameter, action As Func(Of DbCommand, T)) As T
            Dim wasOpen As Boolean = Connection.State = ConnectionState.Open
            Dim watch As Stopwatch = Stopwatch.StartNew()
            Try
                OpenConnection()
                Using cmd As DbCommand = Connection.CreateCommand()
                    cmd.CommandText = text
                    cmd.CommandType = type
                    cmd.CommandTimeout = timeOut
                    cmd.Transaction = m_Transaction
                    If params IsNot Nothing Then
                        For Each p As DbParameter In params
                            If p IsNot Nothing Then cmd.Parameters.Add(p)
                        Next
                    End If
                    Try
                        Return action(cmd)
                    Finally
                        ' Die Parameter gehören dem Aufrufer und dürfen in einem weiteren Befehl wiederverwendet werden.
                        cmd.Parameters.Clear()
                    End Try
                End Using
            Catch ex As Exception
                LogHandler.LogError(GetType(TORTERIODataSource), "Fehler beim Ausführen von: " & text, ex)
                Throw
            Finally
                LogStatement(text, watch.ElapsedMilliseconds)
                If Not wasOpen Then CloseConnection()
            End Try
        End Function

        Protected Overridable Sub LogStatement(text As String, milliseconds As Long)
        End Sub
#End Region

        ''' <summary>Füllt outDict mit den KI-Prompts (PromptID, DisplayName), die dem Filter "Typ|Wert;Typ|Wert" zugeordnet sind.</summary>
        Public Sub GetPromptsForAI(filter As String, ByRef outDict As Dictionary(Of String, String))
            For Each r As DataRow In LLMConnector.Prompts.GetPromptAssignsByBereich(Me, filter).Rows
                outDict(r("PromptID").ToString) = r("DisplayName").ToString
            Next
        End Sub
    End Class

    ''' <summary>Datenquelle auf einem SQL Server (oder dem Provider, den die Einstellungen dafür nennen).</summary>
    Public Class TORTERIOSqlServerDS
        Inherits TORTERIODataSource

        ''' <summary>Schreibt jede Anweisung mit ihrer Laufzeit ins Log.</summary>
        Public Property DBLogEnabled As Boolean

        Public Sub New(name As String, providerName As String, connectionString As String)
            MyBase.New(name, providerName, connectionString)
        End Sub

        Protected Overrides Sub LogStatement(text As String, milliseconds As Long)
            If DBLogEnabled Then LogHandler.LogDebug(GetType(TORTERIOSqlServerDS), String.Format("[{0}] {1} ms: {2}", Name, milliseconds, text))
        End Sub
    End Class

    ''' <summary>Datenquelle auf einer SQL Server Compact Datenbank (lokale Datei).</summary>
    Public Class TORTERIOSqlCEServerDS
        Inherits TORTERIODataSource

        Public Sub New(name As String, providerName As String, connectionString As String)
            MyBase.New(name, providerName, connectionString)
        End Sub
    End Class

End Namespace
