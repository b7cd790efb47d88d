''' <summary>
''' Holds a Path string and a ModelID Guid, with no behaviour.
''' </summary>
Public Class IFCExportConfig
    Public Property Path As String

    Public Property ModelID As Guid
End Class
