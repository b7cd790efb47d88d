Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.Serialization.Formatters.Binary
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIO.XMLStructure

    ''' <summary>
    ''' Ein Ansichtsfenster (Viewport) eines AutoCAD-Layouts: bildet Modellkoordinaten auf Papierkoordinaten ab.
    ''' </summary>
    <Serializable>
    Public Class TORTERIOAcadViewport
        Public Property ModelLL As New TORTERIOPoint
        Public Property ModelUR As New TORTERIOPoint
        Public Property PaperLL As New TORTERIOPoint
        Public Property PaperUR As New TORTERIOPoint
        ''' <summary>Drehung des Plans im Viewport (Bogenmaß) um RotationNullPoint.</summary>
        Public Property Rotation As Double
        Public Property RotationNullPoint As New TORTERIOPoint
        Public Property ScalingX As Double = 1
        Public Property ScalingY As Double = 1

        Public Function TransformModelPaper(pnt As TORTERIOPoint) As TORTERIOPoint
            Return New TORTERIOPoint((pnt.X - ModelLL.X) * ScalingX + PaperLL.X, (pnt.Y - ModelLL.Y) * ScalingY + PaperLL.Y)
        End Function
    End Class

    Namespace XMLDocument

        ''' <summary>
        ''' Eine Zeichnung des Programms: das Grafikdokument (ISHGDocument) mit Quelle (DWG), Layout und Viewports.
        ''' Gespeichert wird sie serialisiert neben der DWF-Datei (z.B. "plan.dwf.xml"; ".gzip"/".rzip" komprimiert).
        ''' </summary>
        <Serializable>
        Public Class XMLDoc

            ''' <summary>Die im Programm geöffnete Zeichnung.</summary>
            Public Shared Property CurrentXMLDoc As XMLDoc

            Public Property GraphDoc As ISHGDocument
            Public Property DWGPath As String
            Public Property LayoutName As String
            Public ReadOnly Property ViewPorts As New List(Of TORTERIOAcadViewport)
            <NonSerialized> Private m_XMLPath As String

            ''' <summary>Die Datei, aus der die Zeichnung geladen wurde.</summary>
            Public Property XMLPath As String
                Get
                    Return m_XMLPath
                End Get
                Set(value As String)
                    m_XMLPath = value
                End Set
            End Property

            Public ReadOnly Property IsViewportAviable As Boolean
                Get
                    Return ViewPorts.Count > 1
                End Get
            End Property

            ''' <summary>Viewport i; 0 ist der Papierbereich selbst, 1 der erste Viewport im Layout.</summary>
            Public ReadOnly Property ViewPort(i As Integer) As TORTERIOAcadViewport
                Get
                    Return ViewPorts(i)
                End Get
            End Property

            ''' <summary>Die zur Zeichnung (auch zu ihrer .dwf) gehörende Datei, die gelesen wird.</summary>
            Public Shared Function ResolvePath(path As String) As String
                If File.Exists(path) AndAlso Not path.EndsWith(".dwf", StringComparison.OrdinalIgnoreCase) Then Return path
                For Each ext In {".xml", ".rkvv", ".rzip", ".gzip"}
                    If File.Exists(path & ext) Then Return path & ext
                    If File.Exists(IO.Path.ChangeExtension(path, ext)) Then Return IO.Path.ChangeExtension(path, ext)
                Next
                Throw New FileNotFoundException("Keine Zeichnung gefunden", path)
            End Function

            ''' <summary>Lädt die Zeichnung, ohne sie zur aktuellen zu machen.</summary>
            Public Shared Function LoadFromXmlAsTemplate(path As String) As XMLDoc
                Dim file As String = ResolvePath(path)
                Using fs As New FileStream(file, FileMode.Open, FileAccess.Read)
                    Dim gzip As Boolean = fs.ReadByte() = &H1F AndAlso fs.ReadByte() = &H8B
                    fs.Position = 0
                    Using s As Stream = If(gzip, New GZipStream(fs, CompressionMode.Decompress), CType(fs, Stream))
                        Dim doc As XMLDoc = CType(New BinaryFormatter().Deserialize(s), XMLDoc)
                        doc.XMLPath = file
                        Return doc
                    End Using
                End Using
            End Function

            ''' <summary>Speichert die Zeichnung; ".gzip"/".rzip" werden komprimiert.</summary>
            Public Sub Save(path As String)
                Using fs As New FileStream(path, FileMode.Create, FileAccess.Write)
                    Dim gzip As Boolean = path.EndsWith(".gzip", StringComparison.OrdinalIgnoreCase) OrElse path.EndsWith(".rzip", StringComparison.OrdinalIgnoreCase)
                    Using s As Stream = If(gzip, New GZipStream(fs, CompressionMode.Compress), CType(fs, Stream))
                        Dim bf As New BinaryFormatter
                        bf.Serialize(s, Me)
                    End Using
                End Using
                XMLPath = path
            End Sub

        End Class

    End Namespace

End Namespace
