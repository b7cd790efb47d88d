Namespace DRARALIO
Public Class FDocServerTimeout
    Private m_timeout As Integer
    Private m_file As String
    Public Sub New(ByVal timeout As Integer, ByVal file As String)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_timeout = timeout
        m_file = file
        '---set the minimum and maximum values---
        prgTime.Minimum = 1
        ' Timeout counts one-second ticks and must be at least 1, or setting Value to 1 throws.
        prgTime.Maximum = timeout
        '---set the initial value---
        prgTime.Value = 1
        '---set the Step property to a value of 1
        ' to represent each increment of a progress bar---
        prgTime.Step = 1

    End Sub

    Private Sub timIntervall_Tick(sender As System.Object, e As System.EventArgs) Handles timIntervall.Tick
        ' Value starts at 1, so timeout 30 aborts on tick 30. Close does not exit here; a file
        ' found this tick still yields OK.
        If Not prgTime.Value < m_timeout Then

            DialogResult = DialogResult.Abort
            Me.Close()

        End If
        prgTime.Increment(1)
        If System.IO.File.Exists(m_file) Then
            DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub cmdCancel_Click(sender As System.Object, e As System.EventArgs) Handles cmdCancel.Click
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
End Namespace
