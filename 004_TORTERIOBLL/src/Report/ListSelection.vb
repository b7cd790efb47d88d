Imports System.ComponentModel
Imports System.Data
Imports System.Windows.Forms
Namespace Report
Public Class ListSelection


    ''' <summary>
    ''' Name der Select-Spalte
    ''' </summary>
    Public ReadOnly Property SelecteColumnName As String

    ''' <summary>
    ''' DataTable der hinterlegten Elemente
    ''' </summary>
    Public ReadOnly Property ItemSource As DataTable

    ''' <summary>
    ''' Mindestanzahl zu wählender Items
    ''' </summary>
    Public ReadOnly Property MinSelected As Integer = 1

    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <param name="itemSource">Tabelle mit Daten, sollte auch eine Spalte "Selected" (per Default-Wert) enthalten</param>
    ''' <param name="minSelected">Minimum Selected entries [Default = 1]</param>
    ''' <param name="selecteColumnName">Name der Select-Spalte</param>
    ''' <param name="defaultSelected">Default-Wert der Select-Spalte</param>
    ''' <param name="infoText">Info-Floskel, welche über der Liste angezeigt wird</param>
    ''' <param name="excludedColumns">Spaltenname welche aus der List ausgeschlossen werden sollen</param>
    Public Sub New(itemSource As DataTable, Optional minSelected As Integer = 1, Optional selecteColumnName As String = "Selected", Optional defaultSelected As Boolean = True, Optional infoText As String = "Bitte wählen...", Optional excludedColumns As List(Of String) = Nothing)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        _ItemSource = itemSource
        _MinSelected = minSelected
        _SelecteColumnName = selecteColumnName
        If itemSource IsNot Nothing Then
            If Not itemSource.Columns.Contains(selecteColumnName) Then
                Dim defaultColumn As DataColumn = New DataColumn(selecteColumnName, GetType(Boolean))
                defaultColumn.DefaultValue = defaultSelected
                itemSource.Columns.Add(defaultColumn)
            End If
            ' Re-checks the minimum whenever a row of the table changes, including changes made
            ' outside the grid. The select column stays in the caller's table.
            AddHandler itemSource.RowChanged, AddressOf OnItemSource_RowChanged
        End If
        lMinSelection.Text += CType(minSelected, String)
        lInfo.Text = infoText

        ' The designer marks the grid read-only; the tick boxes become editable here (Mono keeps
        ' the column's own read-only flag, which .NET ignores in a read-only grid).
        dgvSelection.ReadOnly = False
        colSelection.ReadOnly = False
        colSelection.DataPropertyName = selecteColumnName
        dgvSelection.DataSource = ItemSource
        If excludedColumns?.Count > 0 Then
            For Each column As String In excludedColumns
                ' Names not shown in the grid are skipped.
                If dgvSelection.Columns.Contains(column) Then
                    dgvSelection.Columns(column).Visible = False
                End If
            Next
        End If
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub


    ''' <summary>
    ''' Prüft ob die gowünschte Anzahl von Items markiert wurden
    ''' </summary>
    Private Function IsMinSelected() As Boolean
        Dim result = False
        ' Without a table or select column the result stays False, so OK stays disabled.
        If ItemSource IsNot Nothing AndAlso ItemSource.Columns.Contains(SelecteColumnName) Then
            ' Example: three rows ticked and MinSelected 2 gives True. A MinSelected of 0 or less
            ' always allows OK.
            Dim count = ItemSource.Rows.Cast(Of Object).Where(Function(tRow) tRow(SelecteColumnName) = True).ToList.Count
            result = count >= MinSelected
        End If

        Return result
    End Function

    ''' <summary>
    ''' Liefert alle markierten Zeilen als DataRow-Arrays
    ''' </summary>
    Public Function GetSelectedRows() As DataRow()
        If ItemSource IsNot Nothing Then
            ' Builds a filter such as "Selected=True". Returns Nothing when no table was given.
            Return ItemSource.Select(SelecteColumnName & "=" & True)
        End If
        Return Nothing
    End Function

    Private Sub dgvSelection_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles dgvSelection.CellEndEdit
        Validation()
    End Sub

    Private Sub OnItemSource_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        Validation()
    End Sub

    Private Sub Validation()
        Try
            OK_Button.Enabled = IsMinSelected()
        Catch ex As Exception
            ' On error OK keeps its previous state.
            LogHandler.ShowError(GetType(ListSelection), "Fehler beim Ändern der Werte!" & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    Private Sub ListSelection_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' OK starts disabled, so the default ticks are checked once on load.
        Validation()
        dgvSelection.AutoResizeColumns()
    End Sub

End Class
End Namespace
