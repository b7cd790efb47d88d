''' <summary>
''' Resolves a lookup key to its display text through FMBegehung, caching each found text in a
''' dictionary shared by all instances until InvalidateCache clears it. The dictionary also serves
''' as the lock, so concurrent Convert calls read and fill it one at a time.
''' </summary>
Public Class LookupConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    Private Shared m_Lookup As New Dictionary(Of String, String)
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ds As XMLStructure.TORTERIODataSource)
        MyBase.New(ds)
    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        SyncLock m_Lookup
            ' DBNull or empty keys give Nothing, and returning from inside SyncLock still releases
            ' the lock.
            If Not IsDBNull(value) AndAlso value <> String.Empty Then
                If m_Lookup.ContainsKey(value) Then Return m_Lookup(value)
                If Ds IsNot Nothing Then
                    Dim tb As DataTable = FMBegehung.SelectLookupValue(Ds, value.ToString)
                    ' Only the first row's VALUE_STR is used. With no rows or no data source, the
                    ' fixed text "keine Daten gefunden" is returned and nothing is cached, so
                    ' later calls retry.
                    If tb IsNot Nothing AndAlso tb.Rows.Count > 0 Then
                        m_Lookup.Add(value, tb.Rows(0)("VALUE_STR").ToString)
                        Return m_Lookup(value)
                    Else
                        Return "keine Daten gefunden"
                    End If
                Else
                    Return "keine Daten gefunden"
                End If
            End If
            Return Nothing
        End SyncLock

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing '!!!! funktioniert nur wenn Lookup bidirektional
    End Function

    Public Overrides Sub InvalidateCache()
        m_Lookup.Clear()
    End Sub
End Class
