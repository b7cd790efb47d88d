' Provides two small report helpers. The event-args class passes every argument, including the
' optional report parameter, unchanged to its base class in the DRARALIO namespace. The data
' source class runs an ad hoc SQL query on the connection it was built with and returns the rows
' as a DataTable.
Imports TORTERIO.BLL.DRARALIO
Imports TORTERIO.BLL.Report
Imports TORTERIO.XMLStructure

Namespace Reporting
    Public Class UpdateReportDataSetEventArgs
        Inherits DRARALIO.UpdateReportDataSetEventArgs
        Public Sub New(ds As TORTERIO.XMLStructure.TORTERIODataSource, Data As DataTable, DataSetName As String, ReportName As String, ReportExtension As String, reportPath As String)
            MyBase.New(ds, Data, DataSetName, ReportName, ReportExtension, reportPath)
        End Sub
        Public Sub New(ds As TORTERIO.XMLStructure.TORTERIODataSource, Data As DataTable, DataSetName As String, ReportName As String, ReportExtension As String, reportPath As String, param As BaseReportParam)
            MyBase.New(ds, Data, DataSetName, ReportName, ReportExtension, reportPath, param)
        End Sub
    End Class

    Public Class DynmicReportDataSource

        Private m_conn As Common.DbConnection
        Public Sub New(conn As Common.DbConnection)
            m_conn = conn
        End Sub

        ''' <summary>
        ''' Returns the query result, or Nothing if anything fails. On failure the exception and the
        ''' SQL text are logged and not rethrown, so callers must check for Nothing.
        ''' </summary>
        Public Function RunQuery(SQL As String, Optional timeout As Integer = 0) As DataTable
            Try
                Dim da As New SqlClient.SqlDataAdapter()
                Dim cmd As IDbCommand = m_conn.CreateCommand()
                Dim dt As New DataTable
                da.SelectCommand = cmd
                cmd.CommandText = SQL
                ' A timeout of 0 becomes 120 seconds. A negative value skips the assignment, so
                ' the command keeps its own default.
                If timeout = 0 Then timeout = 120
                If timeout > 0 Then cmd.CommandTimeout = timeout
                ' Fill opens the connection if it is closed and then returns it to its previous
                ' state, so the caller does not have to open it.
                da.Fill(dt)
                Return dt
            Catch ex As Exception
                LogHandler.LogError(GetType(DynmicReportDataSource), "Fehler beim RunQuery" & vbNewLine & SQL, ex)
            End Try
            Return Nothing
        End Function
    End Class


End Namespace
