Imports TORTERIO.XMLStructure

Namespace Statistics

    ''' <summary>
    ''' A source of statistics for one period (the log parsers).
    ''' </summary>
    Public Interface IStatisticsCollector
        Property ds As TORTERIODataSource
        Function GetStatisticsDataset(dateFrom As Date, dateTo As Date) As StatisticsDataSet
    End Interface

    ''' <summary>
    ''' A collector that measures its statistics now (GetDataset) and evaluates the ones stored in
    ''' t_fm_log. Out lets every collector be used as IStatisticsCollector(Of StatisticsDataSet).
    ''' </summary>
    Public Interface IStatisticsCollector(Of Out TStats As StatisticsDataSet)
        Property ds As TORTERIODataSource
        ReadOnly Property Scope As StatisticsScope
        Function GetDataset() As TStats
        Function GetGroupedCollectorStatistics(evaluationPeriodStart As Date, evaluationPeriodEnd As Date, grouping As StatisticsTimeGrouping) As List(Of GroupedStatistics)
        Function GetTimeGroupedStatistics(dateFrom As DateTime, dateTo As DateTime, groupBy As StatisticsTimeGrouping, countBeforeGrouping As Boolean) As List(Of GroupedStatistics)
    End Interface

    ''' <summary>
    ''' Statistics of a scope grouped by time.
    ''' </summary>
    Public Interface IStatisticsProvider
        ReadOnly Property Scope As StatisticsScope
        Function GetTimeGroupedStatistics(dateFrom As Date, dateTo As Date, groupBy As StatisticsTimeGrouping, countBeforeGrouping As Boolean) As List(Of GroupedStatistics)
    End Interface

    ''' <summary>
    ''' A parser that reads its statistics for a period from the logs.
    ''' </summary>
    Public Interface IStatisticsParser(Of Out TStats As StatisticsDataSet)
        Inherits IStatisticsCollector, IStatisticsProvider(Of TStats)
    End Interface

End Namespace
