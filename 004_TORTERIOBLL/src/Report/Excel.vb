' Exports each table of a DataSet into an Excel workbook through EPPlus, one worksheet per table,
' either into new sheets or into same-named sheets of a template. WriteExcel drives the flow for
' each table: FormatDatatableForExport reshapes the DataTable to the sheet's header cells,
' FormatDataTableValuesForUniverse rewrites values through ReplaceElement, the table is loaded at
' the configured start cell, and FormatExcelColumnsForUniverse applies number formats, hyperlinks
' and formulas. The hyperlink named style is created once per workbook and then found again by
' name.
Imports TORTERIO.PlugInLib
Imports TORTERIO.PlugInLib.Infrastructure
Imports TORTERIO.XMLStructure
Imports OfficeOpenXml
Imports OfficeOpenXml.Style.XmlAccess

Namespace Report
Public Class Excel
    ''' <summary>
    ''' Named style that GetHyperLinkStyle looks up case-insensitively and creates when it is
    ''' missing.
    ''' </summary>
    Public Const StyleName_HyperLink = "TORTERIO_HyperLink"

    ''' <summary>
    ''' Does nothing when the DataSet is Nothing or has no tables. duplicateColumn matters only with
    ''' WriteHeaders on: it also writes the column names into row 1, while LoadFromDataTable writes
    ''' its own header at DataStartCell, so with the default A2 the headers sit in rows 1 and 2 and
    ''' the data starts in row 3.
    ''' </summary>
    Public Shared Sub WriteExcel(ds As TORTERIODataSource, dataset As DataSet, config As ExcelReportConfig, Optional duplicateColumn As Boolean = True)

        If dataset IsNot Nothing AndAlso dataset.Tables.Count > 0 Then
            Dim count = 0
            Dim useTemplate = False
            Dim package As ExcelPackage

            If config.TemplatePath <> String.Empty AndAlso System.IO.File.Exists(config.TemplatePath) Then
                ' The template provides the starting content, and saving writes to OutPutPath.
                package = New ExcelPackage(New System.IO.FileInfo(config.OutPutPath), New System.IO.FileInfo(config.TemplatePath))
                If config.CreateWorksheets Then

                    Using package
                        If package.Workbook.Worksheets.Count > 0 Then
                            ' Deleting from the highest index down keeps the remaining indices
                            ' valid. The template's sheets are replaced by one empty sheet per
                            ' table, named after it, and the file is saved and reopened so the
                            ' main loop starts from that state.
                            For idx As Integer = package.Workbook.Worksheets.Count To 1 Step -1
                                package.Workbook.Worksheets.Delete(idx)
                            Next
                        End If
                        For Each dt As DataTable In dataset.Tables

                            package.Workbook.Worksheets.Add(dt.TableName)
                        Next
                        package.Save()
                    End Using
                    package = New ExcelPackage(New System.IO.FileInfo(config.OutPutPath))
                End If
                ' In template mode no sheets are added, so a table whose name matches no sheet is
                ' skipped.
                useTemplate = True
            Else
                package = New ExcelPackage(New System.IO.FileInfo(config.OutPutPath))
            End If

            Using package
                For Each dt As DataTable In dataset.Tables
                    ' An unnamed table gets Tabelle_ plus its zero-based position: the third table
                    ' becomes Tabelle_2.
                    Dim name = If(dt.TableName <> String.Empty, dt.TableName, "Tabelle_" & count)
                    Dim worksheet As ExcelWorksheet = Nothing
                    Dim offset = 1
                    If useTemplate Then
                        worksheet = package.Workbook.Worksheets(name)
                    Else
                        name = GetWorksheetName(package.Workbook, name)
                        worksheet = package.Workbook.Worksheets.Add(name)
                    End If

                    If worksheet IsNot Nothing Then
                        ' Columns are filtered and reordered against the sheet's header cells
                        ' before values are rewritten and loaded.
                        FormatDatatableForExport(worksheet, dt, config)
                        FormatDataTableValuesForUniverse(ds, dt, config)

                        If duplicateColumn AndAlso config.WriteHeaders Then
                            For Each column As DataColumn In dt.Columns
                                worksheet.Cells(1, offset).Value = column.ColumnName
                                offset += 1
                            Next
                        End If
                        ' Rows are inserted at the data start so that content below it is pushed
                        ' down and not overwritten. Large tables are inserted in chunks of 1000:
                        ' 2500 rows give inserts of 1000, 1000 and 500 at successive start rows.
                        If config.PreserveRowsBelowData Then
                            Dim dataStartRow = worksheet.Cells(config.DataStartCell).Start.Row
                            If dt.Rows.Count > 1000 Then
                                Dim rowsNeeded = dt.Rows.Count
                                Dim startRow = dataStartRow
                                While rowsNeeded > 0
                                    If rowsNeeded > 1000 Then
                                        worksheet.InsertRow(startRow, 1000)
                                        rowsNeeded -= 1000
                                        startRow += 1000
                                    Else
                                        worksheet.InsertRow(startRow, rowsNeeded)
                                        rowsNeeded = 0
                                    End If
                                End While
                            Else
                                worksheet.InsertRow(dataStartRow, dt.Rows.Count)
                            End If
                        End If
                        ' The header row is written only when WriteHeaders is set, and the data
                        ' then begins one row below DataStartCell.
                        worksheet.Cells(config.DataStartCell).LoadFromDataTable(dt, config.WriteHeaders)
                        If config.WriteHeaders AndAlso config.BoldHeader Then
                            ' Targets row 1 across the used columns, which holds the names written
                            ' by the duplicateColumn block, or the loaded header when
                            ' DataStartCell is in row 1.
                            Dim header = worksheet.Cells(1, 1, 1, worksheet.Dimension.Columns)
                            header.Style.Font.Bold = True
                        End If
                        If config.WriteHeaders AndAlso config.FilterHeaderActive Then
                            Dim header = worksheet.Cells(1, 1, 1, worksheet.Dimension.Columns)
                            header.AutoFilter = True
                        End If
                        FormatExcelColumnsForUniverse(package, worksheet, dt, config)

                        ' Each column is autofitted over the used rows; a failure on one column is
                        ' ignored so the export continues.
                        For col_num As Integer = 1 To worksheet.Dimension.Columns - 1
                            Dim col_letter1 = ExcelCellBase.GetAddress(1, col_num)
                            Dim col_letter2 = ExcelCellBase.GetAddress(worksheet.Dimension.Rows, col_num)

                            Try
                                worksheet.Cells(col_letter1 & ":" & col_letter2).AutoFitColumns()
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                    count += 1
                Next
                package.Save()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Aligns the DataTable to the header cells that run right from DataTableColumnCheckStartCell.
    ''' Reading stops at the first cell with no value, and empty texts are skipped. Names are
    ''' compared case-insensitively: columns not listed are removed, and listed ones are moved to
    ''' their header position. Example: headers Name and Date against columns Date, ID and NAME
    ''' leave NAME at 0 and Date at 1, with ID removed.
    ''' </summary>
    Private Shared Sub FormatDatatableForExport(worksheet As ExcelWorksheet, dt As DataTable, config As ExcelReportConfig)
        If config.DataTableColumnCheckStartCell <> String.Empty Then
            Dim lst As New List(Of String)
            Dim cell = worksheet.Cells(config.DataTableColumnCheckStartCell)
            Dim start_col = cell.Start.Column
            Dim start_row = cell.Start.Row
            Dim value = worksheet.GetValue(start_row, start_col)
            If value IsNot Nothing Then
                While worksheet.GetValue(start_row, start_col) IsNot Nothing

                    value = worksheet.GetValue(start_row, start_col)
                    If value IsNot Nothing AndAlso value.ToString() <> String.Empty Then
                        lst.Add(value.ToString().ToLower)
                    End If
                    start_col += 1
                End While

                ' When no header cell has text, the table is left unchanged.
                If lst.Count > 0 Then
                    For i As Integer = dt.Columns.Count - 1 To 0 Step -1
                        Dim col = dt.Columns(i)
                        If Not lst.Contains(col.ColumnName.ToLower) Then
                            dt.Columns.Remove(col)
                        End If
                    Next
                    For index As Integer = 0 To lst.Count - 1
                        Dim name = lst(index)
                        Dim column As DataColumn = Nothing
                        For Each col As DataColumn In dt.Columns
                            If col.ColumnName.ToLower = name.ToLower Then
                                column = col
                                Exit For
                            End If
                        Next
                        If column IsNot Nothing Then
                            dt.Columns(name).SetOrdinal(index)

                            ' The caption comes from row 2, counted from column A by header
                            ' position, and is used only when that cell is not empty.
                            Dim colobj = worksheet.GetValue(2, index + 1)
                            If colobj IsNot Nothing AndAlso colobj <> String.Empty Then
                                dt.Columns(name).Caption = colobj.ToString
                            End If
                        Else
                            ' A header with no matching column adds a new column named in lower
                            ' case, with no data type given.
                            dt.Columns.Add(name)
                            dt.Columns(name).SetOrdinal(index)
                        End If
                    Next
                    dt.AcceptChanges()
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' Each cell is replaced by the value ReplaceElement.GetValue returns for its row and column
    ''' name, but only when that value has exactly the column's DataType and is not empty. Any
    ''' exception leaves that cell as it was.
    ''' </summary>
    Private Shared Sub FormatDataTableValuesForUniverse(ds As TORTERIODataSource, dt As DataTable, config As ExcelReportConfig)
        If config.FormatDataTableValuesForUniverse AndAlso ds IsNot Nothing Then
            For Each row As DataRow In dt.Rows
                For Each item As DataColumn In dt.Columns
                    Try
                        Dim value = ReplaceElement.GetValue(ds, row, item.ColumnName, "")
                        If item.DataType Is value.GetType AndAlso value <> String.Empty Then
                            row(item) = value
                        End If
                    Catch ex As Exception

                    End Try
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' col_idx counts worksheet columns from column A in DataTable order, so the formats match the
    ''' loaded data when DataStartCell lies in column A. Date, Integer and Double columns get
    ''' whole-column number formats.
    ''' </summary>
    Private Shared Sub FormatExcelColumnsForUniverse(package As ExcelPackage, worksheet As ExcelWorksheet, dt As DataTable, config As ExcelReportConfig)
        If config.FormatDataTableValuesForUniverse Then
            Dim col_idx = 1
            ' Hyperlink conversion runs only when this configuration property is not empty.
            Dim updateLinks As Boolean = PropertyService.Get(Of String)(Configs.RKVView_Baudokumentation_Update360Template, "") <> String.Empty
            Dim hyperlinkStyle As ExcelNamedStyleXml = GetHyperLinkStyle(package.Workbook)
            Dim header = worksheet.Cells(config.DataStartCell)
            Dim start_col = header.Start.Column
            Dim start_row = header.Start.Row
            For Each col As DataColumn In dt.Columns
                If col.DataType Is GetType(Date) Then
                    worksheet.Column(col_idx).Style.Numberformat.Format = "dd.MM.yyyy HH:mm:ss"
                ElseIf col.DataType Is GetType(Integer) Then
                    worksheet.Column(col_idx).Style.Numberformat.Format = "0"
                ElseIf col.DataType Is GetType(Double) Then
                    worksheet.Column(col_idx).Style.Numberformat.Format = "0.00"
                End If
                If updateLinks AndAlso col.ColumnName Like "*_lnk_*" Then
                    For index As Integer = 0 To dt.Rows.Count - 1
                        Dim value As String = CStr(dt.Rows(index)(col.ColumnName).ToString())

                        If value <> String.Empty Then
                            Dim link = value.Substring("=hyperlink('".Length)
                            Dim txt = link.Substring(link.IndexOf(";") + 2, link.Length - 4 - link.IndexOf(";"))

                            link = link.Substring(0, link.IndexOf(";") - 1)

                            ' Writes at row index+3, where data starts with the default A2 and
                            ' headers on.
                            With worksheet.Cells(index + 3, col_idx)
                                .Hyperlink = New Uri(link)
                                .StyleName = hyperlinkStyle.Name
                                .Value = txt
                            End With
                        End If
                    Next

                End If
                ' Formula text from columns whose name matches this Like pattern is set as a cell
                ' formula at the data start row plus the record index.
                If col.ColumnName Like "*_Formula_*" Then
                    For index As Integer = 0 To dt.Rows.Count - 1
                        Dim value As String = CStr(dt.Rows(index)(col.ColumnName).ToString())

                        If value <> String.Empty Then
                            Dim excelcell = worksheet.Cells(index + start_row, col_idx)

                            excelcell.Formula = value
                        End If
                    Next

                End If
                col_idx += 1
            Next
        End If

    End Sub

    ''' <summary>
    ''' Appends _count recursively until the name is free. Each step extends the name just tried, so
    ''' with Data and Data_1 taken the result is Data_1_2.
    ''' </summary>
    Private Shared Function GetWorksheetName(workbook As ExcelWorkbook, name As String, Optional count As Integer = 0) As String
        GetWorksheetName = name
        If workbook IsNot Nothing AndAlso workbook.Worksheets(name) IsNot Nothing Then
            count += 1
            GetWorksheetName = GetWorksheetName(workbook, name & "_" & count, count)
        End If
    End Function

    ''' <summary>
    ''' Opens the workbook only to read its sheet names in workbook order, and nothing is saved.
    ''' </summary>
    Public Shared Function GetWorksheetNames(templatePath As String) As List(Of String)
        GetWorksheetNames = New List(Of String)
        Using package As New ExcelPackage(New System.IO.FileInfo(templatePath))
            For Each worksheet As ExcelWorksheet In package.Workbook.Worksheets
                GetWorksheetNames.Add(worksheet.Name)
            Next
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing when the workbook or its named styles are absent, or when no name matches
    ''' case-insensitively.
    ''' </summary>
    Public Shared Function GetStyleByName(workbook As ExcelWorkbook, name As String) As ExcelNamedStyleXml
        GetStyleByName = Nothing
        If workbook?.Styles?.NamedStyles IsNot Nothing Then
            For Each style As ExcelNamedStyleXml In workbook.Styles.NamedStyles
                If style.Name.ToLower = name.ToLower Then
                    Return style
                End If

            Next
        End If
    End Function

    ''' <summary>
    ''' Returns the existing style or creates it with an underlined blue font, so repeated exports
    ''' into the same workbook share one style.
    ''' </summary>
    Public Shared Function GetHyperLinkStyle(workbook As ExcelWorkbook) As ExcelNamedStyleXml

        GetHyperLinkStyle = GetStyleByName(workbook, StyleName_HyperLink)
        If GetHyperLinkStyle Is Nothing Then
            GetHyperLinkStyle = workbook.Styles.CreateNamedStyle(StyleName_HyperLink)

            GetHyperLinkStyle.Style.Font.UnderLine = True
            GetHyperLinkStyle.Style.Font.Color.SetColor(System.Drawing.Color.Blue)

        End If
    End Function


End Class
End Namespace
