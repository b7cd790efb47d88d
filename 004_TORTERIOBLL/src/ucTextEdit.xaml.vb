' Holds a string in the bindable EditText dependency property, edited through the modal TextEdit
' form seeded with the current value; EditText changes only on the Windows Forms OK result, and
' exceptions are logged, not thrown.
Imports System.Windows

Partial Public Class ucTextEdit
    Inherits System.Windows.Controls.UserControl
    ''' <summary>
    ''' When unset, EditText reads as an empty string rather than Nothing.
    ''' </summary>
    Public Shared ReadOnly EditTextProperty As DependencyProperty = DependencyProperty.Register(NameOf(EditText), GetType(String), GetType(ucTextEdit), New PropertyMetadata(""))

    Public Property EditText As String
        Get
            Return GetValue(EditTextProperty)
        End Get
        Set(value As String)
            SetValue(EditTextProperty, value)
        End Set
    End Property

    Private Sub bEdit_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim frm As New TextEdit(EditText)
            If frm.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                EditText = frm.EditText
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(ucTextEdit), "Fehler beim Bearbeiten des Textes!", ex)
        End Try
    End Sub
End Class
