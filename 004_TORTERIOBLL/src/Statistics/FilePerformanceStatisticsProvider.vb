' Times two file operations on a test file and turns them into a weighted score. GetStats measures
' how long it takes to create a Helpers.TestFile and then to MD5-hash its contents. GetStatistics
' stores the two durations, and GetMetric combines them after scaling each by its own divisor.
Imports System.IO
Imports System.Security.Cryptography

Imports TORTERIO.XMLStructure

Namespace Statistics

	<Helpers.StatisticScopeAttribute(Helpers.StatisticsScope.FilePerformance)>
	Public Class FilePerformanceStatisticsProvider
		Inherits StatisticsCollector(Of FilePerformanceStatisticsProvider.FilePerformanceStatistics)

		Sub New(ds As TORTERIODataSource)
			MyBase.New(ds)

		End Sub

		Public Overrides Function GetStatistics() As FilePerformanceStatistics
			Dim stats = GetStats()
			Dim tRead = stats.Item1
			Dim tWrite = stats.Item2
			Dim ret As New FilePerformanceStatistics() With {.TimeRead = tRead, .TimeWrite = tWrite}
			Return ret
		End Function

		Private Function GetStats() As Tuple(Of TimeSpan, TimeSpan)
			' The watch starts before the TestFile is built, so the first interval covers its
			' creation with a size argument of 1000^3.
			Dim stopWatch As Stopwatch = Stopwatch.StartNew

			Dim readTime, writeTime As TimeSpan
			Dim path As String

			Using x As New Helpers.TestFile(Math.Pow(1000, 3))
				path = x.Path

				stopWatch.Stop()
				readTime = stopWatch.Elapsed
				stopWatch.Restart()

				Using md5Hash As MD5 = MD5.Create()
					Using stream As FileStream = File.OpenRead(x.Path)
						' The hash is discarded; computing it reads the whole file, and that
						' reading is the time measured here.
						Dim bytes = md5Hash.ComputeHash(stream)
					End Using
				End Using

				stopWatch.Stop()
				writeTime = stopWatch.Elapsed
			End Using

			' Item1 is the hashing time and Item2 the creation time. GetStatistics stores Item1 as
			' TimeRead and Item2 as TimeWrite.
			Return Tuple.Create(Of TimeSpan, TimeSpan)(writeTime, readTime)

		End Function

		Public Class FilePerformanceStatistics
			Inherits StatisticsDataSet

			Public Property TimeRead As TimeSpan
			Public ReadOnly Property TimeReadWeighted As Double
				Get
					Return TimeRead.TotalMilliseconds / 3000
				End Get
			End Property

			Public Property TimeWrite As TimeSpan
			Public ReadOnly Property TimeWriteWeighted As Double
				Get
					Return TimeWrite.TotalMilliseconds / 10000
				End Get
			End Property

			Public Overrides Function GetMetric() As Integer
				' The array holds one element, the sum, so the result is that sum times 100,
				' converted to Integer. For example, TimeRead of 1500 ms (0.5) and TimeWrite of
				' 5000 ms (0.5) give 100.
				Return Enumerable.Average(New Double() {TimeReadWeighted + TimeWriteWeighted}) * 100
			End Function

			Private Class ReferenceValues
				Public Const ReadTime As Integer = 3000
				Public Const WriteTime As Integer = 10000

			End Class
		End Class

	End Class

End Namespace
