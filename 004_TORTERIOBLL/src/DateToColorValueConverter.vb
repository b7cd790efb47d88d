' Chooses a background brush for a multi-binding from how far a due date lies ahead of the current
' time. A fixed highlight brush is the fallback when the caller passes the parameter "isselected".
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Public Class DateToColorValueConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim dt As DateTime
        Dim backColour As SolidColorBrush = Nothing
        If values.Length = 2 AndAlso values(0) IsNot Nothing AndAlso IsDate(values(0)) Then
            dt = values(0)
            ' Colours apply only when the second bound value is not a DateTime, so a second date
            ' that is set leaves the row uncoloured.
            If Not TypeOf (values(1)) Is DateTime Then
                Dim tmpNow As DateTime = Now
                Dim span = dt - tmpNow
                ' The thresholds count days from now: 0 or less gives LightCoral, under 21 gives
                ' LightSalmon, under 90 gives LightGoldenrodYellow, and anything later gives none.
                ' A date 10 days ahead gives LightSalmon.
                If span.TotalDays <= 0 Then
                    backColour = Windows.Media.Brushes.LightCoral
                ElseIf span.TotalDays < 21 Then
                    backColour = Windows.Media.Brushes.LightSalmon
                ElseIf span.TotalDays < 90 Then
                    backColour = Windows.Media.Brushes.LightGoldenrodYellow
                End If

            End If
        End If
        If backColour Is Nothing Then
            If parameter IsNot Nothing AndAlso parameter.ToString.ToLower = "isselected" Then
                backColour = New SolidColorBrush With {.Color = Windows.Media.Color.FromArgb(255, 169, 253, 247)}
            End If
        End If
        Return backColour
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
