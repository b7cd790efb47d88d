' Builds an in-memory pick list of document word entries and puts it behind a SaveDialogViewModel,
' which becomes the window's DataContext. There is one row per DOC_WID value, and every row
' carries the same category. Users tick the Checked column in the bound grid. The two getters then
' read the first ticked row for the caller after the dialog closes. Context-menu items are bound
' to view-model commands when the menu opens, and the OK and cancel handlers only set DialogResult
' and close.
Imports TORTERIO.Wpf.Controls
Imports System.Windows
Imports System.ComponentModel

Partial Public Class FDocumentCategorySelector

    Private m_ViewModel As SaveDialogViewModel
    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        If Not DesignerProperties.GetIsInDesignMode(Me) Then
            InitializeComponent()
            ' The view model must exist before LoadData, because LoadData assigns its Data
            ' property.
            m_ViewModel = New SaveDialogViewModel()
            Me.DataContext = m_ViewModel
            LoadData()
        End If
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub LoadData()
        Dim dt As New DataTable()
        dt.Columns.Add("CATID", GetType(System.Int32))
        dt.Columns.Add("CAT", GetType(String))
        dt.Columns.Add("WORDID", GetType(System.Int32))
        dt.Columns.Add("WORD", GetType(String))
        ' New rows start unchecked, so nothing is selected until the user ticks a row.
        dt.Columns.Add("Checked", GetType(Boolean)).DefaultValue = False

        ' All rows share the same CATID and CAT values, and only WORDID and WORD vary with the
        ' enum member.
        For Each wid As DOC_WID In [Enum].GetValues(GetType(DOC_WID))
            Dim drNew As DataRow = dt.NewRow()
            drNew("CATID") = 4224
            drNew("CAT") = [Enum].GetName(GetType(DOC_CAT), DOC_CAT.Dokumentenaustausch)
            drNew("WORDID") = CInt(wid)
            drNew("WORD") = [Enum].GetName(GetType(DOC_WID), wid)
            dt.Rows.Add(drNew)
        Next

        ' Binding the DefaultView means grid edits to Checked land in this same table, which the
        ' getters query through Data.Table.
        m_ViewModel.Data = dt.DefaultView
    End Sub


    Public Function GetSelectedCatId() As System.Nullable(Of Int32)
        ' Select returns matching rows in table order, so if several rows are ticked the earliest
        ' one wins; with none ticked the result is Nothing.
        Dim selectedRows() As DataRow = m_ViewModel.Data.Table.Select("Checked = 1")
        If selectedRows IsNot Nothing AndAlso selectedRows.Length > 0 Then
            Return selectedRows(0)("CATID")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same first-ticked-row rule as GetSelectedCatId, so both getters describe the same
    ''' row.
    ''' </summary>
    Public Function GetSelectedWordId() As System.Nullable(Of System.Int32)
        Dim selectedRows() As DataRow = m_ViewModel.Data.Table.Select("Checked = 1")
        If selectedRows IsNot Nothing AndAlso selectedRows.Length > 0 Then
            Return selectedRows(0)("WORDID")
        End If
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
        ' Lets the select-all-types command re-evaluate whether it can run for the new grid
        ' selection.
        m_ViewModel.CommandSelectAllTypes.RaiseCanExecuteChanged()
    End Sub
    Private Sub dgEx_ContextMenuOpening(sender As Object, e As Controls.ContextMenuEventArgs)
        Dim dg As TORTERIO.Wpf.Controls.DataGrid = sender
        If dg.ContextMenu IsNot Nothing AndAlso dg.ContextMenu.Items.Count > 0 Then
            For Each i As FrameworkElement In dg.ContextMenu.Items
                If TypeOf i Is Controls.MenuItem Then
                    Dim mi As Controls.MenuItem = i
                    ' Rebinds when a command is missing or was bound to an earlier ItemsSource, so
                    ' the commands always act on the rows the grid shows now.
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

End Class
