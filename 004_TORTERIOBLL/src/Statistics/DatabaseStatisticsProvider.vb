' Collects database size figures. GetStatistics gathers per-table sizes through a server-side
' query, maps each result row into a TableStat, reads the overall database size from sp_spaceused,
' and bundles both into one DatabaseStatistics. All queries go through the data source handed to
' the base collector. GetMetric reports how many tables were listed.
Imports TORTERIO.XMLStructure

Namespace Statistics
<Helpers.StatisticScope(Helpers.StatisticsScope.DatabaseSize)>
Public Class DatabaseStatisticsProvider
	Inherits StatisticsCollector(Of DatabaseStatistics)

	Public Sub New(ds As TORTERIODataSource)
		MyBase.New(ds)
	End Sub

	Public Overrides Function GetStatistics() As DatabaseStatistics

		Dim dtSizes = getTableStats()
		Dim statList = ParseStats(dtSizes)
		Dim dbSize = GetDBSize()

		Return New DatabaseStatistics() With {
			.DBSize = dbSize,
			.SizesTables = statList}
	End Function

	Private Function GetDBSize() As Integer

		Dim proc = "sp_spaceused"

		Dim dsDbSize = ds.ExcecuteProcedureQuerySet(proc)
		Dim dtDbSize = dsDbSize.Tables(0)

		Dim sizeString As String = dtDbSize.Rows(0)("database_size").ToString()
		' sp_spaceused returns database_size as text with a three-character unit suffix, e.g.
		' "250.50 MB". Cutting the suffix leaves "250.50", which is parsed with invariant culture
		' so the dot is the decimal separator; multiplied by 1000 it gives 250500.
		Dim size = Double.Parse(sizeString.Substring(0, sizeString.Length - 3), System.Globalization.CultureInfo.InvariantCulture) * 1000

		Return CInt(size)
	End Function

	Private Function GetTableStats() As DataTable
		' sp_spaceused run per table returns every size as text such as "1024 KB". LEFT(..., LEN -
		' 3) drops the suffix so each value can be cast to INT, and rows come back with the
		' largest reserved size first.
		Dim query = "Declare @tmpTableSizes TABLE
								(
									 tableName    VARCHAR(100),
									 numberofRows VARCHAR(100),
									 reservedSize VARCHAR(50),
									 dataSize     VARCHAR(50),
												indexSize    VARCHAR(50),
									 unusedSize   VARCHAR(50)
								)

								INSERT @tmpTableSizes
									 EXEC sp_MSforeachtable @command1=""EXEC sp_spaceused '?'""

								SELECT
									 tableName,
									 CAST(numberofRows AS INT)                              'numberOfRows',
									 CAST(LEFT(reservedSize, LEN(reservedSize) - 3) AS INT) 'reservedSizeKB',
									 CAST(LEFT(dataSize, LEN(dataSize) - 3) AS INT)         'dataSizeKB',
												CAST(Left(indexSize, Len(indexSize) - 3) As INT)       'indexSizeKB',
												CAST(LEFT(unusedSize, LEN(unusedSize) - 3) AS INT)     'unusedSizeKB'
									 FROM
										  @tmpTableSizes
									 ORDER BY
										  [reservedSizeKB] DESC"

		Return ds.RunQuery(query)
	End Function

	''' <summary>
	''' Only the table name, row count and data size are kept; the reserved, index and unused size
	''' columns are not read.
	''' </summary>
	Private Function ParseStatRow(row As DataRow) As DatabaseStatistics.TableStat
		Dim tableName = row("tableName").ToString()
		Dim numberRows = CType(row("numberOfRows"), Integer)
		Dim dataSize = CType(row("dataSizeKB"), Integer)

		Dim rowStat As New DatabaseStatistics.TableStat() With {
			.CountRows = numberRows,
			.DataSize = dataSize,
			.Name = tableName
			}
		Return rowStat
	End Function

	Private Function ParseStats(dt As DataTable) As List(Of DatabaseStatistics.TableStat)
		Return (From row In dt Select ParseStatRow(row)).ToList()
	End Function

	Public Class DatabaseStatistics
		Inherits StatisticsDataSet

		Public DBSize As Integer
		Public SizesTables As List(Of TableStat)

		Public Overrides Function GetMetric() As Integer
			Return SizesTables.Count()
		End Function

		Public Class TableStat

			Public CountRows As Integer
			Public DataSize As Integer
			Public Name As String

		End Class
	End Class
End Class
End Namespace
