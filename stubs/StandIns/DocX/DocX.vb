' Stand-in for Xceed DocX (Xceed.Words.NET.DocX), which no registry serves here: the Word template
' engine's calls on .docx/.dotx files. It works on the document package itself (WordPackage):
' applies a template, finds and replaces text, builds tables, adds pictures and hyperlinks, appends
' documents after section breaks and saves the .docx to a file or stream.
Imports System.IO

Namespace Xceed.Words.NET

    Public Enum DocumentTypes
        Document
    End Enum

    Public Class DocX
        Implements IDisposable

        Private Shared ReadOnly W As XNamespace = WordPackage.W
        Private m_Package As WordPackage
        Private ReadOnly m_Path As String
        Private ReadOnly m_Stream As Stream
        Private ReadOnly m_Parts As New Dictionary(Of String, DocumentPart)(StringComparer.OrdinalIgnoreCase)

        Private Sub New(path As String, stream As Stream)
            m_Path = path
            m_Stream = stream
            m_Package = WordPackage.CreateEmpty()
        End Sub

        ''' <summary>A new, empty document that Save writes to the given file.</summary>
        Public Shared Function Create(filename As String, Optional documentType As DocumentTypes = DocumentTypes.Document) As DocX
            Return New DocX(filename, Nothing)
        End Function

        ''' <summary>A new, empty document that Save writes into the given stream.</summary>
        Public Shared Function Create(stream As Stream, Optional documentType As DocumentTypes = DocumentTypes.Document) As DocX
            Return New DocX(Nothing, stream)
        End Function

        ''' <summary>Takes the content, styles, headers and footers of a .dotx/.docx as this document's.</summary>
        Public Sub ApplyTemplate(templateFilePath As String)
            m_Package = WordPackage.Load(templateFilePath)
            m_Parts.Clear()
            m_Package.SetOverride(m_Package.MainPartName, WordPackage.MainDocumentType)
        End Sub

        Friend Function GetPart(name As String) As DocumentPart
            Dim part As DocumentPart = Nothing
            If Not m_Parts.TryGetValue(name, part) Then
                part = New DocumentPart(m_Package, name)
                m_Parts(name) = part
            End If
            Return part
        End Function

        ''' <summary>The main document part.</summary>
        Public ReadOnly Property PackagePart As DocumentPart
            Get
                Return GetPart(m_Package.MainPartName)
            End Get
        End Property

        Friend ReadOnly Property Body As XElement
            Get
                Return PackagePart.Root.Element(W + "body")
            End Get
        End Property

        ''' <summary>The section properties at the end of the body (the last section).</summary>
        Private ReadOnly Property SectPr As XElement
            Get
                Dim s = Body.Element(W + "sectPr")
                If s Is Nothing Then
                    s = New XElement(W + "sectPr")
                    Body.Add(s)
                End If
                Return s
            End Get
        End Property

        ''' <summary>All paragraphs of the body, those in tables included, in document order.</summary>
        Public ReadOnly Property Paragraphs As List(Of Paragraph)
            Get
                Return Body.Descendants(W + "p").Select(Function(p) New Paragraph(p, PackagePart)).ToList
            End Get
        End Property

        ''' <summary>The text of the body, one line per paragraph.</summary>
        Public ReadOnly Property Text As String
            Get
                Return String.Join(vbLf, Paragraphs.Select(Function(p) p.Text))
            End Get
        End Property

        Public ReadOnly Property Headers As Headers
            Get
                Return New Headers(Me, "headerReference")
            End Get
        End Property

        Public ReadOnly Property Footers As Headers
            Get
                Return New Headers(Me, "footerReference")
            End Get
        End Property

        ''' <summary>The header or footer part of the last section that a reference of the given type points at.</summary>
        Friend Function GetHeaderFooter(referenceName As String, type As String) As HeaderFooter
            Dim ref = SectPr.Elements(W + referenceName).FirstOrDefault(Function(e) CStr(e.Attribute(W + "type")) = type)
            If ref Is Nothing Then Return Nothing
            Dim rel = m_Package.GetRel(PackagePart.Name, CStr(ref.Attribute(WordPackage.R + "id")))
            If rel Is Nothing Then Return Nothing
            Return New HeaderFooter(GetPart(WordPackage.ResolveTarget(PackagePart.Name, CStr(rel.Attribute("Target")))))
        End Function

#Region "Page"
        ''' <summary>Page width in points.</summary>
        Public ReadOnly Property PageWidth As Single
            Get
                Return Twips(SectPr.Element(W + "pgSz"), "w", 11906) / 20.0F
            End Get
        End Property

        Public ReadOnly Property MarginLeft As Single
            Get
                Return Twips(SectPr.Element(W + "pgMar"), "left", 1417) / 20.0F
            End Get
        End Property

        Public ReadOnly Property MarginRight As Single
            Get
                Return Twips(SectPr.Element(W + "pgMar"), "right", 1417) / 20.0F
            End Get
        End Property

        Private Shared Function Twips(e As XElement, name As String, defaultValue As Integer) As Integer
            Dim a = e?.Attribute(W + name)
            Return If(a Is Nothing, defaultValue, CInt(a.Value))
        End Function

        ''' <summary>Width of the text area in twips.</summary>
        Friend ReadOnly Property TextWidth As Integer
            Get
                Return CInt((PageWidth - MarginLeft - MarginRight) * 20)
            End Get
        End Property
