' Holds one stored document: its keys, descriptive metadata, dates, file locations, and the
' content bytes with an optional thumbnail. Content enters through the SetNewDocumentData
' overloads. These hash the raw bytes, optionally GZip-compress them, and record the result in
' BinaryFormat. BinaryFormat is the shared flag that GetDecompressedData, Decompress and Save read
' to decide whether Data must be unpacked, so it has to describe the bytes currently in Data.
' FileSize and MimeType are recomputed from SourceFile and Ext on every read. The object
' round-trips as XML through XmlSerializer and is written as JSON through
' DataContractJsonSerializer, and the two forms include different members.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports TORTERIO.BLL.Documents.DocumentHelper

Namespace Documents

    <Serializable> <DataContract> Public Class Document

        ''' <summary>
        ''' Backing fields for the properties below. m_DocumentDataType starts as
        ''' DocumentDataType.File, and every other field starts at its type default (Nothing, zero,
        ''' or an empty Date?).
        ''' </summary>
        Private m_Id As Integer
        Private m_KeyType As DocumentKeyType
        Private m_DocumentDataType As DocumentDataType = DocumentDataType.File
        Private m_Key As String
        Private m_AppSpaceUid As String
        Private m_RootFolder As String
        Private m_SrcFile As String
        Private m_DestFile As String
        Private m_Category As Integer
        Private m_Word As Integer
        Private m_Name As String
        Private m_Label As String
        Private m_ContextID As Integer
        Private m_Ext As String
        Private m_Bezeichnung As String
        Private m_Kurzinfo As String
        Private m_Beschreibung As String
        Private m_Aktenzeichen As String
        Private m_DatumVertrag As Date?
        Private m_DatumBegin As Date?
        Private m_DatumEnde As Date?
        Private m_DatumErinnerung As Date?
        Private m_EMail1 As String
        Private m_EMail2 As String
        Private m_EMail3 As String
        Private m_Person1 As String
        Private m_DokLaufzeit As Dokumentenlaufzeit
        Private m_LZVon As Date?
        Private m_LZBis As Date?
        Private m_FileCreateDate As Date?
        Private m_FileChangeDate As Date?
        Private m_BinaryFormat As DocumentBinaryFormat
        ''' <summary>
        ''' Content bytes, raw or GZip-compressed according to m_BinaryFormat.
        ''' </summary>
        Private m_Data As Byte()
        Private m_Thumbnail As Byte()
        Private m_Tag As Object
        Private m_Schlagwoerter As String
        Private m_Schlagwoerter2 As String
        Private m_Firma As Integer
        Private m_Sub_Key_Type As String
        Private m_Sub_Key_Value As String
        Private m_ProvidedName As String
        ''' <summary>
        ''' Hash of the uncompressed content, written directly by the SetNewDocumentData overloads
        ''' and cleared together with Data.
        ''' </summary>
        Private m_MD5Hash As String

        ''' <summary>
        ''' Has no DataMember, so it appears in the XML form but not in the JSON form.
        ''' </summary>
        Public Property Directory As String

        <DataMember> Public property Id As Integer
            Get
                Return m_Id
            End Get
            Set(value As Integer)
                m_Id = Value
            End Set
        End Property

        <DataMember> Public Property KeyType As DocumentKeyType
            Get
                Return m_KeyType
            End Get
            Set(value As DocumentKeyType)
                m_KeyType = Value
            End Set
        End Property

        <DataMember> Public Property DataType As DocumentDataType
            Get
                Return m_DocumentDataType
            End Get
            Set(value As DocumentDataType)
                m_DocumentDataType = Value
            End Set
        End Property

        ''' <summary>
        ''' Für eindeutige Kennzeichnung GUID der Anlagenteilliste
        ''' </summary>
        <DataMember> Public Property Key As String
            Get
                Return m_Key
            End Get
            Set(value As String)
                m_Key = Value
            End Set
        End Property

        ''' <summary>
        ''' Eindeutigkeit Anlagenteilbaum GUID (nur für DataType.AnlagenTeil)
        ''' </summary>
        <DataMember> Public Property AppSpaceUid As String
            Get
                Return m_AppSpaceUid
            End Get
            Set(value As String)
                m_AppSpaceUid = Value
            End Set
        End Property

        <DataMember> Public Property RootFolder As String
            Get
                Return m_RootFolder
            End Get
            Set(value As String)
                m_RootFolder = Value
            End Set
        End Property
        <DataMember> Public Property SourceFile As String
            Get
                Return m_SrcFile
            End Get
            Set(value As String)
                m_SrcFile = Value
            End Set
        End Property
        <DataMember> Public Property DestFile As String
            Get
                Return m_DestFile
            End Get
            Set(value As String)
                m_DestFile = Value
            End Set
        End Property

        <DataMember> Public Property Category As Integer
            Get
                Return m_Category
            End Get
            Set(value As Integer)
                m_Category = Value
            End Set
        End Property

        <DataMember> Public Property Word As Integer
            Get
                Return m_Word
            End Get
            Set(value As Integer)
                m_Word = Value
            End Set
        End Property

        <DataMember> Public Property Name As String
            Get
                Return m_Name
            End Get
            Set(value As String)
                m_Name = Value
            End Set
        End Property
        <DataMember> Public Property Label As String
            Get
                Return m_Label
            End Get
            Set(value As String)
                m_Label = Value
            End Set
        End Property
        <DataMember> Public Property Bezeichnung As String
            Get
                Return m_Bezeichnung
            End Get
            Set(value As String)
                m_Bezeichnung = Value
            End Set
        End Property

        <DataMember> Public Property Kurzinfo As String
            Get
                Return m_Kurzinfo
            End Get
            Set(value As String)
                m_Kurzinfo = Value
            End Set
        End Property

        <DataMember> Public Property ContextID As Integer
            Get
                Return m_ContextID
            End Get
            Set(value As Integer)
                m_ContextID = Value
            End Set
        End Property
        <DataMember> Public Property Aktenzeichnung As String
            Get
                Return m_Aktenzeichen
            End Get
            Set(value As String)
                m_Aktenzeichen = Value
            End Set
        End Property

        <DataMember> Public Property DatumVertrag As Date?
            Get
                Return m_DatumVertrag
            End Get
            Set(value As Date?)
                m_DatumVertrag = Value
            End Set
        End Property

        <DataMember> Public Property DatumBegin As Date?
            Get
                Return m_DatumBegin
            End Get
            Set(value As Date?)
                m_DatumBegin = Value
            End Set
        End Property

        <DataMember> Public Property DatumEnde As Date?
            Get
                Return m_DatumEnde
            End Get
            Set(value As Date?)
                m_DatumEnde = Value
            End Set
        End Property
        <DataMember> Public Property DatumErinnerung As Date?
            Get
                Return m_DatumErinnerung
            End Get
            Set(value As Date?)
                m_DatumErinnerung = Value
            End Set
        End Property

        <DataMember> Public Property EMail1 As String
            Get
                Return m_EMail1
            End Get
            Set(value As String)
                m_EMail1 = Value
            End Set
        End Property
        <DataMember> Public Property EMail2 As String
            Get
                Return m_EMail2
            End Get
            Set(value As String)
                m_EMail2 = Value
            End Set
        End Property
        <DataMember> Public Property EMail3 As String
            Get
                Return m_EMail3
            End Get
            Set(value As String)
                m_EMail3 = Value
            End Set
        End Property

        <DataMember> Public Property Person1 As String
            Get
                Return m_Person1
            End Get
            Set(value As String)
                m_Person1 = Value
            End Set
        End Property

        ''' <summary>
        ''' XmlIgnore keeps it out of XML, and without DataMember it is also left out of JSON, so it
        ''' survives neither string form.
        ''' </summary>
        <XmlIgnore()> Public Property DokLaufzeit As Dokumentenlaufzeit
            Get
                Return m_DokLaufzeit
            End Get
            Set(value As Dokumentenlaufzeit)
                m_DokLaufzeit = Value
            End Set
        End Property

        Public Property Tag As Object
            Get
                Return m_Tag
            End Get
            Set(value As Object)
                m_Tag = Value
            End Set
        End Property

        ''' <summary>
        ''' Left out of both string forms, so ToXmlString, FromXmlString and ToJsonString carry
        ''' metadata only. The bytes have to travel separately, for example through Save and
        ''' SetNewDocumentData.
        ''' </summary>
        <XmlIgnore()> Public Property Data As Byte()
            Get
                Return m_Data
            End Get
            Set(value As Byte())
                m_Data = Value
            End Set
        End Property

        ''' <summary>
        ''' Like Data, this is excluded from both string forms and is rebuilt by SetNewDocumentData.
        ''' </summary>
        <XmlIgnore()> Public Property Thumbnail As Byte()
            Get
                Return m_Thumbnail
            End Get
            Set(value As Byte())
                m_Thumbnail = Value
            End Set
        End Property

        <DataMember> Public Property LaufzeitVon As Date?
            Get
                Return m_LZVon
            End Get
            Set(value As Date?)
                m_LZVon = Value
            End Set
        End Property

        <DataMember> Public Property LaufzeitBis As Date?
            Get
                Return m_LZBis
            End Get
            Set(value As Date?)
                m_LZBis = Value
            End Set
        End Property

        <DataMember> Public Property FileCreateDate As Date?
            Get
                Return m_FileCreateDate
            End Get
            Set(value As Date?)
                m_FileCreateDate = Value
            End Set
        End Property

        <DataMember> Public Property FileChangeDate As Date?
            Get
                Return m_FileChangeDate
            End Get
            Set(value As Date?)
                m_FileChangeDate = Value
            End Set
        End Property

        <DataMember> Public Property BinaryFormat As DocumentBinaryFormat
            Get
                Return m_BinaryFormat
            End Get
            Set(value As DocumentBinaryFormat)
                m_BinaryFormat = Value
            End Set
        End Property

        <DataMember> Public Property Schlagwoerter As String
            Get
                Return m_Schlagwoerter
            End Get
            Set(value As String)
                m_Schlagwoerter = Value
            End Set
        End Property
        <DataMember> Public Property Schlagwoerter2 As String
            Get
                Return m_Schlagwoerter2
            End Get
            Set(value As String)
                m_Schlagwoerter2 = Value
            End Set
        End Property
        <DataMember> Public Property Firma As Integer
            Get
                Return m_Firma
            End Get
            Set(value As Integer)
                m_Firma = Value
            End Set
        End Property

        <DataMember> Public Property Sub_Key_Type As String
            Get
                Return m_Sub_Key_Type
            End Get
            Set(value As String)
                m_Sub_Key_Type = Value
            End Set
        End Property

        <DataMember> Public Property Sub_Key_Value As String
            Get
                Return m_Sub_Key_Value
            End Get
            Set(value As String)
                m_Sub_Key_Value = Value
            End Set
        End Property

        ''' <summary>
        ''' Has no DataMember, so JSON omits the assignment list while XmlSerializer still writes
        ''' it.
        ''' </summary>
        Public Property DocumentAssigns As DocumentAssign()

        ''' <summary>
        ''' Always reflects the file at SourceFile when read, not the length of Data. The empty
        ''' setter discards assigned values, so a deserialized size is replaced by a fresh lookup.
        ''' </summary>
        <DataMember>
        Public Property FileSize As Integer
            Get
                ' -1 signals that there is no readable source file. In VB a Nothing SourceFile
                ' compares equal to String.Empty, so null and empty paths both give -1 without
                ' touching the file system.
                Dim result As Integer = -1

                If SourceFile <> String.Empty AndAlso File.Exists(SourceFile) Then
                    Dim fileInfo = New FileInfo(SourceFile)
                    ' FileInfo.Length is a Long, so CInt throws OverflowException for files of 2
                    ' GiB or more.
                    result = CInt(fileInfo.Length)
                End If

                Return result
            End Get
            Set(value As Integer)
            End Set
        End Property

        <DataMember>
        Public Property MimeType As String
            Get
                ' Derived from Ext on every read. Any exception in the lookup is swallowed and the
                ' empty string is returned, and the empty setter ignores assignments.
                Dim result As String = ""

                Try
                    result = WebApiBase.MimeTypeMappings.GetMimeForFile(Ext)
                Catch ex As Exception

                End Try

                Return result
            End Get
            Set(value As String)
            End Set
        End Property

        <DataMember> Public Property Ext As String
            Get
                Return m_Ext
            End Get
            Set(value As String)
                ' Strips one leading dot, so ".pdf" is stored as "pdf" and FileName gives
                ' "Report.pdf" rather than "Report..pdf". "..pdf" keeps one dot, and null or
                ' whitespace is stored unchanged.
                If Not String.IsNullOrWhiteSpace(value) Then
                    If value.StartsWith(".") Then value = value.Substring(1)
                End If
                m_Ext = Value
            End Set
        End Property

        ''' <summary>
        ''' Gibt an, dass das Dokument eine temporäre Datei darstellt
        ''' </summary>
        ''' <remarks>Es handelt sich damit auch um ein temporäres Dokument ohne Metadaten.</remarks>
        <DataMember> Public Property IsTemporary As Boolean

        ''' <summary>
        ''' Gibt an, dass das Dokument vom Office Prozess zwischengespeichert wird und eine temporäre Datei darstellt
        ''' </summary>
        ''' <remarks>Es handelt sich damit um ein Dokument mit Metadaten.</remarks>
        Public Property IsOfficeProcess As Boolean

        ''' <summary>
        ''' Has no DataMember. SetNewDocumentData clears it when the given path does not exist.
        ''' </summary>
        Public Property TempFilePath As String

        <DataMember> Public Property ProvidedName As String
            Get
                Return m_ProvidedName
            End Get
            Set(value As String)
                m_ProvidedName = value
            End Set
        End Property

        <DataMember> Public property MD5Hash As String
            Get
                Return m_MD5Hash
            End Get
            Set(value As string)
                m_MD5Hash = value
            End Set
        End property

        ''' <summary>
        ''' Joins Name and Ext with a dot. VB treats a Nothing string as empty here, so a missing
        ''' Ext gives "Report.". Because it is read-only, XmlSerializer does not write it.
        ''' </summary>
        <DataMember> Public ReadOnly Property FileName As String
            Get
                Return m_Name + "." + m_Ext
            End Get
        End Property


        ''' <summary>
        ''' Writes every public read/write property not marked XmlIgnore. That includes FileSize and
        ''' MimeType as computed at this moment, but excludes Data, Thumbnail, DokLaufzeit and
        ''' FileName.
        ''' </summary>
        Public Function ToXmlString() As String

            Dim serializer As XmlSerializer = New XmlSerializer(GetType(Document))
            Dim writer As New StringWriter()

            serializer.Serialize(writer, Me)
            Return writer.ToString()

        End Function

        ''' <summary>
        ''' Rebuilds a Document from ToXmlString output. Data, Thumbnail and DokLaufzeit come back
        ''' unset because they were never written, and the setters of FileSize and MimeType drop the
        ''' stored values.
        ''' </summary>
        Public Shared Function FromXmlString(xml As String) As Document

            Dim serializer As XmlSerializer = New XmlSerializer(GetType(Document))
            Dim result As Document

            Using reader As StringReader = New StringReader(xml)
                Using xmlReader = New XmlTextReader(reader)
                    ' Input containing a DTD raises an XmlException, and with no resolver no
                    ' external resources are fetched while reading.
                    xmlReader.DtdProcessing = DtdProcessing.Prohibit
                    xmlReader.XmlResolver = Nothing
                    result = CType(serializer.Deserialize(xmlReader), Document)
                End Using
            End Using


            Return result

        End Function

        ''' <summary>
        ''' Because the class carries DataContract, only DataMember members are written, so content
        ''' bytes, Tag, Directory, TempFilePath and DocumentAssigns are left out. The serializer
        ''' emits UTF-8, which is why the buffer is decoded with that encoding.
        ''' </summary>
        Public Function ToJsonString() As String
            Dim data As DataContractJsonSerializer = New DataContractJsonSerializer(GetType(Document))
            Dim stream As MemoryStream = New MemoryStream()

            data.WriteObject(stream, Me)

            Return Encoding.UTF8.GetString(stream.ToArray())
        End Function

        ''' <summary>
        ''' Uses SourceFile, so it must run after SourceFile has been assigned.
        ''' </summary>
        Public Sub SetFileDates()
            SetFileDates(SourceFile)
        End Sub


        ''' <summary>
        ''' Copies the file system's creation and last-write times in local time. When the file is
        ''' missing, both dates keep their previous values.
        ''' </summary>
        Public Sub SetFileDates(filePath As String)
            If File.Exists(filePath) Then
                Dim fileInf As FileInfo = New FileInfo(filePath)
                FileCreateDate = fileInf.CreationTime
                FileChangeDate = fileInf.LastWriteTime
            End If
        End Sub

        ''' <summary>
        ''' Compresses the content by default.
        ''' </summary>
        Public Sub SetNewDocumentData(filePath As String)
            SetNewDocumentData(filePath, True)
        End Sub

        ''' <summary>
        ''' Loads content from disk, using the file's own dates instead of the current time.
        ''' </summary>
        Public Sub SetNewDocumentData(filePath As String, compress As Boolean)

            If File.Exists(filePath) Then
                ' SourceFile must be set before SetFileDates and the GetThumbnail(Me) fallback
                ' below, both of which rely on it.
                SourceFile = filePath
                ' Passing setFileDate False stops the byte overload from stamping Now, because the
                ' real file dates are taken right after.
                SetNewDocumentData(File.ReadAllBytes(filePath), False, compress)

                SetFileDates()

                ' The byte overload has already tried to build a thumbnail from the raw bytes. The
                ' document-based GetThumbnail is tried only when that left nothing, and its
                ' exceptions are not caught.
                If Me.Thumbnail Is Nothing Then
                    Me.Thumbnail = GetThumbnail(Me)
                End If
            Else
                ' A missing path clears the hash, content, temp path and both dates, but leaves
                ' SourceFile, Thumbnail and BinaryFormat as they were.
                m_MD5Hash = Nothing
                Me.Data = Nothing
                TempFilePath = Nothing
                Me.FileCreateDate = Nothing
                Me.FileChangeDate = Nothing
            End If


        End Sub


        ''' <summary>
        ''' Compresses by default. setFileDate decides whether both dates are set to Now, or cleared
        ''' when the data is null.
        ''' </summary>
        Public Sub SetNewDocumentData(fileData As Byte(), setFileDate As Boolean)
            SetNewDocumentData(fileData, setFileDate, True)
        End Sub

        ''' <summary>
        ''' Entry point for raw content. For example, 100 bytes with compress True set m_MD5Hash
        ''' from those 100 bytes, store their GZip form in Data with BinaryFormat GZipStream, and
        ''' rebuild Thumbnail from the raw bytes.
        ''' </summary>
        Public Sub SetNewDocumentData(fileData As Byte(), setFileDate As Boolean, compress As Boolean)
            'Dokumenteninhalt ermitteln
            If fileData IsNot Nothing Then
                ' Hashing happens before compression, so MD5Hash identifies the original content
                ' whatever BinaryFormat becomes.
                m_MD5Hash = GetMD5Hash(fileData)
                If compress Then
                    SetDataAndCompress(fileData)
                Else
                    ' Both branches set BinaryFormat together with Data, so later decompression
                    ' decisions match the bytes actually stored.
                    Me.BinaryFormat = DocumentBinaryFormat.Uncompressed
                    Me.Data = fileData
                End If

                'neues Vorschaubild erzeugen
                Try
                    ' A thumbnail failure must not abort the data update, so errors only leave
                    ' Thumbnail empty.
                    Me.Thumbnail = GetThumbnail(fileData)
                Catch ex As Exception
                    Me.Thumbnail = Nothing
                End Try

                If setFileDate Then
                    ' Now() is read twice, so the two timestamps can differ by a few ticks.
                    Me.FileCreateDate = Now()
                    Me.FileChangeDate = Now()
                End If

            Else
                ' Null content clears the hash and Data but leaves BinaryFormat and Thumbnail
                ' untouched. The dates are cleared only when setFileDate is True.
                m_MD5Hash = Nothing
                Me.Data = Nothing
                If setFileDate Then
                    Me.FileCreateDate = Nothing
                    Me.FileChangeDate = Nothing
                End If
            End If

        End Sub

        ''' <summary>
        ''' Data is read and unpacked before BinaryFormat changes. Reversing the two lines would
        ''' make GetDecompressedData see Uncompressed and return the compressed bytes unchanged.
        ''' </summary>
        Public Sub Decompress()
            Me.Data = Me.GetDecompressedData()
            Me.BinaryFormat = DocumentBinaryFormat.Uncompressed
        End Sub

        Public Function GetDecompressedData() As Byte()

            ' Only GZipStream content is unpacked. For any other format the stored array itself is
            ' returned, so changing the result also changes Data.
            If Me.BinaryFormat = DocumentBinaryFormat.GZipStream Then
                Return GetDecompressedData(Me.Data)
            Else

                Return Me.Data
            End If


        End Function

        Public Shared Function GetDecompressedData(fileData As Byte()) As Byte()
            Return DocumentHelper.DecompressData(fileData)
        End Function

        ''' <summary>
        ''' Compresses Data as it stands without checking BinaryFormat. Call it only when Data is
        ''' uncompressed, because content compressed twice is unpacked only once by
        ''' GetDecompressedData.
        ''' </summary>
        Public Sub CompressData()
            SetDataAndCompress(Me.Data)
        End Sub

        Public Sub SetDataAndCompress(fileData As Byte())
            Me.BinaryFormat = DocumentBinaryFormat.GZipStream
            Me.Data = GetDataCompressed(fileData)
        End Sub

        ''' <summary>
        ''' Unlike SetNewDocumentData, this leaves MD5Hash, SourceFile, Thumbnail and the dates
        ''' unchanged.
        ''' </summary>
        Public Sub SetDataAndCompress(filePath As String)
            Me.BinaryFormat = DocumentBinaryFormat.GZipStream
            Me.Data = DocumentHelper.CompressData(filePath)
        End Sub

        Public Shared Function GetDataCompressed(fileData As Byte()) As Byte()
            Return DocumentHelper.CompressData(fileData)
        End Function

        ''' <summary>
        ''' Writes the uncompressed content and replaces any existing file at path. When Data is
        ''' unset and BinaryFormat is not GZipStream, File.WriteAllBytes throws
        ''' ArgumentNullException.
        ''' </summary>
        Public Sub [Save](path As String)

            File.WriteAllBytes(path, GetDecompressedData())

        End Sub

    End Class

End Namespace
