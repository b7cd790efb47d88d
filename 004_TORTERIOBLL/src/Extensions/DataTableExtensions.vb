' Extension methods for DataTable. InnerJoin copies columns from a second table into the first by
' matching a key column. ToHTML renders a table as an HTML table. JoinColumnToString joins one
' column's values into a single delimited string.
Imports System.Runtime.CompilerServices
Imports System.Text

Namespace Extensions
Public Module DataTableExtensions

    <Extension>
    Public Function InnerJoin(dt As DataTable, joinTable As DataTable, key As String) As DataTable
        Dim keyColumn = key

        Dim columnsToAdd As New Dictionary(Of String, Type)

        If Not dt.Columns.Contains(keyColumn) OrElse Not joinTable.Columns.Contains(keyColumn) Then
            Throw New ArgumentException($"Die Schlüsselspalte '{keyColumn}' konnte nicht in beiden Tables gefunden werden.")
        End If

        'Spalten vorbreiten
        For Each column As DataColumn In joinTable.Columns
            ' The key column is skipped (ignoring case) so its values are never copied over
            ' themselves.
            If column.ColumnName.ToLower() = keyColumn.ToLower() Then
                Continue For
            End If

            ' Only columns that dt lacks are recorded, so a column present in both tables keeps
            ' dt's own values.
            If Not dt.Columns.Contains(column.ColumnName) Then
                columnsToAdd.Add(column.ColumnName, column.DataType)
            End If
        Next

        'Spalten hinzufügen
        For Each column As KeyValuePair(Of String, Type) In columnsToAdd
            If Not dt.Columns.Contains(column.Key) Then
                dt.Columns.Add(column.Key, column.Value)
            End If
        Next

        'Join
        Dim joinedDt = From dtrow In dt.AsEnumerable
                       Join customRow In joinTable.AsEnumerable
                       On dtrow(keyColumn) Equals customRow(keyColumn)
                       Select dtrow, customRow


        'Columns füllen
        For Each row In joinedDt
            For Each column As KeyValuePair(Of String, Type) In columnsToAdd
                row.dtrow(column.Key) = row.customRow(column.Key)
            Next
        Next

        ' dt itself is changed and returned, not a copy.
        InnerJoin = dt
    End Function

    <Extension>
    Public Function ToHTML(dt As DataTable) As String
        Dim sb As New StringBuilder

        sb.Append("<table border = '1'>")

        'Header schreiben
        sb.Append("<tr>")
        For Each col As DataColumn In dt.Columns
            sb.Append("<th>")
            sb.Append(col.ColumnName)
            sb.Append("</th>")
        Next
        sb.Append("</tr>")

        'Rows schreiben
        For Each row As DataRow In dt.Rows
            'One row
            sb.Append("<tr>")
            For Each col As DataColumn In dt.Columns
                sb.Append("<td>")
                ' Values are written as their ToString text without HTML escaping; DBNull becomes
                ' an empty cell.
                sb.Append(row(col.ColumnName).ToString)
                sb.Append("</td>")
            Next
            sb.Append("</tr>")
        Next

        sb.Append("</table>")

        ToHTML = sb.ToString
    End Function

    <Extension>
    Public Function JoinColumnToString(dt As DataTable, columnName As String, seperator As String, enclosing As String) As String
        ' For example, values A and B with separator "," and enclosing "'" give 'A','B'; an empty
        ' table gives "".
        Dim query = From row In dt Select $"{enclosing}{row(columnName)}{enclosing}"
        JoinColumnToString = String.Join(seperator, query)
    End Function

End Module
End Namespace
