Namespace Statistics


    ''' <summary>
    ''' Out makes a provider of a derived payload usable wherever a provider of a base payload is
    ''' expected.
    ''' </summary>
    Public Interface IStatisticsProvider(Of Out TStats As IAdditionalStatisticsData)
        Function GetStatistics() As TStats

    End Interface

End Namespace
