' Lets the signed-in user pick one HID. The constructor makes its own SaveDialogViewModel the
' DataContext and fills it through LoadHIDs, the grid's context menu and selection handlers drive
' the view model's check commands, and GetSelectedHID reads back a checked row. FSaveDialog calls
' the same two Shared helpers with its own view model, so both dialogs follow one Checked-column
' rule.
Imports System.Windows

''' <summary>Auswahl einer HID aus den HIDs des angemeldeten Cloud-Benutzers (api/cloud/GetHIDs, Spalte "HID")</summary>
Public Class FHidSelector

    Private m_ViewModel As New SaveDialogViewModel()

    Sub New(services As CloudServices)
        InitializeComponent()
        Me.DataContext = m_ViewModel
        LoadHIDs(services, m_ViewModel)
    End Sub

    ''' <summary>Die HIDs als ankreuzbare Zeilen; eine einzige HID ist gleich angekreuzt</summary>
    Friend Shared Sub LoadHIDs(services As CloudServices, viewModel As SaveDialogViewModel)
        Dim dtHIDs As DataTable = services.GetHIDsForCurrentUser()
        ' When the call yields Nothing, Data stays unset, the grid stays empty and GetSelectedHID
        ' returns Nothing.
        If dtHIDs IsNot Nothing Then
            ' The column is added to the returned table itself, so the Select filter below and the
            ' view model's SetChecked work on the same rows.
            Dim dcChecked As DataColumn = dtHIDs.Columns.Add("Checked", GetType(Boolean))
            For Each dr As DataRow In dtHIDs.Rows
                dr(dcChecked) = (dtHIDs.Rows.Count = 1)
            Next
            viewModel.Data = dtHIDs.DefaultView
        End If
    End Sub

    Public Function GetSelectedHID() As String
        Return GetSelectedHID(m_ViewModel)
    End Function

    Friend Shared Function GetSelectedHID(viewModel As SaveDialogViewModel) As String
        If viewModel.Data Is Nothing Then Return Nothing
        ' Select All can check several rows; only the first match in table order is returned, and
        ' with none checked the result is Nothing.
        Dim selectedRows As DataRow() = viewModel.Data.Table.Select("Checked = 1")
        If selectedRows.Length > 0 Then Return selectedRows(0)("HID").ToString
        Return Nothing
    End Function

    Private Sub btnSelectionOk()
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub dgEx_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        ' Makes the select-all command re-query whether it can run after the grid selection
        ' changes.
        m_ViewModel.CommandSelectAllTypes.RaiseCanExecuteChanged()
    End Sub

    Private Sub dgEx_ContextMenuOpening(sender As Object, e As Controls.ContextMenuEventArgs)
        Dim dg As TORTERIO.Wpf.Controls.DataGrid = sender
        ' Commands are bound each time the menu opens, and the grid's ItemsSource becomes their
        ' parameter, so Select All and Invert act on the rows the grid shows.
        For Each mi As Controls.MenuItem In dg.ContextMenu.Items.OfType(Of Controls.MenuItem)
            Select Case mi.Name
                Case "cmdSelectAll" : mi.Command = m_ViewModel.CommandSelectAll
                Case "cmdInvertSelect" : mi.Command = m_ViewModel.CommandInvertSelect
            End Select
            mi.CommandParameter = dg.ItemsSource
        Next
    End Sub
End Class
