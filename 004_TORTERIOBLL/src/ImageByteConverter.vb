' Hands image bytes to a binding, taking them from a Documents.Document or a raw byte array. When
' the bytes cannot be decoded, it substitutes the AttachDocument resource image.
Imports System.Drawing
Imports TORTERIO.BLL.Extensions

Public Class ImageByteConverter
    Inherits DataConverterBase
    Implements System.Windows.Data.IValueConverter

    Public Sub New()


    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim ByteArray As Byte() = Nothing
        If TypeOf (value) Is Documents.Document Then
            ByteArray = CType(value, Documents.Document).Data
        ElseIf TypeOf (value) Is Byte() Then
            ByteArray = value
        End If
        ' Any other value type, or a Document whose Data is Nothing, gives Nothing.
        If ByteArray Is Nothing Then
            Return Nothing
        Else
            Try
                Using ms As New IO.MemoryStream(ByteArray)
                    ' Decoding serves only as a test: the decoded image is discarded and the
                    ' original bytes are returned. Any exception here switches to the placeholder
                    ' bytes.
                    Dim img As Image = Image.FromStream(ms)
                End Using
                Return ByteArray
            Catch ex As Exception
                ByteArray = My.Resources.AttachDocument.ToBytes()
                Return ByteArray

            End Try
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class
