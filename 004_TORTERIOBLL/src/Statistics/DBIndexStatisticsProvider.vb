' Reads index fragmentation for one database from SQL Server's index statistics and turns each row
' into an IndexStatistic. Only named indexes with fragmentation above zero are kept. GetStatistics
' runs the query through GetStats and ParseStatGrouping. GetMetric reports the mean fragmentation
' as a whole number.
Imports TORTERIO.XMLStructure

Namespace Statistics

	<Helpers.StatisticScopeAttribute(Helpers.StatisticsScope.DatabaseIndex)>
	Public Class DBIndexStatisticsProvider
		Inherits StatisticsCollector(Of DBIndexStatisticsProvider.DBIndexStatistics)

		''' <summary>
		''' Rows come back in ascending order of fragmentation, and the table is written as
		''' [schema].[object].
		''' </summary>
		Const INDEX_FRAGMENTATION_SQL = "SELECT i.[name] indexname,concat('[',sch.name,'].[',o.name,']') objectname,s.avg_fragmentation_in_percent fragmentation
																FROM   sys.dm_db_index_physical_stats (DB_ID('ISHFM_VELDALIX'), NULL, NULL, NULL, NULL) AS s
																INNER JOIN sys.indexes AS i ON s.object_id = i.object_id AND s.index_id = i.index_id
																INNER JOIN sys.objects AS o ON i.object_id = o.object_id
																INNER JOIN sys.schemas AS sch ON o.schema_id=sch.schema_id
																WHERE (s.avg_fragmentation_in_percent > 0 ) and i.name is not null
																order by s.avg_fragmentation_in_percent
"

		Sub New(ds As TORTERIODataSource)
			MyBase.New(ds)
		End Sub

		Public Overrides Function GetStatistics() As DBIndexStatistics
			Dim stats = GetStats()
			Return stats
		End Function

		Private Function GetStats() As DBIndexStatistics
			Dim dt = ds.RunQuery(INDEX_FRAGMENTATION_SQL)

			Dim list = dt.AsEnumerable.Select(AddressOf ParseStatGrouping).ToList

			Dim stat As New DBIndexStatistics() With {.Indices = list}

			Return stat
		End Function

		Private Function ParseStatGrouping(row As DataRow) As DBIndexStatistics.IndexStatistic
			Dim sName = row.Item("indexname").ToString
			Dim sTable = row.Item("objectname").ToString
			' The value is a percentage, converted implicitly from the column value to Double.
			Dim iFragmentierung As Double = row.Item("fragmentation")

			Dim stat As New DBIndexStatistics.IndexStatistic() With {.Fragmentation = iFragmentierung, .Name = sName, .Table = sTable}
			Return stat
		End Function

		Public Class DBIndexStatistics
			Inherits StatisticsDataSet

			Public Indices As List(Of IndexStatistic)

			Public Class IndexStatistic
				Public Fragmentation As Double
				Public Name As String
				Public Table As String
			End Class

			Public Overrides Function GetMetric() As Integer
				' Average throws when Indices is empty, which happens if no index has
				' fragmentation above zero. The Double is then converted to Integer with halves
				' rounded to the even number, e.g. 12.5 becomes 12 and 13.5 becomes 14.
				Dim avg = Indices.Average(Function(stat) stat.Fragmentation)
				Return avg
			End Function

		End Class

	End Class

End Namespace
