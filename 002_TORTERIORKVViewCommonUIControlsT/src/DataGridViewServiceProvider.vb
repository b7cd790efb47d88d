' Adds shared services to Windows Forms DataGridViews: styling, a function panel for Excel export
' and printing, and a Fill helper that keeps the view state across a rebind. Register gives each
' grid a GUID-string key in m_Grids. The same key indexes the cached scroll bars, the corner
' button and the open panel. It is also written into each helper control's Tag, so that shared
' event handlers can find their grid from the sender alone. Printing runs from PrintPage callbacks
' that find the grid through the PrintDocument's DocumentName and resume at the shared
' m_CurrentRow.
Imports TORTERIO.BLL
Imports TORTERIO.Tools

Imports System.ComponentModel
Imports System.IO
Imports System.Drawing.Printing

Public Class DataGridViewServiceProvider

#Region "Memberfelder"
    
    ''' <summary>
    ''' Grid key to grid. Every other dictionary below uses the same key, and keys are only added
    ''' here, never removed.
    ''' </summary>
    Private Shared m_Grids As New Dictionary(Of String, DataGridView)
    Private Shared m_GridExtControls As New Dictionary(Of String, UserControl)
    ''' <summary>
    ''' At most one corner button per grid key, created hidden by AddExtControlButton and shown by
    ''' OnMouseMove.
    ''' </summary>
    Private Shared m_GridExtControlsButtons As New Dictionary(Of String, Button)
    Private Shared m_VScrollBars As New Dictionary(Of String, VScrollBar)
    Private Shared m_HScrollBars As New Dictionary(Of String, HScrollBar)
    ''' <summary>
    ''' Index of the next grid row to print. It is shared by all grids, so it holds the position of
    ''' only one print run at a time.
    ''' </summary>
    Private Shared m_CurrentRow As Integer = 0

#End Region

