' Reads login rows, those whose MSG matches 'Login', into ReportStatistics records with client,
' user, version and application fields. Querying and grouping come from FMLogParser.
' GetGroupedErrors translates its own enum into column expressions for the base grouping query.
Imports TORTERIO.XMLStructure

Namespace Statistics
<Helpers.StatisticScope(Helpers.StatisticsScope.LoginLog)>
Public Class LoginLogParser
	Inherits FMLogParser(Of LoginLogParser.ReportStatistics)
	Protected Overrides ReadOnly Property RowParser As Func(Of DataRow, ReportStatistics) =
		Function(row)
			' Context_Info becomes VersionString and App_Name becomes App. DATE and UserID go
			' through CDate and CInt, so a null in either raises a cast error.
			Return New ReportStatistics With {.CNAM = row("cnam").ToString, .IP = row("IP").ToString, .TimeStamp = CDate(row("DATE")), .UserID = CInt(row("UserID")), .VersionString = row("Context_Info").ToString, .App = row("App_Name").ToString}
		End Function

	Public Enum LoginGrouping
		IP
		CNAM
		User
		VersionString
		App
	End Enum

	Public Class ReportStatistics
		Public CNAM As String
		Public IP As String
		Public UserID As Integer
		Public TimeStamp As DateTime
		Public VersionString As String
		Public App As String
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

	Protected Overrides ReadOnly Property WhereSQL As String = "MSG Like 'Login'"
	Public Overloads Function GetGroupedErrors(ByVal dateFrom As Date, ByVal dateTo As Date, ByVal groupBy As LoginGrouping, Optional topN As Integer = 0) As List(Of GroupedLogStatistics)
		Dim grouping As String
		Select Case groupBy
			Case LoginGrouping.VersionString
				' Context_Info is converted to nvarchar(max) before grouping, so the key comes
				' back as text for CStr in FromRow.
				grouping = "convert(nvarchar(max),Context_Info)"
			Case LoginGrouping.App
				grouping = "App_Name"
			Case Else
				' IP, CNAM and User pass through by name, and the base class swaps User for the
				' computed user id expression.
				grouping = groupBy.ToString
		End Select

		Return Me.GetGroupedLogEntries(dateFrom, dateTo, grouping, topN)
	End Function

End Class
End Namespace
