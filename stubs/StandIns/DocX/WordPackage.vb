' Part of the stand-in for Xceed DocX (Xceed.Words.NET), which no registry serves here: the Open XML
' package of a .docx/.dotx (a zip of XML parts, content types and relationships), read and written
' through System.IO.Compression and LINQ to XML. (System.IO.Packaging of Mono fails on new packages.)
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml

Namespace Xceed.Words.NET

    Friend Class WordPackage

        Friend Shared ReadOnly W As XNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
        Friend Shared ReadOnly R As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Friend Shared ReadOnly WP As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing"
        Friend Shared ReadOnly A As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/main"
        Friend Shared ReadOnly PIC As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/picture"
        Private Shared ReadOnly CT As XNamespace = "http://schemas.openxmlformats.org/package/2006/content-types"
        Private Shared ReadOnly PR As XNamespace = "http://schemas.openxmlformats.org/package/2006/relationships"
        Friend Const MainDocumentType As String = "application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml"

        Private ReadOnly m_Bytes As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly m_Xml As New Dictionary(Of String, XDocument)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>A new, empty Word document: one body with an A4 section.</summary>
        Friend Shared Function CreateEmpty() As WordPackage
            Dim p As New WordPackage
            p.SetXml("[Content_Types].xml", New XDocument(New XElement(CT + "Types",
                New XElement(CT + "Default", New XAttribute("Extension", "rels"), New XAttribute("ContentType", "application/vnd.openxmlformats-package.relationships+xml")),
                New XElement(CT + "Default", New XAttribute("Extension", "xml"), New XAttribute("ContentType", "application/xml")),
                New XElement(CT + "Override", New XAttribute("PartName", "/word/document.xml"), New XAttribute("ContentType", MainDocumentType)))))
            p.SetXml("_rels/.rels", New XDocument(New XElement(PR + "Relationships",
                New XElement(PR + "Relationship", New XAttribute("Id", "rId1"), New XAttribute("Type", "http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"), New XAttribute("Target", "word/document.xml")))))
            p.SetXml("word/document.xml", New XDocument(New XElement(W + "document", New XAttribute(XNamespace.Xmlns + "w", W), New XAttribute(XNamespace.Xmlns + "r", R),
                New XElement(W + "body", New XElement(W + "sectPr",
                    New XElement(W + "pgSz", New XAttribute(W + "w", 11906), New XAttribute(W + "h", 16838)),
                    New XElement(W + "pgMar", New XAttribute(W + "top", 1417), New XAttribute(W + "right", 1417), New XAttribute(W + "bottom", 1134), New XAttribute(W + "left", 1417),
                                 New XAttribute(W + "header", 708), New XAttribute(W + "footer", 708), New XAttribute(W + "gutter", 0)))))))
            Return p
        End Function

        Friend Shared Function Load(file As String) As WordPackage
            Dim p As New WordPackage
            Using zip As New ZipArchive(New MemoryStream(IO.File.ReadAllBytes(file)), ZipArchiveMode.Read)
                For Each entry In zip.Entries
                    If entry.FullName.EndsWith("/") Then Continue For
                    Using s = entry.Open(), ms As New MemoryStream
                        s.CopyTo(ms)
                        p.m_Bytes(entry.FullName) = ms.ToArray
                    End Using
                Next
            End Using
            Return p
        End Function

        ''' <summary>Writes the package as a zip, content types first.</summary>
        Friend Sub Save(target As Stream)
            Using zip As New ZipArchive(target, ZipArchiveMode.Create, True)
                For Each name In PartNames.OrderBy(Function(n) If(n = "[Content_Types].xml", 0, 1))
                    Using s = zip.CreateEntry(name).Open()
                        Dim b = GetBytes(name)
                        s.Write(b, 0, b.Length)
                    End Using
                Next
            End Using
        End Sub

        Friend ReadOnly Property PartNames As List(Of String)
            Get
                Return m_Bytes.Keys.Union(m_Xml.Keys, StringComparer.OrdinalIgnoreCase).ToList
            End Get
        End Property

        Friend Function Exists(name As String) As Boolean
            Return m_Bytes.ContainsKey(name) OrElse m_Xml.ContainsKey(name)
        End Function

        Friend Function GetBytes(name As String) As Byte()
            Dim x As XDocument = Nothing
            If m_Xml.TryGetValue(name, x) Then
                Using ms As New MemoryStream
                    Using w = XmlWriter.Create(ms, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
                        x.Save(w)
                    End Using
                    Return ms.ToArray
                End Using
            End If
            Return m_Bytes(name)
        End Function

        Friend Sub SetBytes(name As String, bytes As Byte())
            m_Xml.Remove(name)
            m_Bytes(name) = bytes
        End Sub

        Friend Function GetXml(name As String) As XDocument
            Dim x As XDocument = Nothing
            If Not m_Xml.TryGetValue(name, x) Then
                Using ms As New MemoryStream(m_Bytes(name))
                    x = XDocument.Load(ms, LoadOptions.PreserveWhitespace)
                End Using
                m_Xml(name) = x
            End If
            Return x
        End Function

        Friend Sub SetXml(name As String, x As XDocument)
            m_Bytes.Remove(name)
            m_Xml(name) = x
        End Sub

        ''' <summary>The main document part, from the package relationships.</summary>
        Friend ReadOnly Property MainPartName As String
            Get
                Dim rel = GetRels("").Root.Elements(PR + "Relationship").FirstOrDefault(Function(r) CStr(r.Attribute("Type")).EndsWith("/officeDocument"))
                Return If(rel Is Nothing, "word/document.xml", ResolveTarget("", CStr(rel.Attribute("Target"))))
            End Get
        End Property

