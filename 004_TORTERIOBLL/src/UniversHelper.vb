' Helpers for universe report data: removing duplicated table columns, applying localized column
' captions, reading dataset column metadata and emptying a temporary folder. The three metadata
' queries join report datasets, their fields and the table function
' fnREPORT_DATASET_COLUMNS_DISPLAYNAMES. That function receives the current, fallback and root
' languages from TORTERIOResourceManager.SR, and each query returns the DataTable from RunQuery.
' The DataSet overload of RemoveTabColumnsFromTable only chooses tables and leaves the column work
' to the DataTable overload.
Imports System.IO
Imports TORTERIO.BLL.Localization
Imports TORTERIO.XMLStructure
Public Class UniversHelper

    ''' <summary>
    ''' Entfernen von Kopien von Tabellenfeldern aus Universe Daten
    ''' </summary>
    Public Shared Sub RemoveTabColumnsFromTable(ds As DataSet, Optional tableName As String = Nothing, Optional columnNames As List(Of String) = Nothing)
        ' A Nothing data set makes this comparison Nothing, which If treats as False, so nothing
        ' happens for Nothing or for a set without tables.
        If ds?.Tables.Count > 0 Then
            ' In Visual Basic, Nothing compares equal to String.Empty, so an omitted table name
            ' processes every table, while an unknown name does nothing.
            If tableName <> String.Empty Then
                If ds.Tables.Contains(tableName) Then
                    RemoveTabColumnsFromTable(ds.Tables(tableName), columnNames)
                End If
            Else
                For Each tbl In ds.Tables
                    RemoveTabColumnsFromTable(tbl, columnNames)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Entfernen von Kopien von Tabellenfeldern aus Universe Daten
    ''' </summary>
    Public Shared Sub RemoveTabColumnsFromTable(dt As DataTable, Optional columnNames As List(Of String) = Nothing)
        If dt?.Columns.Count > 0 Then
            ' An explicit column list takes precedence, and names missing from the table are
            ' skipped; the _tab_ rule applies only when the list is Nothing or empty.
            If columnNames?.Count > 0 Then
                ' Löschen der angegebenen Datenspalten
                For Each colname In columnNames
                    If dt.Columns.Contains(colname) Then
                        dt.Columns.Remove(colname)
                    End If
                Next
            Else

                ' Löschen Datenspalten falls ihr Name "_tab_" enthält
                For i As Integer = dt.Columns.Count - 1 To 0 Step -1
                    ' The match is case-sensitive, so a column named ORDER_tab_ID is removed while
                    ' ORDER_TAB_ID is kept.
                    If dt.Columns(i).ColumnName.Contains("_tab_") Then
                        dt.Columns.RemoveAt(i)
                    End If
                Next
            End If
        End If
    End Sub
    Public Shared Sub GetColumnDisplayNames(ds As TORTERIODataSource, data As DataSet)
        If data?.Tables.Count > 0 Then
            ' Display names are fetched by the data set's name and matched to columns by exact
            ' key; a column without an entry keeps its current caption.
            Dim caprovider2 = Report.Word.GetColumnDisplayNames(ds, 0, data.DataSetName)
            If caprovider2?.Count > 0 Then
                For Each dt As DataTable In data.Tables
                    For Each col As DataColumn In dt.Columns
                        If caprovider2.ContainsKey(col.ColumnName) Then
                            col.Caption = caprovider2.Item(col.ColumnName)
                        End If
                    Next
                    ' AcceptChanges also commits any pending row changes in the table, marking its
                    ' rows as unchanged.
                    dt.AcceptChanges()
                Next
            End If
        End If
    End Sub

    Public Shared Function GetUniverseColumnDisplayNames(ds As TORTERIODataSource, dataSetName As String) As DataTable
        Dim sql As String = ""
        sql &= "select * " & vbCrLf
        sql &= "from T_REPORT_DATASETS ds" & vbCrLf
        sql &= "inner join T_REPORT_DATASET_FIELDS df on ds.ID = df.DATASET_ID" & vbCrLf
        sql &= "inner join [dbo].[fnREPORT_DATASET_COLUMNS_DISPLAYNAMES](@lang,@fall,@root) dn on df.COLUMN_ID = dn.COLUMN_ID" & vbCrLf
        ' The name is matched against both the display name and the internal dataset name, so rows
        ' from several datasets come back if their names coincide.
        sql &= "where (ds.DISPLAY_NAME = @dsname or ds.DATASET_NAME=@dsname)" & vbCrLf
        sql &= "order by dn.REPORT_COLUMN_NAME" & vbCrLf
        Dim tab = ds.RunQuery(sql, ds.GetNewParameter("@dsname", dataSetName),
              ds.GetNewParameter("@lang", TORTERIOResourceManager.SR.Language),
              ds.GetNewParameter("@fall", TORTERIOResourceManager.SR.FallBackLanguage),
              ds.GetNewParameter("@root", TORTERIOResourceManager.SR.RootLanguage))
        Return tab
    End Function

    Public Shared Function GetUniverseColumnDisplayNames(ds As TORTERIODataSource, dataSetID As Guid) As DataTable
        Dim sql As String = ""
        sql &= "select * " & vbCrLf
        sql &= "from T_REPORT_DATASETS ds" & vbCrLf
        sql &= "inner join T_REPORT_DATASET_FIELDS df on ds.ID = df.DATASET_ID" & vbCrLf
        sql &= "inner join [dbo].[fnREPORT_DATASET_COLUMNS_DISPLAYNAMES](@lang,@fall,@root) dn on df.COLUMN_ID = dn.COLUMN_ID" & vbCrLf
        ' Runs the same query as the name-based overload, but selects the dataset by its ID.
        sql &= "where ds.ID = @dsid" & vbCrLf
        sql &= "order by dn.REPORT_COLUMN_NAME" & vbCrLf
        Dim tab = ds.RunQuery(sql, ds.GetNewParameter("@dsid", dataSetID),
              ds.GetNewParameter("@lang", TORTERIOResourceManager.SR.Language),
              ds.GetNewParameter("@fall", TORTERIOResourceManager.SR.FallBackLanguage),
              ds.GetNewParameter("@root", TORTERIOResourceManager.SR.RootLanguage))
        Return tab
    End Function


    ''' <summary>
    ''' Covers the fields of all datasets rather than one, and returns only the type, the names, the
    ''' source display name and the dataset ID, sorted by display name.
    ''' </summary>
    Public Shared Function GetUniverseColumns(ds As TORTERIODataSource) As DataTable
        Dim sql As String = ""
        sql &= "select dc.DATATYPE,dc.COLUMN_NAME,dn.COLUMN_DISPLAY_NAME,dc.DATASOURCE_DISPLAYNAME,dn.REPORT_COLUMN_NAME,df.DATASET_ID " & vbCrLf
        sql &= "from T_REPORT_DATASETS ds" & vbCrLf
        sql &= "inner join T_REPORT_DATASET_FIELDS df on ds.ID = df.DATASET_ID" & vbCrLf
        sql &= "inner join T_REPORT_DATASET_COLUMNS dc on df.COLUMN_ID = dc.ID" & vbCrLf
        sql &= "inner join [dbo].[fnREPORT_DATASET_COLUMNS_DISPLAYNAMES](@lang,@fall,@root) dn on df.COLUMN_ID = dn.COLUMN_ID" & vbCrLf
        sql &= "order by dn.COLUMN_DISPLAY_NAME" & vbCrLf
        Dim tab = ds.RunQuery(sql,
              ds.GetNewParameter("@lang", TORTERIOResourceManager.SR.Language),
              ds.GetNewParameter("@fall", TORTERIOResourceManager.SR.FallBackLanguage),
              ds.GetNewParameter("@root", TORTERIOResourceManager.SR.RootLanguage))
        Return tab
    End Function

    Public Shared Sub CleanTempFolder(tmpFolder As String)
        Try
            ' Creates a missing folder, then deletes only its top-level files and keeps
            ' subfolders. Any error, such as a locked file, ends the loop silently and leaves the
            ' remaining files in place.
            If Not Directory.Exists(tmpFolder) Then Directory.CreateDirectory(tmpFolder)
            If Directory.Exists(tmpFolder) Then
                For Each f In Directory.GetFiles(tmpFolder)
                    File.Delete(f)
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
