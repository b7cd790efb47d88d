Imports OfficeOpenXml
Imports TORTERIO.RKVView.CommonUIControls.Tools

''' <summary>
''' Part 002 on a shown WinForms grid (as 004's ucVerbrauchsreport registers its grid): the corner
''' button opens the function panel, its Excel button exports through 004's Report.Excel; Fill and
''' StyleDataGrid keep sort, scroll position and selection.
''' </summary>
Public Class GridToolsTests

    Private Class Host
        Public ReadOnly Form As New Form With {.Size = New Size(600, 300)}
        Public ReadOnly Grid As New DataGridView With {.Dock = DockStyle.Fill, .AutoGenerateColumns = False, .AllowUserToAddRows = False}
        Public ReadOnly Table As New DataTable()

        Public Sub New(rows As Integer)
            For Each c In {"NAME", "JAHR", "INTERN", "ABW1", "ABW2"}
                Table.Columns.Add(c, If(c = "JAHR", GetType(Integer), GetType(String)))
            Next
            For i = 1 To rows
                Table.Rows.Add("Zähler " & i, 1900 + i, "x" & i, i & ",5", "-" & i)
            Next
            AddColumn("colName", "Name", "NAME")
            AddColumn("colJahr", "Jahr", "JAHR")
            AddColumn("colIntern", "Intern", "INTERN").Visible = False
            AddColumn("colAbw1", "ABW %", "ABW1")
            AddColumn("colAbw2", "ABW %", "ABW2")
            AddColumn("colFrei", "Frei", "")
            Grid.DataSource = Table
            Form.Controls.Add(Grid)
            Form.Show()
            DataGridViewServiceProvider.Register(Grid)
        End Sub

        Private Function AddColumn(name As String, header As String, prop As String) As DataGridViewColumn
            Dim col As New DataGridViewTextBoxColumn With {.Name = name, .HeaderText = header, .DataPropertyName = prop}
            Grid.Columns.Add(col)
            Return col
        End Function
    End Class

    <Fact>
    Public Sub ExcelExport_WritesVisibleColumnsAndRows()
        Dim h As New Host(3)
        Dim folder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        If folder = String.Empty Then folder = IO.Path.GetTempPath()
        Dim before = New IO.DirectoryInfo(folder).GetFiles("DataGridView_*.xlsx").Select(Function(f) f.FullName).ToList()

        ' The corner button shows when the mouse comes near the corner; it opens the panel.
        Dim btn = h.Grid.Controls.OfType(Of Button).Single()
        btn.Visible = True
        btn.PerformClick()
        Dim panel = h.Grid.Controls.OfType(Of ucDGVSPFunc).Single()
        ' "Möchten Sie den Export öffnen?" is answered No from its own message loop.
        Dim asked = Answer(DialogResult.No, Sub() panel.Controls.OfType(Of Button).Single(Function(b) b.Text = "Excel").PerformClick())
        h.Form.Close()
        Assert.Single(asked)

        Dim file = New IO.DirectoryInfo(folder).GetFiles("DataGridView_*.xlsx").Select(Function(f) f.FullName).Except(before).Single()
        Try
            Using p As New ExcelPackage(New IO.FileInfo(file))
                Dim ws = p.Workbook.Worksheets(1)
                ' Row 1: the visible bound columns by header (a repeated header numbered); row 2: their
                ' data names (Report.Excel's second header row); then one row per grid row.
                Assert.Equal(4, ws.Dimension.Columns)
                Assert.Equal(5, ws.Dimension.Rows)
                Assert.Equal({"Name", "Jahr", "ABW %", "ABW % 2"}, Enumerable.Range(1, 4).Select(Function(c) ws.Cells(1, c).Text))
                Assert.Equal({"NAME", "JAHR", "ABW1", "ABW2"}, Enumerable.Range(1, 4).Select(Function(c) ws.Cells(2, c).Text))
                Assert.Equal({"Zähler 3", "1903", "3,5", "-3"}, Enumerable.Range(1, 4).Select(Function(c) ws.Cells(5, c).Text))
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub FillAndStyle_KeepSortScrollAndSelection()
        Dim h As New Host(100)
        h.Grid.Sort(h.Grid.Columns("colJahr"), ComponentModel.ListSortDirection.Descending)
        h.Grid.FirstDisplayedScrollingRowIndex = 30
        h.Grid.ClearSelection()
        h.Grid.Rows(40).Selected = True

        DataGridViewServiceProvider.StyleDataGrid(h.Grid)
        Dim fresh = h.Table.Copy()
        DataGridViewServiceProvider.Fill(h.Grid, fresh)

        Assert.Same(fresh, h.Grid.DataSource)
        Assert.Equal(25, h.Grid.RowHeadersWidth)
        Assert.Equal(Color.Cornsilk, h.Grid.AlternatingRowsDefaultCellStyle.BackColor)
        Assert.Equal("colJahr", h.Grid.SortedColumn.Name)
        Assert.Equal(SortOrder.Descending, h.Grid.SortOrder)
        Assert.Equal(2000, CInt(h.Grid.Rows(0).Cells("colJahr").Value))
        Assert.Equal(30, h.Grid.FirstDisplayedScrollingRowIndex)
        Assert.True(h.Grid.Rows(40).Selected)
        h.Form.Close()
    End Sub

End Class
