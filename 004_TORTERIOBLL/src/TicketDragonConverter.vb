' Turns database IDs, row views and raw values into display text, editor tables and layout values
' for WPF bindings, mostly by looking them up in the TORTERIO data source held by
' DataConverterBase. Most lookup converters keep their results in Shared dictionaries, so every
' instance of one converter type shares the same entries until InvalidateCache or ClearCache
' empties them. Converters with a "loaded" flag read the whole lookup table on their first
' non-null Convert; the others fetch and cache one ID at a time. BearbeiterConverter reads a row's
' LiegID and passes it to LiegBearbeiterConverter, which fills its shared cache for all of the
' current user's liegs on the first call. Most ConvertBack methods return Nothing, so those
' bindings only work in one direction.
Imports System.Collections.Generic
Imports System.Data

Imports TORTERIO.XMLStructure

''' <summary>
''' Maps an area ID to its name and caches each ID only when it is first requested.
''' </summary>
Public Class BereichConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter
    Implements IATVConverter

    ''' <summary>
    ''' Shared, so all BereichConverter instances read and fill the same cache; only InvalidateCache
    ''' empties it.
    ''' </summary>
    Private Shared m_Bereiche As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)()

    Public Sub New()
    End Sub

    Public Sub New(ByVal ds As XMLStructure.TORTERIODataSource)
        MyBase.New(ds)
    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If Not IsDBNull(value) Then
            ' CInt runs before any type check, so a value that cannot be converted to Integer
            ' throws here instead of returning Nothing.
            If m_Bereiche.ContainsKey(CInt(value)) Then
                Return m_Bereiche(CInt(value))
            Else
                ' On a cache miss the whole area table is fetched, but only the matching row is
                ' kept, so each new ID costs one more fetch.
                Dim dt As DataTable = FMAuftragsverwaltung.GetBereiche(Ds)
                ' The value is concatenated into the filter as-is, so it must render as a number;
                ' for example 5 gives the filter "ID=5".
                Dim dr As DataRow() = dt.Select("ID=" & value)
                If Not dr Is Nothing AndAlso dr.Length > 0 Then
                    m_Bereiche.Add(CInt(value), dr(0)("Name"))
                    Return m_Bereiche(CInt(value))
                End If
            End If
        End If
        ' Reached for DBNull and for IDs with no matching row; misses are not cached, so the same
        ' unknown ID queries again on every call.
        Return Nothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

    Public Overrides Sub InvalidateCache()
        m_Bereiche.Clear()
    End Sub
End Class
''' <summary>
''' Maps a category ID to its text, loading the entire category table into the shared cache on the
''' first non-null Convert.
''' </summary>
Public Class KategorieConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter
    Implements IATVConverter

    ''' <summary>
    ''' Returned for a non-null ID that has no entry in the loaded table.
    ''' </summary>
    Private Const KatNotFound As String = "ungültige Kategorie"
    ''' <summary>
    ''' Returned when the bound value is DBNull.
    ''' </summary>
    Private Const NoKatSelected As String = "keine Kategorie ausgewählt"


    Private Shared m_Kats As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)()
    ''' <summary>
    ''' Set before the table is read, so later calls skip loading even if the table was empty; only
    ''' InvalidateCache sets it back to False.
    ''' </summary>
    Private Shared m_KatsLoaded As Boolean = False

    Public Sub New()
    End Sub

    Public Sub New(ByVal ds As XMLStructure.TORTERIODataSource)
        MyBase.New(ds)
    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If Not IsDBNull(value) Then
            Dim id As Object = value
            If Not m_KatsLoaded Then
                m_KatsLoaded = True
                Dim dt As DataTable = FMAuftragsverwaltung.GetKategorien(Ds)
                For Each dr In dt.Rows
                    ' ID and text come out of the row as Object and are converted to the
                    ' dictionary's Integer and String types; a repeated ID makes Dictionary.Add
                    ' throw.
                    m_Kats.Add(dr("ID"), dr("Kategorie"))
                Next
            End If
            Dim sKat As String = KatNotFound
            ' id is an Object and is converted to Integer for the lookup, so both 7 and "7" find
            ' key 7.
            If m_Kats.ContainsKey(id) Then
                sKat = m_Kats(id)
            End If

            Return sKat
        Else
            Return NoKatSelected
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

    Public Overrides Sub InvalidateCache()
        ' Clearing the entries and resetting the flag together means the next Convert reloads the
        ' full table.
        m_Kats.Clear()
        m_KatsLoaded = False
    End Sub

End Class
''' <summary>
''' Follows the same load-once pattern as KategorieConverter for generic types, reading the "typ"
''' column, but returns an empty string for DBNull.
''' </summary>
Public Class GenTypNameConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter
    Implements IATVConverter

    Private Const GenTypNotFound As String = "ungültiger GenTyp"
    Private Const NoGenTypSelected As String = ""

    Private Shared m_GenTypes As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)()
    ''' <summary>
    ''' Set before loading, and reset only by InvalidateCache.
    ''' </summary>
    Private Shared m_GenTypesLoaded As Boolean = False

    ''' <summary>
    ''' Only the parameterless constructor exists here, so Ds is whatever DataConverterBase supplies
    ''' without an explicit data source.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If Not IsDBNull(value) Then
            Dim id As Object = value
            If Not m_GenTypesLoaded Then
                m_GenTypesLoaded = True
                Dim dt As DataTable = FMAuftragsverwaltung.GetGenTypes(Ds)
                For Each dr In dt.Rows
                    m_GenTypes.Add(dr("ID"), dr("typ"))
                Next
            End If
            Dim sKat As String = GenTypNotFound
            If m_GenTypes.ContainsKey(id) Then
                sKat = m_GenTypes(id)
            End If

            Return sKat
        Else
            Return NoGenTypSelected
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

    Public Overrides Sub InvalidateCache()
        m_GenTypes.Clear()
        m_GenTypesLoaded = False
    End Sub

End Class
''' <summary>
''' Convert subtracts the parameter and ConvertBack adds it back, using late binding on Object
''' operands; with value 10 and parameter 3, Convert gives 7 and ConvertBack of 7 gives 10.
''' </summary>
Public Class MinusConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    Public Sub New()

    End Sub

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
        Return value - parameter
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
        Return value + parameter
    End Function
End Class
''' <summary>
''' Takes a whole DataRowView, reads its LiegID and returns a DataView over the editor table that
''' LiegBearbeiterConverter produces for that key.
''' </summary>
Public Class BearbeiterConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter
    Implements IATVConverter

    ''' <summary>
    ''' A private instance, but the cache it reads is Shared in LiegBearbeiterConverter, so all
    ''' BearbeiterConverter instances see the same tables.
    ''' </summary>
    Private m_LiegBearbeiterConverter As LiegBearbeiterConverter = New LiegBearbeiterConverter()

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Forwards to LiegBearbeiterConverter, because that class owns the shared cache.
    ''' </summary>
    Public Shared Sub ClearCache()
        LiegBearbeiterConverter.ClearCache()
    End Sub

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
        If Not (value Is Nothing) AndAlso TypeOf (value) Is DataRowView Then
            Dim drv As DataRowView = CType(value, DataRowView)
            Dim liegID As String = drv.Item("LiegID").ToString()

            ' Only the value argument is used by the inner Convert; the result is expected to be a
            ' DataTable or Nothing.
            Dim resDt As DataTable = CType(m_LiegBearbeiterConverter.Convert(liegID, Nothing, Nothing, Nothing), DataTable)
            If Not resDt Is Nothing Then
                ' DefaultView belongs to the cached table, so every binding on the same lieg key
                ' shares that one view, including its sort and filter.
                Return resDt.DefaultView
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class

