''' <summary>Zugangsdaten für die CloudServices (URL, Benutzer, Passwort), gesetzt durch Register und Login</summary>
Public Class CloudUser
    Public Property URL As String
    Public Property UserName As String
    Public Property Password As String

    Public Sub New(url As String, user As String, passwort As String)
        Me.URL = url
        UserName = user
        Password = passwort
    End Sub
End Class
