' Turns an order key into its cost total for WPF bindings, using one table shared by all
' instances. The table is loaded through FMAuftragsverwaltung on the first Convert and kept until
' ClearCache drops it.
Imports System.Globalization

Public Class AuftragKostensummeConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter
    Implements IATVConverter

    Private Shared m_Kosten As Dictionary(Of Integer, Decimal)

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If m_Kosten Is Nothing Then
            m_Kosten = FMAuftragsverwaltung.GetAuftragskostensummen(Ds)
        End If
        ' A key without an entry gives 0, because FirstOrDefault returns the default pair and its
        ' Value is zero.
        Return m_Kosten.FirstOrDefault(Function(pair) pair.Key = value).Value
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing

    End Function

    Public Shared Sub ClearCache()
        m_Kosten = Nothing
    End Sub
End Class