#Region "Methoden"

    ''' <summary>
    ''' Removing the handlers before adding them means a second Register of the same grid still
    ''' leaves one handler per event, since RemoveHandler on a handler that is not attached does
    ''' nothing. On the first call the scroll bars are not yet cached when the button is placed, so
    ''' it gets zero offsets. OnScrollBarVisibleChanged moves it once a bar shows or hides.
    ''' </summary>
    Public Shared Sub Register(ByVal dgv As DataGridView)
        GetOrRegisterDGVKey(dgv)
        RemoveEvents(dgv)
        AddEvents(dgv)
        CorrectDPIScaling(dgv)
        AddExtControlButton(dgv)
        GetScrollBars(dgv)
    End Sub

    ''' <summary>
    ''' Builds new style objects on each call and assigns them to the grid. It does not depend on
    ''' Register and can be called on any grid.
    ''' </summary>
    Public Shared Sub StyleDataGrid(ByVal dgv As DataGridView)
        Dim cls_DataGridViewAlternatingRowStyle As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim cls_DataGridViewHeaderStyle As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim cls_DataGridViewDefaultStyle As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim cls_DataGridViewRowHeaderStyle As DataGridViewCellStyle = New DataGridViewCellStyle()

        cls_DataGridViewHeaderStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        cls_DataGridViewHeaderStyle.BackColor = Color.FromArgb(252, 185, 151)
        cls_DataGridViewHeaderStyle.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
        cls_DataGridViewHeaderStyle.ForeColor = SystemColors.WindowText
        cls_DataGridViewHeaderStyle.SelectionBackColor = Color.FromArgb(252, 185, 151)
        cls_DataGridViewHeaderStyle.SelectionForeColor = SystemColors.ControlText
        cls_DataGridViewHeaderStyle.WrapMode = DataGridViewTriState.True

        cls_DataGridViewDefaultStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        cls_DataGridViewDefaultStyle.BackColor = SystemColors.Window
        cls_DataGridViewDefaultStyle.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        cls_DataGridViewDefaultStyle.ForeColor = SystemColors.ControlText
        cls_DataGridViewDefaultStyle.SelectionBackColor = Color.Khaki
        cls_DataGridViewDefaultStyle.SelectionForeColor = SystemColors.ControlText
        cls_DataGridViewDefaultStyle.WrapMode = DataGridViewTriState.False

        cls_DataGridViewRowHeaderStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        cls_DataGridViewRowHeaderStyle.BackColor = SystemColors.Control
        cls_DataGridViewRowHeaderStyle.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        cls_DataGridViewRowHeaderStyle.ForeColor = SystemColors.WindowText
        cls_DataGridViewRowHeaderStyle.SelectionBackColor = SystemColors.Highlight
        cls_DataGridViewRowHeaderStyle.SelectionForeColor = SystemColors.HighlightText
        cls_DataGridViewRowHeaderStyle.WrapMode = DataGridViewTriState.True

        cls_DataGridViewAlternatingRowStyle.BackColor = Color.Cornsilk

        dgv.DefaultCellStyle = cls_DataGridViewDefaultStyle
        dgv.AlternatingRowsDefaultCellStyle = cls_DataGridViewAlternatingRowStyle
        dgv.ColumnHeadersDefaultCellStyle = cls_DataGridViewHeaderStyle
        dgv.BackgroundColor = System.Drawing.Color.White
        dgv.BorderStyle = BorderStyle.None
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        ' Without this, the visual style theme paints the column headers and the header BackColor
        ' set above would not show.
        dgv.EnableHeadersVisualStyles = False
        dgv.RowHeadersDefaultCellStyle = cls_DataGridViewRowHeaderStyle
        dgv.RowHeadersWidth = 25
    End Sub

    ''' <summary>
    ''' Looks for the grid by a linear search with Equals and returns its existing key. Otherwise it
    ''' stores the grid under a new GUID string, so calling it on an unknown grid registers that
    ''' grid as a side effect.
    ''' </summary>
    Private Shared Function GetOrRegisterDGVKey(ByVal dgv As DataGridView) As String
        For Each strDKey As String In Tools.DataGridViewServiceProvider.m_Grids.Keys
            If Tools.DataGridViewServiceProvider.m_Grids.Item(strDKey).Equals(dgv) Then
                Return strDKey
            End If
        Next
        Dim strKey As String = System.Guid.NewGuid.ToString
        m_Grids.Add(strKey, dgv)
        Return strKey
    End Function

    Private Shared Sub AddEvents(ByVal dgv As DataGridView)
        AddHandler dgv.MouseMove, AddressOf OnMouseMove
        AddHandler dgv.KeyDown, AddressOf OnKeyDown
        AddHandler dgv.KeyUp, AddressOf OnKeyUp
        AddHandler dgv.Paint, AddressOf OnPaint
    End Sub

    Private Shared Sub RemoveEvents(ByVal dgv As DataGridView)
        RemoveHandler dgv.MouseMove, AddressOf OnMouseMove
        RemoveHandler dgv.KeyDown, AddressOf OnKeyDown
        RemoveHandler dgv.KeyUp, AddressOf OnKeyUp
        RemoveHandler dgv.Paint, AddressOf OnPaint
    End Sub

    Private Shared Sub CorrectDPIScaling(ByVal dgv As DataGridView)
        HighDPIInfo.CorrectDPIScaleForControl(dgv)
    End Sub

    ''' <summary>
    ''' Clears any cached bars and their VisibleChanged handlers first, so a re-registration does
    ''' not add the same key twice. The grid hosts its own HScrollBar and VScrollBar as child
    ''' controls, which the loop finds in dgv.Controls.
    ''' </summary>
    Private Shared Sub GetScrollBars(ByVal dgv As DataGridView)
        Dim strDGV As String = GetOrRegisterDGVKey(dgv)

        If m_HScrollBars.ContainsKey(strDGV) Then
            RemoveHandler m_HScrollBars.Item(strDGV).VisibleChanged, AddressOf OnScrollBarVisibleChanged
            m_HScrollBars.Remove(strDGV)
        End If
        If m_VScrollBars.ContainsKey(strDGV) Then
            RemoveHandler m_VScrollBars.Item(strDGV).VisibleChanged, AddressOf OnScrollBarVisibleChanged
            m_VScrollBars.Remove(strDGV)
        End If

        For Each ctrl As Control In dgv.Controls
            If TypeOf ctrl Is HScrollBar Then
                m_HScrollBars.Add(strDGV, CType(ctrl, HScrollBar))
                ' The Tag carries the grid key so OnScrollBarVisibleChanged can find the grid from
                ' the bar.
                m_HScrollBars.Item(strDGV).Tag = strDGV
                AddHandler CType(ctrl, HScrollBar).VisibleChanged, AddressOf OnScrollBarVisibleChanged
            End If
            If TypeOf ctrl Is VScrollBar Then
                m_VScrollBars.Add(strDGV, CType(ctrl, VScrollBar))
                m_VScrollBars.Item(strDGV).Tag = strDGV
                AddHandler CType(ctrl, VScrollBar).VisibleChanged, AddressOf OnScrollBarVisibleChanged
            End If
            ' Stops scanning once both bars are cached.
            If m_HScrollBars.ContainsKey(strDGV) AndAlso m_VScrollBars.ContainsKey(strDGV) Then
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' "horizontal" receives the vertical bar's width, which is the space it takes from the right
    ''' edge. "vertical" receives the horizontal bar's height, which is the space taken from the
    ''' bottom. Each output is left untouched when its bar is missing or hidden, so callers start
    ''' both at 0.
    ''' </summary>
    Private Shared Sub GetScrollBarOffsets(ByVal dgv As DataGridView, ByRef horizontal As Integer, ByRef vertical As Integer)
        Dim strDGV As String = GetOrRegisterDGVKey(dgv)
        If m_VScrollBars.ContainsKey(strDGV) AndAlso m_VScrollBars.Item(strDGV).Visible Then horizontal = m_VScrollBars.Item(strDGV).Width
        If m_HScrollBars.ContainsKey(strDGV) AndAlso m_HScrollBars.Item(strDGV).Visible Then vertical = m_HScrollBars.Item(strDGV).Height
    End Sub

    ''' <summary>
    ''' Replaces any existing button with a new 15×15 one at the bottom-right corner, inside visible
    ''' scroll bars. For example, a 400×300 grid with a visible 17-pixel vertical bar and no
    ''' horizontal bar puts it at (368, 285).
    ''' </summary>
    Private Shared Sub AddExtControlButton(ByVal dgv As DataGridView)
        Dim btnOpen As Button = Nothing
        Dim strDGV As String = GetOrRegisterDGVKey(dgv)
        RemoveExtControlButton(dgv)

        btnOpen = New Button
        m_GridExtControlsButtons.Add(strDGV, btnOpen)
        Dim basel As Integer = 0, baset As Integer = 0
        GetScrollBarOffsets(dgv, basel, baset)
        btnOpen.Size = New Size(15, 15)
        btnOpen.Location = New Point(dgv.Width - btnOpen.Width - basel, dgv.Height - btnOpen.Height - baset)
        ' The anchor keeps the button in the corner when the grid is resized.
        btnOpen.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnOpen.Tag = strDGV
        btnOpen.Visible = False

        AddHandler btnOpen.Click, AddressOf OnExtControlButtonClick
        dgv.Controls.Add(btnOpen)
    End Sub

    Private Shared Sub RemoveExtControlButton(ByVal dgv As DataGridView)
        Dim strDGV As String = GetOrRegisterDGVKey(dgv)
        If m_GridExtControlsButtons.ContainsKey(strDGV) Then
            Dim btnOpen As Button = m_GridExtControlsButtons.Item(strDGV)
            dgv.Controls.Remove(btnOpen)
            RemoveHandler btnOpen.Click, AddressOf OnExtControlButtonClick
            m_GridExtControlsButtons.Remove(strDGV)
        End If
    End Sub

    ''' <summary>
    ''' Opens the function panel just above the corner button, 15 pixels higher than the button's
    ''' own position. It removes any existing panel first, so each grid has at most one.
    ''' </summary>
    Private Shared Sub AddExtControl(ByVal dgv As DataGridView)
        Dim ext As ucDGVSPFunc = Nothing
        Dim strDGV As String = GetOrRegisterDGVKey(dgv)
        RemoveExtControl(dgv)
        ext = New ucDGVSPFunc
        m_GridExtControls.Add(strDGV, ext)
        Dim basel As Integer = 0, baset As Integer = 0
        GetScrollBarOffsets(dgv, basel, baset)
        ext.Location = New Point(dgv.Width - ext.Width - basel, dgv.Height - ext.Height - baset - 15)
        ext.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        ext.Tag = strDGV
        AddHandler ext.ExportDGV, AddressOf OnExportDGV
        AddHandler ext.PrintDGV, AddressOf OnPrintDGV
        AddHandler ext.Close, AddressOf OnCloseFunctionPanel
        dgv.Controls.Add(ext)
        ' Focus goes to the new panel.
        ext.Focus()
    End Sub

    ''' <summary>
    ''' Detaches the panel from the grid and unhooks its three events before dropping it from the
    ''' dictionary, so the shared handlers are no longer reachable through it.
    ''' </summary>
    Private Shared Sub RemoveExtControl(ByVal dgv As DataGridView)
        Dim strDGV As String = GetOrRegisterDGVKey(dgv)
        If m_GridExtControls.ContainsKey(strDGV) Then
            Dim ext As ucDGVSPFunc = CType(m_GridExtControls.Item(strDGV), ucDGVSPFunc)
            dgv.Controls.Remove(ext)
            RemoveHandler ext.ExportDGV, AddressOf OnExportDGV
            RemoveHandler ext.PrintDGV, AddressOf OnPrintDGV
            RemoveHandler ext.Close, AddressOf OnCloseFunctionPanel
            m_GridExtControls.Remove(strDGV)
        End If
    End Sub

    ''' <summary>
    ''' Toggles the panel. The button's Tag holds the grid key.
    ''' </summary>
    Private Shared Sub OnExtControlButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim strDGV As String = CType(sender, Button).Tag
        Dim dgv As DataGridView = m_Grids.Item(strDGV)
        If m_GridExtControls.ContainsKey(strDGV) Then
            RemoveExtControl(dgv)
        Else
            AddExtControl(dgv)
        End If
    End Sub

