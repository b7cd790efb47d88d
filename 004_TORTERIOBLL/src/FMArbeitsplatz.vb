''' <summary>
''' Exposes a web function named "arbeitsplatz" that runs a query through the data source and
''' returns the table.
''' </summary>
Public Class FMArbeitsplatz

    <WebApiBase.WebFunction("arbeitsplatz")>
    Public Shared Function GetArbeitsplatz(ds As XMLStructure.TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As DataTable
        ' The result stays Nothing if the query throws, because the error is only logged.
        Dim result As DataTable = Nothing
        Try
            Dim sql As String = vbCrLf
            result = ds.RunQuery(sql)
        Catch ex As Exception
            LogHandler.LogError(GetType(FMBauDoku), "Fehler beim Auslesen der . ", ex)
        End Try
        Console.Write("test")
        Return result
    End Function

End Class
