' Describes a job for a document server as an XML-serializable object. A caller fills Action,
' paths and flags, then ToXML writes it under a file name built from JobId, and FromXML reads such
' a file back, including JobStatus and Reason as written into it. JobId gets a new GUID per
' instance, so job file names differ unless JobId is overwritten.
Imports System.Xml.Serialization

Namespace DocServerLib

    ''' <summary>
    ''' Auftrag an den Dokumentenserver (z.B. "Move": Datei verschieben). Der Auftrag wird als XML-Datei in den
    ''' Eingangsordner des Servers geschrieben; der Server legt das Ergebnis (JobStatus, Reason) unter demselben
    ''' Dateinamen im Prüfordner ab.
    ''' </summary>
    Public Class DocJob
        ''' <summary>
        ''' Deserialization first runs this initializer, then replaces the value with the JobId
        ''' stored in the file.
        ''' </summary>
        Public Property JobId As String = Guid.NewGuid().ToString()
        Public Property Action As String
        Public Property SourcePath As String
        Public Property DestPath As String
        Public Property FileName As String
        Public Property Overwrite As Boolean
        Public Property User As String
        Public Property KeepSource As Boolean
        Public Property CreateDirectory As Boolean
        ''' <summary>"New", vom Server "Done" oder "Failed".</summary>
        Public Property JobStatus As String = "New"
        Public Property Reason As String = ""

        ''' <summary>
        ''' XmlSerializer needs this public parameterless constructor to create instances in
        ''' FromXML.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(action As String, sourcePath As String, destPath As String, fileName As String, overwrite As Boolean, user As String, keepSource As Boolean, createDirectory As Boolean)
            Me.Action = action
            Me.SourcePath = sourcePath
            Me.DestPath = destPath
            Me.FileName = fileName
            Me.Overwrite = overwrite
            Me.User = user
            Me.KeepSource = keepSource
            Me.CreateDirectory = createDirectory
        End Sub

        ''' <summary>
        ''' Derived from JobId and kept out of the XML, so the file name is not stored inside the
        ''' file.
        ''' </summary>
        <XmlIgnore>
        Public ReadOnly Property JobFileName As String
            Get
                Return JobId & ".xml"
            End Get
        End Property

        Public Sub ToXML(folder As String)
            ' FileMode.Create replaces an existing file of the same name; the folder must already
            ' exist or the stream throws.
            Using fs As New IO.FileStream(IO.Path.Combine(folder, JobFileName), IO.FileMode.Create)
                Dim ser As New XmlSerializer(GetType(DocJob))
                ser.Serialize(fs, Me)
            End Using
        End Sub

        ''' <summary>
        ''' Throws if the file is missing or its XML does not match DocJob; properties absent from
        ''' the file keep their defaults, e.g. JobStatus "New".
        ''' </summary>
        Public Shared Function FromXML(path As String) As DocJob
            Using fs As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read)
                Return CType(New XmlSerializer(GetType(DocJob)).Deserialize(fs), DocJob)
            End Using
        End Function
    End Class

End Namespace
