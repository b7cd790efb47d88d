' Shows the save form with the caller's name, short info and button text, and lists the user's
' HIDs in its own view model through FHidSelector.LoadHIDs. After ShowDialog the caller reads
' txtName, txtKurzinfo and GetSelectedHID; in the shown handlers DialogResult becomes True only in
' btnSelectionOk.
Imports System.Windows

''' <summary>Speicherdialog der Cloud: Bezeichnung, Kurzinfo und die HID, unter der das Dokument abgelegt wird</summary>
Public Class FSaveDialog

    Private m_ViewModel As New SaveDialogViewModel()

    Sub New(services As CloudServices, docname As String, kurzinfo As String, okText As String)
        InitializeComponent()
        Me.DataContext = m_ViewModel
        txtName.Text = docname
        txtKurzinfo.Text = kurzinfo
        btnOk.Content = okText
        ' HIDs load after the view model is already the DataContext, so the grid picks up Data
        ' through its change notification.
        FHidSelector.LoadHIDs(services, m_ViewModel)
    End Sub

    Public Function GetSelectedHID() As String
        ' Returns the HID of the first checked row, or Nothing when none is checked or no HIDs
        ' were loaded.
        Return FHidSelector.GetSelectedHID(m_ViewModel)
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
        m_ViewModel.CommandSelectAllTypes.RaiseCanExecuteChanged()
    End Sub

    Private Sub dgEx_ContextMenuOpening(sender As Object, e As Controls.ContextMenuEventArgs)
        Dim dg As TORTERIO.Wpf.Controls.DataGrid = sender
        For Each mi As Controls.MenuItem In dg.ContextMenu.Items.OfType(Of Controls.MenuItem)
            Select Case mi.Name
                Case "cmdSelectAll" : mi.Command = m_ViewModel.CommandSelectAll
                Case "cmdInvertSelect" : mi.Command = m_ViewModel.CommandInvertSelect
            End Select
            mi.CommandParameter = dg.ItemsSource
        Next
    End Sub
End Class
