' Wraps one HTTP exchange that is backed by a table of API rows. SendData sends pending rows: it
' builds the content from the table if none was supplied, calls the consumer, and writes the
' status and response back onto every row tagged with RequestID, all inside one transaction.
' GetData sends a GET, turns the JSON response into a DataTable with bookkeeping columns added,
' and replaces the table's contents with it. Rows are linked to a request through API_request_UID,
' and API_processed stays NULL until the response is recorded.
Imports System.Net.Http
Imports TORTERIO.XMLStructure
Imports Newtonsoft.Json

Namespace API
Public Class APIRequest

    ''' <summary>
    ''' Index positions in these arrays are used by other queries. For example, COMMON(2) is
    ''' API_processed, and OUT(3) and OUT(4) are the origin view and its key.
    ''' </summary>
    Public Shared ReadOnly API_COMMON_COLUMNS As String() = {"API_UID", "API_received", "API_processed", "API_request_UID"}
    Public Shared ReadOnly API_IN_COLUMNS As String() = {}
    Public Shared ReadOnly API_OUT_COLUMNS As String() = {"API_method", "API_statuscode", "API_response", "API_origin_view", "API_origin_view_key"}
    ''' <summary>
    ''' Flattens the three arrays in order into 9 names (4 + 0 + 5).
    ''' </summary>
    Public Shared ReadOnly API_COLUMNS As String() = {API_COMMON_COLUMNS, API_IN_COLUMNS, API_OUT_COLUMNS}.SelectMany(Function(x) x).ToArray

    Public Property URL As Uri
    Public Property Method As HttpMethod
    Public Property TableName As String

    Public Property Content() As HttpContent

    Public Property ds As TORTERIODataSource

    Public Property RequestID As Guid

    ''' <summary>
    ''' Leaves Content as Nothing, which makes SendData load the content from TableName.
    ''' </summary>
    Public Sub New(url As Uri, tablename As String, ds As TORTERIODataSource)
        RequestID = Guid.NewGuid
        Me.URL = url
        Me.TableName = tablename
        Me.ds = ds
    End Sub

    Public Sub New(url As Uri, tablename As String, ds As TORTERIODataSource, content As HttpContent)
        RequestID = Guid.NewGuid
        Me.URL = url
        Me.TableName = tablename
        Me.Content = content
        Me.ds = ds
    End Sub
    ''' <summary>
    ''' The whole send runs in one transaction. If any step throws, the tagging and the processed
    ''' stamps are rolled back and the error is logged with the RequestID.
    ''' </summary>
    Public Sub SendData(apiconsumer As APIConsumer, Optional logResult As Boolean = False)
        ds.BeginTransaction()
        Try
            If Me.Content Is Nothing Then
                LogHandler.LogDebug(GetType(APIRequest), "Request hat keinen Content. Hole ihn auf Standardart.")
                ' Tags every unprocessed row with this RequestID so that SetProcessedInDB can find
                ' them again afterwards.
                Dim tab = Me.GetUnprocessedWithRequestID
                If tab.Rows.Count = 0 Then
                    LogHandler.LogInfo(GetType(APIRequest), "Keine Daten zum Exportieren gefunden")
                End If
                ' The HTTP method is taken from the first unprocessed row's API_method column.
                Me.Method = New HttpMethod(CStr(tab.Rows(0)("API_method")))
                Me.Content = APIRequestHelper.GetStringContent(tab)
            End If
            ' Blocks on the task's Result, so the call waits for the HTTP response before the rows
            ' are marked.
            Dim res = apiconsumer.SendRequest(Me, logResult).Result
            SetProcessedInDB(res, logResult)
            ds.CommitTransaction()
        Catch ex As Exception
            ds.RollbackTransaction()
            LogHandler.LogError(GetType(APIRequest), "Fehler beim Senden der Daten mit ID '" + RequestID.ToString + "' : " + ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Forces the GET method and hands the response to writeJSONToDB for storage.
    ''' </summary>
    Public Sub GetData(apiconsumer As APIConsumer, Optional logResult As Boolean = False)
        Try
            Me.Method = HttpMethod.Get
            Dim res = apiconsumer.SendRequest(Me, False).Result
            writeJSONToDB(res)
        Catch ex As Exception
            LogHandler.LogError(Me.GetType, "Fehler beim Abfragen der Daten.", ex)
        End Try

    End Sub

    Private Sub writeAPIDataTabletoDB(dt As Data.DataTable)
        Dim metadatadict As New Dictionary(Of String, String)
        For Each column As Data.DataColumn In dt.Columns
            metadatadict.Add("@Value" & metadatadict.Count, column.ColumnName)
        Next
        Try
            ds.BeginTransaction()
            ' When the table is missing, it is created with every column as nullable
            ' nvarchar(max). For columns id and name this gives CREATE TABLE T([id]
            ' [nvarchar](max) NULL,[name] [nvarchar](max) NULL), after the final comma is trimmed.
            If Not FMCommon.ExistsDbObject(ds, Me.TableName) Then
                Dim tableCreationQuery As String = "CREATE TABLE " & Me.TableName & "("
                For Each pair In metadatadict
                    tableCreationQuery &= vbNewLine & "[" & pair.Value & "] [nvarchar](max) NULL,"
                Next
                tableCreationQuery = tableCreationQuery.TrimEnd(","c) & ")"
                ds.ExcecuteNonQuery(tableCreationQuery)
            End If
            ' Every existing row is deleted first, so each call replaces the table's contents
            ' instead of appending to them.
            ds.ExcecuteNonQuery("delete from " & TableName)
            For Each dr As Data.DataRow In dt.Rows
                Dim upmanager As New InsertUpateManager(ds, TableName)
                For Each pair In metadatadict
                    upmanager.AddDataParameter(pair.Value, dr(pair.Value))
                Next
                upmanager.PerformInsert()
            Next
            ds.CommitTransaction()
        Catch ex As Exception
            LogHandler.LogError(GetType(APIRequest), ex.ToString)
            ds.RollbackTransaction()
        End Try
    End Sub

    Private Function GetUnprocessed() As Data.DataTable
        Return APIRequestHelper.GetUnprocessed(ds, Me.TableName)
    End Function

    ''' <summary>
    ''' The update sets API_request_UID on rows where API_processed is given as DBNull. The method
    ''' then returns all unprocessed rows.
    ''' </summary>
    Private Function GetUnprocessedWithRequestID() As Data.DataTable
        Dim ucupman As New InsertUpateManager(ds, Me.TableName)
        ucupman.AddDataParameter("API_request_UID", Me.RequestID)
        ucupman.AddWhereParameter("API_processed", DBNull.Value)
        ucupman.PerformUpdate()
        Return GetUnprocessed()
    End Function

    ''' <summary>
    ''' Expects the response body to be a JSON array of objects that Newtonsoft can read into a
    ''' DataTable.
    ''' </summary>
    Private Async Sub writeJSONToDB(res As HttpResponseMessage)
        Dim responseString = Await res.Content.ReadAsStringAsync
        Try
            Dim resTab As Data.DataTable = JsonConvert.DeserializeObject(Of Data.DataTable)(responseString)
            ' Adds the bookkeeping columns. API_processed is left empty so the stored rows count
            ' as unprocessed.
            resTab.Columns.Add("API_received", GetType(DateTime))
            resTab.Columns.Add("API_processed")
            resTab.Columns.Add("API_UID", GetType(Guid))
            resTab.Columns.Add("API_request_UID", GetType(Guid))
            resTab.Columns.Add("API_method", GetType(String))
            ' One request ID is shared by all rows from this response, while each row gets its own
            ' new API_UID.
            Dim reqID = Guid.NewGuid
            For Each row In resTab.Rows
                row("API_received") = Now
                row("API_UID") = Guid.NewGuid
                row("API_request_UID") = reqID
                row("API_method") = HttpMethod.Get.ToString
            Next
            writeAPIDataTabletoDB(resTab)
        Catch ex As Exception
            LogHandler.LogError(Me.GetType, $"Fehler beim Schreiben der Response '{responseString}'", ex)
        End Try

    End Sub
    ''' <summary>
    ''' Stamps the time, status code and response body onto every row whose API_request_UID matches
    ''' this request. The body can be logged as well if asked.
    ''' </summary>
    Private Async Sub SetProcessedInDB(res As HttpResponseMessage, logResToFile As Boolean)
        Dim resString = Await res.Content.ReadAsStringAsync
        If logResToFile Then LogHandler.LogInfo(GetType(HttpClientHandler), "Antwort: " + resString)
        Dim uImanager As New InsertUpateManager(Me.ds, Me.TableName)
        uImanager.AddDataParameter("API_processed", Now)
        uImanager.AddDataParameter("API_statuscode", res.StatusCode)
        uImanager.AddDataParameter("API_response", resString)
        uImanager.AddWhereParameter("API_request_UID", Me.RequestID)
        uImanager.PerformUpdate()
        LogHandler.LogInfo(GetType(APIRequest), "Responses wurden geloggt.")
    End Sub


End Class
End Namespace
