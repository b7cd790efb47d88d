' Wraps a ComboBox supplied by a derived control and adds a search action that opens a modal
' FilterWindow over the same items. ItemsSource, SelectedValue, SelectedItem, SelectedText and
' HiddenColumns are dependency properties, so they can be bound. DisplayMemberPath,
' SelectedValuePath and SelectedIndex pass straight through to the inner ComboBox. The filter
' window receives ItemsSource, the inner ComboBox itself and HiddenColumns.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Public MustInherit Class BaseFilteredComboBox
    Inherits UserControl

    Public Shared ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(BaseFilteredComboBox), New PropertyMetadata(AddressOf OnItemSourceChanged))
    Public Shared SelectedValueProperty As DependencyProperty = DependencyProperty.Register("SelectedValue", GetType(Object), GetType(BaseFilteredComboBox))
    ''' <summary>
    ''' Defaults to 0 and binds two-way by default, so a binding on SelectedItem writes the user's
    ''' choice back to its source without setting Mode=TwoWay.
    ''' </summary>
    Public Shared SelectedItemProperty As DependencyProperty = DependencyProperty.Register("SelectedItem", GetType(Object), GetType(BaseFilteredComboBox), New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))
    Public Shared HiddenColumnsProperty As DependencyProperty = DependencyProperty.Register("HiddenColumns", GetType(String), GetType(BaseFilteredComboBox))
    ''' <summary>
    ''' Typed as Object but defaults to an empty string; it also binds two-way by default.
    ''' </summary>
    Public Shared SelectedTextProperty As DependencyProperty = DependencyProperty.Register("SelectedText", GetType(Object), GetType(BaseFilteredComboBox), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Public Event SelectionChanged As SelectionChangedEventHandler

    Public MustOverride ReadOnly Property InternalComboBox As ComboBox

    Public Property ItemsSource As IEnumerable
        Get
            Return GetValue(ItemsSourceProperty)
        End Get
        Set(ByVal value As IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    Public Property SelectedValue() As Object
        Get
            Return GetValue(SelectedValueProperty)
        End Get
        Set(ByVal Value As Object)
            SetValue(SelectedValueProperty, Value)
        End Set
    End Property

    Public Property SelectedText() As Object
        Get
            Return GetValue(SelectedTextProperty)
        End Get
        Set(ByVal Value As Object)
            SetValue(SelectedTextProperty, Value)
        End Set
    End Property

    Public Property SelectedItem() As Object
        Get
            Return GetValue(SelectedItemProperty)
        End Get
        Set(ByVal Value As Object)
            SetValue(SelectedItemProperty, Value)
        End Set
    End Property

    Property HiddenColumns As String
        Get
            Return GetValue(HiddenColumnsProperty)
        End Get
        Set(ByVal value As String)
            SetValue(HiddenColumnsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' These are plain CLR properties rather than dependency properties, so they can be set as XAML
    ''' literals but cannot be binding targets; each one reads or writes InternalComboBox at the
    ''' moment it is accessed.
    ''' </summary>
    Public Property DisplayMemberPath As String
        Get
            Return InternalComboBox.DisplayMemberPath
        End Get
        Set(ByVal value As String)
            InternalComboBox.DisplayMemberPath = value
        End Set
    End Property

    Public Property SelectedValuePath As String
        Get
            Return InternalComboBox.SelectedValuePath
        End Get
        Set(ByVal value As String)
            InternalComboBox.SelectedValuePath = value
        End Set
    End Property

    Public Property SelectedIndex As Integer
        Get
            Return InternalComboBox.SelectedIndex
        End Get
        Set(ByVal value As Integer)
            InternalComboBox.SelectedIndex = value
        End Set
    End Property

    Public Shared Sub OnItemSourceChanged(sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' ShowDialog blocks until the filter window is closed.
    ''' </summary>
    Protected Sub Search_Click()
        Dim f As New FilterWindow(ItemsSource, InternalComboBox, HiddenColumns)
        f.WindowStartupLocation = WindowStartupLocation.CenterScreen
        f.ShowDialog()
    End Sub

    ''' <summary>
    ''' RaiseEvent works only inside the declaring class, so code outside it, such as a derived
    ''' control, calls this method to raise SelectionChanged.
    ''' </summary>
    Public Sub RaiseSelectionChanged(s As Object, ByVal e As SelectionChangedEventArgs)
        RaiseEvent SelectionChanged(s, e)
    End Sub

    ''' <summary>
    ''' Writes a value straight to the source object of the binding on dp, bypassing the binding
    ''' itself; if there is no binding, nothing happens.
    ''' </summary>
    Private Sub SetPropertyValue(ByVal dp As DependencyProperty, ByVal obj As DependencyObject, ByVal value As Object)
        Dim be As BindingExpression = BindingOperations.GetBindingExpression(obj, dp)

        If be Is Nothing Then Exit Sub

        Dim data As Object = be.DataItem

        ' For a DataRow or DataRowView the binding path is used as a column name, for example path
        ' "CustomerID" sets data("CustomerID") through a late-bound indexer.
        If TypeOf data Is DataRow OrElse TypeOf data Is DataRowView Then
            data(be.ParentBinding.Path.Path) = value
        Else
            ' Any other source is set by reflection on a public property named exactly like the
            ' path, so a dotted path such as "Address.City" finds no property and nothing is
            ' written.
            Dim pi As Reflection.PropertyInfo = be.DataItem.GetType().GetProperty(be.ParentBinding.Path.Path)
            If Not pi Is Nothing Then
                pi.SetValue(be.DataItem, value, Nothing)
            End If
        End If
    End Sub

    Private Sub BaseFilteredComboBox_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

    End Sub
End Class
