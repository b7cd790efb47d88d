' Defines a covariant provider contract that returns typed statistics for a given date range.
Namespace Statistics


    Public Interface IStatisticsProvider(Of Out TStats As StatisticsDataSet)
        Inherits IStatisticsProvider
        Function GetStatistics(dateFrom As Date, dateTo As Date) As TStats

    End Interface

End Namespace
