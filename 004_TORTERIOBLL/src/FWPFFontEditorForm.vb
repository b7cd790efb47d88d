' Shows a WinForms dialog that hosts the WPF ColorFontChooser and edits a FontInfo. A caller may
' set WPFFont before showing the form. On load, if none was set, the chooser's own default font is
' taken, and the family, size, color and typeface controls are then moved to match it. OK copies
' the chooser's current SelectedFont back into WPFFont, while Cancel leaves WPFFont as it was.
Imports System.Windows.Media
Imports System.Windows.Media.Effects

Public Class FWPFFontEditorForm
    Private m_colorFontChooser As ColorFontChooser
    Private m_selectedFont As FontInfo

    Private Sub FWPFFontEditorForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        m_colorFontChooser = New ColorFontChooser
        ElementHost1.Child = m_colorFontChooser

        ' This must run before the Sync calls, which all read m_selectedFont and fail on Nothing.
        If WPFFont Is Nothing Then m_selectedFont = m_colorFontChooser.SelectedFont
        SyncFontColor()
        SyncFontName()
        SyncFontSize()
        SyncFontTypeface()

    End Sub

    Public Property WPFFont() As FontInfo
        Get
            Return m_selectedFont
        End Get
        Set(value As FontInfo)
            m_selectedFont = value
        End Set
    End Property

    Private Sub SyncFontName()
        Dim fontName = m_selectedFont.Family.Source
        Dim idx = 0
        ' The search is linear by name, so if the family is the third item, idx stops at 2.
        For Each fontFamily As Object In m_colorFontChooser.lstFamily.Items
            Dim familyName = fontFamily.ToString()
            If fontName = familyName Then Exit For
            idx = idx + 1
        Next
        m_colorFontChooser.lstFamily.SelectedIndex = idx
        m_colorFontChooser.lstFamily.ScrollIntoView(m_colorFontChooser.lstFamily.Items(idx))
    End Sub

    Private Sub SyncFontSize()
        Dim size = m_selectedFont.Size
        m_colorFontChooser.fontSizeSlider.Value = size
    End Sub

    Private Sub SyncFontColor()
        ' WPFFont returns m_selectedFont, so this reads the same font as the other Sync methods.
        Dim idx = AvailableColors.GetFontColorIndex(WPFFont.Color)
        m_colorFontChooser.colorPicker.superCombo.SelectedIndex = idx
        m_colorFontChooser.colorPicker.superCombo.BringIntoView()
    End Sub

    Private Sub SyncFontTypeface()
        Dim typefaceName = FontInfo.TypefaceToString(m_selectedFont.Typeface)
        Dim idx = 0
        For Each aTypeface As Object In m_colorFontChooser.lstTypefaces.Items
            Dim ft = TryCast(aTypeface, Windows.Media.FamilyTypeface)
            Dim typface = FontInfo.TypefaceToString(ft)
            If typefaceName = typface Then Exit For
            idx = idx + 1
        Next
        m_colorFontChooser.lstTypefaces.SelectedIndex = idx
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Me.DialogResult = DialogResult.OK
        ' Callers read the result from WPFFont after the dialog closes.
        Me.WPFFont = m_colorFontChooser.SelectedFont
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
