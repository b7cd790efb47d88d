' Writes the rows of a DataTable into a spreadsheet, first by automating an installed Excel
' through late-bound COM and, if Excel cannot be started, by building the workbook with EPPlus
' instead. Both paths run the same steps: open the template or a blank workbook, set number
' formats per column from the .NET column type, optionally write the column names as a header row,
' write the values row by row, then apply auto width, bold header and filter. Set the public
' properties before calling ExportData, since both paths read them. The EPPlus path switches
' SpeichernUndSchliessen on, so it always asks for a folder and saves.
Imports System.IO
Imports System.Windows.Forms
Imports OfficeOpenXml

Namespace DatenExport
    Public Class ExcelExport
        ''' <summary>
        ''' The table given to the constructor; both export paths read it and nothing replaces it.
        ''' </summary>
        Private m_dt As DataTable
        ''' <summary>
        ''' 1-based sheet row where the header, or the first data row without a header, is written;
        ''' together with Startspalte it offsets every cell index.
        ''' </summary>
        Public Property Startzeile As Integer = 1

        Public Property Startspalte As Integer = 1
        ''' <summary>
        ''' Path of a workbook template; it is used only if the file exists, otherwise a blank
        ''' workbook is created.
        ''' </summary>
        Public Property Vorlage As String = ""
        Public Property AutoFilter As Boolean = True
        Public Property AutoSpaltenbreite As Boolean = True
        Public Property ShowUeberschrift As Boolean = True
        ''' <summary>
        ''' When true the user picks a folder and the workbook is saved there; on the COM path Excel
        ''' is then quit.
        ''' </summary>
        Public Property SpeichernUndSchliessen As Boolean = False

        Public Sub New(dt As DataTable)
            m_dt = dt
        End Sub

        ''' <summary>
        ''' Only a failure of CreateObject leads to the EPPlus fallback; any later error goes to the
        ''' outer Catch and is shown through LogHandler.
        ''' </summary>
        Public Sub ExportData()
            Try
                Dim xlApp As Object
                Try
                    xlApp = CreateObject("Excel.Application")
                Catch exStart As Exception
                    ExportDataUsingEPPlus()
                    Return
                End Try


                ' Excel is made visible so the user can see the workbook even when it is not
                ' saved.
                xlApp.Visible = True
                If Vorlage <> String.Empty Then
                    If File.Exists(Vorlage) Then
                        xlApp.Workbooks.Open(Vorlage)
                    Else
                        xlApp.workbooks.Add()
                    End If
                Else
                    xlApp.workbooks.Add()
                End If
                Dim xlBook = xlApp.Workbooks(1)

                Dim xlSheet As Object
                ' With a template, the data goes into the first worksheet of the opened workbook.
                xlSheet = xlApp.Worksheets(1)
                Dim xlRange = xlSheet.Range("A1")
                Dim xlX As Array

                Dim iRow As Integer = Startzeile
                Dim iCol As Integer = Startspalte
                ' Row count plus start row leaves room for the header, e.g. 10 rows from row 1
                ' gives row 11 as the last; 3 columns from column 1 gives 4.
                Dim iMaxRow As Integer = m_dt.Rows.Count + Startzeile
                Dim iMaxCol As Integer = m_dt.Columns.Count + Startspalte


                xlSheet.cells.Item(1, 1) = "asdfasdf"

                ' The block is read into a 2-D array so all cells are filled in memory and written
                ' back with one assignment instead of one COM call per cell.
                xlX = xlSheet.Range(xlSheet.cells.Item(1, 1), xlSheet.cells.Item(iMaxRow, iMaxCol)).Value

                For Each column As DataColumn In m_dt.Columns

                    If (column.DataType.Name = "DateTime") Then
                        xlSheet.Columns(iCol).EntireColumn.NumberFormat = "dd/mm/yyyy"
                    End If
                    iCol += 1
                Next
                iCol = Startspalte
                iRow = Startzeile
                If ShowUeberschrift Then
                    WriteUeberschrift(xlX, m_dt, iRow, iCol)

                    iRow += 1
                End If


                ' DateTime, Double and any type whose name contains "int" are stored as values;
                ' everything else gets a leading apostrophe so Excel keeps it as text, e.g.
                ' "00123" does not become 123. DBNull leaves the array cell as it was read.
                For Each dtRow As DataRow In m_dt.Rows
                    For Each dtCol As DataColumn In m_dt.Columns
                        If Not IsDBNull(dtRow.Item(dtCol.ColumnName)) Then
                            Select Case dtCol.DataType.Name
                                Case "DateTime", "Double"
                                    xlX(iRow, iCol) = dtRow.Item(dtCol.ColumnName)

                                Case Else
                                    If (dtCol.DataType.Name.ToLower.Contains("int")) Then
                                        xlX(iRow, iCol) = dtRow.Item(dtCol.ColumnName)

                                    Else
                                        xlX(iRow, iCol) = "'" & dtRow.Item(dtCol.ColumnName).ToString

                                    End If
                            End Select

                        End If
                        iCol += 1
                    Next
                    iRow += 1
                    iCol = Startspalte
                Next

                ' Writes the whole filled array back to the same range in one call.
                xlSheet.Range(xlSheet.cells.Item(1, 1), xlSheet.cells.Item(iMaxRow, iMaxCol)).Value2 = xlX

                If AutoSpaltenbreite Then
                    xlRange = xlSheet.Range(xlSheet.cells.Item(1, 1), xlSheet.cells.Item(iMaxRow, iMaxCol))
                    xlRange.EntireColumn.AutoFit()
                End If

                If ShowUeberschrift Then

                    xlSheet.Range(xlSheet.cells.Item(Startzeile, 1), xlSheet.cells.Item(Startzeile, iMaxCol)).Font.Bold = True
                    ' The filter spans from the header row down to iMaxRow.
                    xlSheet.Range(xlSheet.cells.Item(Startzeile, 1), xlSheet.cells.Item(iMaxRow, iMaxCol)).Autofilter()
                End If


                xlSheet.Range("A1").Select()

                If SpeichernUndSchliessen Then
                    Dim objFolderBrowser As New FolderBrowserDialog()
                    If objFolderBrowser.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        ' The file name is fixed, so a second export to the same folder targets
                        ' the same file; if the dialog is cancelled Excel stays open with the
                        ' unsaved workbook.
                        xlBook.SaveAs(Path.Combine(objFolderBrowser.SelectedPath, "ExcelExport.xlsx"))
                        xlApp.quit()
                    End If


                End If
                MsgBox("Der Export der Daten erfolgreich", MsgBoxStyle.Information)
            Catch ex As Exception
                LogHandler.ShowError(GetType(ExcelExport), "Fehler beim Schreiben der Daten in Excel" & vbNewLine & ex.Message, ex)

            End Try

        End Sub
        ''' <summary>
        ''' Writes each column name of m_dt into row RowUeberschrift of the array, starting at
        ''' idxCol; the indices are ByVal, so the caller moves on to the next row itself.
        ''' </summary>
        Private Sub WriteUeberschrift(ByRef x As Array, dt As DataTable, ByVal RowUeberschrift As Integer, ByVal idxCol As Integer)

            For Each col As DataColumn In m_dt.Columns

                x(RowUeberschrift, idxCol) = col.ColumnName.ToString()
                idxCol += 1

            Next



        End Sub
        Public Sub ExportDataUsingEPPlus()

            ' Without a visible Excel window the result must be written to a file, so saving is
            ' switched on.
            SpeichernUndSchliessen = True

            Dim p As ExcelPackage
            If Me.Vorlage <> String.Empty Then
                If File.Exists(Me.Vorlage) Then
                    ' The template is opened read-only as the package source; the result is
                    ' written only through SaveAs below.
                    p = New ExcelPackage(New FileInfo(Me.Vorlage), False)

                Else
                    p = New ExcelPackage()
                End If
            Else
                p = New ExcelPackage()
            End If

            ' Disposing the package at the end of the block frees it after saving or cancelling.
            Using p


                Dim xlBook = p.Workbook
                ' Data always goes into a newly added sheet named "User", also when a template was
                ' opened.
                Dim xlSheet = xlBook.Worksheets.Add("User")

                Dim iRow As Integer = Startzeile
                Dim iCol As Integer = Startspalte
                Dim iMaxRow As Integer = m_dt.Rows.Count + Startzeile
                Dim iMaxCol As Integer = m_dt.Columns.Count + Startspalte


                ' Used through its indexer to address single cells by sheet row and column.
                Dim xlRange = xlSheet.Cells(1, 1, iMaxRow, iMaxCol)

                For Each column As DataColumn In m_dt.Columns

                    If (column.DataType.Name = "DateTime") Then
                        xlSheet.Column(iCol).Style.Numberformat.Format = "dd/mm/yyyy"
                    ElseIf (column.DataType.Name.ToLower.Contains("int")) Then
                        ' Integer columns get the format "0" so they show without decimals.
                        xlSheet.Column(iCol).Style.Numberformat.Format = "0"
                    End If
                    iCol += 1
                Next
                iCol = Startspalte
                iRow = Startzeile
                If Me.ShowUeberschrift = True Then
                    For Each column As DataColumn In m_dt.Columns


                        xlRange(iRow, iCol).Value = column.ColumnName.ToString()
                        iCol += 1
                    Next
                    iRow += 1
                End If

                iCol = Startspalte
                For Each dtRow As DataRow In m_dt.Rows
                    For Each dtCol As DataColumn In m_dt.Columns
                        ' Same typing as the COM path, but text needs no apostrophe because EPPlus
                        ' stores .NET strings as text cells.
                        If Not IsDBNull(dtRow.Item(dtCol.ColumnName)) Then
                            Select Case dtCol.DataType.Name
                                Case "DateTime", "Double"
                                    xlRange(iRow, iCol).Value = dtRow.Item(dtCol.ColumnName)

                                Case Else
                                    If (dtCol.DataType.Name.ToLower.Contains("int")) Then
                                        xlRange(iRow, iCol).Value = dtRow.Item(dtCol.ColumnName)

                                    Else
                                        Dim x As Integer = 0
                                        Dim isInt = Integer.TryParse(dtRow.Item(dtCol.ColumnName).ToString, x)
                                        If isInt = True AndAlso dtRow.Item(dtCol.ColumnName).ToString <> x.ToString Then
                                            xlRange(iRow, iCol).Value = dtRow.Item(dtCol.ColumnName).ToString

                                        Else
                                            xlRange(iRow, iCol).Value = dtRow.Item(dtCol.ColumnName).ToString

                                        End If


                                    End If
                            End Select

                        End If
                        iCol += 1
                    Next
                    iRow += 1
                    iCol = Startspalte
                Next

                If Me.AutoSpaltenbreite = True Then
                    ' Dimension covers the used cells, so the auto width reaches exactly the
                    ' written header and data.
                    xlSheet.Cells(1, 1, xlSheet.Dimension.End.Row, xlSheet.Dimension.End.Column).AutoFitColumns()
                End If

                If Me.ShowUeberschrift Then

                    xlSheet.Cells(Startzeile, 1, Startzeile, iMaxCol).Style.Font.Bold = True

                    xlSheet.Cells(Startzeile, 1, Startzeile, iMaxCol).AutoFilter = True
                End If


                If Me.SpeichernUndSchliessen Then
                    Dim objFolderBrowser As New FolderBrowserDialog()
                    If objFolderBrowser.ShowDialog() = Windows.Forms.DialogResult.OK Then

                        ' A timestamp prefix gives each export its own file name instead of
                        ' overwriting the previous one.
                        p.SaveAs(New FileInfo(Path.Combine(objFolderBrowser.SelectedPath, Now.ToString("yyyyMMdd_hhmmss_") & "ExcelExport.xlsx")))

                    End If


                End If
                ' The message also appears when the folder dialog was cancelled and nothing was
                ' saved.
                MsgBox("Der Export der Daten in eine Excel-Datei erfolgreich", MsgBoxStyle.Information)
            End Using

        End Sub
    End Class

End Namespace
