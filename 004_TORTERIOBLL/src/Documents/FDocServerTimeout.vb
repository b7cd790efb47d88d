' A modal dialog that waits for a file to appear, checking on every timer tick whether it exists.
' The progress bar counts the ticks up to the timeout. The dialog closes with OK when the file is
' found, with Abort once the count reaches the timeout, and with Cancel when the button is
' pressed.
Imports System.IO

Namespace Documents
Public Class FDocServerTimeout
    Private m_timeout As Integer
    Private m_file As String

    Sub New(ByVal timeout As Integer, ByVal file As String)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Initialisierungen nach dem Aufruf "InitializeComponent()" hinzufügen.
        m_timeout = timeout
        m_file = file

        ' The bar starts at 1 and steps by 1, so its value counts the ticks. With a timeout of 30,
        ' the check in the tick handler first sees 30 on the 30th tick.
        prgTime.Minimum = 1
        prgTime.Maximum = timeout
        prgTime.Value = 1
        prgTime.Step = 1
    End Sub

    Private Sub timIntervall_Tick(sender As Object, e As EventArgs) Handles timIntervall.Tick
        If prgTime.Value >= m_timeout Then
            DialogResult = DialogResult.Abort
            Me.Close()
        End If

        prgTime.Increment(1)

        ' The file is polled after the timeout check.
        If File.Exists(m_file) Then
            DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
End Namespace