''' <summary>
''' Returns the table of editors for a lieg key, caching each table in a Shared dictionary keyed by
''' the six-character lieg key or by a key built from the current user.
''' </summary>
Public Class LiegBearbeiterConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter
    Implements IATVConverter

    ''' <summary>
    ''' Shared across instances; filled in bulk when empty and then extended one key at a time.
    ''' </summary>
    Private Shared m_Cache As Dictionary(Of String, DataTable) = New Dictionary(Of String, DataTable)()


    ''' <summary>
    ''' This class has no InvalidateCache override, so this method is how its cache gets emptied.
    ''' </summary>
    Public Shared Sub ClearCache()
        m_Cache.Clear()
    End Sub

    Public Sub New()

    End Sub

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
        ' ToString runs before any check, so Nothing throws here, while DBNull gives an empty
        ' string and goes down the current-user path.
        Dim liegId As String = value.ToString()
        Dim currentUserInside As Boolean = False

        ' The bulk preload runs whenever the cache is empty, which means on the first call and
        ' again after ClearCache.
        If m_Cache?.Count = 0 Then
            ' ich lade hier alle für die Aktuelle Lieg erlaubten Bearbeiter
            Dim userLiegs As DataTable = FMCommon.GetAssignedLiegsFromCurrentUser(Ds, PlugInLib.PlugInManager.Instance.SecurityProvider, "Auftragsverwaltung")
            If Not userLiegs Is Nothing AndAlso userLiegs.Rows.Count > 0 Then
                ' The RKV_KEY values of the user's assigned liegs become the cache keys.
                Dim userLiegList As List(Of String) = (From drLieg As DataRow In userLiegs.Rows Select liegKey = drLieg("RKV_KEY").ToString()).ToList()
                ' One query fetches the editors for all of these keys; the loop below splits the
                ' result per key.
                Dim bearbeiterLiegs As DataTable = FMTicketLayer.GetBearbeiterForLiegID(Ds, userLiegList)

                For Each rkvKey As String In userLiegList
                    If Not m_Cache.ContainsKey(rkvKey) Then
                        ' The key is placed in single quotes because LiegId is compared as a
                        ' string in the filter.
                        Dim drSelection As DataRow() = bearbeiterLiegs.Select($"LiegId = '{rkvKey}'")
                        If Not drSelection Is Nothing AndAlso drSelection.Count() > 0 Then
                            m_Cache.Add(rkvKey, drSelection.CopyToDataTable())
                        Else
                            ' Keys without editor rows get an empty clone with the same columns,
                            ' so later lookups hit the cache instead of querying again.
                            m_Cache.Add(rkvKey, bearbeiterLiegs.Clone)
                        End If
                    End If
                Next

            End If
        End If

        ' Empty input, the "EMPTY_LIEG" marker or a key under six characters all switch to the
        ' current user's own editor list; for example "AB12" has 4 characters and takes this
        ' branch.
        If String.IsNullOrWhiteSpace(liegId) OrElse liegId = "EMPTY_LIEG" OrElse liegId.Length < 6 Then
            currentUserInside = True
            ' The user's ID behind a "$$$" prefix is the cache key for this branch.
            liegId = $"$$${PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID}"
        Else
            If liegId.Length > 6 Then
                ' Longer keys are cut to their first six characters, so "123456-01" is looked up
                ' and cached as "123456".
                liegId = liegId.Substring(0, 6)
            End If
        End If
        Dim res As DataTable
        If m_Cache.ContainsKey(liegId) Then
            res = m_Cache(liegId)
        Else
            If currentUserInside Then
                res = FMTicketLayer.GetBearbeiter(Ds, PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
            Else
                res = FMTicketLayer.GetBearbeiterForLiegID(Ds, liegId)
            End If

            ' Whatever the query returns, Nothing included, is cached, so the same key is not
            ' queried again until ClearCache.
            m_Cache.Add(liegId, res)
        End If

        Return res
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class

''' <summary>
''' Convert halves and ConvertBack doubles using late binding; VB's / operator divides in floating
''' point, so 5 gives 2.5, and ConvertBack of 2.5 gives 5.
''' </summary>
Public Class Halbieren
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
        Return (value / 2)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
        Return (value * 2)
    End Function
End Class

''' <summary>
''' Shows a numeric value as a Boolean: nonzero becomes True, while zero and anything that does not
''' parse as an Integer become False.
''' </summary>
Public Class IntToBooleanConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    Public Sub New()

    End Sub

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
        Dim Value1 As String = CStr(value)
        ' The starting value is overwritten by TryParse, which sets 0 when parsing fails.
        Dim intValue As Integer = 999
        Dim bSucc As Boolean = Integer.TryParse(Value1, intValue)
        ' Only text that parses as an Integer gets past this check; "12" gives True, "0" gives
        ' False, and "1.5" or "abc" give False.
        If (bSucc = True) Then
            Return CInt(value) <> 0
        Else
            Return False
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
        ' ConvertBack always returns 0, whatever the check box state is.
        Return 0
    End Function
End Class

''' <summary>
''' Given an Expander, hooks its Collapsed and Expanded events so that the grid row holding it
''' shrinks to Auto when collapsed and gets its previous height back when expanded.
''' </summary>
Public Class GridWidthHeightAutoResetConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    ''' <summary>
    ''' Height restored on the next expand; it is an instance field, so expanders bound through the
    ''' same converter instance share it.
    ''' </summary>
    Private m_PrevHeight As System.Windows.GridLength = New System.Windows.GridLength(0.0, System.Windows.GridUnitType.Auto)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
        If TypeOf (value) Is Windows.Controls.Expander Then
            Dim exp As Windows.Controls.Expander = CType(value, Windows.Controls.Expander)
            AddHandler exp.Collapsed, AddressOf OnExpanderCollapsed
            ' Both events go to one handler, which uses IsExpanded to tell them apart.
            AddHandler exp.Expanded, AddressOf OnExpanderCollapsed
            ' The parameter is a list of key;value pairs, for example "InitialHeight;2", which
            ' sets the restore height to 2*; keys are lowercased, and a list with an odd number of
            ' parts is ignored.
            If TypeOf (parameter) Is String AndAlso parameter <> System.String.Empty Then
                Dim paramSplits() As String = parameter.ToString().Split(";")
                If paramSplits.Length Mod 2 = 0 Then
                    Dim dict As Dictionary(Of String, String) = New Dictionary(Of String, String)()
                    For i As Integer = 0 To paramSplits.Length - 1 Step 2
                        ' A repeated key makes Dictionary.Add throw.
                        dict.Add(paramSplits(i).ToLower(), paramSplits(i + 1))
                    Next
                    If dict.ContainsKey("initialheight") Then
                        ' CDbl follows the current culture, so the decimal separator in the
                        ' parameter must match it.
                        m_PrevHeight = New System.Windows.GridLength(CDbl(dict("initialheight")), System.Windows.GridUnitType.Star)
                    End If
                End If
            End If
        End If
        ' Returns Auto in every case; the real resizing happens in the event handler.
        Return New System.Windows.GridLength(0.0, System.Windows.GridUnitType.Auto)
    End Function

    Private Sub OnExpanderCollapsed(sender As Object, e As System.Windows.RoutedEventArgs)
        ' The row index comes from the Grid.Row attached property, and the parent comes from the
        ' logical tree.
        Dim row As Integer = System.Windows.Controls.Grid.GetRow(sender)
        Dim parent As System.Windows.Controls.Grid = System.Windows.LogicalTreeHelper.GetParent(sender)
        Dim exp As Windows.Controls.Expander = CType(sender, Windows.Controls.Expander)
        If Not parent Is Nothing Then
            ' Skips rows that are outside the parent's RowDefinitions.
            If row < parent.RowDefinitions.Count Then
                If exp.IsExpanded Then
                    parent.RowDefinitions(row).Height = m_PrevHeight
                Else
                    ' On collapse the current height, for example 3*, is saved and the row is set
                    ' to Auto; the next expand puts 3* back.
                    m_PrevHeight = parent.RowDefinitions(row).Height
                    parent.RowDefinitions(row).Height = New System.Windows.GridLength(0.0, System.Windows.GridUnitType.Auto)
                End If
            End If
        End If
    End Sub

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
        ' ConvertBack returns a zero-pixel length.
        Return New System.Windows.GridLength(0.0)
    End Function
End Class

''' <summary>
''' Takes one of two inputs: a DataRowView, which becomes "company (Anspr: contact) (Post: contact)"
''' text, or a positive numeric company ID, which becomes the company name alone.
''' </summary>
Public Class FirmaConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter
    Implements IATVConverter

    ''' <summary>
    ''' Names cached by the numeric-ID path; this is the only dictionary InvalidateCache clears.
    ''' </summary>
    Private Shared m_Firmen As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)()
    ''' <summary>
    ''' Names cached by the row-view path; InvalidateCache leaves it untouched.
    ''' </summary>
    Private Shared m_FirmenName As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)()
    ''' <summary>
    ''' Contact names for both the FirmaAnsprechId and FirmaPostID columns, keyed by contact ID;
    ''' InvalidateCache leaves it untouched.
    ''' </summary>
    Private Shared m_AnsprechPerson As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)()

    Public Sub New()
    End Sub

    Public Sub New(ByVal ds As XMLStructure.TORTERIODataSource)
        MyBase.New(ds)
    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Locking m_Firmen serializes all calls; the nested locks are always taken in the order
        ' m_Firmen, m_FirmenName, m_AnsprechPerson.
        SyncLock m_Firmen
            Dim lDs As XMLStructure.TORTERIODataSource = Ds
            ' Without a data source a row view falls through to the numeric check below, which it
            ' fails, so Nothing is returned.
            If TypeOf value Is DataRowView AndAlso Not lDs Is Nothing Then
                SyncLock m_FirmenName
                    SyncLock m_AnsprechPerson
                        Dim drv As DataRowView = CType(value, DataRowView)
                        Dim firmaID As Integer = 0
                        Dim ansprechpartnerID As Integer = 0
                        Dim firmaPostID As Integer = 0

                        Dim FirmaStr As String = ""
                        Dim AnsprechPersonStr As String = ""
                        Dim FirmaPostStr As String = ""

                        ' Each column is optional; a missing column leaves its text empty.
                        If drv.Row.Table.Columns.Contains("Firma") Then
                            ' DBNull counts as 0, and IDs of 0 or less skip the lookup, so they
                            ' add nothing to the text.
                            firmaID = CInt(If(IsDBNull(drv.Item("Firma")), 0, drv.Item("Firma")))
                            If m_FirmenName.ContainsKey(firmaID) Then
                                FirmaStr = m_FirmenName(firmaID)
                            Else
                                If firmaID > 0 Then
                                    Dim dr As DataRow = FMFirmen.SelectFirma(lDs, firmaID)
                                    If dr IsNot Nothing Then
                                        ' A DBNull company name is not cached, so that ID is
                                        ' queried again on the next call.
                                        If Not IsDBNull(dr.Item("Firma")) Then
                                            FirmaStr = CStr(dr.Item("Firma"))
                                            m_FirmenName.Add(firmaID, FirmaStr)
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        If drv.Row.Table.Columns.Contains("FirmaAnsprechId") Then
                            ansprechpartnerID = CInt(If(IsDBNull(drv.Item("FirmaAnsprechId")), 0, drv.Item("FirmaAnsprechId")))
                            If m_AnsprechPerson.ContainsKey(ansprechpartnerID) Then
                                AnsprechPersonStr = m_AnsprechPerson(ansprechpartnerID)
                            Else
                                If ansprechpartnerID > 0 Then
                                    Dim dr As DataRow = FMFirmen.GetAnsprechpartnerByAnsprechpartnerID(lDs, ansprechpartnerID)
                                    If Not dr Is Nothing Then
                                        If Not IsDBNull(dr.Item("Ansprechperson")) Then
                                            AnsprechPersonStr = CStr(dr.Item("Ansprechperson"))
                                            m_AnsprechPerson.Add(ansprechpartnerID, AnsprechPersonStr)
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        If drv.Row.Table.Columns.Contains("FirmaPostID") Then
                            firmaPostID = CInt(If(IsDBNull(drv.Item("FirmaPostID")), 0, drv.Item("FirmaPostID")))
                            ' The post contact is resolved through the same cache and query as the
                            ' contact person, so one ID yields the same name in both columns.
                            If m_AnsprechPerson.ContainsKey(firmaPostID) Then
                                FirmaPostStr &= m_AnsprechPerson(firmaPostID)
                            Else
                                If firmaPostID > 0 Then
                                    Dim dr As DataRow = FMFirmen.GetAnsprechpartnerByAnsprechpartnerID(lDs, firmaPostID)
                                    If Not dr Is Nothing Then
                                        If Not IsDBNull(dr.Item("Ansprechperson")) Then
                                            FirmaPostStr = CStr(dr.Item("Ansprechperson"))
                                            m_AnsprechPerson.Add(firmaPostID, FirmaPostStr)
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' With company "A", contact "B" and post contact "C" the result is "A
                        ' (Anspr: B) (Post: C)"; without a company the text starts with a space.
                        Dim x As String = FirmaStr
                        If AnsprechPersonStr <> "" Then
                            x &= " (Anspr: " & AnsprechPersonStr & ")"
                        End If
                        If FirmaPostStr <> "" Then
                            x &= " (Post: " & FirmaPostStr & ")"
                        End If

                        ' Used only when company, contact and post contact are all empty.
                        If x = "" Then x = "keine Firma ausgewählt"

                        Return x
                    End SyncLock
                End SyncLock
            End If

            ' Numeric path; IsNumeric accepts numeric strings too, and the > 0 comparison is
            ' late-bound.
            If Not IsDBNull(value) AndAlso IsNumeric(value) AndAlso value > 0 Then
                If m_Firmen.ContainsKey(CInt(value)) Then
                    Return m_Firmen(CInt(value))
                Else
                    Dim s As String = CType(value, String)
                    Dim number As Integer = 0
                    ' A numeric string that is not an integer, such as "12.0", passes IsNumeric
                    ' but fails TryParse and returns "keine Daten gefunden".
                    Dim bSucc As Boolean = Integer.TryParse(s, number)
                    If (bSucc = True) AndAlso Not lDs Is Nothing Then

                        Dim dtFirmen As DataTable = FMFirmen.GetFirmenListSimpleForFirma(lDs, CInt(value))
                        If Not dtFirmen Is Nothing AndAlso dtFirmen.Rows.Count > 0 Then
                            Dim dr As DataRow = dtFirmen.Rows(0)
                            m_Firmen.Add(CInt(value), dr("FIRMA").ToString)
                            Return m_Firmen(CInt(value))
                        Else
                            ' Missing companies are not cached, so the same ID queries again.
                            Return "keine Firma ausgewählt"
                        End If
                    Else
                        Return "keine Daten gefunden"
                    End If
                End If
            End If

            ' Reached for DBNull, non-numeric values and values of 0 or less.
            Return Nothing
        End SyncLock
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

    Public Overrides Sub InvalidateCache()
        m_Firmen.Clear()
    End Sub

