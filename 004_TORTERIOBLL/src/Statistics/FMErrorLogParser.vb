' Turns error-log rows from t_fm_log into ErrorStatistics records and reuses the shared query and
' grouping logic of FMLogParser. WhereSQL keeps only rows with the two SUBAPP_NAME values.
' GetGroupedErrors passes its enum through to the base per-key count query.
Imports TORTERIO.XMLStructure

Namespace Statistics
<Helpers.StatisticScope(Helpers.StatisticsScope.ErrorLog)>
Public Class FMErrorLogParser
	Inherits FMLogParser(Of FMErrorLogParser.ErrorStatistics)
	Protected Overrides ReadOnly Property RowParser As Func(Of DataRow, ErrorStatistics) =
		Function(row)
			' Column names must match the aliases that STATS_SQL returns. DATE and UserID go
			' through CDate and CInt, so a null in either raises a cast error. FullMessage is left
			' unset by this mapper.
			Return New ErrorStatistics With {.CNAM = row("cnam").ToString, .IP = row("IP").ToString, .Location = row("CONTEXT").ToString, .Message = row("MSG").ToString, .TimeStamp = CDate(row("DATE")), .UserID = CInt(row("UserID"))}
		End Function

	Public Enum ErrorGrouping
		IP
		CNAM
		User
	End Enum

	Public Class ErrorStatistics
		Public CNAM As String
		Public IP As String
		Public UserID As Integer
		Public TimeStamp As Date
		Public Location As String
		Public Message As String
        Public FullMessage As String
	End Class
	Public Sub New(ByVal ds As TORTERIODataSource)
		MyBase.New(ds)
	End Sub
	Protected Overrides ReadOnly Property StatTimeStampSelector As Func(Of ErrorStatistics, Date) = Function(stats) stats.TimeStamp

	Protected Overrides ReadOnly Property StatTimeGroupingValueSelector As Func(Of ErrorStatistics, Double)
		Get
			Throw New NotImplementedException()
		End Get
	End Property

	Protected Overrides ReadOnly Property WhereSQL As String = "SUBAPP_NAME = 'Log Error Log' or SUBAPP_NAME =  'Log Error Show'"
	''' <summary>
	''' The enum name is sent as text. IP and CNAM are used directly as column names, and the base
	''' class replaces User with the computed user id expression.
	''' </summary>
	Public Overloads Function GetGroupedErrors(ByVal dateFrom As Date, ByVal dateTo As Date, ByVal groupBy As ErrorGrouping, Optional topN As Integer = 0) As List(Of GroupedLogStatistics)
		Return Me.GetGroupedLogEntries(dateFrom, dateTo, groupBy.ToString, topN)
	End Function

End Class
End Namespace
