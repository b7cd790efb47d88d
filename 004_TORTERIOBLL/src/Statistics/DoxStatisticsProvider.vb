' Counts entries in torterio_dox.pidx per area, where the area is the first HID part returned by
' GetHIDPart. The query pivots state 10 into aktiv, state 30 into gelöscht and every other state
' into other, giving one row per area. Each row becomes a BereichStatistics, and GetMetric sums
' their Count values.
Imports TORTERIO.XMLStructure

Namespace Statistics
<Helpers.StatisticScope(Helpers.StatisticsScope.Dox)>
Public Class DoxStatisticsProvider
	Inherits StatisticsCollector(Of DoxStatistics)

	Public Sub New(ds As TORTERIODataSource)
		MyBase.New(ds)
	End Sub

	Public Overrides Function GetStatistics() As DoxStatistics
		Dim doxStats = GetStats()
		Return doxStats

	End Function

	Private Function GetStats() As DoxStatistics

		' The column names aktiv, gelöscht and other come from the pivot list and are read by name
		' in ParseStatRow, so renaming one means changing both places.
		Dim query = "Select *
								FROM(
								Select uid, TORTERIO_DOX.GetHIDPart(hid,0,1) bereich
									, Case STATE
										When 10
											Then 'aktiv'
										WHEN 30
											THEN 'gelöscht'
										Else 'other'
								End STATUS
								From torterio_dox.pidx
								) pidx
							  pivot(count(uid) FOR STATUS IN (
										aktiv
										, gelöscht
										, other
										)) AS pvt "

		Dim dt = ds.RunQuery(query)

		Dim listBereichStats = (From row In dt.AsEnumerable()
															Select ParseStatRow(row)).ToList()

		Dim doxStats As New DoxStatistics() With {
				.CountPerBereich = listBereichStats}
		Return doxStats
	End Function

	Private Function ParseStatRow(row As DataRow) As DoxStatistics.BereichStatistics
		Dim bereich = row("bereich").ToString()

		Dim countAktiv = CType(row("aktiv"), Integer)
		Dim countGelöscht = CType(row("gelöscht"), Integer)

		' Count adds only aktiv and gelöscht and the other pivot column is not read; with aktiv 5,
		' gelöscht 2 and other 1, Count is 7.
		Dim countDelOther = countAktiv + countGelöscht

		Dim stat As New DoxStatistics.BereichStatistics() With {
				.Bereich = bereich,
				.Count = countDelOther, ' Anzahl gesamt
				.CountAktiv = countAktiv,
				.CountGelöscht = countGelöscht
				}
		Return stat
	End Function

	Public Class DoxStatistics
		Inherits StatisticsDataSet

		Public CountPerBereich As List(Of BereichStatistics)

		Public Overrides Function GetMetric() As Integer
			Return CountPerBereich.Sum(Function(stat) stat.Count)
		End Function

		Public Class BereichStatistics

			Public Property Bereich As String
			Public Property Count As Integer
			Public Property CountAktiv As Integer
			Public Property CountGelöscht As Integer

		End Class

	End Class

End Class
End Namespace
