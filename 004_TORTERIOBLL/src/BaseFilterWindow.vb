' Shows the rows of a DataView in a grid so the user can filter them and pick one, then selects
' the matching item in the calling ComboBox. The constructors keep a copy of the view, its
' starting row filter and an optional list of columns to hide. The Loaded handler binds the copy,
' applies that filter as the manual filter and collapses the listed columns, logging any failure
' instead of throwing. Derived windows supply the grid, the filter control and the OK button.
Imports System.Windows
Imports System.Windows.Controls
Imports TORTERIO.Wpf.Controls
Imports Microsoft.Windows.Controls
Public MustInherit Class BaseFilterWindow
    Inherits Window
    Public Shared ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(DataView), GetType(BaseFilterWindow))


    Private m_HiddenColumns As String
    Private m_ComboBox As ComboBox
    Private m_DefaultFilter As String
    Private m_ItemsSource As Object

    Public MustOverride ReadOnly Property dgSource As Microsoft.Windows.Controls.DataGrid
    Public MustOverride ReadOnly Property dgSourceFilter As DataViewFilter
    Public Property ItemsSource As DataView
        Get
            Return GetValue(ItemsSourceProperty)
        End Get
        Set(ByVal value As DataView)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    Public MustOverride ReadOnly Property bOK As Button

    Sub New(ByVal itemsSource As DataView, ByVal cmb As ComboBox)

        If itemsSource IsNot Nothing Then
            ' A new DataView over the same table with the caller's filter, sort and row-state
            ' filter, so filtering inside this window leaves the caller's view untouched.
            m_ItemsSource = New DataView(itemsSource.Table, itemsSource.RowFilter, itemsSource.Sort, itemsSource.RowStateFilter)
            m_DefaultFilter = itemsSource.RowFilter
        End If
        m_ComboBox = cmb

    End Sub

    Sub New(ByVal ItemsSource As DataView, ByVal Cmb As ComboBox, ByVal hiddenColumns As String)
        Me.New(ItemsSource, Cmb)
        Me.m_HiddenColumns = hiddenColumns
    End Sub

    ''' <summary>
    ''' Calls the base implementation but returns Nothing, so the window exposes no automation peer.
    ''' </summary>
    Protected Overrides Function OnCreateAutomationPeer() As Automation.Peers.AutomationPeer
        Dim tmp As Automation.Peers.AutomationPeer
        tmp = MyBase.OnCreateAutomationPeer()
        Return Nothing
    End Function

    Protected Sub OK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Scans the ComboBox items for the grid's selected row; if none matches, the ComboBox
        ' selection stays as it was and the window still closes.
        For Each item As DataRowView In m_ComboBox.Items
            Dim selectedRow As DataRow = CType(dgSource.SelectedItem, DataRowView).Row
            ' A SearchableComboBox is matched with DataRowComparer, which compares column values,
            ' so an equal row from another table also matches; any other ComboBox needs the very
            ' same DataRow object.
            If TypeOf m_ComboBox Is SearchableComboBox Then
                If DataRowComparer.Default.Equals(item.Row, selectedRow) Then
                    m_ComboBox.SelectedItem = item
                    Exit For
                End If
            Else
                If item.Row Is selectedRow Then
                    m_ComboBox.SelectedItem = item
                    Exit For
                End If
            End If
        Next

        Close()
    End Sub

    Protected Sub Cancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Close()
    End Sub

    Protected Sub dgSource_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ' OK is enabled only when exactly one row is selected, which is the row OK_Click reads
        ' through SelectedItem.
        bOK.IsEnabled = dgSource.SelectedItems.Count = 1
    End Sub

    Private Sub FilterWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        If m_ItemsSource IsNot Nothing Then
            Me.ItemsSource = CType(m_ItemsSource, DataView)
            Me.dgSourceFilter.ManualFilter = m_DefaultFilter
        End If

        If Not String.IsNullOrWhiteSpace(m_HiddenColumns) Then
            Try
                ' Splits on semicolons, drops empty parts and compares headers case-insensitively:
                ' "name;;ID" hides the columns headed "Name" and "id", but " ID" with a leading
                ' space matches nothing.
                Dim splitHiddenColumns As String() = m_HiddenColumns.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                For Each strColumnName As String In splitHiddenColumns
                    Dim col As Microsoft.Windows.Controls.DataGridColumn = Me.dgSource.Columns.FirstOrDefault(Function(c) c.Header.ToString().ToLower() = strColumnName.ToLower())
                    If col IsNot Nothing Then
                        col.Visibility = Visibility.Collapsed
                    End If
                Next
            Catch ex As Exception
                LogHandler.LogError(GetType(FilterWindow), "Fehler beim Ausblenden der Spalten.", ex)
            End Try
        End If
    End Sub
End Class
