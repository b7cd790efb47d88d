' Counts the rows of t_items_area with and without an end date, using two scalar queries, and
' reports their sum as the metric.
Imports TORTERIO.XMLStructure

Namespace Statistics

	<Helpers.StatisticScopeAttribute(Helpers.StatisticsScope.T_ITEMS_AREA)>
	Public Class T_ITEMS_AREA_Provider
		Inherits StatisticsCollector(Of T_ITEMS_AREA_Provider.T_ITEMS_AREA_Statistics)

		Sub New(ds As TORTERIODataSource)
			MyBase.New(ds)
		End Sub

		Public Overrides Function GetStatistics() As T_ITEMS_AREA_Statistics
			Dim stats = GetStats()

			Return stats
		End Function

		Private Function GetStats() As T_ITEMS_AREA_Statistics
			'Anzahl aktive Bereichseinträge in [T_ITEMS_AREA]
			Dim sSQLa As String = "select count(*) from t_items_area where end_date is null"
			'Anfrage
			Dim iCountA = CInt(ds.GetValue(sSQLa))
			'Anfrage

			'Anzahl in_aktive Bereichseinträge in [T_ITEMS_AREA]
			Dim sSQLi As String = "select count(*) from t_items_area where end_date is not null"
			'Anfrage
			Dim iCountI = CInt(ds.GetValue(sSQLi))
			'Anfrage

			Dim stats As New T_ITEMS_AREA_Statistics With {.CountInAktiv = iCountI, .CountAktiv = iCountA}

			Return stats
		End Function

		Public Class T_ITEMS_AREA_Statistics
			Inherits StatisticsDataSet

			Public CountAktiv As Integer
			Public CountInAktiv As Integer

			Public Overrides Function GetMetric() As Integer
				' Active plus inactive gives all rows of the table, e.g. 120 + 30 = 150.
				Return CountAktiv + CountInAktiv
			End Function

		End Class
	End Class

End Namespace
