''' <summary>
''' Serializable record pairing a lookup key with image data held as text.
''' </summary>
<Serializable> Public Class RefImage
    Public Key As String
    Public Image64 As String
End Class
