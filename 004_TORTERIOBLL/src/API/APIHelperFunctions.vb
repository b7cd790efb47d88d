' Database helpers for the API tables: one checks whether a view row already has an entry in the
' outbound log, and two others stamp rows keyed by API_UID with error JSON or a processed time.
Imports TORTERIO.XMLStructure
Imports Newtonsoft.Json

Namespace API
Public Module APIHelperFunctions

    Public Function IsViewItemAlreadyProcessed(ds As TORTERIODataSource, viewName As String, primKey As String) As Boolean
        Dim res = ds.GetValue($"SELECT {APIRequest.API_COMMON_COLUMNS(0)} from DI.API_out_views_log where {APIRequest.API_OUT_COLUMNS(3)} = @viewname and {APIRequest.API_OUT_COLUMNS(4)} = @primkey",
                              ds.GetNewParameter("@viewname", viewName),
                              ds.GetNewParameter("@primkey", primKey)
                              )
        ' A missing row gives Nothing and a NULL column gives DBNull, and either one counts as not
        ' yet processed.
        Return Not ((res Is Nothing) Or IsDBNull(res))
    End Function

    Public Sub SetAPIErrors(ds As TORTERIODataSource, tablename As String, exlist As IEnumerable(Of Exception))
        For Each eType In exlist
            ' The exception's Source must hold the row's API_UID because it is passed as @uid
            ' below, and the JSON stores the type name, the inner exception's Source and the full
            ' exception text.
            Dim report = New With {.key = eType.GetType.ToString, .ignore = eType.InnerException.Source, .error = eType.ToString}
            ds.RunQuery($"UPDATE {tablename} SET API_error = @errordata WHERE API_UID = @uid",
                        ds.GetNewParameter("@errordata", JsonConvert.SerializeObject(report)),
                        ds.GetNewParameter("@uid", eType.Source))
        Next
    End Sub
    Public Sub SetProcessed(ds As TORTERIODataSource, tablename As String, apiuid As Guid)
        ds.RunQuery($"UPDATE {tablename} SET API_PROCESSED = GETDATE() WHERE API_UID = @uid",
                        ds.GetNewParameter("@uid", apiuid))
    End Sub

End Module
End Namespace