#Region "Content types"
        Friend Function GetContentType(name As String) As String
            Dim types = GetXml("[Content_Types].xml").Root
            Dim o = types.Elements(CT + "Override").FirstOrDefault(Function(e) String.Equals(CStr(e.Attribute("PartName")), "/" & name, StringComparison.OrdinalIgnoreCase))
            If o IsNot Nothing Then Return CStr(o.Attribute("ContentType"))
            Dim ext = Path.GetExtension(name).TrimStart("."c)
            Dim d = types.Elements(CT + "Default").FirstOrDefault(Function(e) String.Equals(CStr(e.Attribute("Extension")), ext, StringComparison.OrdinalIgnoreCase))
            Return If(d Is Nothing, Nothing, CStr(d.Attribute("ContentType")))
        End Function

        Friend Sub SetOverride(name As String, contentType As String)
            Dim types = GetXml("[Content_Types].xml").Root
            types.Elements(CT + "Override").Where(Function(e) String.Equals(CStr(e.Attribute("PartName")), "/" & name, StringComparison.OrdinalIgnoreCase)).Remove()
            types.Add(New XElement(CT + "Override", New XAttribute("PartName", "/" & name), New XAttribute("ContentType", contentType)))
        End Sub

        Friend Sub EnsureDefault(extension As String, contentType As String)
            Dim types = GetXml("[Content_Types].xml").Root
            If Not types.Elements(CT + "Default").Any(Function(e) String.Equals(CStr(e.Attribute("Extension")), extension, StringComparison.OrdinalIgnoreCase)) Then
                types.AddFirst(New XElement(CT + "Default", New XAttribute("Extension", extension), New XAttribute("ContentType", contentType)))
            End If
        End Sub
#End Region

