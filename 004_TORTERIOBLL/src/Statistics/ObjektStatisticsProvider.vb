' Counts objects in T_OBJEKT by the same pattern. Each row is labelled aktiv when aufgelassendatum
' is NULL and aufgelassen otherwise, and the pivot returns both counts in one row. GetStats reads
' that row into ObjektCountStatistics, whose GetMetric adds the two counts.
Imports TORTERIO.XMLStructure

Namespace Statistics
<Helpers.StatisticScope(Helpers.StatisticsScope.Objekt)>
Public Class ObjektStatisticsProvider
	Inherits StatisticsCollector(Of ObjektStatisticsProvider.ObjektCountStatistics)

	Public Sub New(ds As TORTERIODataSource)
		MyBase.New(ds)
	End Sub

	Public Overrides Function GetStatistics() As ObjektCountStatistics
		Dim objStats = GetStats()
		Return objStats
	End Function

	Private Function GetStats() As ObjektCountStatistics

		' The combined liegid + [objid] expression serves only as the counted column; the pivot's
		' count skips any row where it evaluates to NULL.
		Dim query = "Select *
								FROM (
								Select liegid + [objid] id
									, iif(aufgelassendatum IS NULL, 'aktiv', 'aufgelassen') STATE
								From T_OBJEKT
								) obj
								PIVOT(count(id) FOR STATE IN (
										aktiv
										, aufgelassen
										)) pvt "

		Dim dt = ds.RunQuery(query)

		Dim dr = dt.Rows(0)

		Dim countAktiv = CType(dr("aktiv"), Integer)
		Dim countAufgelassen = CType(dr("aufgelassen"), Integer)

		Dim objStats As New ObjektStatisticsProvider.ObjektCountStatistics() With {
				.CountAktiv = countAktiv,
				.CountAufgelassen = countAufgelassen
			}

		Return objStats
	End Function

	Public Class ObjektCountStatistics
		Inherits StatisticsDataSet

		Public Property CountAktiv As Integer
		Public Property CountAufgelassen As Integer

		Public Overrides Function GetMetric() As Integer
			Return CountAktiv + CountAufgelassen
		End Function

	End Class
End Class
End Namespace
