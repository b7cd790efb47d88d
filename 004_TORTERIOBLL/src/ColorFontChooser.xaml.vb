' Shows a read-only sample text box previewing font settings and a color picker's color;
' SelectedFont combines the sample box's current family, size, style, stretch and weight with the
' picker's brush into a new FontInfo.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class ColorFontChooser
  Inherits UserControl

  Public Sub New()
    ' Dieser Aufruf ist für den Designer erforderlich.
    InitializeComponent()

    ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    txtSampleText.IsReadOnly = True
  End Sub

  Public ReadOnly Property SelectedFont As FontInfo
    Get
      Dim result As New FontInfo(txtSampleText.FontFamily, txtSampleText.FontSize, txtSampleText.FontStyle, txtSampleText.FontStretch, txtSampleText.FontWeight, colorPicker.SelectedColor.Brush)
      Return result
    End Get
  End Property
  Private Sub colorPicker_ColorChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
    ' Keeps the preview in step with the picker, so the sample shows the brush that SelectedFont
    ' will return.
    txtSampleText.Foreground = colorPicker.SelectedColor.Brush
  End Sub

End Class
