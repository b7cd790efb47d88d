Imports System.Windows

''' <summary>Dialoge der CloudServices</summary>
Public Class Dialogs

    ''' <summary>
    ''' Meldet den Benutzer an und fragt Bezeichnung, Kurzinfo und HID für das Speichern ab.
    ''' Ergebnis: Nothing ohne Verbindung, sonst {Bezeichnung, Kurzinfo, HID, "True"|"False"};
    ''' "True" nur angemeldet und mit okText bestätigt.
    ''' </summary>
    Public Shared Function GetSaveDialog(services As CloudServices, user As String, passwort As String, owner As Window,
                                         docname As String, kurzinfo As String, okText As String) As String()
        Dim errorInfo As String = ""
        If Not services.Login(user, passwort, errorInfo) Then
            If errorInfo <> "" Then Return Nothing
            Return {docname, kurzinfo, Nothing, "False"}
        End If
        Dim frm As New FSaveDialog(services, docname, kurzinfo, okText) With {.Owner = owner}
        Dim ok As Boolean = frm.ShowDialog() = True
        Return {frm.txtName.Text, frm.txtKurzinfo.Text, frm.GetSelectedHID(), ok.ToString}
    End Function
End Class
