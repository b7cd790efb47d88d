' Extension helpers that add to dictionaries only when a key is absent, render the entries that
' pass IsSomething as "key: value" lines, and copy a DataRow's columns into string-keyed
' dictionaries through the add-if-absent helper.
Imports System.Data
Imports System.Runtime.CompilerServices

Namespace Extensions
Public Module DictionaryExtensions
    <Extension>
    Sub TryAdd(Of tk, tv As New)(dic As Dictionary(Of tk, tv), key As tk)
        ' The value comes from the parameterless constructor required by the New constraint, and
        ' an existing entry is left untouched.
        If dic.ContainsKey(key) = False Then
            dic.Add(key, New tv())
        End If
    End Sub

    <Extension>
    Function TryAdd(Of tk, tv)(dic As Dictionary(Of tk, tv), key As tk, value As tv) As Boolean
        ' Returns True only when the pair was added. An existing key keeps its old value and gives
        ' False.
        If dic.ContainsKey(key) = False Then
            dic.Add(key, value)
            Return True
        End If

        Return False
    End Function

    <Extension>
    Function ToStringWithoutEmptyValues(Of tk, tv)(dic As Dictionary(Of tk, tv)) As String
        ' For example, {a:1, b:x}, where x fails IsSomething, yields the single line "a: 1"
        ' followed by a line break.
        Return dic.Where(Function(pair) IsSomething(pair.Value)).Aggregate(Of Text.StringBuilder)(New Text.StringBuilder(), Function(sb, pair) sb.AppendLine($"{pair.Key}: {pair.Value}")).ToString()
    End Function

    <Extension>
    Sub FromDataRow(dic As Dictionary(Of String, String), dataRow As DataRow)
        If dic Is Nothing Then dic = New Dictionary(Of String, String)
        If dataRow Is Nothing = False Then
            For Each col As DataColumn In dataRow.Table.Columns
                ' TryAdd keeps any value already stored under a column name, so existing entries
                ' win over the row's data.
                dic.TryAdd(col.ColumnName, dataRow(col.ColumnName).ToString())
            Next
        End If
    End Sub

    <Extension>
    Sub FromDataRow(dic As Dictionary(Of String, Object), dataRow As DataRow)
        If dic Is Nothing Then dic = New Dictionary(Of String, Object)
        If dataRow Is Nothing = False Then
            For Each col As DataColumn In dataRow.Table.Columns
                ' Values are stored as the strings from ToString, not as the original column
                ' objects.
                dic.TryAdd(col.ColumnName, dataRow(col.ColumnName).ToString())
            Next
        End If
    End Sub

End Module
End Namespace