#End Region

#Region "Sections and documents"
        ''' <summary>Ends the current section: what follows starts on a new page.</summary>
        Public Sub InsertSectionPageBreak(Optional trackChanges As Boolean = False)
            SectPr.AddBeforeSelf(New XElement(W + "p", New XElement(W + "pPr", New XElement(SectPr))))
        End Sub

        ''' <summary>
        ''' Adds the body of another document at the end (or the start). Pictures, hyperlinks and the
        ''' headers and footers of its last section come along; that section's properties become
        ''' this document's last section.
        ''' </summary>
        Public Sub InsertDocument(remote_document As DocX, Optional append As Boolean = True)
            Dim copied As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim srcPart = remote_document.PackagePart
            Dim elements = remote_document.Body.Elements.Where(Function(e) e.Name <> W + "sectPr").Select(Function(e) CopyFrom(e, srcPart, copied)).ToList
            If append Then
                SectPr.AddBeforeSelf(elements)
            Else
                Body.AddFirst(elements)
            End If
            Dim remoteSect = remote_document.Body.Element(W + "sectPr")
            If append AndAlso remoteSect IsNot Nothing Then SectPr.ReplaceWith(CopyFrom(remoteSect, srcPart, copied))
        End Sub

        ''' <summary>A copy of an element of another document, its relationships made in this one.</summary>
        Private Function CopyFrom(e As XElement, srcPart As DocumentPart, copied As Dictionary(Of String, String)) As XElement
            Dim copy As New XElement(e)
            For Each a In copy.DescendantsAndSelf.Attributes.Where(Function(x) x.Name.Namespace = WordPackage.R).ToList
                Dim rel = srcPart.Package.GetRel(srcPart.Name, a.Value)
                If rel Is Nothing Then Continue For
                Dim external = CStr(rel.Attribute("TargetMode")) = "External"
                Dim target = CStr(rel.Attribute("Target"))
                If Not external Then
                    Dim srcName = WordPackage.ResolveTarget(srcPart.Name, target)
                    If Not srcPart.Package.Exists(srcName) Then Continue For
                    target = WordPackage.RelativeTarget(PackagePart.Name, m_Package.CopyPartFrom(srcPart.Package, srcName, copied))
                End If
                a.Value = PackagePart.AddRelationship(CStr(rel.Attribute("Type")), target, external)
            Next
            ' Paragraph ids of Word 2010 must stay unique; the copies go without them.
            copy.DescendantsAndSelf.Attributes.Where(Function(x) x.Name.LocalName = "paraId" OrElse x.Name.LocalName = "textId").Remove()
            Return copy
        End Function
#End Region

#Region "Tables, pictures, hyperlinks"
        ''' <summary>A new table (not yet in the document) of the given size, columns of equal width.</summary>
        Public Function AddTable(rowCount As Integer, columnCount As Integer) As Table
            Return New Table(Table.NewTable(rowCount, columnCount, TextWidth), PackagePart)
        End Function

        ''' <summary>Stores a picture file in the document's media folder.</summary>
        Public Function AddImage(filename As String) As Image
            Using s = File.OpenRead(filename)
                Return AddImage(s, Nothing, Path.GetExtension(filename))
            End Using
        End Function

        Public Function AddImage(stream As Stream, contentType As String) As Image
            Return AddImage(stream, contentType, "." & contentType.Substring(contentType.IndexOf("/"c) + 1))
        End Function

        Private Function AddImage(stream As Stream, contentType As String, extension As String) As Image
            Dim bytes As Byte()
            Using ms As New MemoryStream
                stream.CopyTo(ms)
                bytes = ms.ToArray
            End Using
            extension = extension.ToLowerInvariant
            If contentType Is Nothing Then contentType = "image/" & If(extension = ".jpg", "jpeg", If(extension = ".tif", "tiff", extension.TrimStart("."c)))
            Dim name = m_Package.FreeName(WordPackage.ResolveTarget(PackagePart.Name, "media/image1" & extension))
            m_Package.SetBytes(name, bytes)
            m_Package.EnsureDefault(extension.TrimStart("."c), contentType)
            Dim size As Drawing.Size
            Using ms As New MemoryStream(bytes), img = Drawing.Image.FromStream(ms)
                size = img.Size
            End Using
            Return New Image(name, size)
        End Function

        Public Function AddHyperlink(text As String, uri As Uri) As Hyperlink
            Return New Hyperlink(text, uri)
        End Function

        ''' <summary>The pictures in the body, with their alternative text and relationship id.</summary>
        Public ReadOnly Property Pictures As List(Of Picture)
            Get
                Dim result As New List(Of Picture)
                For Each p In Body.Descendants(WordPackage.PIC + "pic")
                    Dim blip = p.Descendants(WordPackage.A + "blip").FirstOrDefault
                    Dim holder = p.Ancestors.FirstOrDefault(Function(x) x.Name = WordPackage.WP + "inline" OrElse x.Name = WordPackage.WP + "anchor")
                    If blip Is Nothing OrElse holder Is Nothing Then Continue For
                    Dim descr = If(CStr(holder.Element(WordPackage.WP + "docPr")?.Attribute("descr")), CStr(p.Descendants(WordPackage.PIC + "cNvPr").FirstOrDefault?.Attribute("descr")))
                    Dim ext = holder.Element(WordPackage.WP + "extent")
                    result.Add(New Picture(CStr(blip.Attribute(WordPackage.R + "embed")), If(descr, ""), CInt(CLng(ext.Attribute("cx")) / 9525), CInt(CLng(ext.Attribute("cy")) / 9525)))
                Next
                Return result
            End Get
        End Property
