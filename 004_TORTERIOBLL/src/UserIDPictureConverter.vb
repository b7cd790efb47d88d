' Supplies profile picture bytes for an integer user ID, caching them per ID in a dictionary
' shared by all instances until InvalidateCache clears it.
Imports System.Globalization
Imports System.Windows.Data
Imports TORTERIO.BLL.Documents
Imports TORTERIO.BLL.Extensions

Public Class UserIDPictureConverter
    Inherits DataConverterBase

    Implements IValueConverter

    Private Shared ProfilePictures = New Dictionary(Of Integer, Byte())

    Public Sub New()


    End Sub

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim buffer As Byte() = Nothing
        Try
            If TypeOf value Is Integer Then
                Dim UserID As Integer = value
                If Not ProfilePictures.TryGetValue(UserID, buffer) Then
                    buffer = Comments.GetImageBytesFromUID(Ds, UserID)
                    ' Users without a stored picture get the User resource image. That placeholder
                    ' is cached too, so a picture added later shows only after InvalidateCache.
                    If buffer Is Nothing Then buffer = My.Resources.User.ToBytes
                    ProfilePictures.add(UserID, buffer)
                End If

                Return buffer
            End If
            ' Non-integer values reach here with buffer still Nothing. Exceptions are swallowed
            ' and also give Nothing.
            Return buffer
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub InvalidateCache()
        ProfilePictures.Clear()
    End Sub
End Class
