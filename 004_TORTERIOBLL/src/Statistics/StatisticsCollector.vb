' Base class for scope-specific statistics collectors. Subclasses supply GetStatistics, and the
' scope comes from the StatisticScopeAttribute on the concrete type. Past statistics are read from
' T_FM_LOG rows whose context equals that scope, and each row is parsed into the scope's data
' type. Each record is then flattened by reflection into named numeric values, which are grouped
' by name and by time bucket. Data flows through GetStats, then GetFlatStats and GetProps, then
' the LINQ grouping in GetGroupedCollectorStatistics.
Imports System.Reflection
Imports TORTERIO.BLL.Statistics.Helpers
Imports TORTERIO.XMLStructure

Namespace Statistics
Public MustInherit Class StatisticsCollector(Of TStats As StatisticsDataSet)
    Implements IStatisticsCollector(Of TStats)

    Public Property ds As XMLStructure.TORTERIODataSource Implements IStatisticsCollector(Of TStats).ds

    Public MustOverride Function GetStatistics() As TStats

    Public Sub New(ds As TORTERIODataSource)
        Me.ds = ds
    End Sub

    Public ReadOnly Property Scope() As StatisticsScope Implements IStatisticsCollector(Of TStats).Scope
        Get
            ' Concrete subclasses must carry StatisticScopeAttribute, and the lookup includes
            ' inherited attributes; without it the lookup yields Nothing and reading Scope throws.
            Return Me.GetType.GetCustomAttribute(Of StatisticScopeAttribute)(True).Scope
        End Get
    End Property

    Public Function GetDataset() As TStats Implements IStatisticsCollector(Of TStats).GetDataset
        ' Passes the subclass's GetStatistics to GenerateDataset together with the attribute's
        ' scope, so the same attribute requirement applies here.
        Return GenerateDataset(Of TStats)(AddressOf GetStatistics, Me.GetType.GetCustomAttribute(Of StatisticScopeAttribute)().Scope)

    End Function

    ''' <summary>
    ''' Both date bounds are inclusive, and only rows logged under the Prozessmanagement/Statistik
    ''' application with this collector's scope as context are selected.
    ''' </summary>
    Const GET_STATS_SQL As String = "select * from t_fm_log where APP_NAME = 'Prozessmanagement' and subapp_name = 'Statistik' and context = @scope and date >= @startDate and date <= @enddate"

    Public Function GetGroupedCollectorStatistics(evaluationPeriodStart As Date, evaluationPeriodEnd As Date, grouping As StatisticsTimeGrouping) As List(Of GroupedStatistics) Implements IStatisticsCollector(Of TStats).GetGroupedCollectorStatistics

        Dim stats = GetStats(evaluationPeriodStart, evaluationPeriodEnd)
        Dim flatStats = GetFlatStats(stats)
        ' Yields one GroupedStatistics per metric name and time key; if the selector maps two
        ' timestamps to one key and a third to another, each name gets two entries.
        Return (From grp In (From stat In flatStats Group By stat.Name Into statsOfName = Group)
                From statgroup In grp.statsOfName.GroupBy(Function(stat) StatisticsTimeGroupingSelectors(grouping).Invoke(stat.TimeStamp))
                Select GroupedStatistics.FromStatGroupings(grp.Name, statgroup, grouping)).ToList

    End Function

    Public Function GetTimeGroupedStatistics(dateFrom As DateTime, dateTo As DateTime, groupBy As StatisticsTimeGrouping, countBeforeGrouping As Boolean) As List(Of GroupedStatistics) Implements IStatisticsCollector(Of TStats).GetTimeGroupedStatistics
        Return GetGroupedCollectorStatistics(dateFrom, dateTo, groupBy)
    End Function


    ''' <summary>
    ''' Properties come from each record's runtime type, so properties declared on StatisticsDataSet
    ''' subclasses are flattened too, and every entry carries its record's TimeStamp.
    ''' </summary>
    Private Function GetFlatStats(stats As IEnumerable(Of StatisticsDataSet)) As List(Of SimpleStat)


        Dim flat As New List(Of SimpleStat)

        For Each stat In stats
            Dim timeStamp = stat.TimeStamp
            Dim type = stat.GetType()
            Dim props = type.GetProperties()
            GetProps(stat, props, "", timeStamp, flat)

        Next
        Return flat

    End Function

    Private Function GetProps(stat As Object, props As Reflection.PropertyInfo(), namePrefix As String, timeStamp As DateTime, stats As List(Of SimpleStat)) As List(Of SimpleStat)

        For Each prop In props

            Dim name = prop.Name
            Dim value = prop.GetValue(stat)
            Dim fvalue As Double

            ' TimeSpan values become total seconds and DateTime values become ticks; for example,
            ' a QueryDuration of 1.5 seconds yields Value 1.5.
            If prop.PropertyType = GetType(TimeSpan) Then
                fvalue = CType(value, TimeSpan).TotalSeconds
            ElseIf prop.PropertyType = GetType(DateTime) Then
                fvalue = CDate(value).Ticks
            Else
                Try
                    ' Other values go through a late-bound conversion to Double; when that throws,
                    ' the value is treated as a nested object and its properties are added with
                    ' this property's name as prefix.
                    fvalue = value
                Catch ex As Exception
                    Try
                        GetProps(value, prop.PropertyType.GetProperties, prop.Name, timeStamp, stats)

                    Catch ex2 As Exception

                    End Try


                End Try


            End If

            ' The prefix is joined with a dot and the outer dots are trimmed, so top-level
            ' properties keep their bare name, such as Metric, and nested ones become
            ' Parent.Child.
            stats.Add(New SimpleStat With {
                      .Name = $"{namePrefix}.{name}".Trim("."c),
                      .TimeStamp = timeStamp,
                      .Value = fvalue})
        Next
        Return stats
    End Function
    Private Function GetStats(evaluationPeriodStart As Date, evaluationPeriodEnd As Date) As IEnumerable(Of StatisticsDataSet)
        Dim stats = ds.RunQuery(GET_STATS_SQL, ds.GetNewParameter("scope", Scope.ToString), ds.GetNewParameter("startDate", evaluationPeriodStart), ds.GetNewParameter("endDate", evaluationPeriodEnd))

        Dim tp = GetStatisticsDataTypeFromScope(Scope)

        ' Parsing is deferred: each row becomes an instance of the scope's type through
        ' ParseStatsXML only when GetFlatStats enumerates the result.
        Return (From row In stats
                Select ParseStatsXML(row, tp)).AsEnumerable
    End Function
End Class


End Namespace
