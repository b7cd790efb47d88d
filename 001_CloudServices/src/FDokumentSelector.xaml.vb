' Shows the documents that CloudServices.GetDokumentsForHID returns for a given hid, category and
' word id, and lets the user tick one of them. A Checked column is added to the returned table,
' and the table's view is handed to a SaveDialogViewModel used as DataContext. GetSelectedDocID
' reads the ID of the first ticked row once the dialog has closed. Context-menu commands are bound
' to the grid's current ItemsSource when the menu opens.
Imports System.Windows
Imports TORTERIO.Wpf.Controls
Imports System.ComponentModel

Public Class FDokumentSelector

    Private m_ViewModel As SaveDialogViewModel
    Sub New(services As CloudServices, hid As String, cat As Integer, wid As Integer)

        ' Dieser Aufruf ist für den Designer erforderlich.
        If Not DesignerProperties.GetIsInDesignMode(Me) Then
            InitializeComponent()
            Dim dtDokuments As DataTable = services.GetDokumentsForHID(hid, cat, wid)

            If dtDokuments IsNot Nothing Then
                ' The column is added to the service's own table, so ticks made in the grid are
                ' stored there.
                Dim dcChecked As DataColumn = dtDokuments.Columns.Add("Checked", GetType(Boolean))
                For Each dr As DataRow In dtDokuments.Rows
                    ' Pre-selects only a single result: with 1 row it is ticked, with 3 rows all
                    ' stay unticked and the user must choose.
                    dr(dcChecked) = (dtDokuments.Rows.Count = 1)
                Next
            End If

            m_ViewModel = New SaveDialogViewModel()
            Me.DataContext = m_ViewModel
            ' When the service returns Nothing, Data is left as the view model set it.
            If dtDokuments IsNot Nothing Then m_ViewModel.Data = dtDokuments.DefaultView

        End If
    End Sub


    Public Function GetSelectedDocID() As String
        ' As in the category selector, the earliest ticked row decides the result.
        Dim selectedRows As DataRow() = m_ViewModel.Data.Table.Select("Checked = 1")
        If selectedRows IsNot Nothing AndAlso selectedRows.Count > 0 Then
            ' Relies on the service table having an ID column; its value is returned as String.
            Return selectedRows(0)("ID")
        End If
        Return Nothing
    End Function


    Private Sub btnSelectionOk()
        Me.DialogResult = True
        Me.Close()
    End Sub


    Private Sub dg_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs)

    End Sub
    Private Sub dgEx_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        m_ViewModel.CommandSelectAllTypes.RaiseCanExecuteChanged()
    End Sub
    Private Sub dgEx_ContextMenuOpening(sender As Object, e As Controls.ContextMenuEventArgs)
        Dim dg As TORTERIO.Wpf.Controls.DataGrid = sender
        If dg.ContextMenu IsNot Nothing AndAlso dg.ContextMenu.Items.Count > 0 Then
            For Each i As FrameworkElement In dg.ContextMenu.Items
                If TypeOf i Is Controls.MenuItem Then
                    Dim mi As Controls.MenuItem = i
                    ' Rebinds missing commands or ones tied to an earlier ItemsSource before the
                    ' menu shows.
                    If mi.Command Is Nothing Or mi.CommandParameter IsNot dg.ItemsSource Then
                        Select Case mi.Name
                            Case "cmdSelectAll"
                                mi.Command = m_ViewModel.CommandSelectAll
                                mi.CommandParameter = dg.ItemsSource
                            Case "cmdInvertSelect"
                                mi.Command = m_ViewModel.CommandInvertSelect
                                mi.CommandParameter = dg.ItemsSource
                        End Select

                    End If
                End If
            Next
        End If
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub
End Class
