' Turns bound values into display text, brushes, image paths and mail links for WPF data bindings,
' with each class implementing IValueConverter. Convert does the work, and ConvertBack returns
' Nothing or, in the two Boolean converters, negates the value. Several converters look up codes
' or IDs through business-layer calls against the Ds data source and store the answers in Shared
' dictionaries, so all instances of a class read and fill one cache until InvalidateCache clears
' it. RaumIDToStandortConverter builds on LiegConverter, ObjConverter and RaumConverter: it cuts
' one ID string into prefixes and joins their results with a separator.
Imports System.Windows.Data
Imports System.Globalization
Imports TORTERIO.XMLStructure

Public Class SearchProviderNameConverter
    Inherits DataConverterBase
    Implements IValueConverter

    ''' <summary>
    ''' Looks up a search provider by the bound name and shows its DisplayName; an unknown name is
    ''' returned unchanged, so the binding still shows the raw name.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim s As TORTERIO.Search.ISearchProvider = FMStartPage.GetProviderByName(CStr(value))
        If Not s Is Nothing Then
            Return s.DisplayName
        End If
        Return value
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

    ''' <summary>
    ''' Left empty because this converter keeps no cache of its own.
    ''' </summary>
    Public Overrides Sub InvalidateCache()

    End Sub

End Class


Public Class DateStringConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.Convert
        If TypeOf value Is DateTime Then
            ' In Visual Basic a Nothing parameter compares equal to String.Empty, so a missing
            ' ConverterParameter also takes the default format.
            If Not parameter = String.Empty Then
                Return CDate(value).ToString(parameter)
            Else
                ' Default format: two-digit day, two-digit month and four-digit year, separated by
                ' dots.
                Return CDate(value).ToString("dd.MM.yyyy")
            End If
        End If
        ' Any value that is not a DateTime, including DBNull, gives Nothing, so the bound target
        ' shows nothing.
        Return Nothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

End Class

Public Class StatusImageConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.Convert

        ' Only the status codes 10, 20 and 70 map to an image path. Any other non-null value falls
        ' out of the Select and the function returns its default Nothing.
        If Not value Is Nothing Then
            Select Case value
                Case 10
                    ' Relative paths are returned as strings, and the binding target resolves
                    ' them.
                    Return "..\Resources\Plus.png"
                Case 20
                    Return "..\Resources\Fertig.png"
                Case 70
                    Return "..\Resources\Delete.png"
            End Select
        Else
            Return Nothing
        End If
    End Function
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

End Class


Public Class StatusColorConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.Convert

        ' Code 80 takes priority over the parameter and always gives the solid brush. For other
        ' values the parameter picks the style: "List" gives Transparent, "Block" gives a
        ' gradient, and anything else falls through to Transparent.
        If Not value Is Nothing Then
            Select Case value
                Case 80
                    ' The hex strings are converted to Byte by Visual Basic's implicit conversion
                    ' before FromArgb gets the alpha, red, green and blue channels.
                    Return New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb("&H88", "&HFF", "&HF1", "&H12"))
            End Select
            If parameter = "List" Then
                Return System.Windows.Media.Brushes.Transparent
            Else
                If parameter = "Block" Then
                    ' An angle of 0.0 makes the gradient run horizontally from the first color to
                    ' the second.
                    Return New System.Windows.Media.LinearGradientBrush(
                        System.Windows.Media.Color.FromArgb("&HFF", "&HB9", "&HF0", "&HEE"),
                        System.Windows.Media.Color.FromArgb("&HFF", "&HC7", "&HFC", "&HF7"), 0.0)
                End If
            End If
        End If
        Return System.Windows.Media.Brushes.Transparent
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

End Class


