''' <summary>
''' Holds the localization resource key used for the sharing e-mail body.
''' </summary>
Public Class LocalizationFDocSign
    Public Const SignShareSheet__Mailbody As String = "WEB.common.SignShareSheet$MailBody"
End Class
