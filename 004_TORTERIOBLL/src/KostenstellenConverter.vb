''' <summary>
''' Maps a cost centre ID to its Summary text, keeping each found text in a dictionary shared by all
''' instances until InvalidateCache clears it.
''' </summary>
Public Class KostenstellenConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter
    Implements IATVConverter

    Private Shared m_Kost As New Dictionary(Of String, String)

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If Not IsDBNull(value) Then
            If m_Kost.ContainsKey(value) Then Return m_Kost(value)
            ' DBNull values and IDs without a matching row are returned unchanged. A miss is not
            ' cached, so the same ID is looked up again on each call.
            Dim row As DataRow = FMKostenLayer.SelectKostenstelleByID(Ds, value)
            If row IsNot Nothing Then
                m_Kost.Add(value, row("Summary").ToString)
                Return m_Kost(value)
            End If
        End If
        Return value
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing '!!!! funktioniert nur wenn Lookup bidirektional
    End Function

    Public Overrides Sub InvalidateCache()
        m_Kost.Clear()
    End Sub
End Class
