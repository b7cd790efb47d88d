' A login window that collects a cloud URL, a user name and a password. Confirming creates a
' CloudServices for the entered URL and calls Login. Success closes the window with DialogResult
' True. A failed login or an exception shows a fixed message in lblError and puts the detail in
' its tooltip, which the user can copy by double-clicking. The properties and Get functions read
' the controls directly, with no stored copy.
Imports System.Windows
Imports System.ComponentModel

Class FLoginDialog
    Inherits Window

    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        If Not DesignerProperties.GetIsInDesignMode(Me) Then

            InitializeComponent()
            ' The URL field is prefilled, and mnuSetDefaultLink_Click restores this same value.
            txtCloudUrl.Text = "http://cloud.example/RKVViewWeb/CloudServices/CloudServices/"
        End If
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub
    Public Property CloudUrl As String
        Get
            Return txtCloudUrl.Text
        End Get
        Set(value As String)
            txtCloudUrl.Text = value
        End Set
    End Property

    Public Property Username As String
        Get
            Return txtUsername.Text
        End Get
        Set(value As String)
            txtUsername.Text = value
        End Set
    End Property

    Public Property Passwort As String
        Get
            Return pwdPasswort.Password
        End Get
        Set(value As String)
            pwdPasswort.Password = value
        End Set
    End Property

    Public Function GetCloudUrl() As String
        Return txtCloudUrl.Text
    End Function
    Public Function GetUsername() As String
        Return txtUsername.Text
    End Function
    Public Function GetPasswort() As String
        Return pwdPasswort.Password
    End Function
    Private Sub btnExportOk()
        Try
            Dim msg As String = ""
            ' Each attempt builds a fresh service object from the current URL text, so edits to
            ' the field take effect on the next try.
            Dim appwc As New CloudServices(txtCloudUrl.Text)

            ' msg is handed to Login and shown as the tooltip on failure, so any text Login leaves
            ' there becomes the error detail.
            If appwc.Login(txtUsername.Text, pwdPasswort.Password, msg) Then
                Me.DialogResult = True
                Me.Close()
            Else
                lblError.Content = "Login fehlgeschlagen."
                lblError.ToolTip = msg
            End If
        Catch ex As Exception
            lblError.Content = "Login fehlgeschlagen."
            ' The full exception text, including the stack, goes into the tooltip so it can be
            ' copied.
            lblError.ToolTip = ex.ToString
        End Try

    End Sub
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub lblError_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        Try
            ' Copies only when a tooltip is set, and clipboard errors are ignored so the window
            ' stays open.
            If lblError.ToolTip <> String.Empty Then My.Computer.Clipboard.SetText(lblError.ToolTip)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub mnuSetDefaultLink_Click(sender As Object, e As RoutedEventArgs)
        txtCloudUrl.Text = "http://cloud.example/RKVViewWeb/CloudServices/CloudServices/"
    End Sub
End Class
