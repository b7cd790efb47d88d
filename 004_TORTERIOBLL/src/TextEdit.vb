''' <summary>
''' Dialog for editing a string held in tbText; EditText reads and writes the box directly, and OK
''' or Cancel sets DialogResult before closing so the caller can tell whether to keep the edit.
''' </summary>
Public Class TextEdit

    Public Property EditText() As String
        Get
            Return tbText.Text
        End Get
        Set(ByVal Value As String)
            tbText.Text = Value
        End Set
    End Property


    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub New(ByVal text As String)

        ' Runs InitializeComponent first, so tbText exists before EditText writes to it.
        Me.New()
        EditText = text

    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click

        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub

End Class
