' Reads report-view rows, those whose MSG matches 'Report Show', into ReportStatistics records
' giving client, user, time and report name. Querying and grouping come from FMLogParser.
' GetGroupedErrors only maps its enum to a grouping column.
Imports TORTERIO.XMLStructure

Namespace Statistics
<Helpers.StatisticScope(Helpers.StatisticsScope.ReportLog)>
Public Class ReportLogParser
	Inherits FMLogParser(Of ReportLogParser.ReportStatistics)

	Protected Overrides ReadOnly Property RowParser As Func(Of DataRow, ReportStatistics) =
		Function(row)
			' The report name comes from the Context column. DATE and UserID go through CDate and
			' CInt, so a null in either raises a cast error.
			Return New ReportStatistics With {.CNAM = row("cnam").ToString, .IP = row("IP").ToString, .TimeStamp = CDate(row("DATE")), .UserID = CInt(row("UserID")), .Report = row("Context").ToString}
		End Function


	Public Enum ReportGrouping
		IP
		CNAM
		User
		Report
	End Enum

	Public Class ReportStatistics
		Public CNAM As String
		Public IP As String
		Public UserID As Integer
		Public TimeStamp As DateTime
		Public Report As String
	End Class
	Public Sub New(ByVal ds As TORTERIODataSource)
		MyBase.New(ds)
	End Sub
	Protected Overrides ReadOnly Property StatTimeStampSelector As Func(Of ReportStatistics, Date) = Function(stats) stats.TimeStamp

	Protected Overrides ReadOnly Property StatTimeGroupingValueSelector As Func(Of ReportStatistics, Double)
		Get
			Throw New NotImplementedException()
		End Get
	End Property

	Protected Overrides ReadOnly Property WhereSQL As String = "MSG Like 'Report Show'"
	Public Overloads Function GetGroupedErrors(ByVal dateFrom As Date, ByVal dateTo As Date, ByVal groupBy As ReportGrouping, Optional topN As Integer = 0) As List(Of GroupedLogStatistics)
		Dim grouping As String
		Select Case groupBy
			Case ReportGrouping.Report
				grouping = "Context"
			Case Else
				' IP, CNAM and User pass through by name, and the base class replaces User with
				' the computed user id expression.
				grouping = groupBy.ToString
		End Select
		Return Me.GetGroupedLogEntries(dateFrom, dateTo, grouping, topN)
	End Function
End Class
End Namespace
