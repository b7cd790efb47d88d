' Lets concrete providers compute typed additional statistics from a shared data source and wraps
' the result in a dataset. A subclass supplies GetStatistics. GetDataset then passes that method
' as a delegate to Helpers.GenerateDataset, together with the scope read from the subclass's
' StatisticScopeAttribute.
Imports System.Reflection
Imports TORTERIO.BLL.Statistics
Imports TORTERIO.XMLStructure

Namespace Statistics

    Public MustInherit Class StatisticsProvider(Of TStats As IAdditionalStatisticsData)
        Implements IStatisticsProvider(Of TStats)

        Public Property ds As TORTERIODataSource


        Public Sub New(ds As TORTERIODataSource)
            Me.ds = ds
        End Sub


        Public MustOverride Function GetStatistics() As TStats Implements IStatisticsProvider(Of TStats).GetStatistics


        Public Function GetDataset() As StatisticsDataSet(Of TStats)
            ' The scope attribute is looked up on the runtime subclass type, so each concrete
            ' provider declares its own scope.
            Return Helpers.GenerateDataset(Of TStats)(AddressOf Me.GetStatistics, Me.GetType().GetCustomAttribute(Of Helpers.StatisticScopeAttribute)().Scope)
        End Function

    End Class


    Public Class GenericAdditionalStatisticsData
        Implements IAdditionalStatisticsData
        Public Function GetMetric() As Integer Implements IAdditionalStatisticsData.GetMetric
            Throw New NotImplementedException
        End Function
    End Class

    ''' <summary>
    ''' Holds one statistics result with its scope, capture time, query duration, summary metric and
    ''' typed extra data.
    ''' </summary>
    Public Class StatisticsDataSet(Of TStats As IAdditionalStatisticsData)

        Public Property Scope As Helpers.StatisticsScope

        Public Property TimeStamp As DateTime

        Public Property QueryDuration As TimeSpan

        Public Property Metric As Integer

        Public Property AdditionalData As TStats

    End Class

End Namespace
