' Gathers document counts. GetStats runs three separate reads in turn: the total rows in
' T_DOC_BIN, the rows of ixdoc grouped by category, and the data size of T_DOC_BIN. It packs the
' results into one DocumentStatistics. GetMetric sums the per-category counts, so it counts ixdoc
' rows rather than T_DOC_BIN rows.
Imports TORTERIO.XMLStructure

Namespace Statistics
<Helpers.StatisticScope(Helpers.StatisticsScope.Dokument)>
Public Class DokumentStatisticsProvider
	Inherits StatisticsCollector(Of DocumentStatistics)


	Public Sub New(ds As TORTERIODataSource)
		MyBase.New(ds)
	End Sub

	Public Overrides Function GetStatistics() As DocumentStatistics
		Dim docStats = GetStats()
		Return docStats

	End Function

	Private Function GetCategoryDocCount() As List(Of DocumentStatistics.KategorieStatistics)
		Dim query = "select Categories,count(*) count from ixdoc group by Categories"

		Dim dt = ds.RunQuery(query)

		' Empty category values are reported under the label "_" so they still appear with a
		' non-empty name.
		Dim listObjectStats = (From row In dt.AsEnumerable()
													 Select New DocumentStatistics.KategorieStatistics() With {
																				.Kategorie = If(row("categories").ToString() = "", "_", row("categories").ToString()),
																				 .Count = row("count")
														})

		Return listObjectStats.ToList()
	End Function

	Private Function GetDBDocCount() As Integer
		Dim query = "select count(*) count from T_DOC_BIN"

		Dim count = CInt(ds.GetValue(query))
		Return count
	End Function

	Private Function GetDBDocSize() As Integer
		Try
			Dim query = "sp_spaceused 'T_DOC_BIN'"

			Dim dt = ds.ExcecuteProcedureQuery("sp_spaceused", ds.GetNewParameter("objname", "T_DOC_BIN"))

			Dim row = dt.Rows(0)
			Dim sizeString = row("data").ToString()
			' The data column comes back as text such as "1024 KB"; dropping the last three
			' characters leaves 1024, the size in KB.
			Dim size = Integer.Parse(sizeString.Substring(0, sizeString.Length - 3))
			Return size
		Catch ex As Exception
			' Any failure here, including a missing row or unparsable text, is logged as a warning
			' and turned into -1, so the other document figures are still returned.
			LogHandler.LogWarn(GetType(DokumentStatisticsProvider), $"Konnte größe von T_DOC_BIN nicht abfragen: {ex}")
			Return -1
		End Try

	End Function

	Private Function GetStats() As DocumentStatistics
		Dim dbDocCount = GetDBDocCount()
		Dim categoryCounts = GetCategoryDocCount()
		Dim size_DOC_BIN = GetDBDocSize()

		Dim docStat As New DocumentStatistics() With {
			.CountDBDocument = dbDocCount,
			.CountPerCategory = categoryCounts,
			.Size_T_DOC_BIN = size_DOC_BIN
		}
		Return docStat

	End Function

	Public Class DocumentStatistics
		Inherits StatisticsDataSet

		Public Property CountDBDocument As Integer

		Public Property CountPerCategory As List(Of KategorieStatistics)

		Public Property Size_T_DOC_BIN As Integer

		Public Overrides Function GetMetric() As Integer
			Return CountPerCategory.Sum(Function(catCount) catCount.Count)
		End Function

		Public Class KategorieStatistics
			Public Kategorie As String
			Public Count As Integer
		End Class

	End Class


End Class
End Namespace
