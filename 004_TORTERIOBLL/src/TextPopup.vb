Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml.Serialization

Public Class TextPopup
    Inherits Window

    Private WithEvents textBox As TextBox
    Private WithEvents okButton As Button
    Private OkCallBack As Action(Of String)

    ''' <summary>
    ''' okCallback is called only from the OK button, always with non-empty text; closing the
    ''' window any other way never calls it.
    ''' </summary>
    Public Sub New(currentext As String, okCallback As Action(Of String))
        Title = "Texteingabe"
        Width = 300
        Height = 150

        ' Both children share the one grid cell; their alignments keep the box centred and the
        ' button at the bottom.
        Dim grid As New Grid()
        Content = grid

        textBox = New TextBox()
        textBox.Width = 150
        textBox.HorizontalAlignment = HorizontalAlignment.Center
        textBox.VerticalAlignment = VerticalAlignment.Center
        textBox.Margin = New Thickness(10)
        grid.Children.Add(textBox)

        okButton = New Button()
        okButton.Content = "OK"
        okButton.HorizontalAlignment = HorizontalAlignment.Center
        okButton.VerticalAlignment = VerticalAlignment.Bottom
        okButton.Margin = New Thickness(10)
        okButton.IsEnabled = False ' Initially disabled
        grid.Children.Add(okButton)

        OkCallBack = okCallback

        ' Event-Handlers
        AddHandler textBox.TextChanged, AddressOf textBox_TextChanged
        AddHandler okButton.Click, AddressOf okButton_Click
    End Sub

    Private Sub textBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Die OK-Schaltfläche nur aktivieren, wenn das Textfeld nicht leer ist
        okButton.IsEnabled = Not String.IsNullOrEmpty(textBox.Text)
    End Sub

    Private Sub okButton_Click(sender As Object, e As RoutedEventArgs)
        Dim text As String = textBox.Text

        ' Aufrufen der OkCallBack-Delegierungsmethode
        OkCallBack.Invoke(text)

        ' Closing comes after the callback, so an exception from it leaves the window open.
        Close()
    End Sub
End Class