Public Class AuftragStatusColorConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter
    Implements IATVConverter

    ''' <summary>
    ''' Shared, so one status-to-brush map serves every instance and is not thread-synchronized
    ''' here.
    ''' </summary>
    Shared m_States As New Dictionary(Of Integer, System.Windows.Media.SolidColorBrush)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Hands the data source to the base class, so Ds is available for the status color lookup.
    ''' </summary>
    Public Sub New(ByVal ds As TORTERIODataSource)
        MyBase.New(ds)
    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.Convert

        Dim retVal As System.Windows.Media.SolidColorBrush = System.Windows.Media.Brushes.Transparent
        Try
            ' Only boxed Integer values are looked up. DBNull, strings and other types keep the
            ' Transparent default.
            If Not IsDBNull(value) AndAlso TypeOf value Is Integer Then
                If (m_States.ContainsKey(value)) Then
                    retVal = m_States.Item(value)
                Else
                    Dim colorStr As String = FMAuftragsverwaltung.GetStatusColorByNum(Ds, value)
                    Try
                        Dim c As System.Windows.Media.Color

                        ' If the stored color string cannot be parsed, the inner Catch leaves
                        ' retVal as Transparent. That Transparent brush is then cached too, so the
                        ' lookup is not retried until InvalidateCache runs.
                        c = System.Windows.Media.ColorConverter.ConvertFromString(colorStr)
                        retVal = New System.Windows.Media.SolidColorBrush(c)
                    Catch ex As Exception
                    End Try
                    m_States.Add(value, retVal)
                End If
            End If
        Catch ex As Exception
            ' Errors from the lookup or from Add (for example a key added in between) are logged,
            ' and the binding still gets a brush.
            LogHandler.LogError(GetType(AuftragStatusColorConverter), "Error convert state color.", ex)
        End Try
        Return retVal
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

    Public Overrides Sub InvalidateCache()
        ' Clears the Shared map for every instance, so the next Convert reloads each status color
        ' from the data source.
        m_States.Clear()
    End Sub
End Class

Public Class AuftragToToolTipConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.Convert

        Dim retVal As String = Nothing
        ' Reads the ID and HasSubOrders columns of a DataRowView row. Any other value type, or a
        ' row with a DBNull ID, gives Nothing, so no tooltip is shown.
        If value IsNot Nothing AndAlso TypeOf (value) Is DataRowView AndAlso Not IsDBNull(value("ID")) Then
            If Not IsDBNull(value("HasSubOrders")) Then
                ' Runs a query for each tooltip request with the row's ID and no caching, so it is
                ' not free.
                Dim dt As DataTable = FMAuftragsverwaltung.GetAuftraege(Ds, value("ID"), False, String.Empty, String.Empty, False, 0)
                If dt.Rows.Count > 0 Then
                    ' Example: two sub-rows with short titles A and B give the header, then A and
                    ' B, each on its own line.
                    retVal = "SubAuftraege:" & vbNewLine
                    For Each dr As DataRow In dt.Rows
                        retVal &= dr("Kurztitel") & vbNewLine
                    Next
                    ' TrimEnd with a char array removes every trailing CR and LF character, which
                    ' drops the newline after the last title. An empty result table leaves retVal
                    ' as Nothing.
                    retVal = retVal.TrimEnd(vbNewLine.ToCharArray)
                End If
            End If
        End If
        Return retVal
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

End Class

Public Class RaumIDToStandortConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Passes the data source to the base, and it is then copied into the three inner converters
    ''' that Convert creates.
    ''' </summary>
    Public Sub New(ByVal ds As TORTERIODataSource)
        MyBase.New(ds)
    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.Convert
        Dim res As String = ""
        If TypeOf (value) Is String Then
            Dim strVal As String = CStr(value)
            ' An empty ID gives an empty string at once, before any separator logic runs.
            If strVal = String.Empty Then
                Return ""
            End If
            Dim NewLineStr As String = vbNewLine
            Try
                ' A parameter equal to 1 joins the parts on one line with ", ". Otherwise each
                ' part goes on its own line.
                If parameter IsNot Nothing AndAlso parameter = 1 Then
                    NewLineStr = ", "
                End If

                ' Example "123456-789-01": the first six characters go to LiegConverter, the first
                ' ten ("123456-789") go to ObjConverter, and the whole string goes to
                ' RaumConverter. A string of six to nine characters, or one without the hyphen at
                ' index 6, yields only the first part.
                If strVal.Length >= 6 Then
                    Dim l As New LiegConverter() With {.Ds = m_ds}
                    Dim o As New ObjConverter() With {.Ds = m_ds}
                    Dim r As New RaumConverter() With {.Ds = m_ds}
                    If Ds IsNot Nothing Then
                        l.Ds = m_ds
                        o.Ds = m_ds
                        r.Ds = m_ds
                    End If
                    res &= l.Convert(strVal.Substring(0, 6), targetType, parameter, culture) & NewLineStr
                    ' In the pattern each ? matches one character, so it requires six characters,
                    ' a hyphen and at least three more.
                    If strVal.Length >= 10 And strVal Like "??????-???*" Then
                        ' Copies this converter's AddAddress setting, so ObjConverter returns the
                        ' address variant, which it does not cache.
                        o.AddAddress = AddAddress
                        res &= o.Convert(strVal.Substring(0, 10), targetType, parameter, culture) & NewLineStr
                        res &= r.Convert(strVal, targetType, parameter, culture)
                    End If
                    ' Appends the raw six-character prefix after the resolved names when
                    ' ShowLiegId is set.
                    If ShowLiegId AndAlso strVal <> String.Empty Then
                        res &= strVal.Substring(0, 6) & NewLineStr
                    End If
                Else
                    ' IDs shorter than six characters cannot be split and are shown as they are.
                    Return strVal
                End If
                ' On success the result keeps its trailing separator.
                Return res
            Catch ex As Exception
                ' On an exception the parts built so far are returned. TrimEnd removes any
                ' trailing characters found in the separator, so commas, spaces or line breaks at
                ' the end are dropped.
                Return res.TrimEnd(NewLineStr.ToCharArray)
            End Try
        End If
        Return ""
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

    Public Property AddAddress As Boolean

    Public Property ShowLiegId As Boolean

End Class

Public Class LiegConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter
    Implements IATVConverter

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Shared cache from ID to resolved text. SyncLock on it serializes Convert across all
    ''' instances, so concurrent calls never fill it at the same time.
    ''' </summary>
    Shared m_Cache As New Dictionary(Of String, String)

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.Convert
        SyncLock m_Cache
            Dim result As String = ""
            If TypeOf (value) Is String Then
                Dim liegId As String = CStr(value)
                If liegId <> String.Empty Then
                    Try
                        If Not m_Cache.ContainsKey(liegId) Then
                            ' Stores the first answer for each ID, so later calls for the same ID
                            ' never reach the data source until InvalidateCache.
                            m_Cache.Add(liegId, FMLiegenschaftsLayer.GetLiegDaten(Ds, liegId, False, False))
                        End If
                        result &= m_Cache(liegId)

                        Return result
                    Catch ex As Exception
                        ' A failed lookup is not cached and returns the original ID, so the next
                        ' call tries again.
                        Return value
                    End Try

                End If
            End If
            ' Non-string or empty input gives an empty string.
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

Public Class ObjConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter
    Implements IATVConverter

    ''' <summary>
    ''' Shared cache keyed by the full ID. It holds only the text fetched without the address.
    ''' </summary>
    Shared m_Cache As New Dictionary(Of String, String)

    Public Sub New()
    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.Convert
        SyncLock m_Cache
            Dim result As String = ""
            If TypeOf (value) Is String Then
                Dim objId As String = CStr(value)
                ' IDs shorter than ten characters are rejected with an empty string.
                If Not objId = String.Empty AndAlso Not (objId.Length < 10) Then
                    Try
                        If Me.AddAddress Then
                            ' The address variant skips the cache every time, so cached entries
                            ' always hold the variant without the address. The lock is still held
                            ' during this call.
                            Return FMObjektLayer.GetObjektDaten(Ds, objId, True)
                        End If

                        If Not m_Cache.ContainsKey(objId) Then
                            m_Cache.Add(objId, FMObjektLayer.GetObjektDaten(Ds, objId, False))
                        End If
                        result &= m_Cache(objId)

                        Return result
                    Catch ex As Exception
                        ' On failure the raw ID is returned and nothing is cached.
                        Return value
                    End Try

                End If
            End If
            Return String.Empty
        End SyncLock
    End Function

    Public Property AddAddress As Boolean

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

    Public Overrides Sub InvalidateCache()
        m_Cache.Clear()
    End Sub