#End Region

        ''' <summary>Writes the document as .docx to the file or stream it was created for.</summary>
        Public Sub Save()
            Normalize()
            If m_Stream IsNot Nothing Then
                m_Stream.SetLength(0)
                m_Package.Save(m_Stream)
                m_Stream.Position = 0
            Else
                Using fs = File.Create(m_Path)
                    m_Package.Save(fs)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Before saving: every table cell ends with a paragraph and every drawing has its own id,
        ''' as Word requires.
        ''' </summary>
        Private Sub Normalize()
            Dim id = 0
            For Each name In m_Package.PartNames.Where(Function(n) {"document.main+xml", "header+xml", "footer+xml"}.Any(Function(t) If(m_Package.GetContentType(n), "").EndsWith(t))).ToList
                Dim root = m_Package.GetXml(name).Root
                For Each tc In root.Descendants(W + "tc")
                    If tc.Elements.LastOrDefault?.Name <> W + "p" Then tc.Add(New XElement(W + "p"))
                Next
                For Each docPr In root.Descendants(WordPackage.WP + "docPr")
                    id += 1
                    docPr.SetAttributeValue("id", id)
                Next
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Parts.Clear()
        End Sub

    End Class

    ''' <summary>The headers or footers of the last section: first page, even pages, odd (all other) pages.</summary>
    Public Class Headers

        Private ReadOnly m_Doc As DocX
        Private ReadOnly m_Reference As String

        Friend Sub New(doc As DocX, referenceName As String)
            m_Doc = doc
            m_Reference = referenceName
        End Sub

        Public ReadOnly Property First As HeaderFooter
            Get
                Return m_Doc.GetHeaderFooter(m_Reference, "first")
            End Get
        End Property

        Public ReadOnly Property Even As HeaderFooter
            Get
                Return m_Doc.GetHeaderFooter(m_Reference, "even")
            End Get
        End Property

        Public ReadOnly Property Odd As HeaderFooter
            Get
                Return m_Doc.GetHeaderFooter(m_Reference, "default")
            End Get
        End Property

    End Class

    Public Class HeaderFooter

        Private ReadOnly m_Part As DocumentPart

        Friend Sub New(part As DocumentPart)
            m_Part = part
        End Sub

        Public ReadOnly Property Xml As XElement
            Get
                Return m_Part.Root
            End Get
        End Property

        Public ReadOnly Property Paragraphs As List(Of Paragraph)
            Get
                Return m_Part.Root.Descendants(WordPackage.W + "p").Select(Function(p) New Paragraph(p, m_Part)).ToList
            End Get
        End Property

    End Class

    ''' <summary>A picture file stored in the document.</summary>
    Public Class Image

        Friend ReadOnly PartName As String
        Friend ReadOnly PixelSize As Drawing.Size

        Friend Sub New(partName As String, size As Drawing.Size)
            Me.PartName = partName
            PixelSize = size
        End Sub

        Public ReadOnly Property FileName As String
            Get
                Return PartName.Substring(PartName.LastIndexOf("/"c) + 1)
            End Get
        End Property

        ''' <summary>A picture of the image at its own size in pixels.</summary>
        Public Function CreatePicture() As Picture
            Return New Picture(Me, PixelSize.Height, PixelSize.Width)
        End Function

        Public Function CreatePicture(height As Integer, width As Integer) As Picture
            Return New Picture(Me, height, width)
        End Function

    End Class

    ''' <summary>A picture: an image shown at a size (pixels at 96 dpi) and rotation (degrees).</summary>
    Public Class Picture

        Friend ReadOnly Image As Image
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property Rotation As Integer
        Public ReadOnly Property Description As String = ""
        ''' <summary>The relationship id of a picture in the document.</summary>
        Public ReadOnly Property Id As String

        Friend Sub New(image As Image, height As Integer, width As Integer)
            Me.Image = image
            Me.Height = height
            Me.Width = width
        End Sub

        Friend Sub New(id As String, description As String, width As Integer, height As Integer)
            Me.Id = id
            Me.Description = description
            Me.Width = width
            Me.Height = height
        End Sub

    End Class

    Public Class Hyperlink

        Friend ReadOnly Text As String
        Friend ReadOnly Uri As Uri

        Friend Sub New(text As String, uri As Uri)
            Me.Text = text
            Me.Uri = uri
        End Sub

    End Class

End Namespace
