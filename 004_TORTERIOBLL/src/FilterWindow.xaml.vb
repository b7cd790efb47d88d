' Binds the window's XAML controls to BaseFilterWindow, which holds the filtering logic. The
' overridden properties hand the base class the grid, the filter control and the OK button, and
' the event handlers forward clicks and grid selection changes to the base handlers.
Imports System.Windows.Controls

Partial Public Class FilterWindow
  Inherits BaseFilterWindow

  Public Overrides ReadOnly Property dgSource As Microsoft.Windows.Controls.DataGrid
    Get
      Return dgItems
    End Get
  End Property

  Public Overrides ReadOnly Property dgSourceFilter As TORTERIO.Wpf.Controls.DataViewFilter
    Get
      Return dgFilter
    End Get
  End Property

  Public Overrides ReadOnly Property bOK As Button
    Get
      Return btnOK
    End Get
  End Property

  ''' <summary>
  ''' The base constructor runs before InitializeComponent, so the XAML fields behind the overridden
  ''' properties are still Nothing during it.
  ''' </summary>
  Public Sub New(itemsSource As DataView, cmb As ComboBox)
    MyBase.New(itemsSource, cmb)
    InitializeComponent()

    ' Hinzufügen von Initialisierungen nach dem InitializeComponent()-Aufruf.

  End Sub

  ''' <summary>
  ''' The hiddenColumns string goes to the base class unchanged.
  ''' </summary>
  Public Sub New(ItemsSource As DataView, Cmb As ComboBox, hiddenColumns As String)
    MyBase.New(ItemsSource, Cmb, hiddenColumns)
    InitializeComponent()

  End Sub

  Private Sub btnOK_Click(sender As Object, e As Windows.RoutedEventArgs)
    OK_Click(sender, e)
  End Sub
  Private Sub btnCancel_Click(sender As Object, e As Windows.RoutedEventArgs)
    Cancel_Click(sender, e)
  End Sub

  Private Sub dgItems_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgItems.SelectionChanged
    dgSource_SelectionChanged(sender, e)
  End Sub

End Class
