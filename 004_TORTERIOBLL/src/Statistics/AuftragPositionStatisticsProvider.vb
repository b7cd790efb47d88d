' Counts orders per Bereich, split into open, closed and deleted, with one pivot query whose rows
' are mapped to BereichStatistics entries. GetStatistics delegates to GetPositionen, which queries
' through the data source given to the base constructor and maps each row with ParseStatRow.
' GetMetric then adds up the per-Bereich totals.
Imports TORTERIO.XMLStructure

Namespace Statistics

	<Helpers.StatisticScopeAttribute(Helpers.StatisticsScope.AuftragPosition)>
	Public Class AuftragPositionStatisticsProvider
		Inherits StatisticsCollector(Of AuftragPositionStatisticsProvider.AuftragPositionStatistics)

		Sub New(ds As TORTERIODataSource)
			MyBase.New(ds)
		End Sub

		Public Overrides Function GetStatistics() As AuftragPositionStatistics
			Dim stats = GetPositionen()
			Return stats
		End Function

		Private Function GetPositionen() As AuftragPositionStatistics
			' Each row gets a code: the three closed flags summed as 0 or 1, plus 70 when the
			' status is 70. Only codes 1, 0 and 70 become columns, so a row with two flags set
			' (code 2) or status 70 with a flag set (code 71) is counted in none of them.
			Dim sql As String = "SELECT [Bereich] ,pvt.[1] closed ,pvt.[0] offen ,pvt.[70] deleted FROM (
								SELECT Bereich ,id ,CONVERT(int, ClosedState) + CONVERT(int, IsClosedBusiness) + CONVERT(int, IsClosedTechnically) + iif(stat.StatusNum = 70, 70, 0) closed	FROM atv_auftrag atv LEFT JOIN atv_status stat ON stat.StatusNum = atv.StatusNum) AS s
								PIVOT(count(id) FOR closed IN ([1], [0],[70])) AS pvt"

			Dim dt As DataTable = ds.RunQuery(sql)

			Dim list = dt.AsEnumerable().Select(AddressOf ParseStatRow).ToList

			Dim stat As New AuftragPositionStatistics With {.CountPerBereich = list}

			Return stat
		End Function

		Private Function ParseStatRow(row As DataRow) As AuftragPositionStatistics.BereichStatistics
			' A null Bereich is reported as 0.
			Dim b As Integer = FMCommon.CheckDBNull(Of Integer)(row.Item("bereich"), 0)
			Dim co As Integer = row.Item("offen")
			Dim cd As Integer = row.Item("deleted")
			Dim ca As Integer = row.Item("closed")

			' The total is the sum of the three columns, e.g. 5 open + 1 deleted + 4 closed = 10,
			' so rows with other codes are not in it.
			Dim c As Integer = co + cd + ca

			Dim stat As New AuftragPositionStatistics.BereichStatistics With {.Bereich = b,
				  .Count = c, .CountAbgeschlossen = ca, .CountGelöscht = cd, .CountOffen = co}

			Return stat
		End Function

		Public Class AuftragPositionStatistics
			Inherits StatisticsDataSet

			Public Property CountPerBereich As List(Of BereichStatistics)

			''' <summary>
			''' This is the total over all Bereiche; an empty list gives 0.
			''' </summary>
			Public Overrides Function GetMetric() As Integer
				Return Me.CountPerBereich.Sum(Function(stat) stat.Count)
			End Function

			Public Class BereichStatistics
				Public Property Bereich As Integer
				Public Property Count As Integer
				Public Property CountOffen As Integer
				Public Property CountAbgeschlossen As Integer
				Public Property CountGelöscht As Integer
			End Class

		End Class

	End Class

End Namespace
