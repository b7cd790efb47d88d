' Builds a Google Maps query link at zoom 12 from a text value holding two comma-separated parts,
' such as coordinates.
Imports System.Globalization
Imports System.Windows.Data

Public Class LocationToGoogleMapsLinkConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            If TypeOf (value) Is String Then
                ' Extra parts are ignored. Text without a comma throws on tmp(1), which is caught
                ' below, so an empty string results.
                Dim tmp = value.ToString.Split(",")
                Return "https://www.google.com/maps?z=12&q=" & tmp(0) & "," & tmp(1)
            End If
        Catch ex As Exception

        End Try
        Return String.Empty
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return String.Empty
    End Function
End Class
