' Plain WebDataType record with an integer Id and four string fields: Name, Name2, Text and
' Gewerk.
Imports TORTERIO.BLL.WebApiBase

<WebDataType()>
Public Class JsonFirma
    Public Property Id As Integer

    Public Property Name As String
    Public Property Name2 As String
    Public Property Text As String
    Public Property Gewerk As String
End Class
