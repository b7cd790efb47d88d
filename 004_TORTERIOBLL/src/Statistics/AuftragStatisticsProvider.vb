' Counts order positions per area (Bereich) by closure state in one pivot query and turns each
' result row into a per-area record. GetStatistics runs GetStats, which sends the SQL through the
' data source held by the base collector. GetStats maps each row with ParseStatRow and wraps the
' list in AuftragStatistics, whose metric is the sum of all per-area totals.
Imports TORTERIO.XMLStructure

Namespace Statistics
''' <summary>
''' Provides statistike for Orders
''' </summary>
<Helpers.StatisticScope(Helpers.StatisticsScope.Auftrag)>
Public Class AuftragStatisticsProvider
    Inherits StatisticsCollector(Of AuftragStatisticsProvider.AuftragStatistics)
    Sub New(ds As TORTERIODataSource)
        MyBase.New(ds)
    End Sub

    Public Overrides Function GetStatistics() As AuftragStatistics
        Dim res = GetStats()
        Return res
    End Function

    Private Function GetStats() As AuftragStatistics
        ' Each position row joins its parent order for the area and the status. The three flags
        ' add up to 1 when exactly one closure flag is set, and status 70 adds 70. For example, no
        ' flags with status 70 gives 70 (deleted), and no flags with any other status gives 0
        ' (open). The pivot only makes columns for 1, 0 and 70, so a position whose sum is any
        ' other value lands in none of them.
        Dim sql = "Select [Bereich]
           	            , pvt.[1] closed
           	            , pvt.[0] offen
           	            , pvt.[70] deleted
                       FROM(
                        Select atvauf.Bereich
           		            , atvpos.id
           	                -- Falls einser eingetragen sind (also Status = Closed), kommt 1 bei der Rechnung raus, sonst 70 falls gelöscht und 0 falls offen
           		            , CONVERT(INT, ClosedState) + CONVERT(INT, IsClosedBusiness) + CONVERT(INT, IsClosedTechnically) + iif(stat.StatusNum = 70, 70, 0) closed
           	            FROM atv_auftrag atvpos
           	            Left Join ATV_Auftrag atvauf on atvauf.id = atvpos.ParentID
           	            LEFT JOIN atv_status stat ON stat.StatusNum = atvauf.StatusNum
                           WHERE atvpos.IsPos = 1
           	            ) AS s
                       PIVOT(count(id) FOR closed IN (
           			            [1]
           			            , [0]
           			            , [70]
           			            )) AS pvt"
        Dim table = ds.RunQuery(sql)
        Dim bereichRows = From row As DataRow In table
                          Select ParseStatRow(row)
        Dim bereichStats = bereichRows.ToList
        Dim total = bereichStats.Sum(Function(stat) stat.Count)
        Return New AuftragStatistics With {.CountPerBereich = bereichStats}
    End Function

    Private Function ParseStatRow(row As Data.DataRow) As AuftragStatistics.BereichStatistics
        ' A null area becomes 0, so positions without a matching parent order are reported under
        ' area 0.
        Dim bereich = CheckDBNull(Of Integer)(row.Item("bereich"), 0)
        Dim countOffen As Integer = row.Item("offen")
        Dim countDeleted As Integer = row.Item("deleted")
        Dim countClosed As Integer = row.Item("closed")
        ' The total covers only the three pivoted states: for example, 4 open, 1 deleted and 5
        ' closed give a total of 10.
        Dim total = countOffen + countDeleted + countClosed
        Return New AuftragStatistics.BereichStatistics With {
            .Bereich = bereich,
            .Count = total,
            .CountAbgeschlossen = countClosed,
            .CountGelöscht = countDeleted,
            .CountOffen = countOffen
        }
    End Function

    Public Class AuftragStatistics
        Inherits StatisticsDataSet
        Public CountPerBereich As List(Of BereichStatistics)

        Public Overrides Function GetMetric() As Integer
            ' An empty list sums to 0.
            Return CountPerBereich.Sum(Function(stat) stat.Count)
        End Function

        Public Class BereichStatistics
            Public Property Bereich As Integer
            Public Property Count As Integer
            Public Property CountAbgeschlossen As Integer
            Public Property CountGelöscht As Integer
            Public Property CountOffen As Integer
        End Class

    End Class


End Class
End Namespace
