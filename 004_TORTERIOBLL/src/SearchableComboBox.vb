' Makes an editable combo box narrow its DataView list to rows whose display column contains the
' typed text. The ItemsSource setter keeps the assigned view and gives the base ComboBox a second
' view over the same table. Key-up rewrites only that second view's filter, while loss of focus
' and loading restore the original filter. Any code using this control should read ItemsSource to
' reach the original view, because MyBase.ItemsSource holds the filtered copy.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class SearchableComboBox
  Inherits System.Windows.Controls.ComboBox


  ''' <summary>
  ''' The dependency property is registered with ComboBox as owner; the shared constructor attaches
  ''' this type's change callback.
  ''' </summary>
  Public Shared Shadows ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(System.Windows.Controls.ComboBox))


  Private m_OriginalItemsSource As DataView

  Shared Sub New()
    ItemsSourceProperty.OverrideMetadata(GetType(SearchableComboBox),
                                          New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None, AddressOf arst))
  End Sub

  Public Shadows Property ItemsSource As IEnumerable
    Get
      Return m_OriginalItemsSource
    End Get
    Set(value As IEnumerable)
      ' Values that are not a DataView make this cast throw.
      m_OriginalItemsSource = CType(value, DataView)
      If m_OriginalItemsSource IsNot Nothing Then
        Dim myFilterString As String = m_OriginalItemsSource.RowFilter
        ' A separate view over the same table, with the same filter, sort and row states, lets
        ' typing change the shown rows without touching the caller's view.
        MyBase.ItemsSource = New DataView(m_OriginalItemsSource.Table, myFilterString, m_OriginalItemsSource.Sort, m_OriginalItemsSource.RowStateFilter)
      End If
    End Set
  End Property

  Private Shared Function arst(d As DependencyObject, baseValue As DependencyPropertyChangedEventArgs) As Object
    Dim sdg = CType(d, SearchableComboBox)
    sdg.ItemsSource = CType(baseValue.NewValue, IEnumerable)
    Return Nothing
  End Function

  ''' <summary>
  ''' Navigation, Return and Tab neither refilter the list nor clear the selection, so arrow keys
  ''' can move through the current matches.
  ''' </summary>
  Private ReadOnly KeysToIgnore() As Key = {Key.Down, Key.Up,
                                            Key.Left, Key.Right,
                                            Key.Return, Key.Tab}

  Public Sub New()
    MyBase.IsEditable = True
    ' Built-in prefix search is turned off so it does not select items while the contains filter
    ' is in effect.
    MyBase.IsTextSearchEnabled = False
    MyBase.StaysOpenOnEdit = True

    AddHandler GotKeyboardFocus, New KeyboardFocusChangedEventHandler(AddressOf CmbTemplate_GotKeyboardFocus)
    AddHandler KeyDown, New KeyEventHandler(AddressOf CmbTemplate_KeyDown)
    AddHandler KeyUp, New KeyEventHandler(AddressOf CmbTemplate_KeyUp)
    AddHandler DropDownOpened, New EventHandler(AddressOf CmbTemplate_DropDownOpened)
    AddHandler LostFocus, New RoutedEventHandler(AddressOf CmbTemplate_LostFocus)
    AddHandler Loaded, New RoutedEventHandler(AddressOf CmbTemplate_Loaded)
  End Sub

  Private Sub CmbTemplate_Loaded(s As Object, e As EventArgs)
    Init()
  End Sub

  Private Sub Init()
    ClearFilter()
    Dim myItemsSource = ItemsSource
    Try
      If TypeOf myItemsSource Is DataView Then
        ' When the original view reports a list change, its row filter is copied onto the
        ' displayed view.
        AddHandler CType(Me.ItemsSource, System.Data.DataView).ListChanged, AddressOf OrignalItemsSource_ListChanged
      End If
    Catch ex As Exception
      ItemsSource = myItemsSource
    End Try

  End Sub

  Private Sub OrignalItemsSource_ListChanged(s As Object, e As System.ComponentModel.ListChangedEventArgs)
    Dim myOrignalItemsSource As DataView = ItemsSource
    Dim myFilteredItemsSource As DataView = MyBase.ItemsSource
    myFilteredItemsSource.RowFilter = myOrignalItemsSource.RowFilter

  End Sub

  Private Sub CmbTemplate_LostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    ' If the typed text matched nothing, the leftover text and selection are cleared before the
    ' full list comes back.
    If CType(MyBase.ItemsSource, DataView)?.Count = 0 Then
      Me.SelectedItem = Nothing
      Me.Text = ""
    End If
    ClearFilter()
  End Sub

  Private Sub ClearFilter()
    Try
      If ItemsSource Is Nothing Then Exit Sub
      Dim myItemsView As DataView = MyBase.ItemsSource
      myItemsView.RowFilter = m_OriginalItemsSource.RowFilter
    Catch ex As Exception
      LogHandler.LogError(Me.GetType(), "")
    End Try
  End Sub


  Private Sub CmbTemplate_GotKeyboardFocus(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs)
    If Not IsDropDownOpen Then
      IsDropDownOpen = True
    End If
  End Sub

  Private Sub CmbTemplate_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
    If Not KeysToIgnore.Contains(e.Key) Then
      ' Typing starts a new search, so the earlier choice is dropped.
      If Me.SelectedItem IsNot Nothing Then Me.SelectedItem = Nothing
      IsDropDownOpen = True
    End If
  End Sub

  Private Sub CmbTemplate_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
    Try
      If Not KeysToIgnore.Contains(e.Key) Then
        Dim myFilterString = m_OriginalItemsSource.RowFilter
        ' Quotes are doubled and % is bracketed so the text is matched literally. Example:
        ' DisplayMemberPath Name, text O'Br and original filter Active = 1 give (Name Like
        ' '%O''Br%') and (Active = 1).
        Dim myComboBoxFilterString As String = String.Format("({0} Like '%{1}%')", Me.DisplayMemberPath, Me.Text.Replace("'", "''").Replace("%", "[%]"))
        If myFilterString <> String.Empty Then
          myComboBoxFilterString += (" and " & String.Format("({0})", myFilterString))
        End If

        Dim myDataView As DataView = MyBase.ItemsSource
        myDataView.RowFilter = myComboBoxFilterString
      End If
    Catch ex As Exception
    End Try
  End Sub

  Private Sub CmbTemplate_DropDownOpened(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Dim myTextBox = CType(Template.FindName("PART_EditableTextBox", Me), TextBox)
    If myTextBox IsNot Nothing Then
      ' The caret goes to the end of the text with nothing selected, so the next key adds to the
      ' text and does not replace it.
      myTextBox.[Select](myTextBox.Text.Length, 0)
    End If
  End Sub

End Class
