''' <summary>
''' Dialog that docks a caller-supplied control into panDocList when it loads and sets that
''' control's HideDetails. It then ends with DialogResult OK or Cancel, depending on which button is
''' pressed.
''' </summary>
Public Class FProzessDocList
    Private _VertragMainControl As System.Windows.Forms.Control

    Public Property VertragMainControl() As System.Windows.Forms.Control
        Get
            Return _VertragMainControl
        End Get
        Set(ByVal value As System.Windows.Forms.Control)
            _VertragMainControl = value
        End Set
    End Property

    Sub New(ByVal controlVertragMain As System.Windows.Forms.Control)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        VertragMainControl = controlVertragMain
    End Sub

    Private Sub FProzessDocList_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Adding the control moves it out of any previous parent, since a WinForms control can
        ' have only one.
        panDocList.Controls.Add(VertragMainControl)
        ' The call goes through CObj and is resolved late, so the control must expose a writable
        ' HideDetails member or a MissingMemberException occurs at runtime.
        CObj(VertragMainControl).HideDetails = True
        VertragMainControl.Dock = DockStyle.Fill
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
