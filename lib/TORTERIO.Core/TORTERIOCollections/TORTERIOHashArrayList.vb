Namespace TORTERIO.TORTERIOCollections

    ''' <summary>
    ''' ArrayList, deren Einträge zusätzlich über einen Schlüssel erreichbar sind. Die Reihenfolge ist
    ''' die der Liste; der Schlüssel zeigt auf den Eintrag. Einträge ohne Schlüssel (Add(value)) sind
    ''' nur über den Index erreichbar.
    ''' </summary>
    <Serializable()>
    Public Class TORTERIOHashArrayList
        Inherits ArrayList

        Private pKeys As New Dictionary(Of String, Object)
        Private pSorted As Boolean

        ''' <summary>Fügt den Wert am Ende an; unter einem schon vorhandenen Schlüssel ersetzt er den Eintrag an seiner Stelle.</summary>
        Public Overloads Sub Add(ByVal value As Object, ByVal key As String)
            If ContainsKey(key) Then
                Item(key) = value
                Return
            End If
            pKeys.Add(key, value)
            MyBase.Add(value)
            pSorted = False
        End Sub

        Public Function ContainsKey(ByVal key As String) As Boolean
            Return key IsNot Nothing AndAlso pKeys.ContainsKey(key)
        End Function

        ''' <summary>Eintrag zum Schlüssel, Nothing wenn der Schlüssel fehlt oder Nothing ist. Setzen ersetzt den Eintrag an seiner Stelle (oder fügt ihn an).</summary>
        Default Public Overloads Property Item(ByVal key As String) As Object
            Get
                Dim value As Object = Nothing
                If key IsNot Nothing Then pKeys.TryGetValue(key, value)
                Return value
            End Get
            Set(value As Object)
                Dim old As Object = Nothing
                If pKeys.TryGetValue(key, old) Then
                    MyBase.Item(MyBase.IndexOf(old)) = value
                    pKeys(key) = value
                Else
                    Add(value, key)
                End If
            End Set
        End Property

        ''' <summary>Entfernt den Eintrag zum Schlüssel; ist es kein Schlüssel, den gleichen Text aus der Liste.</summary>
        Public Overloads Sub Remove(ByVal key As String)
            Dim value As Object = Nothing
            If key IsNot Nothing AndAlso pKeys.TryGetValue(key, value) Then
                pKeys.Remove(key)
                MyBase.Remove(value)
            Else
                MyBase.Remove(key)
            End If
        End Sub

        Public Overrides Sub Remove(ByVal obj As Object)
            If TypeOf obj Is String Then
                Remove(CStr(obj))
                Return
            End If
            Dim index As Integer = IndexOf(obj)
            If index >= 0 Then RemoveAt(index)
        End Sub

        Public Overrides Sub RemoveAt(ByVal index As Integer)
            Dim value As Object = MyBase.Item(index)
            MyBase.RemoveAt(index)
            RemoveKeysOf(value)
        End Sub

        Public Overrides Sub Clear()
            MyBase.Clear()
            pKeys.Clear()
        End Sub

        ''' <summary>Gibt dem Eintrag unter oldKey den Schlüssel newKey; Position in der Liste bleibt.</summary>
        Public Sub ChangeKey(ByVal oldKey As String, ByVal newKey As String)
            Dim value As Object = pKeys(oldKey)
            pKeys.Remove(oldKey)
            pKeys.Add(newKey, value)
        End Sub

        ''' <summary>False, sobald Einträge hinzukommen; Sort setzt es auf True.</summary>
        Public Property Sorted As Boolean
            Get
                Return pSorted
            End Get
            Set(value As Boolean)
                pSorted = value
            End Set
        End Property

        Public Overrides Sub Sort(ByVal comparer As IComparer)
            MyBase.Sort(comparer)
            pSorted = True
        End Sub

        Private Sub RemoveKeysOf(ByVal value As Object)
            ' Nur Schlüssel entfernen, deren Eintrag nicht mehr in der Liste steht.
            If MyBase.Contains(value) Then Return
            For Each k As String In pKeys.Where(Function(kv) kv.Value Is value OrElse Object.Equals(kv.Value, value)).Select(Function(kv) kv.Key).ToList()
                pKeys.Remove(k)
            Next
        End Sub

    End Class

End Namespace
