' Copies a grid or a DataTable to the Windows clipboard as tab-separated text and returns the same
' text. Both methods write a header line first, then one line per row, with a tab between cells
' and a line break after the last cell. When the source is Nothing or has no rows, the clipboard
' is left alone and an empty string is returned.
Imports DataGrid = TORTERIO.Wpf.Controls.DataGrid

Public Class DataToClipboard
    Public Shared Function DataGridToClipBoard(dg As DataGrid) As String
        Dim rs As String = ""
        ' A Nothing grid makes this comparison Nothing, which If treats as False, so the empty
        ' result is returned.
        If CType(dg, System.Windows.Controls.ItemsControl)?.Items.Count > 0 Then

            Dim strColSeparator = Environment.NewLine
            Dim strRowSeparator = vbTab
            Dim sb As New Text.StringBuilder()
            For Each column As TORTERIO.Wpf.Controls.DataGridColumn In dg.Columns
                If dg.Columns.IndexOf(column) = dg.Columns.Count - 1 Then
                    sb.Append(column.Header & strColSeparator)
                Else
                    sb.Append(column.Header & strRowSeparator)
                End If
            Next
            For Each dr As Object In CType(dg, System.Windows.Controls.ItemsControl).Items
                Debug.Print("")
            Next
            For Each dr As Object In CType(dg, System.Windows.Controls.ItemsControl).Items
                ' Only DataRowView items produce lines, so other item types leave just the header.
                ' Cells are read by position, which means the i-th grid column shows the i-th
                ' field of the row view.
                If TypeOf (dr) Is DataRowView Then
                    For i = 0 To dg.Columns.Count - 1
                        If i = dg.Columns.Count - 1 Then
                            sb.Append(dr(i).ToString & strColSeparator)
                        Else
                            sb.Append(dr(i).ToString & strRowSeparator)
                        End If
                    Next
                End If
            Next

            rs = sb.ToString
            System.Windows.Clipboard.SetText(rs)

        End If
        Return rs
    End Function

    Public Shared Function DataTableToClipBoard(dt As DataTable) As String
        Dim rs As String = ""
        ' This has the same Nothing-or-empty guard as the grid version, and the headers come from
        ' each column's Caption.
        If dt?.Rows.Count > 0 Then

            Dim strColSeparator = Environment.NewLine
            Dim strRowSeparator = vbTab
            Dim sb As New Text.StringBuilder()
            For Each column As DataColumn In dt.Columns
                If dt.Columns.IndexOf(column) = dt.Columns.Count - 1 Then
                    sb.Append(column.Caption & strColSeparator)
                Else
                    sb.Append(column.Caption & strRowSeparator)
                End If
            Next
            For Each dr As DataRow In dt.Rows
                For i = 0 To dt.Columns.Count - 1
                    If i = dt.Columns.Count - 1 Then
                        sb.Append(dr(i).ToString & strColSeparator)
                    Else
                        sb.Append(dr(i).ToString & strRowSeparator)
                    End If
                Next
            Next
            rs = sb.ToString
            System.Windows.Clipboard.SetText(rs)
        End If
        Return rs
    End Function


End Class
