' Counts properties in T_LIEGENSCHAFT as active or abandoned. The query labels each row by whether
' aufgelassen is NULL and pivots the labels into two count columns. GetStats reads the result into
' LiegenschaftCountStatistics, whose GetMetric adds both counts.
Imports TORTERIO.XMLStructure

Namespace Statistics
<Helpers.StatisticScope(Helpers.StatisticsScope.Liegenschaft)>
Public Class LiegenschaftStatisticsProvider
	Inherits StatisticsCollector(Of LiegenschaftStatisticsProvider.LiegenschaftCountStatistics)

	Public Sub New(ds As TORTERIODataSource)
		MyBase.New(ds)
	End Sub

	Public Overrides Function GetStatistics() As LiegenschaftCountStatistics
		Dim liegStats = GetStats()

		Return liegStats
	End Function

	Private Function GetStats() As LiegenschaftCountStatistics

		Dim query = "Select *
								FROM(
									Select liegid
										, iif(aufgelassen Is NULL, 'aktiv', 'aufgelassen') STATE
									From T_LIEGENSCHAFT
									) lieg
								PIVOT(count(liegid) FOR STATE IN (
											aktiv
											, aufgelassen
											)) pvt "

		Dim dt = ds.RunQuery(query)

		' With no other column left to group by, the pivot yields a single row, so only Rows(0) is
		' read. Any row with a non-NULL aufgelassen value is counted as aufgelassen.
		Dim dr = dt.Rows(0)

		Dim countAktiv = CType(dr("aktiv"), Integer)
		Dim countAufgelassen = CType(dr("aufgelassen"), Integer)

		Dim liegStats As New LiegenschaftStatisticsProvider.LiegenschaftCountStatistics() With {
				.CountAktiv = countAktiv,
				.CountAufgelassen = countAufgelassen
			}

		Return liegStats
	End Function

	Public Class LiegenschaftCountStatistics
		Inherits StatisticsDataSet

		Public Property CountAktiv As Integer
		Public Property CountAufgelassen As Integer

		Public Overrides Function GetMetric() As Integer
			Return CountAktiv + CountAufgelassen
		End Function
	End Class
End Class
End Namespace
