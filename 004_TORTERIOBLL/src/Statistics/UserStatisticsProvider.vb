' Summarises users in ixuser per licence type and status. The query pivots status codes 10, 20 and
' 30 into aktiv, deaktiviert and gesperrt columns, giving one row per licence. GetStatistics runs
' it, ParseStats maps each row to a LizenzStatistics, and GetMetric sums their totals.
Imports TORTERIO.XMLStructure

Namespace Statistics
<Helpers.StatisticScope(Helpers.StatisticsScope.User)>
Public Class UserStatisticsProvider
	Inherits StatisticsCollector(Of UserStatisticsProvider.UserStatistics)

	Public Sub New(ds As TORTERIODataSource)
		MyBase.New(ds)
	End Sub

	Public Overrides Function GetStatistics() As UserStatistics
		Dim dtUserStats = GetUserStats()
		Dim listUserStats = ParseStats(dtUserStats)

		Return New UserStatistics() With {
				.LizensStatistics = listUserStats
				}
	End Function

	Private Function GetUserStats() As DataTable
		' Missing, empty and "Bitte wählen" licence types are all grouped as "Keine". Users whose
		' status is not 10, 20 or 30 are not counted in any column.
		Dim query = "Select pvt.lizenz
           	            , pvt.[10] aktiv
           	            , pvt.[20] deaktiviert
           	            , pvt.[30] gesperrt
                       FROM(
                        Select  id
           		            , [Status]
           		            , CASE isnull(LizenzType, '')
           			            WHEN ''
           				            THEN 'Keine'
           			            WHEN 'Bitte wählen'
           				            THEN 'Keine'
           			            Else LizenzType
                        End lizenz
           	            From ixuser
           	            ) AS s
                       PIVOT(count(id) FOR STATUS IN (
           			            [10]
           			            , [20]
           			            , [30]
           			            )) AS pvt"

		Return ds.RunQuery(query)
	End Function

	Private Function ParseStatRow(row As DataRow) As UserStatistics.LizenzStatistics
		' The names read here are the aliases aktiv, deaktiviert and gesperrt set in the query's
		' outer select, not the raw status codes.
		Dim lizenz = row("lizenz").ToString()

		Dim countAktiv = CType(row("aktiv"), Integer)
		Dim countDeaktiviert = CType(row("deaktiviert"), Integer)
		Dim countGesperrt = CType(row("gesperrt"), Integer)
		' Count is the sum of the three status columns; for example 4 aktiv, 1 deaktiviert and 2
		' gesperrt give 7.
		Dim countUser = countAktiv + countDeaktiviert + countGesperrt

		Dim statRow As New UserStatistics.LizenzStatistics() With {
			.CountAktiv = countAktiv,
			.CountDeaktiviert = countDeaktiviert,
			.CountGesperrt = countGesperrt,
			.Lizenz = lizenz,
			.Count = countUser
		}
		Return statRow
	End Function

	Private Function ParseStats(dt As DataTable) As List(Of UserStatistics.LizenzStatistics)
		Return (From row In dt Select ParseStatRow(row)).ToList()
	End Function

	Public Class UserStatistics
		Inherits StatisticsDataSet

		Public LizensStatistics As List(Of LizenzStatistics)

		Public Overrides Function GetMetric() As Integer
			Return LizensStatistics.Sum(Function(stat) stat.Count)
		End Function

		Public Class LizenzStatistics
			Public Lizenz As String
			Public CountAktiv As Integer
			Public CountDeaktiviert As Integer
			Public CountGesperrt As Integer
			Public Count As Integer
		End Class
	End Class
End Class
End Namespace