End Class

Public Class BooleanNotConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter


    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.Convert

        ' Late-bound Not. On a Boolean it returns the negation, which lets a binding invert a flag
        ' in both directions.
        Return Not value

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.ConvertBack

        Return Not value

    End Function
End Class

Public Class BooleanToTextConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    Public Sub New()
    End Sub


    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.Convert
        If parameter Is Nothing Then
            ' With no parameter, the value is converted by CBool, so an input that cannot be
            ' converted throws here.
            Return If(CBool(value), "Ja", "Nein")
        Else
            ' IndexOf > 0 requires a semicolon that is not the first character. For "KeyA;KeyB",
            ' true shows the resource for KeyA and false shows the resource for KeyB.
            If TypeOf parameter Is String AndAlso Not parameter = String.Empty AndAlso parameter.ToString.IndexOf(";") > 0 Then
                Dim d As String() = parameter.ToString.Split(";"c)
                Dim f As Object = TORTERIO.BLL.Localization.TORTERIOResourceManager.SR.GetResource(d(0), New String() {})
                Dim f1 As Object = TORTERIO.BLL.Localization.TORTERIOResourceManager.SR.GetResource(d(1), New String() {})

                Return If(CBool(value), f, f1)
            Else
                ' A parameter without a usable semicolon shows the value's own text.
                Return value.ToString
            End If

        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Not value

    End Function