End Class

''' <summary>
''' Maps a contact ID to the contact's name, caching each ID only when it is first found.
''' </summary>
Public Class FirmaAnsprechpartnerConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter
    Implements IATVConverter

    Private Shared m_Ansprechpartner As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)()

    Public Sub New()
    End Sub

    Public Sub New(ByVal ds As XMLStructure.TORTERIODataSource)
        MyBase.New(ds)
    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        ' An empty string returns Nothing; the comparison with String.Empty is late-bound.
        If Not IsDBNull(value) AndAlso value <> String.Empty Then
            ' CInt runs before TryParse, so a non-numeric string throws here instead of reaching
            ' the "keine Daten gefunden" branch.
            If m_Ansprechpartner.ContainsKey(CInt(value)) Then
                Return m_Ansprechpartner(CInt(value))
            Else
                Dim lDs As XMLStructure.TORTERIODataSource = Ds
                Dim s As String = CType(value, String)
                Dim number As Integer = 0
                Dim bSucc As Boolean = Integer.TryParse(s, number)
                If (bSucc = True) AndAlso Not lDs Is Nothing Then

                    Dim dr As DataRow = FMFirmen.GetAnsprechpartnerByAnsprechpartnerID(lDs, CInt(value))
                    If Not dr Is Nothing Then
                        ' A DBNull name becomes an empty string through ToString and is cached
                        ' that way.
                        m_Ansprechpartner.Add(CInt(value), dr("Ansprechperson").ToString)
                        Return m_Ansprechpartner(CInt(value))
                    Else
                        ' IDs that are not found are not cached.
                        Return Nothing
                    End If

                Else
                    ' Returned when the value is not an integer string or no data source is set.
                    Return "keine Daten gefunden"
                End If
            End If
        End If

        Return Nothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

    Public Overrides Sub InvalidateCache()
        m_Ansprechpartner.Clear()
    End Sub

End Class

Public Class ResetableDateConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    ' This no date is used as a NO Date constant
    ' It can be set within a textBox using the ConvertBack function when the string is empty
    Private Const NoDate As Date = #1/1/1753#


    Public Sub New()
    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        If Not IsDBNull(value) Then
            ' The date goes through its short-date text and back, so it is compared only by day;
            ' NoDate with a time part still counts as no date.
            Dim s As String = CType(value, Date).ToShortDateString()
            ' Nothing is the default Date here, so both the sentinel and an unset date show as an
            ' empty string.
            If CDate(s) <> NoDate AndAlso CDate(s) <> Nothing Then
                Return CType(value, Date).ToShortDateString()
            End If
        End If

        Return String.Empty
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Nothing becomes an empty string, and empty input takes the NoDate branch below.
        Dim val As String = If(value Is Nothing, String.Empty, value.ToString())
        If Not String.IsNullOrEmpty(val) Then
            Dim date_ As Date
            ' Text that parses becomes a Date; text that does not is returned unchanged as the
            ' original value.
            Return If((Date.TryParse(val, date_)), CObj(date_), value)
        End If
        ' Clearing the box stores the sentinel, which Convert shows as empty again, so an empty
        ' field survives the round trip.
        Return NoDate
    End Function

End Class

''' <summary>
''' Turns an indent level into three spaces per level, caching the string for each level.
''' </summary>
Public Class IntendToSpaceConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    Private Shared m_Intends As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)()

    Public Sub New()

    End Sub

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
        If Not IsDBNull(value) Then
            If m_Intends.ContainsKey(CInt(value)) Then
                Return m_Intends(CInt(value))
            Else
                Dim s As String = ""
                ' The loop counter is an Object, so the bounds are late-bound; level 2 gives six
                ' spaces, and 0 or a negative level gives an empty string because the loop does
                ' not run.
                For i As Object = 1 To value Step 1
                    s &= "   "
                Next i
                m_Intends.Add(CInt(value), s)
                Return m_Intends(CInt(value))
            End If
        Else
            Return ""
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

    Public Overrides Sub InvalidateCache()
        m_Intends.Clear()
    End Sub
