' Base statistics record holding a metric, a query duration, a scope and a timestamp; the base
' GetMetric always throws.
Namespace Statistics
Public Class StatisticsDataSet
    Public Property Metric As Integer
    Public Property QueryDuration As TimeSpan
    Public Property Scope As Helpers.StatisticsScope
    Public Property TimeStamp As DateTime

    Public Overridable Function GetMetric() As Integer
        Throw New NotImplementedException
    End Function
End Class


End Namespace
