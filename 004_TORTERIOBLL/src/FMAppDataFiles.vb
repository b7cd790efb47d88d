' Models application data files stored by zone and directory, with an in-memory record that holds
' the file bytes and can return them as a stream or write them to disk. Shared members take a
' TORTERIODataSource and address a file either by zone, directory, file name and optional user id,
' or by its numeric FileId.
Imports TORTERIO.Model
Imports TORTERIO.XMLStructure
Imports System.Data.Common

Public Class FMAppDataFiles
    ''' <summary>
    ''' Members are numbered from 1, so an unset ZoneId (0) matches no zone.
    ''' </summary>
    Public Enum AppDataZones
        Annotations = 1
        DrawingExport = 2
        HeaderImages = 3
        LayerSettings = 4
        PlkDesigns = 5
        Profile = 6
        Reports = 7
        Seriesprint = 8
        Templates = 9
    End Enum

    Public Class AppDataFile
        Public Property ZoneId As AppDataZones

        Public Property FileId As Integer

        Public Property DirectoryName As String

        Public Property FileName As String

        Public Property FileChangeData As String

        Public Property FileData As Byte()

        ''' <summary>
        ''' Returns Nothing when no bytes are loaded. Otherwise the stream reads directly over the
        ''' FileData array, and the caller owns and disposes it.
        ''' </summary>
        Public Function GetFileStream() As IO.Stream
            If FileData Is Nothing Then Return Nothing
            Return New IO.MemoryStream(FileData) With {.Position = 0}
        End Function

        ''' <summary>
        ''' File.Create overwrites any existing file at the path. An empty file is still created
        ''' when FileData is Nothing.
        ''' </summary>
        Public Sub SaveFileTo(filePath As String)
            Using fStream = IO.File.Create(filePath)
                If FileData IsNot Nothing Then
                    fStream.Write(FileData, 0, FileData.Length)
                End If
            End Using
        End Sub

    End Class

    Public Shared Function SelectFiles(ds As TORTERIODataSource, zoneId As AppDataZones, directoryName As String, withData As Boolean, userId As Integer?) As Dictionary(Of Integer, AppDataFile)
    End Function

    Public Shared Function SelectFileData(ds As TORTERIODataSource, fileId As Integer) As AppDataFile
    End Function

    Public Shared Function ExistsFile(ds As TORTERIODataSource, zoneId As AppDataZones, fileName As String, directoryName As String, userId As Integer?) As Integer?
    End Function

    Public Shared Sub InsertUpdateFile(ds As TORTERIODataSource, zoneId As AppDataZones, fileName As String, directoryName As String, userId As Integer?)

    End Sub

    Public Shared Sub InsertUpdateFile(ds As TORTERIODataSource, file As AppDataFile)

    End Sub

    Public Shared Sub DeleteFile(ds As TORTERIODataSource, fileId As Integer)

    End Sub

    Public Shared Sub RenameFile(ds As TORTERIODataSource, fileId As Integer, fileName As String)

    End Sub

End Class
