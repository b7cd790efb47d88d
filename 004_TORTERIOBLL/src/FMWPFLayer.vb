' Saves and restores per-user column layouts of list views in the WPF_Listenansicht table, one row
' per area, sub-area, user, column name and setting key. User 0 holds the global defaults.
' SaveListenansicht looks up a row's ID and then updates its Value or inserts a new row, and the
' Delete methods drop every setting of an area, sub-area and user. LoadListenansicht merges global
' and user rows, with user values winning, and orders them. Every ApplyListenansicht overload
' reads through it, matches each row to a grid column by name or header and applies the setting.
' Sorting is restored afterwards through SortDataGrid.
Imports System.Windows.Forms
Imports TORTERIO.XMLStructure
Public Class FMWPFLayer
    ''' <summary>
    ''' The member names double as Key strings: GetSortListenAnsicht passes WebSort.ToString(),
    ''' which is "WebSort", as the key to look up.
    ''' </summary>
    Enum ColumnSettings
        Width
        Index
        WebSort
    End Enum

    ''' <summary>
    ''' Upsert that also stores a Diff value. The row is identified by area, sub-area, user, column
    ''' and key, plus Diff only when Diff is not empty.
    ''' </summary>
    Public Shared Sub SaveListenansicht(ds As TORTERIO.XMLStructure.TORTERIODataSource, Bereich As String, SubBereich As String, UserID As Integer, Spaltenname As String, Key As String, Value As String, Diff As String)
        'id auslesen
        Dim query = "SELECT ID FROM WPF_Listenansicht WHERE Bereich=@ber AND Subbereich=@sub AND UserID=@uid AND Spaltenname=@col AND [Key]=@key" _
                        & If(Diff <> String.Empty, " AND Diff=@diff", "")
        Dim select_params As New List(Of Data.Common.DbParameter)
        select_params.Add(ds.GetNewParameter("@ber", Bereich))
        select_params.Add(ds.GetNewParameter("@sub", SubBereich))
        select_params.Add(ds.GetNewParameter("@uid", UserID))
        select_params.Add(ds.GetNewParameter("@col", Spaltenname))
        select_params.Add(ds.GetNewParameter("@key", Key))
        ' @diff is always added, even when the query above has no Diff condition. An empty Diff
        ' therefore matches rows whatever their Diff is.
        select_params.Add(ds.GetNewParameter("@diff", If(Diff <> String.Empty, Diff, "")))
        ' Yields the first matching ID, or Nothing/DBNull when no row exists. That result decides
        ' between UPDATE and INSERT below.
        Dim id = ds.GetValue(query, select_params.ToArray)
        'add or update
        Dim params As New List(Of Data.Common.DbParameter)
        params.Add(ds.GetNewParameter("@ber", Bereich))
        params.Add(ds.GetNewParameter("@sub", SubBereich))
        params.Add(ds.GetNewParameter("@uid", UserID))
        params.Add(ds.GetNewParameter("@col", Spaltenname))
        params.Add(ds.GetNewParameter("@key", Key))
        params.Add(ds.GetNewParameter("@val", Value))
        params.Add(ds.GetNewParameter("@diff", Diff))
        ' An existing row only gets its Value rewritten. Its identifying columns, including Diff,
        ' stay as they are.
        If Not id Is Nothing AndAlso Not IsDBNull(id) Then
            params.Add(ds.GetNewParameter("@id", id))
            query = "UPDATE WPF_Listenansicht SET Value=@val WHERE ID=@id"
        Else
            query = "INSERT INTO WPF_Listenansicht (Bereich, Subbereich, UserID, Spaltenname, [Key], Value, Diff) VALUES (@ber, @sub, @uid, @col, @key, @val, @diff)"
        End If
        ds.ExcecuteNonQuery(query, params.ToArray)
    End Sub
    ''' <summary>
    ''' Same upsert without Diff. The lookup ignores the Diff column, so it updates a matching row
    ''' whatever Diff that row carries.
    ''' </summary>
    Public Shared Sub SaveListenansicht(ds As TORTERIO.XMLStructure.TORTERIODataSource, Bereich As String, SubBereich As String, UserID As Integer, Spaltenname As String, Key As String, Value As String)
        'id auslesen
        Dim query = "SELECT ID FROM WPF_Listenansicht WHERE Bereich=@ber AND Subbereich=@sub AND UserID=@uid AND Spaltenname=@col AND [Key]=@key"
        Dim select_params As New List(Of Data.Common.DbParameter)
        select_params.Add(ds.GetNewParameter("@ber", Bereich))
        select_params.Add(ds.GetNewParameter("@sub", SubBereich))
        select_params.Add(ds.GetNewParameter("@uid", UserID))
        select_params.Add(ds.GetNewParameter("@col", Spaltenname))
        select_params.Add(ds.GetNewParameter("@key", Key))
        Dim id = ds.GetValue(query, select_params.ToArray)
        'add or update
        Dim params As New List(Of Data.Common.DbParameter)
        params.Add(ds.GetNewParameter("@ber", Bereich))
        params.Add(ds.GetNewParameter("@sub", SubBereich))
        params.Add(ds.GetNewParameter("@uid", UserID))
        params.Add(ds.GetNewParameter("@col", Spaltenname))
        params.Add(ds.GetNewParameter("@key", Key))
        params.Add(ds.GetNewParameter("@val", Value))
        If Not id Is Nothing AndAlso Not IsDBNull(id) Then
            params.Add(ds.GetNewParameter("@id", id))
            query = "UPDATE WPF_Listenansicht SET Value=@val WHERE ID=@id"
        Else
            query = "INSERT INTO WPF_Listenansicht (Bereich, Subbereich, UserID, Spaltenname, [Key], Value) VALUES (@ber, @sub, @uid, @col, @key, @val)"
        End If
        ds.ExcecuteNonQuery(query, params.ToArray)
    End Sub
    ''' <summary>
    ''' Removes every column and key stored for this area, sub-area and user. Global rows survive
    ''' unless userID is 0.
    ''' </summary>
    Public Shared Sub DeleteListenAnsicht(ByVal ds As TORTERIODataSource, ByVal bereich As String, ByVal subbreich As String, ByVal userID As Integer)
        Dim strqry = "DELETE FROM WPF_Listenansicht WHERE [Bereich] = @bereich and [SubBereich] = @subbreich and UserID = @UserID"

        ds.ExcecuteNonQuery(strqry, ds.GetNewParameter("@UserID", userID),
                            ds.GetNewParameter("@bereich", bereich),
                            ds.GetNewParameter("@subbreich", subbreich))
    End Sub
    ''' <summary>
    ''' Returns the column name and value of one row whose Key is "WebSort", or Nothing when there
    ''' is none.
    ''' </summary>
    Public Shared Function GetSortListenAnsicht(ByVal ds As TORTERIODataSource, ByVal bereich As String, ByVal subbreich As String, ByVal userID As Integer) As DataRow
        Dim strQry = "SELECT top 1 Spaltenname,[VALUE] FROM WPF_Listenansicht WHERE Bereich = @bereich and Subbereich = @subbreich and [Key] = @Key and UserID = @UserID"
        Dim dt = ds.RunQuery(strQry, ds.GetNewParameter("@UserID", userID),
                                ds.GetNewParameter("@Key", ColumnSettings.WebSort.ToString()),
                                ds.GetNewParameter("@bereich", bereich),
                                ds.GetNewParameter("@subbreich", subbreich))
        ' With a Nothing table, dt?.Rows.Count is Nothing and the comparison is not True, so the
        ' Else branch returns Nothing.
        If dt?.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Inserts a new row on every call without first looking for an existing one, unlike
    ''' SaveListenansicht.
    ''' </summary>
    Public Shared Sub InsertListenansichtFilter(ds As TORTERIO.XMLStructure.TORTERIODataSource, Bereich As String, SubBereich As String, UserID As Integer, Spaltenname As String, Key As String, Value As String)
        Dim query As String
        Dim params As New List(Of Data.Common.DbParameter)
        params.Add(ds.GetNewParameter("@ber", Bereich))
        params.Add(ds.GetNewParameter("@sub", SubBereich))
        params.Add(ds.GetNewParameter("@uid", UserID))
        params.Add(ds.GetNewParameter("@col", Spaltenname))
        params.Add(ds.GetNewParameter("@key", Key))
        params.Add(ds.GetNewParameter("@val", Value))

        query = "INSERT INTO WPF_Listenansicht (Bereich, Subbereich, UserID, Spaltenname, [Key], Value) VALUES (@ber, @sub, @uid, @col, @key, @val)"

        ds.ExcecuteNonQuery(query, params.ToArray)
    End Sub
    ''' <summary>
    ''' Reads through LoadListenansicht, whose result is sorted by Key, so this returns the Value of
    ''' the first row in Key order. It returns an empty string when nothing is stored.
    ''' </summary>
    Public Shared Function SelectSortDescription(ds As TORTERIO.XMLStructure.TORTERIODataSource, Bereich As String, SubBereich As String, UserID As Integer) As String
        Dim dt As DataTable = LoadListenansicht(ds, Bereich, SubBereich, UserID)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0).Item("Value").ToString()
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' String-typed userID variant; DeleteADGVListenansicht passes a String and so lands here. It
    ''' deletes the same set as the Integer overload.
    ''' </summary>
    Public Shared Sub DeleteListenAnsicht(ByVal ds As TORTERIODataSource, ByVal bereich As String, ByVal subBereich As String, ByVal userID As String)
        Dim query = "DELETE FROM WPF_Listenansicht WHERE Bereich=@ber AND Subbereich=@sub and [UserID] = @uid"
        Dim params As New List(Of Data.Common.DbParameter)
        params.Add(ds.GetNewParameter("@ber", bereich))
        params.Add(ds.GetNewParameter("@sub", subBereich))
        params.Add(ds.GetNewParameter("@uid", userID))
        ds.ExcecuteNonQuery(query, params.ToArray)
    End Sub
    Public Shared Function LoadSavedFilters(ByVal ds As TORTERIODataSource, ByVal bereich As String, ByVal userID As String, Optional selectGlobalFilters As Boolean = True) As List(Of String)
        ' With selectGlobalFilters True the condition becomes "[UserID] in (0,@uid)", so global
        ' sub-areas are listed next to the user's own; with False it is "in (@uid)". DISTINCT plus
        ' ORDER BY gives each sub-area once, alphabetically.
        Dim query As String = String.Format("SELECT distinct Subbereich FROM WPF_Listenansicht WHERE Bereich=@ber and [UserID] in ({0}@uid) order by Subbereich", If(selectGlobalFilters, "0,", ""))
        Dim params As New List(Of Data.Common.DbParameter)
        params.Add(ds.GetNewParameter("@ber", bereich))
        params.Add(ds.GetNewParameter("@uid", userID))
        Dim dt = ds.RunQuery(query, params.ToArray)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            ' Returns an empty list rather than Nothing when nothing matches.
            Return (From dr As DataRow In dt.Rows Select Subbereich = dr.Item("Subbereich").ToString()).ToList
        End If
        Return New List(Of String)
    End Function
    ''' <summary>
    ''' Merges global (UserID 0) and user settings into one row per column and key, then orders them
    ''' for the Apply methods.
    ''' </summary>
    Public Shared Function LoadListenansicht(ds As TORTERIO.XMLStructure.TORTERIODataSource, Bereich As String, SubBereich As String, UserID As Integer) As DataTable
        Dim query As String
        ' The user's ID and Value win over the global ones. The ID expression has no alias, so
        ' callers read the Value column, not the ID.
        query = "select ISNULL(listuser.ID,listglobal.ID), listall.*, ISNULL(listuser.[value],listglobal.[value]) as [Value]" & vbNewLine
        query &= "from " & vbNewLine
        query &= "(" & vbNewLine
        ' listall is the distinct set of (column, key) pairs present for either the user or the
        ' global defaults. A setting that exists only globally still appears.
        query &= "	SELECT Bereich,Subbereich,Spaltenname,[Key] FROM WPF_Listenansicht " & vbNewLine
        query &= "	WHERE Bereich=@ber AND Subbereich=@sub and [UserID] in (0,@uid)" & vbNewLine
        query &= "	group by Bereich,Subbereich,Spaltenname,[Key]" & vbNewLine
        query &= ") listall" & vbNewLine
        ' Both left joins bring the row for the same column and key. Each side is NULL when that
        ' owner has no such setting, which is what ISNULL above falls back on.
        query &= "left join (SELECT * FROM WPF_Listenansicht WHERE Bereich=@ber AND Subbereich=@sub AND UserID=@uid ) as listuser " & vbNewLine
        query &= "	on listall.Bereich =listuser.Bereich and listall.Subbereich =listuser.Subbereich and listall.Spaltenname =listuser.Spaltenname and listall.[Key] =listuser.[Key]" & vbNewLine
        query &= "left join (SELECT * FROM WPF_Listenansicht WHERE Bereich=@ber AND Subbereich=@sub AND UserID=0 ) as listglobal" & vbNewLine
        query &= "	on listall.Bereich =listglobal.Bereich and listall.Subbereich =listglobal.Subbereich and listall.Spaltenname =listglobal.Spaltenname and listall.[Key] =listglobal.[Key]" & vbNewLine
        Dim params As New List(Of Data.Common.DbParameter)
        params.Add(ds.GetNewParameter("@ber", Bereich))
        params.Add(ds.GetNewParameter("@sub", SubBereich))
        params.Add(ds.GetNewParameter("@uid", UserID))

        Dim dt As DataTable = ds.RunQuery(query, params.ToArray)

        ' Numeric copy of Index values. Sorting on the text Value would put "10" before "2".
        dt.Columns.Add("ValueInt", GetType(Integer))

        For Each row In dt.Rows
            ' Only Index rows get a number; all other rows keep DBNull in ValueInt. The key is
            ' compared lower-cased here.
            If row("Key").ToString().ToLower() = "index" Then
                row("ValueInt") = CInt(row("value"))
            End If
        Next
        dt.AcceptChanges()
        ' Orders by Key, then by numeric index. For example, A=2, B=0, C=1 come out B, C, A, so
        ' DisplayIndex is assigned lowest first, and each placement leaves the earlier ones where
        ' they are.
        dt = New DataView(dt, "", "Key,ValueInt", DataViewRowState.CurrentRows).ToTable

        Return dt

    End Function
    ''' <summary>
    ''' Same per-row column matching and key handling as the DataGridView overload below, with the
    ''' columns taken from the given table.
    ''' </summary>
    Public Shared Sub ApplyListenansicht(ds As TORTERIO.XMLStructure.TORTERIODataSource, Bereich As String, SubBereich As String, UserID As Integer, list As DataTable)
        Dim dt As DataTable = LoadListenansicht(ds, Bereich, SubBereich, UserID)
        For Each dr As DataRow In dt.Rows
            Dim cnt As Integer = 0
            For Each col As DataGridViewColumn In list.Columns
                Try
                    If col.Name = dr("Spaltenname") Then
                        Select Case dr("Key")
                            Case "Index" 'DisplayIndex
                                If dr("value") < list.Columns.Count Then
                                    col.DisplayIndex = CInt(dr("Value"))
                                Else
                                    col.DisplayIndex = list.Columns.Count - 1
                                End If
                            Case "Visibility"
                                col.Visible = CBool(dr("Value"))
                            Case "Width"
                                col.Width = CInt(dr("Value"))
                        End Select
                        Exit For
                    End If
                    cnt += 1
                Catch ex As Exception
                    LogHandler.LogError(GetType(FMWPFLayer), "Error restoring Column Information.", ex)
                End Try
            Next

        Next
    End Sub
    ''' <summary>
    ''' For each stored row, scans the grid for the column whose Name equals Spaltenname and applies
    ''' the Index, Visibility or Width setting. Keys not listed are ignored.
    ''' </summary>
    Public Shared Sub ApplyListenansicht(ds As TORTERIO.XMLStructure.TORTERIODataSource, Bereich As String, SubBereich As String, UserID As Integer, list As DataGridView)
        Dim dt As DataTable = LoadListenansicht(ds, Bereich, SubBereich, UserID)
        For Each dr As DataRow In dt.Rows
            Dim cnt As Integer = 0
            For Each col As DataGridViewColumn In list.Columns
                Try
                    If col.Name = dr("Spaltenname") Then
                        Select Case dr("Key")
                            Case "Index" 'DisplayIndex
                                ' Clamps out-of-range indexes to the last position: with 5
                                ' columns, a stored 7 becomes DisplayIndex 4.
                                If dr("value") < list.Columns.Count Then
                                    col.DisplayIndex = CInt(dr("Value"))
                                Else
                                    col.DisplayIndex = list.Columns.Count - 1
                                End If
                            Case "Visibility"
                                col.Visible = CBool(dr("Value"))
                            Case "Width"
                                col.Width = CInt(dr("Value"))
                        End Select
                        ' Stops after the first column with that name, so a duplicate name only
                        ' receives the setting once.
                        Exit For
                    End If
                    cnt += 1
                Catch ex As Exception
                    LogHandler.LogError(GetType(FMWPFLayer), "Error restoring Column Information.", ex)
                End Try
            Next
        Next
    End Sub
    ''' <summary>
    ''' WPF GridView variant. It has no Visibility case, and reordering moves the column inside the
    ''' Columns collection instead of setting a display index.
    ''' </summary>
    Public Shared Sub ApplyListenansicht(ds As TORTERIO.XMLStructure.TORTERIODataSource, Bereich As String, SubBereich As String, UserID As Integer, list As System.Windows.Controls.GridView)
        Dim dt As DataTable = LoadListenansicht(ds, Bereich, SubBereich, UserID)
        For Each dr As DataRow In dt.Rows
            Dim cnt As Integer = 0
            For Each col As System.Windows.Controls.GridViewColumn In list.Columns
                Try
                    Dim cname As String = TORTERIO.Wpf.Common.GridViewColumnHelper.GetColumnName(col)
                    ' Uses the helper's column name when set; otherwise it matches on the display
                    ' name.
                    If cname = String.Empty Then cname = TORTERIO.Wpf.Common.GridViewColumnHelper.GetDisplayName(col)
                    If cname = dr("Spaltenname") Then
                        Select Case dr("Key")
                            Case "Index" 'DisplayIndex
                                Try
                                    ' cnt has counted the columns before this one, so it is the
                                    ' column's current position. The stored Value is the target
                                    ' position; an invalid target is logged by the inner Try and
                                    ' the other settings continue.
                                    list.Columns.Move(cnt, CInt(dr("Value")))
                                Catch ex As Exception
                                    LogHandler.LogError(GetType(FMWPFLayer), ex.ToString, ex)
                                End Try
                            Case "Width"
                                col.Width = CInt(dr("Value"))
                        End Select
                        ' Leaving the loop right after Move means the enumerator is never advanced
                        ' over the changed collection.
                        Exit For
                    End If
                    cnt += 1
                Catch ex As Exception
                    LogHandler.LogError(GetType(FMWPFLayer), "Error restoring Column Information.", ex)
                End Try
            Next
        Next
    End Sub
    ''' <summary>
    ''' WPF DataGrid variant. Besides layout, it collects the sort column index, direction and
    ''' member path from the rows, then sorts once after all rows are applied.
    ''' </summary>
    Public Shared Sub ApplyListenansicht(ds As TORTERIO.XMLStructure.TORTERIODataSource, Bereich As String, SubBereich As String, UserID As Integer, list As System.Windows.Controls.DataGrid)
        Dim dt As DataTable = LoadListenansicht(ds, Bereich, SubBereich, UserID)
        Dim SortIDX = 0
        Dim SortDir = System.ComponentModel.ListSortDirection.Ascending
        Dim SortMemberPath As String = ""
        For Each dr As DataRow In dt.Rows
            Dim cnt As Integer = 0
            For Each col As System.Windows.Controls.DataGridColumn In list.Columns
                Try
                    ' Matches on the column Header, not on a name.
                    If col.Header = dr("Spaltenname") Then
                        Select Case dr("Key")
                            Case "Index" 'DisplayIndex
                                If dr("value") < list.Columns.Count Then
                                    col.DisplayIndex = CInt(dr("Value"))
                                Else
                                    col.DisplayIndex = list.Columns.Count - 1
                                End If
                            Case "Visibility"
                                ' The stored byte becomes a System.Windows.Visibility: 0 Visible,
                                ' 1 Hidden, 2 Collapsed.
                                col.Visibility = CByte(dr("Value"))
                            Case "Width"
                                col.Width = CInt(dr("Value"))
                            Case "SortDir"
                                ' Stored as a number of ListSortDirection: 0 Ascending, 1
                                ' Descending.
                                SortDir = CInt(dr("value"))
                            Case "SortIDX"
                                SortIDX = CInt(dr("value"))
                            Case "SortMemberPath"
                                SortMemberPath = CStr(dr("value"))
                        End Select
                        Exit For
                    End If
                    cnt += 1
                Catch ex As Exception
                    LogHandler.LogError(GetType(FMWPFLayer), "Error restoring Column Information.", ex)
                End Try
            Next
        Next

        ' Without a stored member path nothing is sorted, even if a direction or index was stored.
        If SortMemberPath <> String.Empty Then
            SortDataGrid(list, SortIDX, SortDir, SortMemberPath)
        End If
    End Sub
    ''' <summary>
    ''' Same as the WPF DataGrid overload for the TORTERIO DataGrid control. Its error log names the
    ''' failing column header.
    ''' </summary>
    Public Shared Sub ApplyListenansicht(ds As TORTERIO.XMLStructure.TORTERIODataSource, Bereich As String, SubBereich As String, UserID As Integer, list As TORTERIO.Wpf.Controls.DataGrid)
        Dim dt As DataTable = LoadListenansicht(ds, Bereich, SubBereich, UserID)
        Dim SortIDX = 0
        Dim SortDir = System.ComponentModel.ListSortDirection.Ascending
        Dim SortMemberPath As String = ""
        For Each dr As DataRow In dt.Rows
            Dim cnt As Integer = 0
            For Each col As TORTERIO.Wpf.Controls.DataGridColumn In list.Columns
                Try
                    If col.Header = dr("Spaltenname") Then
                        Select Case dr("Key")
                            Case "Index" 'DisplayIndex
                                If dr("value") < list.Columns.Count Then
                                    col.DisplayIndex = CInt(dr("Value"))
                                Else
                                    col.DisplayIndex = list.Columns.Count - 1
                                End If
                            Case "Visibility"
                                col.Visibility = CByte(dr("Value"))
                            Case "Width"
                                col.Width = CInt(dr("Value"))
                            Case "SortDir"
                                SortDir = CInt(dr("value"))
                            Case "SortIDX"
                                SortIDX = CInt(dr("value"))
                            Case "SortMemberPath"
                                SortMemberPath = CStr(dr("value"))
                        End Select
                        Exit For
                    End If
                    cnt += 1
                Catch ex As Exception
                    LogHandler.LogError(GetType(FMWPFLayer), String.Format("Error restoring Column Information for Column {0}.", col.Header), ex)
                End Try
            Next
        Next

        If SortMemberPath <> String.Empty Then
            SortDataGrid(list, SortIDX, SortDir, SortMemberPath)
        End If
    End Sub
    ''' <summary>
    ''' Saves each column's rendered ActualWidth and current DisplayIndex under its Header. That
    ''' costs two lookups and two writes per column. Visibility and sort state are not written here.
    ''' </summary>
    Public Shared Sub SaveDataGridAnsicht(ds As TORTERIO.XMLStructure.TORTERIODataSource, datagrid As TORTERIO.Wpf.Controls.DataGrid, bereich As String, subbereich As String, userid As Integer)
        For Each dgc As TORTERIO.Wpf.Controls.DataGridColumn In datagrid.Columns
            SaveListenansicht(ds, bereich, subbereich, userid, dgc.Header, "Width", dgc.ActualWidth)
            SaveListenansicht(ds, bereich, subbereich, userid, dgc.Header, "Index", dgc.DisplayIndex)
        Next
    End Sub
    ''' <summary>
    ''' Same as SaveDataGridAnsicht for the advanced grid, keyed by column Name and using Width
    ''' instead of ActualWidth.
    ''' </summary>
    Public Shared Sub SaveAdvancedDataGridAnsicht(ds As TORTERIO.XMLStructure.TORTERIODataSource, datagrid As TORTERIO.ADGV.AdvancedDataGridView, bereich As String, subbereich As String, userid As Integer)
        For Each dgc In datagrid.Columns
            SaveListenansicht(ds, bereich, subbereich, userid, dgc.Name.ToString(), "Width", dgc.Width)
            SaveListenansicht(ds, bereich, subbereich, userid, dgc.Name.ToString(), "Index", dgc.DisplayIndex)
        Next
    End Sub
    ''' <summary>
    ''' Each iteration issues the same delete for the whole area, sub-area and user, and the column
    ''' itself is not passed to it.
    ''' </summary>
    Public Shared Sub DeleteADGVListenansicht(ds As TORTERIO.XMLStructure.TORTERIODataSource, bereich As String, subBereich As String, userID As String, datagrid As TORTERIO.ADGV.AdvancedDataGridView)
        For Each dgc In datagrid.Columns
            DeleteListenAnsicht(ds, bereich, subBereich, userID)
        Next
    End Sub
    ''' <summary>
    ''' Late-bound so that the WPF and TORTERIO grids share one routine. It relies on both exposing
    ''' Columns, Items.SortDescriptions and a per-column SortDirection.
    ''' </summary>
    Private Shared Sub SortDataGrid(ByVal dataGrid As Object, ByVal columnIndex As Integer, ByVal sortDirection As System.ComponentModel.ListSortDirection, ByVal SortMemberPath As String)
        ' columnIndex is a position in Columns. The Apply methods pass the stored SortIDX, or 0
        ' when none was stored.
        Dim column As Object = dataGrid.Columns(columnIndex)

        If SortMemberPath <> String.Empty Then
            ' Replaces any existing sort with one description, so the data is ordered by this
            ' member path alone.
            dataGrid.Items.SortDescriptions.Clear()
            dataGrid.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription(SortMemberPath, sortDirection))
            ' Clears every column's sort direction first, so only the chosen column shows one
            ' after the next line.
            For Each col In dataGrid.Columns
                col.SortDirection = Nothing
            Next
            column.SortDirection = sortDirection

            ' Re-applies the new sort description to the displayed items.
            dataGrid.Items.Refresh()
        End If
    End Sub
    ''' <summary>
    ''' Tree grid variant. It reorders and hides by removing and reinserting GridViewColumn objects
    ''' in the Columns collection.
    ''' </summary>
    Public Shared Sub ApplyListenansicht(ds As TORTERIO.XMLStructure.TORTERIODataSource, Bereich As String, SubBereich As String, UserID As Integer, list As TORTERIO.Wpf.Controls.TreeGrid.TreeGridView)
        Dim treegrid As TORTERIO.Wpf.Controls.TreeGrid.TreeGridView = list
        Dim dt As DataTable = LoadListenansicht(ds, Bereich, SubBereich, UserID)

        Dim collist As New List(Of System.Windows.Controls.GridViewColumn)
        ' Iterates over a copy because Index and Visibility handling remove and insert items in
        ' treegrid.Columns during the loop.
        collist.AddRange(treegrid.Columns.ToArray())

        For Each dr As DataRow In dt.Rows
            Dim cnt As Integer = 0
            For Each col As System.Windows.Controls.GridViewColumn In collist
                Try
                    ' Columns with an empty header never match a stored setting.
                    If col.Header <> String.Empty AndAlso col.Header = dr("Spaltenname") Then
                        Select Case dr("Key")
                            Case "Index" 'DisplayIndex
                                ' Value is the target position after removal. With 4 columns the
                                ' count drops to 3, so a Value of 3 or more appends the column and
                                ' a Value of 1 inserts it at position 1.
                                treegrid.Columns.Remove(col)
                                If dr("Value") >= treegrid.Columns.Count Then
                                    treegrid.Columns.Add(col)
                                Else
                                    treegrid.Columns.Insert(dr("Value"), col)
                                End If
                            Case "Visibility"
                                ' Hiding removes the column from the grid outright. Key order
                                ' applies Index rows before Visibility rows, so placement has
                                ' already been done when a column is removed.
                                If Not CBool(dr("value")) Then
                                    treegrid.Columns.Remove(col)
                                End If
                            Case "Width"
                                ' Width is set on the column object, which is still held in
                                ' collist even if it has been removed from the grid.
                                col.Width = CInt(dr("Value"))
                        End Select
                        Exit For
                    End If
                    cnt += 1
                Catch ex As Exception
                    LogHandler.LogError(GetType(FMWPFLayer), "Error restoring Column Information.", ex)
                End Try
            Next
        Next
    End Sub
End Class
