''' <summary>
''' Marks the converters whose cached texts come from the work orders, so that
''' DataConverterBase.InvalidateAllAtvCache empties only their caches.
''' </summary>
Public Interface IATVConverter
End Interface

''' <summary>
''' Room id to room name (door number, else room book number, else the id), cached per id in a
''' Shared dictionary like LiegConverter and ObjConverter.
''' </summary>
Public Class RaumConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    Shared m_Cache As New Dictionary(Of String, String)

    Public Sub New()
    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.Convert
        SyncLock m_Cache
            If TypeOf value Is String AndAlso CStr(value) <> String.Empty Then
                Dim rkvId As String = CStr(value)
                Try
                    If Not m_Cache.ContainsKey(rkvId) Then m_Cache.Add(rkvId, FMRKVLayer.GetRoomName(Ds, rkvId, True, rkvId))
                    Return m_Cache(rkvId)
                Catch ex As Exception
                    Return value
                End Try
            End If
            Return String.Empty
        End SyncLock
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

    Public Overrides Sub InvalidateCache()
        m_Cache.Clear()
    End Sub
End Class

''' <summary>
''' HID of a DOX element to its full name (TORTERIO_DOX.GetFullElementName), cached per HID.
''' </summary>
Public Class HIDToFullnameConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    Shared m_Cache As New Dictionary(Of String, String)

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.Convert
        SyncLock m_Cache
            If value Is Nothing OrElse IsDBNull(value) OrElse value.ToString = String.Empty Then Return String.Empty
            Dim hid As String = value.ToString
            If Not m_Cache.ContainsKey(hid) Then
                Dim name = Ds.GetValue("SELECT TORTERIO_DOX.GetFullElementName(@hid, ' - ', 0)", Ds.GetNewParameter("@hid", hid))
                m_Cache.Add(hid, If(name Is Nothing OrElse IsDBNull(name), hid, name.ToString))
            End If
            Return m_Cache(hid)
        End SyncLock
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

    Public Overrides Sub InvalidateCache()
        m_Cache.Clear()
    End Sub
End Class
