Imports TORTERIO.SecurityService
Imports TORTERIO.XMLStructure

''' <summary>
''' Anmeldung an der Datenquelle des Projekts: Benutzer und Passwort gehen an den Sicherheitsdienst;
''' ein unbekannter Benutzer oder ein falsches Passwort wird abgewiesen.
''' </summary>
Public Class LoginForm
    Inherits Form

    Private ReadOnly m_ds As TORTERIODataSource
    Private ReadOnly txtUser As New TextBox() With {.Left = 100, .Top = 15, .Width = 180, .Name = "txtUser"}
    Private ReadOnly txtPassword As New TextBox() With {.Left = 100, .Top = 45, .Width = 180, .Name = "txtPassword", .UseSystemPasswordChar = True}
    Private ReadOnly lblError As New Label() With {.Left = 10, .Top = 75, .Width = 280, .ForeColor = Color.Red}
    Private WithEvents cmdOK As New Button() With {.Text = "Anmelden", .Left = 120, .Top = 100, .Width = 80}

    Public Property SecurityProvider As SecurityProvider

    Public Sub New(ds As TORTERIODataSource)
        m_ds = ds
        Text = "TORTERIO - Anmeldung"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(300, 135)
        Controls.AddRange({New Label() With {.Text = "Benutzer", .Left = 10, .Top = 18}, txtUser,
                           New Label() With {.Text = "Passwort", .Left = 10, .Top = 48}, txtPassword, lblError, cmdOK})
        AcceptButton = cmdOK
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        SecurityProvider = SecurityProvider.Login(m_ds, txtUser.Text, txtPassword.Text)
        If SecurityProvider Is Nothing Then
            lblError.Text = "Benutzer oder Passwort ist falsch."
            Return
        End If
        ' The document cloud (part 001) uses the same login, at the URL of the settings.
        CloudServices.CloudServices.Register(Configuration.ConfigurationManager.AppSettings("CloudServices.Url"), txtUser.Text, txtPassword.Text)
        DialogResult = DialogResult.OK
    End Sub

End Class
