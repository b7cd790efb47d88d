' Supplies WPF colour and font types: a shared list of the named WPF colours, a XAML converter, a
' colour-picker control and a font description. AvailableColors builds its FontColor entries once
' by reflection over Colors, and every lookup resolves a colour to one of those same instances. A
' new combo selection sets SelectedColor, whose change callback moves the view model's
' SelectedFontColor to the matching entry and then raises the bubbling ColorChanged event.
' FontInfo.Color goes through the same lookup, so fonts and the picker refer to identical entries.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Shapes

''' <summary>
''' The named colours of System.Windows.Media.Colors as FontColor entries. All lists share the same
''' FontColor instances, so an entry found by GetFontColor equals the one in any list.
''' </summary>
Public Class AvailableColors
    Inherits List(Of FontColor)

    ''' <summary>
    ''' Cache behind All, built on the first access and then reused by every list and lookup.
    ''' </summary>
    Private Shared s_all As List(Of FontColor)

    Private Shared ReadOnly Property All As List(Of FontColor)
        Get
            If s_all Is Nothing Then
                Dim list As New List(Of FontColor)
                ' Each public static property of Colors is one named colour; its brush is frozen
                ' so the shared instance cannot be changed through any list holding it.
                For Each p In GetType(Colors).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
                    Dim brush As New SolidColorBrush(CType(p.GetValue(Nothing), Color))
                    brush.Freeze()
                    list.Add(New FontColor(p.Name, brush))
                Next
                s_all = list
            End If
            Return s_all
        End Get
    End Property

    Public Sub New()
        ' The List copy constructor copies the references, so each new AvailableColors is its own
        ' list over the same FontColor instances.
        MyBase.New(All)
    End Sub

    ''' <summary>
    ''' The entry of this colour; a colour without a name gets a new entry named by its value.
    ''' </summary>
    Public Shared Function GetFontColor(c As Color) As FontColor
        ' Matching is by colour value, not name, and FindIndex returns the first hit, so names
        ' that share a value resolve to the first one listed.
        Dim idx = All.FindIndex(Function(fc) fc.Brush.Color = c)
        ' A colour without a named entry, e.g. Color.FromRgb(18, 52, 86), gets a fresh entry named
        ' "#FF123456" that is not added to All, so GetFontColorIndex returns -1 for it.
        Return If(idx >= 0, All(idx), New FontColor(c.ToString, New SolidColorBrush(c)))
    End Function

    ''' <summary>
    ''' Position of the colour in the list, compared by colour value; -1 when it has no entry.
    ''' </summary>
    Public Shared Function GetFontColorIndex(fontColor As FontColor) As Integer
        If fontColor Is Nothing Then Return -1
        Return All.FindIndex(Function(fc) fc.Brush.Color = fontColor.Brush.Color)
    End Function
End Class

''' <summary>
''' Reads a colour name or value written in XAML (SelectedColor="Black") as FontColor.
''' </summary>
Public Class FontColorConverter
    Inherits TypeConverter

    Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
        Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
        ' ColorConverter accepts both names such as "Black" and values such as "#FF000000"; the
        ' parsed colour is then mapped to the shared entry.
        If TypeOf value Is String Then Return AvailableColors.GetFontColor(CType(ColorConverter.ConvertFromString(CStr(value)), Color))
        Return MyBase.ConvertFrom(context, culture, value)
    End Function
End Class

