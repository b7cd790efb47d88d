' Builds min, max and average summaries for one time bucket of a named statistic, from a database
' row, from any sequence with a value selector, or from a LINQ group of SimpleStat values keyed by
' bucket number. GroupingType tells whether Grouping holds a weekday or an hour.
Imports System

Namespace Statistics
Public Class GroupedStatistics
    Public Name As String
    Public GroupingType As StatisticsTimeGrouping
    Public Grouping As Integer

    Public Maximum As Double
    Public Minimum As Double
    Public Average As Double


    ''' <summary>
    ''' The row must carry max, min, avg and grouping columns; each Object is converted implicitly
    ''' to Double or Integer, so a DBNull or non-numeric value throws on conversion.
    ''' </summary>
    Public Shared Function FromDataRow(name As String, groupingtype As StatisticsTimeGrouping, row As DataRow) As GroupedStatistics
        Return New GroupedStatistics With {
            .Name = name,
            .GroupingType = groupingtype,
            .Maximum = row("max"),
            .Minimum = row("min"),
            .Average = row("avg"),
            .Grouping = row("grouping")
        }
    End Function

    ''' <summary>
    ''' Enumerates stats three times, once per aggregate; an empty sequence makes Max throw
    ''' InvalidOperationException.
    ''' </summary>
    Public Shared Function FromEnumerable(Of T)(name As String,
                                                grouping As Integer,
                                                groupingtype As StatisticsTimeGrouping,
                                                stats As IEnumerable(Of T),
                                                valueSelector As Func(Of T, Double)) As GroupedStatistics
        Return New GroupedStatistics With {
            .Name = name,
            .Grouping = grouping,
            .GroupingType = groupingtype,
            .Maximum = stats.Max(valueSelector),
            .Minimum = stats.Min(valueSelector),
            .Average = stats.Average(valueSelector)
        }
    End Function

    ''' <summary>
    ''' The group key becomes Grouping, e.g. 3 for Wednesday when the values were grouped with the
    ''' DayOfWeek selector.
    ''' </summary>
    Public Shared Function FromStatGroupings(propertyName As String, grouping As IGrouping(Of Integer, SimpleStat), groupingType As StatisticsTimeGrouping) As GroupedStatistics
        Dim retVal As New GroupedStatistics With {
            .Name = propertyName,
            .Grouping = grouping.Key,
            .GroupingType = groupingType
        }

        'Helper-Selector-Expression
        Dim selector As [Func](Of SimpleStat, Double) = Function(stat) stat.Value

        retVal.Minimum = grouping.Min(selector)
        retVal.Maximum = grouping.Max(selector)
        retVal.Average = grouping.Average(selector)

        Return retVal
    End Function
End Class



End Namespace