End Class

''' <summary>
''' Passes only String values to FMCommon.TryFromX8Date and returns its result; every other input
''' gives Nothing.
''' </summary>
Public Class FromX8DateConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    Public Sub New()
    End Sub

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
        If Not (value Is Nothing) AndAlso Not IsDBNull(value) AndAlso TypeOf (value) Is String Then
            Return FMCommon.TryFromX8Date(CStr(value))
        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

    ''' <summary>
    ''' Nothing is cached here, so there is nothing to clear.
    ''' </summary>
    Public Overrides Sub InvalidateCache()

    End Sub
End Class

''' <summary>
''' Maps a priority ID to its name, loading the whole priority table into the shared cache on the
''' first valid Convert.
''' </summary>
Public Class PrioritaetConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter
    Implements IATVConverter

    Private Const PrioritaetNotFound As String = "ungültige Priorität"
    Private Const NoPrioSelected As String = "keine Priorität ausgewählt"


    Private Shared m_Prioritaeten As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)()
    ''' <summary>
    ''' Set before the table is read, so loading happens once until InvalidateCache resets it.
    ''' </summary>
    Private Shared m_PrioritaetenLoaded As Boolean = False

    Public Sub New()
    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' DBNull, Nothing, an empty string and values of 0 or less all count as "no priority"; the
        ' String.IsNullOrEmpty check and the > 0 comparison both convert value late-bound.
        If Not IsDBNull(value) AndAlso Not String.IsNullOrEmpty(value) AndAlso value > 0 Then
            If Not m_PrioritaetenLoaded Then
                m_PrioritaetenLoaded = True
                Dim dt As DataTable = FMAuftragsverwaltung.GetPrioritaeten(Ds)
                For Each dr In dt.Rows
                    m_Prioritaeten.Add(dr("ID"), dr("Name"))
                Next
            End If
            Dim sPrio As String = PrioritaetNotFound
            ' value is converted to Integer for the lookup, so 3 and "3" both find key 3; any
            ' other positive ID gives PrioritaetNotFound.
            If m_Prioritaeten.ContainsKey(value) Then
                sPrio = m_Prioritaeten(value)
            End If

            Return sPrio
        Else
            Return NoPrioSelected
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function

    Public Overrides Sub InvalidateCache()
        m_Prioritaeten.Clear()
        ' Resetting the flag makes the next valid Convert reload the full table.
        m_PrioritaetenLoaded = False
    End Sub

End Class