''' <summary>
''' Colour selection: a combo box (superCombo) over the ColorPickerViewModel's colours. A new
''' selection sets SelectedColor and raises ColorChanged.
''' </summary>
Public Class ColorPicker
    Inherits UserControl

    Public Shared ReadOnly SelectedColorProperty As DependencyProperty =
        DependencyProperty.Register("SelectedColor", GetType(FontColor), GetType(ColorPicker),
                                    New FrameworkPropertyMetadata(Nothing, AddressOf OnSelectedColorChanged))

    Public Shared ReadOnly ColorChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("ColorChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(ColorPicker))

    Friend WithEvents superCombo As New ComboBox
    Private ReadOnly m_viewModel As New ColorPickerViewModel

    Public Sub New()
        DataContext = m_viewModel
        ' Both bindings resolve against the view model set as DataContext; the two-way
        ' SelectedItem binding keeps the combo and SelectedFontColor in step.
        superCombo.SetBinding(ItemsControl.ItemsSourceProperty, New Binding("FontColors"))
        superCombo.SetBinding(Primitives.Selector.SelectedItemProperty, New Binding("SelectedFontColor") With {.Mode = BindingMode.TwoWay})
        ' The item template shows a 14x14 swatch filled from the entry's Brush, followed by its
        ' Name.
        Dim panel As New FrameworkElementFactory(GetType(StackPanel))
        panel.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal)
        Dim swatch As New FrameworkElementFactory(GetType(Rectangle))
        swatch.SetValue(WidthProperty, 14.0)
        swatch.SetValue(HeightProperty, 14.0)
        swatch.SetValue(MarginProperty, New Thickness(0, 0, 4, 0))
        swatch.SetValue(Shape.StrokeProperty, Brushes.Gray)
        swatch.SetBinding(Shape.FillProperty, New Binding("Brush"))
        Dim text As New FrameworkElementFactory(GetType(TextBlock))
        text.SetBinding(TextBlock.TextProperty, New Binding("Name"))
        panel.AppendChild(swatch)
        panel.AppendChild(text)
        superCombo.ItemTemplate = New DataTemplate With {.VisualTree = panel}
        Content = superCombo
        ' Copies the view model's initial choice into the dependency property, which runs
        ' OnSelectedColorChanged during construction when that choice is not Nothing.
        SelectedColor = m_viewModel.SelectedFontColor
    End Sub

    <TypeConverter(GetType(FontColorConverter))>
    Public Property SelectedColor As FontColor
        Get
            Return CType(GetValue(SelectedColorProperty), FontColor)
        End Get
        Set(value As FontColor)
            SetValue(SelectedColorProperty, value)
        End Set
    End Property

    Public Custom Event ColorChanged As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            [AddHandler](ColorChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            [RemoveHandler](ColorChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    Private Shared Sub OnSelectedColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim picker = CType(d, ColorPicker)
        Dim fc = CType(e.NewValue, FontColor)
        If fc IsNot Nothing Then
            ' The index found in AvailableColors is used in the view model's FontColors, so that
            ' list has to keep AvailableColors' order; without a match the given entry itself is
            ' selected.
            Dim idx = AvailableColors.GetFontColorIndex(fc)
            picker.m_viewModel.SelectedFontColor = If(idx >= 0, picker.m_viewModel.FontColors(idx), fc)
        End If
        ' Raised even when the new value is Nothing.
        picker.RaiseEvent(New RoutedEventArgs(ColorChangedEvent, picker))
    End Sub

    Private Sub superCombo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles superCombo.SelectionChanged
        ' Setting the property back from the combo does not loop: the callback then assigns the
        ' item already selected, so no further selection change follows.
        If superCombo.SelectedItem IsNot Nothing Then SelectedColor = CType(superCombo.SelectedItem, FontColor)
    End Sub
End Class

''' <summary>
''' A WPF font with its colour, as the font chooser returns it.
''' </summary>
Public Class FontInfo
    Public Property Family As FontFamily
    Public Property Size As Double
    Public Property Style As FontStyle
    Public Property Stretch As FontStretch
    Public Property Weight As FontWeight
    Public Property Brush As SolidColorBrush

    Public Sub New(family As FontFamily, size As Double, style As FontStyle, stretch As FontStretch, weight As FontWeight, brush As SolidColorBrush)
        Me.Family = family
        Me.Size = size
        Me.Style = style
        Me.Stretch = stretch
        Me.Weight = weight
        Me.Brush = brush
    End Sub

    Public ReadOnly Property Color As FontColor
        Get
            ' A font without a brush reports black.
            Return AvailableColors.GetFontColor(If(Brush, Brushes.Black).Color)
        End Get
    End Property

    Public ReadOnly Property Typeface As FamilyTypeface
        Get
            Return New FamilyTypeface With {.Style = Style, .Stretch = Stretch, .Weight = Weight}
        End Get
    End Property

    ''' <summary>
    ''' Text of a typeface by style, weight and stretch, by which typefaces are matched.
    ''' </summary>
    Public Shared Function TypefaceToString(ttf As FamilyTypeface) As String
        If ttf Is Nothing Then Return String.Empty
        ' E.g. Italic style, Bold weight and Normal stretch give "Italic-Bold-Normal"; Nothing
        ' gives an empty text.
        Return ttf.Style.ToString & "-" & ttf.Weight.ToString & "-" & ttf.Stretch.ToString
    End Function
End Class
