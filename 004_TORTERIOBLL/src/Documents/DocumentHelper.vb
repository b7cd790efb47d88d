Imports System.IO
Imports System.IO.Compression
Imports TORTERIO.XMLStructure

Namespace Documents

    ''' <summary>
    ''' Stores, loads, opens and removes documents. The document rows are written by FMDocuments
    ''' (ixDoc, T_DOC_EXT, T_DOC_BIN); the content lives either in T_DOC_BIN (DataType Database) or
    ''' as a file in the folder ixDoc.Path (DataType File).
    ''' </summary>
    Public Class DocumentHelper

        Public Enum DocumentKeyType
            RKV
            TEXTMSG
            Human
        End Enum

        Public Enum DocumentDataType
            File
            Database
            Xml
        End Enum

        Public Enum DocumentBinaryFormat
            Uncompressed
            GZipStream
            GZip
        End Enum

        ''' <summary>
        ''' New documents are stored in the database instead of the object folder.
        ''' </summary>
        Public Shared Property UseDatabaseDocuments As Boolean = False

#Region "Speichern / Laden"

        ''' <summary>
        ''' Stores a new document and returns its id. A file document is copied to DestFile, or to
        ''' the folder of the object (FMS tree, "objman") plus Directory; without such a folder it is
        ''' stored in the database.
        ''' </summary>
        Public Shared Function AddDocument(doc As Document, ds As TORTERIODataSource, pim As PlugInLib.PlugInManager, uid As Integer) As Integer
            If String.IsNullOrEmpty(doc.Name) AndAlso Not String.IsNullOrEmpty(doc.SourceFile) Then doc.Name = Path.GetFileNameWithoutExtension(doc.SourceFile)
            If String.IsNullOrEmpty(doc.Ext) AndAlso Not String.IsNullOrEmpty(doc.SourceFile) Then doc.Ext = Path.GetExtension(doc.SourceFile)

            If doc.DataType = DocumentDataType.File Then
                Dim dest As String = doc.DestFile
                If String.IsNullOrEmpty(dest) AndAlso pim IsNot Nothing AndAlso Not String.IsNullOrEmpty(doc.Key) Then
                    Dim folder As String = CStr(pim.QueryInformation(Left(doc.Key, 6), "FMS Baum", "objman"))
                    If Not String.IsNullOrEmpty(folder) Then
                        If Not String.IsNullOrEmpty(doc.Directory) Then folder = Path.Combine(folder, doc.Directory)
                        dest = Path.Combine(folder, Path.GetFileName(doc.SourceFile))
                    End If
                End If
                If String.IsNullOrEmpty(dest) Then
                    doc.DataType = DocumentDataType.Database
                Else
                    Directory.CreateDirectory(Path.GetDirectoryName(dest))
                    If Not String.Equals(Path.GetFullPath(dest), Path.GetFullPath(doc.SourceFile), StringComparison.OrdinalIgnoreCase) Then
                        File.Copy(doc.SourceFile, dest, True)
                    End If
                    doc.DestFile = dest
                    doc.SetFileDates(dest)
                End If
            End If

            If doc.DataType <> DocumentDataType.File AndAlso doc.Data Is Nothing AndAlso File.Exists(doc.SourceFile) Then
                ' SetNewDocumentData has already tried the thumbnail.
                doc.SetNewDocumentData(doc.SourceFile)
            ElseIf doc.Thumbnail Is Nothing AndAlso doc.Data IsNot Nothing Then
                doc.Thumbnail = GetThumbnail(doc)
            End If

            doc.Id = FMDocuments.InsertDocument(ds, doc, uid, Nothing)
            Return doc.Id
        End Function

        Public Shared Function LoadDocument(docId As Integer, ds As TORTERIODataSource) As Document
            Return FMDocuments.SelectDocument(ds, docId)
        End Function

        Public Shared Function LoadDocumentWithoutData(docId As Integer, ds As TORTERIODataSource) As Document
            Return FMDocuments.SelectDocument(ds, docId, False)
        End Function

        ''' <summary>
        ''' The document with its content for the web; with decompress the content is plain bytes.
        ''' </summary>
        Public Shared Function GetDocumentWeb(docId As Integer, ds As TORTERIODataSource, decompress As Boolean) As Document
            Dim doc = FMDocuments.SelectDocument(ds, docId)
            If doc IsNot Nothing AndAlso decompress AndAlso doc.Data IsNot Nothing Then doc.Decompress()
            Return doc
        End Function

        ''' <summary>
        ''' The plain content: from T_DOC_BIN or from the file of the document.
        ''' </summary>
        Private Shared Function GetContent(doc As Document) As Byte()
            If doc Is Nothing Then Return Nothing
            If doc.Data IsNot Nothing Then Return doc.GetDecompressedData()
            If File.Exists(doc.DestFile) Then Return File.ReadAllBytes(doc.DestFile)
            Return Nothing
        End Function

        Public Shared Function OpenDocumentAsStream(docId As Integer, ds As TORTERIODataSource, compressed As Boolean) As Stream
            Dim doc = LoadDocument(docId, ds)
            Dim data = If(compressed, If(doc?.Data, CompressData(GetContent(doc))), GetContent(doc))
            If data Is Nothing Then Return Nothing
            Return New MemoryStream(data)
        End Function

        ''' <summary>
        ''' Writes the content to a file in tempFolder and returns its path ("" when the document has
        ''' no content). appendDocId adds the id to the file name; correctOrientation turns pictures
        ''' upright.
        ''' </summary>
        Public Shared Function TempDownloadDocument(docId As Integer, ds As TORTERIODataSource, appendDocId As Boolean, tempFolder As String, overwrite As Boolean, correctOrientation As Boolean) As String
            Dim doc = LoadDocument(docId, ds)
            Dim data = GetContent(doc)
            If data Is Nothing Then Return ""
            Directory.CreateDirectory(tempFolder)
            Dim fileName = Path.Combine(tempFolder, doc.Name & If(appendDocId, docId.ToString, "") & "." & doc.Ext)
            If File.Exists(fileName) AndAlso Not overwrite Then Return fileName
            If correctOrientation AndAlso FMDocuments.IsPicture(fileName) Then data = FMDocuments.CorrectPictureOrientation(data)
            File.WriteAllBytes(fileName, data)
            Return fileName
        End Function

        Private Shared Function WriteTempFile(doc As Document) As String
            Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
            Directory.CreateDirectory(folder)
            Dim fileName = Path.Combine(folder, doc.FileName)
            File.WriteAllBytes(fileName, GetContent(doc))
            Return fileName
        End Function

        ''' <summary>
        ''' Opens the document with the program registered for its type.
        ''' </summary>
        Public Shared Sub OpenDocument(docId As Integer, ds As TORTERIODataSource)
            Dim doc = LoadDocument(docId, ds)
            If doc Is Nothing Then Return
            Process.Start(If(doc.Data Is Nothing, doc.DestFile, WriteTempFile(doc)))
        End Sub

        ''' <summary>
        ''' Opens the document for editing. A file document is edited in place; a database
        ''' document is edited in a temporary file whose changed content is stored back when the
        ''' program ends.
        ''' </summary>
        Public Shared Function OpenDocumentForEdit(docId As Integer, ds As TORTERIODataSource) As Process
            Dim doc = LoadDocument(docId, ds)
            If doc Is Nothing Then Return Nothing
            If doc.Data Is Nothing Then Return Process.Start(doc.DestFile)

            doc.TempFilePath = WriteTempFile(doc)
            doc.IsOfficeProcess = True
            Dim p = Process.Start(doc.TempFilePath)
            If p IsNot Nothing Then
                p.EnableRaisingEvents = True
                AddHandler p.Exited, Sub()
                                         Dim data = File.ReadAllBytes(doc.TempFilePath)
                                         If GetMD5Hash(data) <> doc.MD5Hash Then
                                             doc.SetNewDocumentData(data, True, doc.BinaryFormat <> DocumentBinaryFormat.Uncompressed)
                                             FMDocuments.UpdateDocumentDBData(ds, doc, PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                                         End If
                                         DeleteTempDocument(doc)
                                     End Sub
            End If
            Return p
        End Function

        ''' <summary>
        ''' Removes the document rows and, for a file document, its file.
        ''' </summary>
        Public Shared Function RemoveDocument(ds As TORTERIODataSource, docId As Integer, pim As PlugInLib.PlugInManager) As Boolean
            Dim doc = LoadDocumentWithoutData(docId, ds)
            If doc Is Nothing Then Return False
            FMDocuments.DeleteDocument(ds, docId)
            If doc.DataType = DocumentDataType.File AndAlso File.Exists(doc.DestFile) Then File.Delete(doc.DestFile)
            Return True
        End Function

        ''' <summary>
        ''' Saves the documents into a folder the user picks.
        ''' </summary>
        Public Shared Sub SaveDocument(ds As TORTERIODataSource, docIds As List(Of Integer))
            Using dlg As New FolderBrowserDialog
                If dlg.ShowDialog() <> DialogResult.OK Then Return
                For Each id In docIds
                    Dim doc = LoadDocument(id, ds)
                    Dim data = GetContent(doc)
                    If data IsNot Nothing Then File.WriteAllBytes(Path.Combine(dlg.SelectedPath, doc.FileName), data)
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Writes the document to a temporary file for dragging; DestFile is that file.
        ''' </summary>
        Public Shared Function PrepareDragDropDocument(docId As Integer, ds As TORTERIODataSource) As Document
            Dim doc = LoadDocument(docId, ds)
            If GetContent(doc) Is Nothing Then Return Nothing
            doc.TempFilePath = WriteTempFile(doc)
            doc.DestFile = doc.TempFilePath
            doc.IsTemporary = True
            Return doc
        End Function

        Public Shared Sub DeleteTempDocument(doc As Document)
            If doc Is Nothing OrElse String.IsNullOrEmpty(doc.TempFilePath) Then Return
            Try
                File.Delete(doc.TempFilePath)
                Directory.Delete(Path.GetDirectoryName(doc.TempFilePath))
            Catch ex As IOException
                LogHandler.LogError(GetType(DocumentHelper), "Temporäre Datei konnte nicht gelöscht werden: " & doc.TempFilePath, ex)
            End Try
        End Sub

#End Region

#Region "Daten"

        Public Shared Function CompressData(data As Byte()) As Byte()
            If data Is Nothing Then Return Nothing
            Using ms As New MemoryStream
                Using zip As New GZipStream(ms, CompressionMode.Compress)
                    zip.Write(data, 0, data.Length)
                End Using
                Return ms.ToArray
            End Using
        End Function

        Public Shared Function CompressData(filePath As String) As Byte()
            Return CompressData(File.ReadAllBytes(filePath))
        End Function

        Public Shared Function DecompressData(data As Byte()) As Byte()
            If data Is Nothing Then Return Nothing
            Using ms As New MemoryStream(data), zip As New GZipStream(ms, CompressionMode.Decompress), result As New MemoryStream
                zip.CopyTo(result)
                Return result.ToArray
            End Using
        End Function

        Public Shared Function GetMD5Hash(data As Byte()) As String
            Using md5 = Security.Cryptography.MD5.Create()
                Return BitConverter.ToString(md5.ComputeHash(data)).Replace("-", "").ToLower
            End Using
        End Function

        Public Shared Function GetThumbnail(doc As Document) As Byte()
            Return GetThumbnail(GetContent(doc))
        End Function

        Public Shared Function GetThumbnail(data As Byte()) As Byte()
            Return GetThumbnail(data, 200, 200)
        End Function

        ''' <summary>
        ''' A JPEG of the picture that fits into width x height; Nothing when the data is no
        ''' picture.
        ''' </summary>
        Public Shared Function GetThumbnail(data As Byte(), width As Integer, height As Integer) As Byte()
            If data Is Nothing Then Return Nothing
            Try
                Using ms As New MemoryStream(data), img = Image.FromStream(ms)
                    Dim scale = Math.Min(1.0, Math.Min(width / img.Width, height / img.Height))
                    Using thumb As New Bitmap(img, Math.Max(1, CInt(img.Width * scale)), Math.Max(1, CInt(img.Height * scale))), result As New MemoryStream
                        thumb.Save(result, Imaging.ImageFormat.Jpeg)
                        Return result.ToArray
                    End Using
                End Using
            Catch ex As ArgumentException
                Return Nothing
            End Try
        End Function

#End Region

    End Class

End Namespace
