' Base class for parsers that read t_fm_log. Each subclass supplies a WHERE filter, a DataRow
' mapper and timestamp selectors. GetStats inserts the filter into a fixed select, binds the date
' range and maps each row through RowParser. GetStatistics wraps that list, so its metric is the
' row count. Time grouping runs either as aggregate SQL or in memory, and GetGroupedLogEntries
' counts rows per column with optional top-N trimming.
Imports TORTERIO.XMLStructure

Namespace Statistics
Public MustInherit Class FMLogParser(Of T)
	Inherits StatisticsParser(Of FMLogParser(Of T).LogStatistics)
	Protected MustOverride ReadOnly Property RowParser As Func(Of DataRow, T)
	Protected Function GetStats(ByVal dateFrom As Date, ByVal dateTo As Date) As List(Of T)
		' WhereSQL is spliced into {0} as raw SQL inside parentheses, so an OR in the filter stays
		' separate from the date conditions. Both date bounds are inclusive parameters.
		Dim dt = ds.RunQuery(String.Format(STATS_SQL, WhereSQL), ds.GetNewParameter("datefrom", dateFrom), ds.GetNewParameter("dateto", dateTo))
		Dim results = dt.Rows.Cast(Of DataRow).Select(Me.RowParser)
		Return results.ToList
	End Function 

	Public Overrides Function GetStatistics(ByVal dateFrom As Date, ByVal dateTo As Date) As LogStatistics
		Dim stats = Me.GetStats(dateFrom, dateTo)
		Return New LogStatistics With {.Stats = stats}
	End Function

	Public Class LogStatistics
		Inherits StatisticsDataSet

		Public Stats As List(Of T)
		Public Overrides Function GetMetric() As Integer
			Return Stats.Count
		End Function
	End Class
	Protected MustOverride ReadOnly Property StatTimeStampSelector As Func(Of T, Date)
	Protected MustOverride ReadOnly Property StatTimeGroupingValueSelector As Func(Of T, Double)
	''' <summary>
	''' The userid column is computed from uid, utc_bin and parts of [date]. GetGroupedLogEntries
	''' repeats the same expression, so change both together.
	''' </summary>
	Private Const STATS_SQL As String = "select [date],msg,context,uid / ((((utc_bin - (datename(ss,[date]) * 64) - datename(minute,[date])) / 4096) +7 ) * 73) userid, cnam, ip,context_info,app_name from t_fm_log
											where ({0})
											and [date] >= @datefrom and [date] <= @dateto"
	''' <summary>
	''' The inner query truncates [date] to unit {1} with DATEDIFF/DATEADD from day zero and counts
	''' rows per bucket. The outer query merges buckets that share DATEPART {2} and reports their
	''' average, minimum and maximum. For example, with hour/hour, each day's 14:00 count is folded
	''' into grouping 14.
	''' </summary>
	Private Const TIME_GROUPED_STATS_SQL As String = "SELECT avg(c) avg
	                                                , min(c) min
	                                                , max(c) max
	                                                , DATEPART({2}, b) grouping
                                                FROM (
	                                                SELECT count(id) c
		                                                , DATEADD({1}, DATEDIFF({1}, 0, [date]), 0) b
	                                                FROM t_fm_log
	                                                where ({0}) and [date] >= @datefrom and [date] <= @dateto
	                                                GROUP BY DATEADD({1}, DATEDIFF({1}, 0, [date]), 0)
	                                                ) a
                                                GROUP BY DATEPART({2}, b)"
	Public Overrides Function GetTimeGroupedStatistics(ByVal dateFrom As Date, ByVal dateTo As Date, ByVal groupBy As Helpers.StatisticsTimeGrouping, ByVal countBeforeGrouping As Boolean) As List(Of GroupedStatistics)
		If countBeforeGrouping Then
		
			Dim timeGrouping As String = Nothing
			Dim timeSelection As String = Nothing
			' Only DayOfWeek and HourOfDay are mapped. For any other value both strings stay
			' Nothing, which String.Format inserts as empty text.
			Select Case groupBy
				Case Helpers.StatisticsTimeGrouping.DayOfWeek
					timeGrouping = "day"
					timeSelection = "weekday"
				Case Helpers.StatisticsTimeGrouping.HourOfDay
					timeGrouping = "hour"
					timeSelection = "hour"
			End Select
			Dim sql = String.Format(TIME_GROUPED_STATS_SQL, WhereSQL, timeGrouping, timeSelection)
			Dim dt = ds.RunQuery(sql, ds.GetNewParameter("datefrom", dateFrom), ds.GetNewParameter("dateto", dateTo))
			If dt.Rows.Count < 0 Then Return New List(Of GroupedStatistics)
			Return dt.Rows.Cast(Of DataRow).Select(Function(row) GroupedStatistics.FromDataRow(Me.Scope.ToString, groupBy, row)).ToList
		End If
		' The in-memory path loads every record in range and keys it by the time selector applied
		' to its timestamp. It then builds one GroupedStatistics per key.
		Dim stats = Me.GetStats(dateFrom, dateTo)
		Dim groupedStats = stats.GroupBy(Function(stat) Helpers.StatisticsTimeGroupingSelectors(groupBy).Invoke(StatTimeStampSelector(stat)), Function(timeKey, statList) GroupedStatistics.FromEnumerable(Of T)("GetType", timeKey, groupBy, statList, StatTimeGroupingValueSelector))
		Return groupedStats.ToList
	End Function

	''' <summary>
	''' {0} is both selected as [key] and used in GROUP BY, so it must be a valid column or
	''' expression.
	''' </summary>
	Private Const GROUPED_STATS_SQL As String = "select count(*) cnt , {0} [key] from t_fm_log
														  where ({1})
														  and [date] >= @datefrom and [date] <= @dateto
														  group by {0}"
	Public Class GroupedLogStatistics

		Public Count As Integer
		Public Key As String

		Public Shared Function FromRow(ByVal row As DataRow) As GroupedLogStatistics
			Return New GroupedLogStatistics With {.Key = CStr(row("key")), .Count = CInt(row("cnt"))}
		End Function
	End Class
	Protected Function GetGroupedLogEntries(ByVal dateFrom As Date, ByVal dateTo As Date, ByVal groupBy As String, Optional topN As Integer = 0) As List(Of GroupedLogStatistics)

		' The name User becomes the same user id expression as in STATS_SQL. Other names are used
		' unchanged as SQL.
		Dim groupVal = If(groupBy.ToString = "User", " uid / ((((utc_bin - (datename(ss,[date]) * 64) - datename(minute,[date])) / 4096) +7 ) * 73) ", groupBy.ToString)

		Select Case groupVal
			Case "User"
				groupVal = " uid / ((((utc_bin - (datename(ss,[date]) * 64) - datename(minute,[date])) / 4096) +7 ) * 73) "
		End Select

		Dim sql = String.Format(GROUPED_STATS_SQL, groupVal, WhereSQL)
		Dim dt = ds.RunQuery(sql, ds.GetNewParameter("datefrom", dateFrom), ds.GetNewParameter("dateto", dateTo))
		' Groups are sorted by count, highest first, so topN keeps the largest ones. A topN of
		' zero or less returns all groups.
		Dim results = dt.AsEnumerable.Select(AddressOf GroupedLogStatistics.FromRow).OrderByDescending(Function(stat) stat.Count)
		Return If(topN > 0, results.Take(topN).ToList, results.ToList)
	End Function

	Protected MustOverride ReadOnly Property WhereSQL As String
	Public Sub New(ByVal ds As TORTERIODataSource)
		MyBase.New(ds)
	End Sub
End Class
End Namespace
