Namespace Statistics
    ''' <summary>
    ''' marks objects as "Additional" Data
    ''' </summary>
    Public Interface IAdditionalStatisticsData
        ''' <summary>
        ''' Returns the integer figure that sums up this payload.
        ''' </summary>
        Function GetMetric() As Integer
    End Interface
End Namespace