#Region "Relationships"
        ''' <summary>The relationships of a part ("" = the package), made empty when it has none.</summary>
        Friend Function GetRels(partName As String) As XDocument
            Dim dir = DirOf(partName)
            Dim relsName = If(dir = "", "", dir & "/") & "_rels/" & partName.Substring(partName.LastIndexOf("/"c) + 1) & ".rels"
            If Not Exists(relsName) Then SetXml(relsName, New XDocument(New XElement(PR + "Relationships")))
            Return GetXml(relsName)
        End Function

        Friend Function GetRel(partName As String, id As String) As XElement
            Return GetRels(partName).Root.Elements(PR + "Relationship").FirstOrDefault(Function(r) CStr(r.Attribute("Id")) = id)
        End Function

        Friend Sub AddRel(partName As String, id As String, type As String, target As String, external As Boolean)
            Dim rel As New XElement(PR + "Relationship", New XAttribute("Id", id), New XAttribute("Type", type), New XAttribute("Target", target))
            If external Then rel.Add(New XAttribute("TargetMode", "External"))
            GetRels(partName).Root.Add(rel)
        End Sub

        Friend Function NewRelId(partName As String) As String
            Dim ids = New HashSet(Of String)(GetRels(partName).Root.Elements(PR + "Relationship").Select(Function(r) CStr(r.Attribute("Id"))))
            Dim n = ids.Count + 1
            While ids.Contains("rId" & n)
                n += 1
            End While
            Return "rId" & n
        End Function

        ''' <summary>The part name that a relative target of a part points at ("media/a.png" from word/document.xml is word/media/a.png).</summary>
        Friend Shared Function ResolveTarget(partName As String, target As String) As String
            If target.StartsWith("/") Then Return target.TrimStart("/"c)
            Dim parts = DirOf(partName).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries).ToList
            For Each seg In target.Split("/"c)
                If seg = ".." Then
                    parts.RemoveAt(parts.Count - 1)
                ElseIf seg <> "." Then
                    parts.Add(seg)
                End If
            Next
            Return String.Join("/", parts)
        End Function

        ''' <summary>A free part name beside the given one (word/header1.xml gives word/header1_2.xml if taken).</summary>
        Friend Function FreeName(name As String) As String
            Dim dir = DirOf(name)
            Dim stem = Path.GetFileNameWithoutExtension(name), ext = Path.GetExtension(name)
            Dim candidate = name, n = 1
            While Exists(candidate)
                n += 1
                candidate = If(dir = "", "", dir & "/") & stem & "_" & n & ext
            End While
            Return candidate
        End Function

        ''' <summary>
        ''' Copies a part of another package into this one, with its content type and its own
        ''' relationships (the parts they point at are copied too); returns the new part's name.
        ''' </summary>
        Friend Function CopyPartFrom(src As WordPackage, srcName As String, copied As Dictionary(Of String, String)) As String
            Dim dstName As String = Nothing
            If copied.TryGetValue(srcName, dstName) Then Return dstName
            dstName = FreeName(srcName)
            copied(srcName) = dstName
            SetBytes(dstName, src.GetBytes(srcName))
            Dim ct = src.GetContentType(srcName)
            If ct IsNot Nothing Then SetOverride(dstName, ct)
            For Each rel In src.GetRels(srcName).Root.Elements(PR + "Relationship").ToList
                Dim external = CStr(rel.Attribute("TargetMode")) = "External"
                Dim target = CStr(rel.Attribute("Target"))
                If Not external Then
                    Dim child = ResolveTarget(srcName, target)
                    If src.Exists(child) Then target = RelativeTarget(dstName, CopyPartFrom(src, child, copied))
                End If
                AddRel(dstName, CStr(rel.Attribute("Id")), CStr(rel.Attribute("Type")), target, external)
            Next
            Return dstName
        End Function

        Private Shared Function DirOf(name As String) As String
            Return If(name.Contains("/"), name.Substring(0, name.LastIndexOf("/"c)), "")
        End Function

        Friend Shared Function RelativeTarget(fromPart As String, toPart As String) As String
            Dim dir = DirOf(fromPart)
            If dir <> "" AndAlso toPart.StartsWith(dir & "/") Then Return toPart.Substring(dir.Length + 1)
            Return "/" & toPart
        End Function
#End Region

    End Class

    ''' <summary>A part of the document (main document, header, footer) with its relationships.</summary>
    Public Class DocumentPart

        Friend ReadOnly Package As WordPackage
        Friend ReadOnly Name As String

        Friend Sub New(pkg As WordPackage, partName As String)
            Package = pkg
            Name = partName
        End Sub

        Friend ReadOnly Property Root As XElement
            Get
                Return Package.GetXml(Name).Root
            End Get
        End Property

        ''' <summary>
        ''' Unlike System.IO.Packaging's PackagePart.CreateRelationship, which throws when a
        ''' relationship with the same id already exists or when an internal target is an absolute
        ''' URI, this stub adds the relationship without checking either case, so a repeated id
        ''' gives two entries.
        ''' </summary>
        Public Sub CreateRelationship(targetUri As Uri, targetMode As System.IO.Packaging.TargetMode, relationshipType As String, id As String)
            Package.AddRel(Name, id, relationshipType, targetUri.OriginalString, targetMode = System.IO.Packaging.TargetMode.External)
        End Sub

        Public Sub DeleteRelationship(id As String)
            Dim rel = Package.GetRel(Name, id)
            If rel IsNot Nothing Then rel.Remove()
        End Sub

        ''' <summary>A new relationship of this part; returns its id.</summary>
        Friend Function AddRelationship(type As String, target As String, external As Boolean) As String
            Dim id = Package.NewRelId(Name)
            Package.AddRel(Name, id, type, target, external)
            Return id
        End Function

    End Class

End Namespace
