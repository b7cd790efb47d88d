' Wraps an inner ComboBox and a search button from XAML around BaseFilteredComboBox. The inner box
' is exposed through InternalComboBox, its selection changes are raised again through the base
' class, and the button runs the base search.
Imports System.Windows
Imports System.Windows.Controls


Partial Public Class FilteredComboBox
  Inherits BaseFilteredComboBox

  ''' <summary>
  ''' Registered on FilteredComboBox without metadata, so its default is the Boolean default, False.
  ''' </summary>
  Public Shared Property IsTextSearchEnabledProperty As DependencyProperty = DependencyProperty.Register("IsTextSearchEnabled", GetType(Boolean), GetType(FilteredComboBox))

  Public Property IsTextSearchEnabled As Boolean
    Get
      Return GetValue(IsTextSearchEnabledProperty)
    End Get
    Set(value As Boolean)
      SetValue(IsTextSearchEnabledProperty, value)
    End Set
  End Property

  Public Sub New()
    InitializeComponent()
    ' Lets listeners of this control see selection changes of the inner combo box.
    AddHandler cmbInternal.SelectionChanged, Sub(s, e) RaiseSelectionChanged(s, e)
  End Sub

  Private Sub btnSearch_Click(sender As Object, e As Windows.RoutedEventArgs)
    Search_Click()
  End Sub

  Public Overrides ReadOnly Property InternalComboBox As ComboBox
    Get
      Return cmbInternal
    End Get
  End Property
End Class
