' Builds outbound requests from unprocessed API rows. GetUnprocessed numbers the pending rows into
' groups of consecutive rows with the same API_method. GetBatchedRequests turns each group into
' one APIRequest: the group's rows become JSON content, a fresh request ID is written onto those
' rows, and the method is taken from the group's first row. One overload reads rows straight from
' a table, and another joins a log table with a view first. GetStringContent removes the API_
' bookkeeping columns before serializing.
Imports System.Net.Http
Imports System.Text
Imports TORTERIO.XMLStructure
Imports Newtonsoft.Json

Namespace API
Public Module APIRequestHelper
    Public Function GetUnprocessed(ds As TORTERIODataSource, TableName As String) As Data.DataTable
        ' The difference between the two ROW_NUMBERs stays constant across a run of rows with the
        ' same API_method, ordered by API_received. For example, POST, POST, PUT give overall
        ' numbers 1,2,3 and per-method numbers 1,2,1, so the groups are 0,0,2.
        Dim query As String = $"SELECT *, ROW_NUMBER() OVER ( ORDER BY {APIRequest.API_COMMON_COLUMNS(1)} ) - ROW_NUMBER() OVER ( PARTITION BY {APIRequest.API_OUT_COLUMNS(0)} ORDER BY {APIRequest.API_COMMON_COLUMNS(1)} ) AS API_request_group FROM {TableName} WHERE {APIRequest.API_COMMON_COLUMNS(2)} IS NULL ORDER BY API_request_group"
        Dim dt As Data.DataTable = ds.RunQuery(query)
        dt.TableName = TableName
        Return dt
    End Function

    ''' <summary>
    ''' Works on a copy so that dt keeps all its columns. Every API_ column is dropped from the
    ''' copy, and API_obj_ columns are first re-added as parsed JSON objects.
    ''' </summary>
    Public Function GetStringContent(dt As Data.DataTable) As StringContent
        Dim nullvaluedt = dt.Copy
        Dim toremove As New List(Of Data.DataColumn)
        For Each col As Data.DataColumn In dt.Columns
            If col.ColumnName Like "API_*" Then
                If col.ColumnName Like "API_obj_*" Then
                    ' The new column name is the text after the last underscore, so
                    ' API_obj_address becomes address.
                    Dim neuColName = col.ColumnName.Substring(col.ColumnName.LastIndexOf("_") + 1)
                    nullvaluedt.Columns.Add(neuColName, GetType(Object))
                    For Each dr In nullvaluedt.Rows
                        dr(neuColName) = JsonConvert.DeserializeObject(CStr(dr(col.ColumnName)))
                    Next
                End If
                nullvaluedt.Columns.Remove(col.ColumnName)
            End If
        Next
        toremove.ForEach(AddressOf nullvaluedt.Columns.Remove)

        ' Newtonsoft writes the table as an array of row objects. Null values are left out of each
        ' object instead of being written as null.
        Return New StringContent(JsonConvert.SerializeObject(nullvaluedt,
                                                            New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore}),
                                 Encoding.UTF8,
                                 "application/json")
    End Function


    Public Function GetBatchedRequests(ds As TORTERIODataSource, url As Uri, tablename As String) As List(Of APIRequest)
        Dim unProcessedTable = GetUnprocessed(ds, tablename)

        Return GetBatchedRequests(ds, url, unProcessedTable)
    End Function

    Public Function GetBatchedRequests(ds As TORTERIODataSource, url As Uri, data As Data.DataTable) As List(Of APIRequest)

        ' Groups rows by API_request_group. Each group yields one request whose content and method
        ' come only from that group's rows.
        Dim resgr As List(Of APIRequest) = data.AsEnumerable.GroupBy(Function(row) row("API_request_group"),
                                                                      Function(group, rows)
                                                                          Dim nreq As New APIRequest(url, data.TableName, ds, GetStringContent(rows.CopyToDataTable))
                                                                          ' This replaces the GUID the constructor generated
                                                                          ' with the ID that was written onto the group's
                                                                          ' rows.
                                                                          nreq.RequestID = BatchwriteRequestIDToDB(ds, data.TableName, rows.Select(Function(row) CType(row("API_UID"), Guid)))
                                                                          nreq.Method = New HttpMethod(CStr(rows.First()("API_method")))
                                                                          Return nreq
                                                                      End Function).ToList

        Return resgr
    End Function

    ''' <summary>
    ''' Creates one new GUID per batch and runs one UPDATE per row to store it in API_request_UID.
    ''' </summary>
    Private Function BatchwriteRequestIDToDB(ds As TORTERIODataSource, tablename As String, UIDs As IEnumerable(Of Guid)) As Guid
        Dim requestID As Guid = Guid.NewGuid
        For Each uid In UIDs
            Dim updman As New InsertUpateManager(ds, tablename)
            updman.AddDataParameter("API_request_UID", requestID)
            updman.AddWhereParameter("API_UID", uid)
            updman.PerformUpdate()
        Next
        Return requestID
    End Function

    Public Function GetBatchedRequests(ds As TORTERIODataSource, url As Uri, viewName As String, logTableName As String) As List(Of APIRequest)
        ' The join keeps only log rows that are unprocessed and whose origin view is viewName with
        ' a key found in the view. The results are ordered by the API_request_group column that
        ' the joined data supplies.
        Dim unProcessedTable = ds.RunQuery($"SELECT * from {logTableName} apilog left hash join  {viewName} viewout on {APIRequest.API_OUT_COLUMNS(3)} = @viewname and viewout.{APIRequest.API_OUT_COLUMNS(4)} = apilog.{APIRequest.API_OUT_COLUMNS(4)} 
                                    where {APIRequest.API_COMMON_COLUMNS(2)} is null and viewout.{APIRequest.API_OUT_COLUMNS(4)} is not null order by API_request_group",
                                           ds.GetNewParameter("@viewname", viewName))

        LogHandler.LogDebug(GetType(APIRequest), $"Habe {unProcessedTable.Rows.Count} Datensätze")
        ' The table name is set to the log table, so that GetBatchedRequests writes request IDs
        ' there.
        unProcessedTable.TableName = logTableName
        Return GetBatchedRequests(ds, url, unProcessedTable)
    End Function
End Module
End Namespace
