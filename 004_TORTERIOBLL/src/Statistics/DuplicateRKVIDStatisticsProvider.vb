' Finds RKV_IDs that have more than one active row (END_DATE null) in rkv.T_ITEMS_AREA. For each
' such ID it reports how many active rows exist and lists their DWG_NAMEs. GetStats runs the
' query, ParseStatTable groups the rows by ID, and ParseStatGrouping builds one DuplicateRKVID per
' group.
Imports TORTERIO.XMLStructure

Namespace Statistics

	<Helpers.StatisticScopeAttribute(Helpers.StatisticsScope.DuplicateRKVIDs)>
	Public Class DuplicateRKVIDStatisticsProvider
		Inherits StatisticsCollector(Of DuplicateRKVIDStatisticsProvider.DuplicateRKVIDsStatistics)

		Sub New(ds As TORTERIODataSource)
			MyBase.New(ds)
		End Sub

		Public Overrides Function GetStatistics() As DuplicateRKVIDsStatistics
			Dim stats = GetStats()
			Return stats
		End Function

		Private Function GetStats() As DuplicateRKVIDsStatistics
			' The outer query returns every active row of a duplicated ID, sorted by ID and then
			' by drawing name. Inactive rows neither count toward a duplicate nor appear in the
			' result.
			Dim sSQL As String = "select * from rkv.T_ITEMS_AREA
								where  END_DATE is null and RKV_ID in (
								select RKV_ID cnt from rkv.T_ITEMS_AREA
								where END_DATE is null
								group by RKV_ID
								having count(*) > 1
								)
								order by RKV_ID,DWG_NAME"

			'Anfrage
			Dim dt = ds.RunQuery(sSQL)
			'Anfrage

			Dim list = ParseStatTable(dt)

			Dim stats As New DuplicateRKVIDsStatistics With {.DuplicateRKVIDs = list}

			Return stats
		End Function

		Private Function ParseStatGrouping(grouping As IGrouping(Of String, DataRow)) As DuplicateRKVIDsStatistics.DuplicateRKVID
			Dim rkvID = grouping.Key
			Dim iCount = grouping.Count
			' The names keep the query's order, because GroupBy keeps rows in source order within
			' each group.
			Dim lsDWGNames = grouping.Select(Function(row) row.Item("dwg_name").ToString).ToList

			Dim stat As New DuplicateRKVIDsStatistics.DuplicateRKVID() With {.Occurences = iCount, .RKVID = rkvID, .DWGNames = lsDWGNames}

			Return stat
		End Function

		Private Function ParseStatTable(dt As DataTable) As List(Of DuplicateRKVIDsStatistics.DuplicateRKVID)
			' The key is the ID's string form, so every group holds at least two rows.
			Dim groupingResult As IEnumerable(Of IGrouping(Of String, DataRow)) = dt.AsEnumerable.GroupBy(Function(row) row.Item("rkv_id").ToString)
			Dim statList = groupingResult.Select(AddressOf ParseStatGrouping)
			Return statList.ToList
		End Function

		Public Class DuplicateRKVIDsStatistics
			Inherits StatisticsDataSet

			Public DuplicateRKVIDs As List(Of DuplicateRKVID)

			Public Overrides Function GetMetric() As Integer
				' This counts distinct IDs, not rows: ID A with 3 active rows and ID B with 2 give
				' 2.
				Return Me.DuplicateRKVIDs.Count
			End Function

			Public Class DuplicateRKVID
				Public RKVID As String
				Public Occurences As Integer
				Public DWGNames As List(Of String)
			End Class

		End Class

	End Class

End Namespace
