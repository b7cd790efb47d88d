' Extension that encodes an Image as PNG into an in-memory stream and returns the written bytes as
' an array.
Imports System.Drawing
Imports System.IO

Namespace Extensions
Public Module ImageExtensions
    <Runtime.CompilerServices.Extension>
    Function ToBytes(img As Image) As Byte()
        Using ms As New MemoryStream
            img.Save(ms, Imaging.ImageFormat.Png)
            Return ms.ToArray()
        End Using
    End Function

End Module

End Namespace
