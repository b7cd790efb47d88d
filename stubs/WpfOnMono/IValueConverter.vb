' Stand-in for WPF under Mono: System.Windows.Data.IValueConverter as the converters implement it.
Namespace System.Windows.Data
    Public Interface IValueConverter
        Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object
        Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object
    End Interface
End Namespace