End Class

Public Class StatusTextConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter
    Implements IATVConverter

    ''' <summary>
    ''' Shared status-number-to-text cache. It also stores Nothing results, so a missing status is
    ''' not looked up again until InvalidateCache.
    ''' </summary>
    Shared m_States As New Dictionary(Of Integer, String)

    Public Sub New()
    End Sub

    Public Sub New(ByVal ds As TORTERIODataSource)
        MyBase.New(ds)
    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.Convert

        Dim retval As String = Nothing
        If Not IsDBNull(value) Then
            ' The value is converted to the Integer key implicitly, so a value that cannot be
            ' converted to a number throws to the caller.
            If (m_States.ContainsKey(value)) Then
                retval = m_States.Item(value)
            Else
                retval = FMAuftragsverwaltung.GetStatusByNum(Ds, value)
                m_States.Add(value, retval)
            End If
        End If
        Return retval
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

    Public Overrides Sub InvalidateCache()
        m_States.Clear()
    End Sub
End Class

Public Class DienststellenConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter
    Implements IATVConverter

    ''' <summary>
    ''' Shared short-name-to-long-name cache. Only found names are added, so unknown names are
    ''' looked up again on every call.
    ''' </summary>
    Shared m_DST As New Dictionary(Of String, String)

    Public Sub New()
    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.Convert

        If Not IsDBNull(value) Then
            If (m_DST.ContainsKey(value)) Then
                Return m_DST.Item(value)
            Else
                Dim dr As DataRow = FMCommon.GetDSTbyShortName(Ds, value)
                If dr IsNot Nothing Then
                    ' Stores the AbtNameLang column as text, so later calls for the same short
                    ' name return it from the cache.
                    m_DST.Add(value, dr("AbtNameLang").ToString)
                    Return m_DST.Item(value)
                End If
            End If
        End If
        ' DBNull and unknown short names are shown unchanged.
        Return value
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class

Public Class EmailConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    Public Sub New()
    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.Convert
        Try
            ' Prefixes the value with the mailto scheme so the binding can use it as a link. A
            ' string that does not form a valid URI throws, and the Catch logs it.
            Dim u As New Uri("mailto:" & value)
            Return u
        Catch ex As Exception
            LogHandler.LogError(GetType(EmailConverter), ex.ToString, ex)
        End Try
        ' After a logged failure the binding gets Nothing instead of a Uri.
        Return Nothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

End Class
