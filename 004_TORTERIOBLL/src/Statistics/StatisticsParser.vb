' Abstract base for statistics parsers: a subclass supplies the query and the time-grouped method,
' while the base holds the data source, reads the scope from the StatisticScopeAttribute and
' passes GetStatistics through GenerateDataset for timing and stamps.
Imports System.Reflection

Namespace Statistics
Public MustInherit Class StatisticsParser(Of TStats As StatisticsDataSet)
    Implements IStatisticsParser(Of TStats)
    Public Property ds As XMLStructure.TORTERIODataSource Implements IStatisticsCollector.ds
    Public ReadOnly Property Scope As StatisticsScope Implements IStatisticsProvider.Scope
        Get
            ' inherit:=True lets a subclass of an attributed parser reuse its scope.
            Return Me.GetType().GetCustomAttribute(Of StatisticScopeAttribute)(inherit:=True).Scope
        End Get
    End Property
    Sub New(ds As XMLStructure.TORTERIODataSource)
        Me.ds = ds
    End Sub
    Function GetStatisticsDataset(dateFrom As Date, dateTo As Date) As StatisticsDataSet Implements IStatisticsCollector.GetStatisticsDataset
        ' Deferring the call in a lambda keeps the timing in GenerateDataset limited to the query
        ' itself.
        Dim f = Function() Me.GetStatistics(dateFrom, dateTo)
        Return GenerateDataset(f, Me.GetType.GetCustomAttribute(Of StatisticScopeAttribute)().Scope)
    End Function
    Public MustOverride Function GetStatistics(dateFrom As Date, dateTo As Date) As TStats Implements IStatisticsProvider(Of TStats).GetStatistics
    Public MustOverride Function GetTimeGroupedStatistics(dateFrom As Date, dateTo As Date, groupBy As StatisticsTimeGrouping, countBeforeGrouping As Boolean) As List(Of GroupedStatistics) Implements IStatisticsProvider.GetTimeGroupedStatistics

End Class
End Namespace
