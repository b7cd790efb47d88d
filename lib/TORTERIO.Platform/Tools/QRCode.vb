' Builds a QR code for a text with QRCoder at error correction level Q, renders it as PNG and
' scales that to a square bitmap of the requested size, which the caller owns and must dispose.
Imports QRCoder

Namespace TORTERIO.QRCode

    ''' <summary>QR-Codes als Bild (erzeugt mit QRCoder).</summary>
    Public Class QRCode

        ''' <summary>Ruhezone um den Code.</summary>
        Public Enum BorderSize
            None = 0
            Normal = 1
        End Enum

        ''' <summary>Der QR-Code zum Text als quadratisches Bild von size Pixeln.</summary>
        Public Shared Function GetQRCode(text As String, size As Double, border As BorderSize) As Bitmap
            Using generator As New QRCodeGenerator, data As QRCodeData = generator.CreateQrCode(If(text, ""), QRCodeGenerator.ECCLevel.Q)
                ' 10 pixels per module; the quiet zone is drawn only when border is not None.
                Dim png As Byte() = New PngByteQRCode(data).GetGraphic(10, border <> BorderSize.None)
                Using ms As New IO.MemoryStream(png), raw As New Bitmap(ms)
                    ' size is rounded with a minimum of 1: 0.4 gives 1, 120.5 gives 120.
                    Dim px As Integer = Math.Max(1, CInt(size))
                    Dim result As New Bitmap(px, px)
                    Using g As Graphics = Graphics.FromImage(result)
                        ' Nearest-neighbour scaling with a half-pixel offset keeps module edges
                        ' sharp instead of blurring them.
                        g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                        g.DrawImage(raw, 0, 0, px, px)
                    End Using
                    Return result
                End Using
            End Using
        End Function

    End Class

End Namespace
