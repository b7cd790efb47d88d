''' <summary>
''' Turns a project ID into its Projektname, caching each found name in a dictionary shared by all
''' instances until InvalidateCache clears it.
''' </summary>
Public Class ProjectIdToNameConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    Private Shared m_Project As New Dictionary(Of String, String)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ds As XMLStructure.TORTERIODataSource)
        MyBase.New(ds)
    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If Not IsDBNull(value) Then
            If m_Project.ContainsKey(value) Then Return m_Project(value)
            ' The lookup goes through FMProjektDigitaleBaustelle with Ds from the base class. When
            ' it finds nothing, or the value is DBNull, the raw ID is returned and no entry is
            ' made, so the next call queries again.
            Dim tb = FMProjektDigitaleBaustelle.GetProjectByID(Ds, value)
            If tb IsNot Nothing Then
                m_Project.Add(value, tb("Projektname").ToString)
                Return m_Project(value)
            End If
        End If
        Return value
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing '!!!! funktioniert nur wenn Lookup bidirektional
    End Function

    Public Overrides Sub InvalidateCache()
        m_Project.Clear()
    End Sub
End Class
