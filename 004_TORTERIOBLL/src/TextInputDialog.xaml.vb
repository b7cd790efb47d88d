' Prompts for text with the current value preselected, then reports through the callback before
' closing: OK sends the edited text, Cancel sends the original, so either button answers the
' caller.
Imports System.Windows

Class TextInputDialog

    Private m_Callback As Action(Of String)
    Private m_OldText As String

    Public Sub New(ByVal prompt As String, ByVal currentText As String, ByVal callback As Action(Of String))
        InitializeComponent()

        m_Callback = callback
        m_OldText = currentText

        lblPrompt.Content = prompt
        txtInput.Text = currentText
        txtInput.Focus()
        ' Selecting everything lets the first keystroke replace the old value.
        txtInput.SelectAll()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        m_Callback.Invoke(txtInput.Text)
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        m_Callback.Invoke(m_OldText)
        Close()
    End Sub

End Class