#End Region

#Region "Eventhandler"

    ''' <summary>
    ''' Shows the corner button while the pointer is within 100 pixels of both the right and bottom
    ''' edges. Elsewhere it hides the button, but only while no panel is open, so the button stays
    ''' available to close it.
    ''' </summary>
    Private Shared Sub OnMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        If TypeOf sender Is DataGridView Then
            Dim dgv As DataGridView = CType(sender, DataGridView)
            Dim strDGV As String = GetOrRegisterDGVKey(CType(sender, DataGridView))
            If m_GridExtControlsButtons.ContainsKey(strDGV) Then
                Dim btnOpen As Button = m_GridExtControlsButtons.Item(strDGV)
                If e.X > dgv.Width - 100 AndAlso e.Y > dgv.Height - 100 Then
                    btnOpen.Visible = True
                Else
                    If Not m_GridExtControls.ContainsKey(strDGV) Then btnOpen.Visible = False
                End If
            End If
        End If
    End Sub

    Private Shared Sub OnKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If TypeOf sender Is DataGridView Then
            ' Matches pressing Shift while Ctrl is held. Pressing Ctrl after Shift reports KeyCode
            ' ControlKey and is not matched. AddExtControl replaces a panel that is already open.
            If e.KeyCode = Keys.ShiftKey AndAlso e.Control Then
                AddExtControl(CType(sender, DataGridView))
            End If
        End If
    End Sub

    Private Shared Sub OnKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
    End Sub

    Private Shared Sub OnPaint(ByVal sender As Object, ByVal e As PaintEventArgs)
    End Sub

    ''' <summary>
    ''' Recomputes the button and panel positions with the same formulas used when they were
    ''' created, so both stay clear of a scroll bar that has just appeared or disappeared.
    ''' </summary>
    Private Shared Sub OnScrollBarVisibleChanged(ByVal sender As Object, ByVal e As EventArgs)
        If TypeOf sender Is ScrollBar Then
            Dim strDGV As String = CType(sender, ScrollBar).Tag
            Dim btnOpen As Button = Nothing
            Dim ext As ucDGVSPFunc = Nothing
            If m_GridExtControlsButtons.ContainsKey(strDGV) Then btnOpen = m_GridExtControlsButtons.Item(strDGV)
            If m_GridExtControls.ContainsKey(strDGV) Then ext = CType(m_GridExtControls.Item(strDGV), ucDGVSPFunc)
            Dim basel As Integer = 0, baset As Integer = 0
            Dim dgv As DataGridView = m_Grids.Item(strDGV)
            GetScrollBarOffsets(dgv, basel, baset)
            If btnOpen IsNot Nothing Then btnOpen.Location = New Point(dgv.Width - btnOpen.Width - basel, dgv.Height - btnOpen.Height - baset)
            If ext IsNot Nothing Then ext.Location = New Point(dgv.Width - ext.Width - basel, dgv.Height - ext.Height - baset - 15)
        End If
    End Sub

    ''' <summary>
    ''' The panel's Tag holds the grid key set in AddExtControl.
    ''' </summary>
    Private Shared Sub OnCloseFunctionPanel(ByVal sender As Object, ByVal e As EventArgs)
        Dim strDGV As String = CType(sender, ucDGVSPFunc).Tag
        If m_Grids.Item(strDGV) IsNot Nothing Then RemoveExtControl(m_Grids.Item(strDGV))
    End Sub

    ''' <summary>
    ''' Builds a DataTable from the visible columns that have both a DataPropertyName and a
    ''' HeaderText, fills it from each row's bound item, and writes it to Excel.
    ''' </summary>
    Private Shared Sub OnExportDGV(ByVal sender As Object, ByVal e As EventArgs)
        If TypeOf sender Is ucDGVSPFunc Then
            Try
                Dim uc As ucDGVSPFunc = CType(sender, ucDGVSPFunc)
                Dim dgv As DataGridView = m_Grids.Item(uc.Tag)

                Dim cls_Table As System.Data.DataTable = New System.Data.DataTable
                For Each col As System.Windows.Forms.DataGridViewColumn In dgv.Columns
                    ' Column types not listed below leave clm as Nothing and are not exported.
                    If col.Visible AndAlso Not col.DataPropertyName = String.Empty AndAlso Not col.HeaderText = String.Empty Then
                        Dim clm As System.Data.DataColumn = Nothing
                        ' Repeated headers (such as three "ABW %" columns) get a number, since a DataTable needs unique names.
                        Dim strHeader As String = col.HeaderText
                        Dim n As Integer = 1
                        ' With three "ABW %" columns, the second pass raises n to 2 and gives "ABW
                        ' % 2", and the third gives "ABW % 3".
                        While cls_Table.Columns.Contains(strHeader) : n += 1 : strHeader = col.HeaderText & " " & n : End While
                        If TypeOf col Is System.Windows.Forms.DataGridViewTextBoxColumn OrElse _
                        TypeOf col Is System.Windows.Forms.DataGridViewLinkColumn Then
                            clm = cls_Table.Columns.Add(strHeader)
                        ElseIf TypeOf col Is System.Windows.Forms.DataGridViewCheckBoxColumn Then
                            clm = cls_Table.Columns.Add(strHeader)
                            ' Check box values are exported as text, so an unset cell reads
                            ' "nein".
                            clm.DefaultValue = "nein"
                        ElseIf TypeOf col Is CalendarColumn Then
                            clm = cls_Table.Columns.Add(strHeader, GetType(Date))
                        End If
                        If Not clm Is Nothing Then
                            ' The Caption keeps the DataPropertyName, which the row loop below
                            ' uses to read the value from the bound item.
                            clm.Caption = col.DataPropertyName
                            If col.HasDefaultCellStyle AndAlso Not col.DefaultCellStyle.NullValue Is Nothing Then
                                If clm.DataType Is GetType(Date) Then
                                    ' A Date column cannot take an empty-string default, so an
                                    ' empty NullValue is skipped for it.
                                    If col.DefaultCellStyle.NullValue <> String.Empty Then
                                        clm.DefaultValue = col.DefaultCellStyle.NullValue
                                    End If
                                Else
                                    clm.DefaultValue = col.DefaultCellStyle.NullValue
                                End If
                            End If
                        End If
                    End If
                Next

                ' Each grid row must have a DataBoundItem that can be indexed by property name,
                ' such as a DataRowView. Values are read late-bound through obj(col.Caption).
                For Each row As System.Windows.Forms.DataGridViewRow In dgv.Rows
                    Dim obj As Object = row.DataBoundItem
                    Dim addRow As System.Data.DataRow = cls_Table.NewRow
                    For Each col As System.Data.DataColumn In cls_Table.Columns
                        If col.DataType Is GetType(String) OrElse col.DataType Is GetType(Boolean) OrElse col.DataType Is GetType(Date) Then
                            Dim _o As Object = obj(col.Caption)
                            If Not IsDBNull(_o) Then
                                ' Booleans are written as "ja"/"nein" text into the String column.
                                ' DBNull values are left unset so the column default applies.
                                If TypeOf _o Is Boolean Then
                                    addRow(col) = If(CBool(_o), "ja", "nein")
                                Else
                                    addRow(col) = obj(col.Caption)
                                End If
                            End If
                        End If
                    Next
                    cls_Table.Rows.Add(addRow)
                Next

                If Not cls_Table Is Nothing Then
                    Dim ds As New System.Data.DataSet
                    ds.Tables.Add(cls_Table)

                    Dim _cfg As New BLL.Report.ExcelReportConfig("DataGridView")

                    ' The path of the written file is read back from _cfg.OutPutPath. A missing
                    ' file is reported as an error instead of being offered to the user.
                    BLL.Report.Excel.WriteExcel(Nothing, ds, _cfg, True)
                    If System.IO.File.Exists(_cfg.OutPutPath) Then
                        If MsgBox("Möchten Sie den Export öffnen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Bericht...") = MsgBoxResult.Yes Then System.Diagnostics.Process.Start(_cfg.OutPutPath)
                    Else
                        LogHandler.ShowError(GetType(DataGridViewServiceProvider), "Fehler beim Erstellen des Exports!", New Exception("Datei wurde nicht erstellt."))
                    End If
                End If
            Catch ex As Exception
                LogHandler.ShowError(GetType(DataGridViewServiceProvider), "Fehler beim Erstellen des Exports!", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Uses the grid key as the DocumentName so OnPrintPage can find the grid. Nothing is previewed
    ''' unless the page setup dialog returns OK.
    ''' </summary>
    Private Shared Sub OnPrintDGV(sender As Object, e As EventArgs)
        If TypeOf sender Is ucDGVSPFunc Then
            Dim uc As ucDGVSPFunc = CType(sender, ucDGVSPFunc)
            Dim dgv As DataGridView = m_Grids.Item(uc.Tag)

            Dim prtDoc As PrintDocument = New PrintDocument()
            AddHandler prtDoc.PrintPage, AddressOf OnPrintPage

            prtDoc.DocumentName = GetOrRegisterDGVKey(dgv)

            Dim psd As PageSetupDialog = New PageSetupDialog()

            psd.Document = prtDoc

            Dim _resault As DialogResult = psd.ShowDialog()

            If _resault = DialogResult.OK Then

                Dim dlg As PrintPreviewDialog = New PrintPreviewDialog()
                dlg.Document = prtDoc
                dlg.MainMenuStrip = New MenuStrip()
                dlg.MainMenuStrip.Items.Add("Test")
                dlg.TopLevel = True

                ' Resets the shared row cursor so the preview starts at the first grid row.
                m_CurrentRow = 0
                dlg.ShowDialog()

            End If
        End If
    End Sub

    ''' <summary>
    ''' Prints one page: the header line, then rows from m_CurrentRow down until the margin bottom
    ''' is passed. Column widths are scaled by colFactor.
    ''' </summary>
    Private Shared Sub OnPrintPage(sender As Object, e As PrintPageEventArgs)
        Dim prtDoc As PrintDocument = CType(sender, PrintDocument)
        Dim dgv As DataGridView = m_Grids.Item(prtDoc.DocumentName)
        Dim fontHeader As Font = New Font("Arial", 10, FontStyle.Bold)
        Dim fontRow As Font = New Font("Arial", 8, FontStyle.Regular)
        Dim sumColWidth As Integer = 0
        Dim colFactor As Double = 1.0
        For Each col As DataGridViewColumn In dgv.Columns
            If col.Visible Then
                sumColWidth += col.Width
            End If
        Next
        ' For example, visible widths summing to 1200 with PageBounds.Width 850 and a left margin
        ' of 100 give 1200 / 750 = 1.6, so a 200-pixel column takes 125 units on paper.
        colFactor = sumColWidth / (e.PageBounds.Width - e.MarginBounds.Left)
        DrawHeader(dgv, e, colFactor)

        Dim yLineheigth As Integer = CInt(e.Graphics.MeasureString("Zg", fontHeader).Height)
        Dim xPos As Integer = e.MarginBounds.Left
        Dim yPos As Integer = e.MarginBounds.Top
        ' Rows start 1.4 header-line heights below the top margin, below the rule DrawHeader draws
        ' at one line height.
        yPos = CInt(yPos + yLineheigth * 1.4)
        Dim _lastRow As Integer = 0
        For Rowcount As Integer = m_CurrentRow To dgv.Rows.Count - 1
            Dim row As DataGridViewRow = dgv.Rows(Rowcount)
            xPos = e.MarginBounds.Left
            For Each Cell As DataGridViewCell In row.Cells
                ' Only cells whose formatted value is a String are drawn, and only those move xPos
                ' to the right.
                If Cell.Visible AndAlso TypeOf Cell.FormattedValue Is String Then
                    e.Graphics.DrawString(Cell.FormattedValue & "", fontRow, Brushes.Black, xPos, yPos)
                    xPos = CInt(xPos + Cell.Size.Width / colFactor)
                End If
            Next
            yPos = yPos + yLineheigth

            ' The row that crossed the bottom has already been drawn, so the next page starts at
            ' the row after it.
            If yPos > e.MarginBounds.Bottom Then
                m_CurrentRow = Rowcount + 1
                e.HasMorePages = True
                Exit For
            Else
                _lastRow = Rowcount
            End If
        Next Rowcount
        ' When the last row fits on this page the cursor goes back to 0, so a later pass over the
        ' same document starts from the first row.
        If _lastRow = dgv.Rows.Count - 1 Then m_CurrentRow = 0
    End Sub

    ''' <summary>
    ''' Draws the visible column headers with the same width scaling as the rows, then a 2-point
    ''' rule one header-line height below the top margin, across the margin width.
    ''' </summary>
    Private Shared Sub DrawHeader(dgv As DataGridView, e As PrintPageEventArgs, ColFactor As Double)
        Dim fontHeader As Font = New Font("Arial", 10, FontStyle.Bold)
        Dim fontRow As Font = New Font("Arial", 8, FontStyle.Regular)
        Dim xPos As Integer = e.MarginBounds.Left
        Dim yPos As Integer = e.MarginBounds.Top

        For Each col As DataGridViewColumn In dgv.Columns
            If col.Visible Then
                e.Graphics.DrawString(col.HeaderText, fontHeader, Brushes.Black, xPos, yPos)
                xPos = CInt(xPos + col.Width / ColFactor)
            End If
        Next col

        Dim yLineHeight As Integer = CInt(e.Graphics.MeasureString("Zg", fontHeader).Height)
        e.Graphics.DrawLine(New Pen(Color.Black, 2), e.MarginBounds.Left, e.MarginBounds.Top + yLineHeight, e.MarginBounds.Right, e.MarginBounds.Top + yLineHeight)

    End Sub

    ''' <summary>
    ''' Rebinds the grid to the new data source and then restores the sort column and direction, the
    ''' first displayed row and the selected row. Exceptions raised inside the Try block are caught
    ''' and not passed to the caller, and Finally always resumes layout.
    ''' </summary>
    Public Shared Sub Fill(ByVal dgv As DataGridView, ByVal datasource As Object)
        If dgv Is Nothing Then
            Throw New ArgumentNullException("dgv", "Parameter darf nich leer sein!")
        End If
        Try
            Dim _row As Integer = dgv.FirstDisplayedScrollingRowIndex
            ' -100 marks "nothing selected" and fails the > 0 check below.
            Dim _selected As Integer = -100
            If dgv.SelectedRows.Count > 0 Then _selected = dgv.SelectedRows(0).Index
            Dim strColSortName As String = String.Empty
            Dim strColSortOrder As SortOrder = SortOrder.None
            If Not dgv.SortedColumn Is Nothing Then
                strColSortName = dgv.SortedColumn.Name
                strColSortOrder = dgv.SortOrder
            End If
            dgv.SuspendLayout()
            dgv.DataSource = datasource
            Dim direction As ListSortDirection
            If strColSortOrder = SortOrder.Ascending Then
                direction = ListSortDirection.Ascending
            Else
                ' A sort order of None maps to Descending, but it is only used when a sort column
                ' name was saved, which happens only when the grid was sorted.
                direction = ListSortDirection.Descending
            End If
            If Not strColSortName = String.Empty Then
                ' The sorted column is looked up by name in the rebound grid. The sort is applied
                ' before the scroll and selection restore, so the saved indices refer to positions
                ' in the sorted rows.
                dgv.Sort(dgv.Columns(strColSortName), direction)
            End If
            ' Index 0 is skipped for both the scroll row and the selection, as is any index beyond
            ' the new row count.
            If _row < dgv.Rows.Count AndAlso _row > 0 Then dgv.FirstDisplayedScrollingRowIndex = _row
            If _selected < dgv.Rows.Count AndAlso _selected > 0 Then dgv.Rows(_selected).Selected = True
        Catch ex As Exception
        Finally
            dgv.ResumeLayout()
        End Try
    End Sub

#End Region

End Class
