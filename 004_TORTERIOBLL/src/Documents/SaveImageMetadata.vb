' Collects the EXIF tags of stored documents into T_DOC_EXIF_METADATA, one row per tag. The data
' source is resolved lazily from the active project. GetAllImages empties the table and returns
' the ids of the jpg and jpeg documents. The ht overloads turn an id or a Document into a stream,
' and the stream overload reads every known tag and inserts it. HasImageMetadata reports whether a
' document already has rows.
Imports System.IO
Imports TORTERIO.ExifLib

Imports TORTERIO.XMLStructure

Namespace Documents
Public Module SaveImageMetadata
    Private m_ds As TORTERIODataSource = Nothing
    Public Property pDataSource() As TORTERIODataSource
        Get
            ' Initialization
            If m_ds Is Nothing Then
                ' On first use the source is taken from the DataSource setting; the setter can
                ' replace it.
                m_ds = XMLStructure.XMLProject.ActiveProject.GetDataSource(My.Settings.DataSource)
            End If
            Return m_ds
        End Get
        Set(ByVal value As TORTERIODataSource)
            m_ds = value
        End Set
    End Property


    Function GetAllImages() As List(Of Integer)
        ' Every call deletes all stored metadata, so listing images also resets the table.
        ClearImageMetadata()

        Dim sql As String = "SELECT id from ixDoc WHERE ext = 'jpg' or ext = 'jpeg'"
        Dim tbl = pDataSource.RunQuery(sql)

        Dim result As List(Of Integer) = New List(Of Integer)

        For Each row As DataRow In tbl.Rows

            Dim id = row.Item("id")
            If Not id Is Nothing Then
                    Dim parseInt As Integer = id
                result.Add(parseInt)
                End If
        Next

        Return result
    End Function

    Sub ClearImageMetadata()
        Dim sql As String = "DELETE FROM T_DOC_EXIF_METADATA"
        pDataSource.RunQuery(sql)
    End Sub

    Function ht(docId As Integer) As Integer
        ht = ht(DocumentHelper.OpenDocumentAsStream(docId, pDataSource, False), docId)
    End Function

    Function ht(image As Document) As Integer
        ht = ht(New MemoryStream(image.Data), image.Id)
    End Function

    ''' <summary>
    ''' Returns 0 on success or when the stream is Nothing, and 1 when reading or inserting throws.
    ''' Rows inserted before the failure are kept.
    ''' </summary>
    Function ht(image As Stream, docid As Integer) As Integer
        If Not image Is Nothing Then
            Try
                With New ExifReader(image)
                    ' Every member of ExifTags is tried; only tags that yield a value produce a
                    ' row, and each row gets its own insert manager.
                    For Each tag As ExifTags In [Enum].GetValues(GetType(ExifTags))
                        Dim what = New Object
                        .GetTagValue(tag, what)
                        If Not what Is Nothing Then

                            Dim muMan As InsertUpateManager = New InsertUpateManager(pDataSource, "T_DOC_EXIF_METADATA")

                            muMan.AddDataParameter("DocId", docid)
                            muMan.AddDataParameter("ExifTagId", Integer.Parse(tag))
                            muMan.AddDataParameter("ExifTagName", tag.ToString)

                            muMan.AddDataParameter("ExifValue", what.ToString())

                            muMan.PerformInsert()
                        End If
                    Next

                    ' The caller's stream is disposed here, but only when no exception occurs.
                    image.Dispose()
                    .Dispose()
                End With
            Catch ex As Exception
                Debug.Print(ex.ToString())
                ht = 1
            End Try
        End If
    End Function

    Public Function HasImageMetadata(ByVal docid As Integer) As Boolean
        Dim sql As String = "select * from T_DOC_EXIF_METADATA where DocId = " & docid
        Dim tbl As DataTable = pDataSource.RunQuery(sql)
        ' A Nothing result counts as having no metadata.
        HasImageMetadata = If(tbl Is Nothing, False, tbl.Rows.Count > 0)
    End Function
End Module
End Namespace
