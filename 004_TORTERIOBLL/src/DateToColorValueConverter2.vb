' Colours a single date-like value by comparing it with the current time and mapping it to a
' warning brush. Unlike the multi-value version, it does not check a second value.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Public Class DateToColorValueConverter2
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim dt As DateTime
        Dim backColour As SolidColorBrush = Nothing
        If value IsNot Nothing AndAlso IsDate(value) Then
            dt = value
            Dim tmpNow As DateTime = Now
            Dim span = dt - tmpNow
            ' A date 40 days ahead gives TotalDays of about 40, which fails the 21-day test and
            ' passes the 90-day one, so it gets LightGoldenrodYellow. Past dates get LightCoral.
            If span.TotalDays <= 0 Then
                backColour = Windows.Media.Brushes.LightCoral
            ElseIf span.TotalDays < 21 Then
                backColour = Windows.Media.Brushes.LightSalmon
            ElseIf span.TotalDays < 90 Then
                backColour = Windows.Media.Brushes.LightGoldenrodYellow
            End If
        End If
        If backColour Is Nothing Then
            ' This runs only when no date colour applies, and the comparison ignores case.
            If parameter IsNot Nothing AndAlso parameter.ToString.ToLower = "isselected" Then
                backColour = New SolidColorBrush With {.Color = Windows.Media.Color.FromArgb(255, 169, 253, 247)}
            End If
        End If
        Return backColour
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
