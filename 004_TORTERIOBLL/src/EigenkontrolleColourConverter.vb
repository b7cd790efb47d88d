''' <summary>
''' Picks a hex colour string for one month cell of a data row, where the converter parameter is the
''' month number 1 to 12. The month becomes a short German name that selects two boolean columns:
''' "Ber" plus the name, and the name alone. The row's "Jahr" column places the cell in time, and
''' rows that are not DataRowView stay white.
''' </summary>
Public Class EigenkontrolleColourConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim backColour As String = "#FFFFFF"
        Dim MonatName As String = ""
        Select Case parameter
            Case 1
                MonatName = "Jan"
            Case 2
                MonatName = "Feb"
            Case 3
                MonatName = "Mar"
            Case 4
                MonatName = "Apr"
            Case 5
                MonatName = "Mai"
            Case 6
                MonatName = "Jun"
            Case 7
                MonatName = "Jul"
            Case 8
                MonatName = "Aug"
            Case 9
                MonatName = "Sep"
            Case 10
                MonatName = "Okt"
            Case 11
                MonatName = "Nov"
            Case 12
                MonatName = "Dez"
        End Select

        If value IsNot Nothing AndAlso TypeOf (value) Is DataRowView Then
            ' The cell is green when the Ber column is null or false, or when both columns are
            ' true.
            If Not IsDBNull(value("Ber" & MonatName)) AndAlso value("Ber" & MonatName) = True Then
                If IsDBNull(value(MonatName)) OrElse value(MonatName) <> True Then

                    ' The cell is red once the month lies in the past and yellow for the current
                    ' or a future month. With parameter 3 and Jahr equal to this year, May gives
                    ' red and March gives yellow.
                    If value("Jahr") < Now.Year OrElse (value("Jahr") = Now.Year AndAlso parameter < Now.Month) Then
                        backColour = "#FF0000"
                    Else
                        backColour = "#FFDD00"
                    End If
                Else
                    backColour = "#267F00"
                End If
            Else
                backColour = "#267F00"
            End If
        End If
        Return backColour
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

    Public Overrides Sub InvalidateCache()
        'nichts gecached => nichts zu tun
    End Sub
End Class
