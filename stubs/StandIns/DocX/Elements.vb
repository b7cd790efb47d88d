' Part of the stand-in for Xceed DocX (Xceed.Words.NET): paragraphs, tables, rows and cells of a
' document, each a view on its WordprocessingML element, with the formatting members the callers use.
' Lengths given to tables, rows and cells are twips (1/20 point); line spacing is in points.
Imports System.Drawing

Namespace Xceed.Words.NET

    Public Enum ContainerType
        Body
        Cell
    End Enum

    ''' <summary>
    ''' This stub's Alignment has only center; the Xceed enum also has left, right and both, which
    ''' the real Paragraph.Alignment writes as given.
    ''' </summary>
    Public Enum Alignment
        center
    End Enum

    Public Enum VerticalAlignment
        Center
    End Enum

    Public Enum LineSpacingType
        Before
        After
    End Enum

    Public Enum TextDirection
        btLr
    End Enum

    Public Enum AutoFit
        ''' <summary>The columns keep the widths set on them.</summary>
        ColumnWidth
    End Enum

    Public Enum BorderStyle
        Tcbs_single
    End Enum

    Public Enum BorderSize
        one
    End Enum

    Public Enum TableBorderType
        Top
        Bottom
        Left
        Right
    End Enum

    Public Enum TableCellBorderType
        Top
        Bottom
        Left
        Right
    End Enum

    Public Enum TableCellMarginType
        Top
        Bottom
        Left
        Right
    End Enum

    Public Class Border

        Private ReadOnly Size As BorderSize
        Private ReadOnly Space As Integer
        Private ReadOnly Color As Color

        ''' <summary>A single line (the only style the callers use) of a size, distance and colour.</summary>
        Public Sub New(style As BorderStyle, size As BorderSize, space As Integer, color As Color)
            ' The style argument is ignored, and ToXml always writes a single line. Xceed keeps
            ' the style passed in and writes that one.
            Me.Size = size
            Me.Space = space
            Me.Color = color
        End Sub

        Friend Function ToXml(name As XName) As XElement
            Return New XElement(name, New XAttribute(WordXml.W + "val", "single"), New XAttribute(WordXml.W + "sz", 4 * (Size + 1)),
                                New XAttribute(WordXml.W + "space", Space), New XAttribute(WordXml.W + "color", WordXml.Hex(Color)))
        End Function

    End Class

    ''' <summary>Helpers that put property elements into their place in the schema's order.</summary>
    Friend Module WordXml

        Friend ReadOnly W As XNamespace = WordPackage.W
        Private ReadOnly Orders As New Dictionary(Of String, String()) From {
            {"pPr", {"pStyle", "keepNext", "keepLines", "pageBreakBefore", "framePr", "widowControl", "numPr", "suppressLineNumbers", "pBdr", "shd", "tabs", "suppressAutoHyphens", "kinsoku", "wordWrap", "overflowPunct", "topLinePunct", "autoSpaceDE", "autoSpaceDN", "bidi", "adjustRightInd", "snapToGrid", "spacing", "ind", "contextualSpacing", "mirrorIndents", "suppressOverlap", "jc", "textDirection", "textAlignment", "textboxTightWrap", "outlineLvl", "divId", "cnfStyle", "rPr", "sectPr", "pPrChange"}},
            {"rPr", {"rStyle", "rFonts", "b", "bCs", "i", "iCs", "caps", "smallCaps", "strike", "dstrike", "outline", "shadow", "emboss", "imprint", "noProof", "snapToGrid", "vanish", "webHidden", "color", "spacing", "w", "kern", "position", "sz", "szCs", "highlight", "u"}},
            {"tblPr", {"tblStyle", "tblpPr", "tblOverlap", "bidiVisual", "tblStyleRowBandSize", "tblStyleColBandSize", "tblW", "jc", "tblCellSpacing", "tblInd", "tblBorders", "shd", "tblLayout", "tblCellMar", "tblLook"}},
            {"trPr", {"cnfStyle", "divId", "gridBefore", "gridAfter", "wBefore", "wAfter", "cantSplit", "trHeight", "tblHeader", "tblCellSpacing", "jc", "hidden"}},
            {"tcPr", {"cnfStyle", "tcW", "gridSpan", "hMerge", "vMerge", "tcBorders", "shd", "noWrap", "tcMar", "textDirection", "tcFitText", "vAlign", "hideMark"}},
            {"tblBorders", {"top", "left", "start", "bottom", "right", "end", "insideH", "insideV"}},
            {"tcBorders", {"top", "left", "start", "bottom", "right", "end", "insideH", "insideV", "tl2br", "tr2bl"}},
            {"tblCellMar", {"top", "left", "start", "bottom", "right", "end"}},
            {"tcMar", {"top", "left", "start", "bottom", "right", "end"}}}

        ''' <summary>The properties element (pPr, tblPr, trPr, tcPr, rPr) of an element, made when missing.</summary>
        Friend Function Props(e As XElement, name As String) As XElement
            Dim p = e.Element(W + name)
            If p Is Nothing Then
                p = New XElement(W + name)
                If name = "trPr" AndAlso e.Element(W + "tblPrEx") IsNot Nothing Then
                    e.Element(W + "tblPrEx").AddAfterSelf(p)
                Else
                    e.AddFirst(p)
                End If
            End If
            Return p
        End Function

        ''' <summary>Sets a child of a properties element, replacing one of that name, in schema order.</summary>
        Friend Function SetChild(parent As XElement, child As XElement) As XElement
            Dim old = parent.Element(child.Name)
            If old IsNot Nothing Then
                old.ReplaceWith(child)
                Return child
            End If
            Dim order = Orders(parent.Name.LocalName)
            Dim pos = Array.IndexOf(order, child.Name.LocalName)
            Dim after = parent.Elements.LastOrDefault(Function(x) x.Name.Namespace = W AndAlso Array.IndexOf(order, x.Name.LocalName) >= 0 AndAlso Array.IndexOf(order, x.Name.LocalName) < pos)
            If after IsNot Nothing Then
                after.AddAfterSelf(child)
            Else
                parent.AddFirst(child)
            End If
            Return child
        End Function

        Friend Function Child(parent As XElement, name As String) As XElement
            Dim c = parent.Element(W + name)
            If c Is Nothing Then c = SetChild(parent, New XElement(W + name))
            Return c
        End Function

        Friend Function Val(name As String, value As Object) As XElement
            Return New XElement(W + name, New XAttribute(W + "val", value))
        End Function

        Friend Function TwipsWidth(name As String, twips As Double) As XElement
            Return New XElement(W + name, New XAttribute(W + "w", CInt(twips)), New XAttribute(W + "type", "dxa"))
        End Function

        Friend Function Hex(c As Color) As String
            Return c.R.ToString("X2") & c.G.ToString("X2") & c.B.ToString("X2")
        End Function

        Friend Function Run(text As String) As XElement
            Return New XElement(W + "r", New XElement(W + "t", New XAttribute(XNamespace.Xml + "space", "preserve"), text))
        End Function

        Friend Function NewParagraph(text As String) As XElement
            Dim p As New XElement(W + "p")
            If Not String.IsNullOrEmpty(text) Then p.Add(Run(text))
            Return p
        End Function

        ''' <summary>Inserts an element after another: itself when it stands nowhere yet, else a copy.</summary>
        Friend Function PlaceAfter(anchor As XElement, e As XElement) As XElement
            If e.Parent IsNot Nothing Then e = New XElement(e)
            anchor.AddAfterSelf(e)
            Return e
        End Function

    End Module

    Public Class Paragraph

        Private Shared ReadOnly W As XNamespace = WordPackage.W
        Friend ReadOnly Xml As XElement
        Friend ReadOnly Part As DocumentPart
        ''' <summary>The runs appended last, which Bold formats.</summary>
        Private m_LastRuns As New List(Of XElement)

        Friend Sub New(p As XElement, part As DocumentPart)
            Xml = p
            Me.Part = part
        End Sub

        ''' <summary>Two views on the same paragraph are equal.</summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, Paragraph)
            Return other IsNot Nothing AndAlso other.Xml Is Xml
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Xml.GetHashCode
        End Function

        ''' <summary>The text nodes of this paragraph (not those of text boxes inside it).</summary>
        Private Function TextNodes() As List(Of XElement)
            Return Xml.Descendants(W + "t").Where(Function(t) t.Ancestors(W + "p").First Is Xml).ToList
        End Function

        Public ReadOnly Property Text As String
            Get
                Return String.Concat(TextNodes.Select(Function(t) t.Value))
            End Get
        End Property

        Public ReadOnly Property ParentContainer As ContainerType
            Get
                Return If(Xml.Parent?.Name = W + "tc", ContainerType.Cell, ContainerType.Body)
            End Get
        End Property

        ''' <summary>The table right after this paragraph, if there is one.</summary>
        Public ReadOnly Property FollowingTable As Table
            Get
                Dim nextElement = Xml.ElementsAfterSelf.FirstOrDefault
                Return If(nextElement?.Name = W + "tbl", New Table(nextElement, Part), Nothing)
            End Get
        End Property

        Public Function InsertParagraphAfterSelf(p As Paragraph) As Paragraph
            Return New Paragraph(PlaceAfter(Xml, p.Xml), Part)
        End Function

        Public Function InsertParagraphAfterSelf(text As String) As Paragraph
            Return New Paragraph(PlaceAfter(Xml, NewParagraph(text)), Part)
        End Function

        Public Function InsertTableAfterSelf(t As Table) As Table
            Return New Table(PlaceAfter(Xml, t.Xml), Part)
        End Function

        ''' <summary>
        ''' trackChanges is ignored here, and the paragraph element is simply taken out. Xceed, when
        ''' trackChanges is True, keeps the text and marks it as a tracked deletion.
        ''' </summary>
        Public Sub Remove(trackChanges As Boolean)
            If Xml.Parent IsNot Nothing Then Xml.Remove()
        End Sub

        ''' <summary>
        ''' Replaces every occurrence of a text, also where Word has split it over several runs: the
        ''' new text goes into the run where the old one starts. Line breaks in it become breaks.
        ''' </summary>
        Public Sub ReplaceText(searchValue As String, newValue As String)
            If String.IsNullOrEmpty(searchValue) Then Return
            If newValue Is Nothing Then newValue = ""
            Dim nodes = TextNodes()
            Dim full = String.Concat(nodes.Select(Function(t) t.Value))
            Dim starts As New List(Of Integer)
            Dim i = full.IndexOf(searchValue, StringComparison.Ordinal)
            While i >= 0
                starts.Add(i)
                i = full.IndexOf(searchValue, i + searchValue.Length, StringComparison.Ordinal)
            End While
            Dim withBreaks As New HashSet(Of XElement)
            For Each start In Enumerable.Reverse(starts)
                Dim remaining = searchValue.Length, pos = 0, first = True
                For Each t In nodes
                    Dim len = t.Value.Length
                    If remaining > 0 AndAlso pos + len > start Then
                        Dim from = Math.Max(start - pos, 0)
                        Dim take = Math.Min(len - from, remaining)
                        t.Value = t.Value.Substring(0, from) & If(first, newValue, "") & t.Value.Substring(from + take)
                        t.SetAttributeValue(XNamespace.Xml + "space", "preserve")
                        If first AndAlso (newValue.Contains(vbLf) OrElse newValue.Contains(vbCr)) Then withBreaks.Add(t)
                        first = False
                        remaining -= take
                    End If
                    pos += len
                Next
            Next
            For Each t In withBreaks
                Dim lines = t.Value.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(CChar(vbLf))
                t.ReplaceWith(lines.SelectMany(Function(l, n) If(n = 0, {New XElement(W + "t", New XAttribute(XNamespace.Xml + "space", "preserve"), l)},
                                                                 {New XElement(W + "br"), New XElement(W + "t", New XAttribute(XNamespace.Xml + "space", "preserve"), l)})))
            Next
        End Sub

        Public Function Append(text As String) As Paragraph
            m_LastRuns = New List(Of XElement) From {Run(text)}
            Xml.Add(m_LastRuns)
            Return Me
        End Function

        ''' <summary>Makes the text appended last bold.</summary>
        Public Function Bold() As Paragraph
            For Each r In m_LastRuns
                SetChild(Props(r, "rPr"), New XElement(W + "b"))
            Next
            Return Me
        End Function

        Public WriteOnly Property Alignment As Alignment
            Set(value As Alignment)
                SetChild(Props(Xml, "pPr"), Val("jc", value.ToString))
            End Set
        End Property

        Public Sub SetLineSpacing(spacingType As LineSpacingType, spacingFloat As Single)
            Dim spacing = Child(Props(Xml, "pPr"), "spacing")
            spacing.SetAttributeValue(W + If(spacingType = LineSpacingType.Before, "before", "after"), CInt(spacingFloat * 20))
        End Sub

        Public Sub KeepWithNextParagraph()
            SetChild(Props(Xml, "pPr"), New XElement(W + "keepNext"))
        End Sub

        ''' <summary>Appends a picture inline, at its size and rotation.</summary>
        Public Function AppendPicture(p As Picture) As Paragraph
            Dim relId = Part.AddRelationship("http://schemas.openxmlformats.org/officeDocument/2006/relationships/image", WordPackage.RelativeTarget(Part.Name, p.Image.PartName), False)
            Dim cx = CLng(p.Width) * 9525, cy = CLng(p.Height) * 9525
            Dim WP = WordPackage.WP, A = WordPackage.A, PIC = WordPackage.PIC
            Dim xfrm As New XElement(A + "xfrm", New XElement(A + "off", New XAttribute("x", 0), New XAttribute("y", 0)), New XElement(A + "ext", New XAttribute("cx", cx), New XAttribute("cy", cy)))
            If p.Rotation <> 0 Then xfrm.SetAttributeValue("rot", p.Rotation * 60000)
            Dim r As New XElement(W + "r", New XElement(W + "drawing",
                New XElement(WP + "inline", New XAttribute(XNamespace.Xmlns + "wp", WP), New XAttribute(XNamespace.Xmlns + "a", A), New XAttribute(XNamespace.Xmlns + "pic", PIC),
                    New XAttribute("distT", 0), New XAttribute("distB", 0), New XAttribute("distL", 0), New XAttribute("distR", 0),
                    New XElement(WP + "extent", New XAttribute("cx", cx), New XAttribute("cy", cy)),
                    New XElement(WP + "docPr", New XAttribute("id", 1), New XAttribute("name", p.Image.FileName), New XAttribute("descr", p.Description)),
                    New XElement(A + "graphic", New XElement(A + "graphicData", New XAttribute("uri", PIC.NamespaceName),
                        New XElement(PIC + "pic",
                            New XElement(PIC + "nvPicPr", New XElement(PIC + "cNvPr", New XAttribute("id", 0), New XAttribute("name", p.Image.FileName)), New XElement(PIC + "cNvPicPr")),
                            New XElement(PIC + "blipFill", New XElement(A + "blip", New XAttribute(WordPackage.R + "embed", relId)), New XElement(A + "stretch", New XElement(A + "fillRect"))),
                            New XElement(PIC + "spPr", xfrm, New XElement(A + "prstGeom", New XAttribute("prst", "rect"), New XElement(A + "avLst")))))))))
            m_LastRuns = New List(Of XElement) From {r}
            Xml.Add(r)
            Return Me
        End Function

        Public Function AppendHyperlink(h As Hyperlink) As Paragraph
            Dim relId = Part.AddRelationship("http://schemas.openxmlformats.org/officeDocument/2006/relationships/hyperlink", h.Uri.AbsoluteUri, True)
            Dim r = Run(h.Text)
            r.AddFirst(New XElement(W + "rPr", Val("color", "0000FF"), Val("u", "single")))
            m_LastRuns = New List(Of XElement) From {r}
            Xml.Add(New XElement(W + "hyperlink", New XAttribute(WordPackage.R + "id", relId), r))
            Return Me
        End Function

    End Class

    Public Class Table

        Private Shared ReadOnly W As XNamespace = WordPackage.W
        Friend ReadOnly Xml As XElement
        Friend ReadOnly Part As DocumentPart

        Friend Sub New(tbl As XElement, part As DocumentPart)
            Xml = tbl
            Me.Part = part
        End Sub

        ''' <summary>A table element with single-paragraph cells of equal width.</summary>
        Friend Shared Function NewTable(rowCount As Integer, columnCount As Integer, totalWidth As Integer) As XElement
            Dim colWidth = totalWidth \ Math.Max(columnCount, 1)
            Return New XElement(W + "tbl",
                New XElement(W + "tblPr", New XElement(W + "tblW", New XAttribute(W + "w", 0), New XAttribute(W + "type", "auto"))),
                New XElement(W + "tblGrid", Enumerable.Range(0, columnCount).Select(Function(c) New XElement(W + "gridCol", New XAttribute(W + "w", colWidth)))),
                Enumerable.Range(0, rowCount).Select(Function(r) New XElement(W + "tr",
                    Enumerable.Range(0, columnCount).Select(Function(c) New XElement(W + "tc", New XElement(W + "tcPr", TwipsWidth("tcW", colWidth)), New XElement(W + "p"))))))
        End Function

        ''' <summary>All paragraphs of the table, those of nested tables included.</summary>
        Public ReadOnly Property Paragraphs As List(Of Paragraph)
            Get
                Return Xml.Descendants(W + "p").Select(Function(p) New Paragraph(p, Part)).ToList
            End Get
        End Property

        Public ReadOnly Property Rows As List(Of Row)
            Get
                Return Xml.Elements(W + "tr").Select(Function(r) New Row(r, Part)).ToList
            End Get
        End Property

        Public ReadOnly Property RowCount As Integer
            Get
                Return Xml.Elements(W + "tr").Count
            End Get
        End Property

        Public Sub RemoveRow(index As Integer)
            Xml.Elements(W + "tr").ElementAt(index).Remove()
        End Sub

        Public Function InsertParagraphAfterSelf(p As Paragraph) As Paragraph
            Return New Paragraph(PlaceAfter(Xml, p.Xml), Part)
        End Function

        Public Function InsertParagraphAfterSelf(text As String) As Paragraph
            Return New Paragraph(PlaceAfter(Xml, NewParagraph(text)), Part)
        End Function

        Public Sub Remove()
            If Xml.Parent IsNot Nothing Then Xml.Remove()
        End Sub

        Public Sub SetBorder(borderType As TableBorderType, border As Border)
            SetChild(Child(Props(Xml, "tblPr"), "tblBorders"), border.ToXml(W + borderType.ToString.ToLowerInvariant))
        End Sub

        Public WriteOnly Property AutoFit As AutoFit
            Set(value As AutoFit)
                ' The value is ignored, and a fixed table layout is always written. Xceed sets the
                ' table's layout and widths according to the AutoFit value chosen.
                SetChild(Props(Xml, "tblPr"), New XElement(W + "tblLayout", New XAttribute(W + "type", "fixed")))
            End Set
        End Property

        ''' <summary>The widths of the grid's columns in twips.</summary>
        Public ReadOnly Property ColumnWidths As List(Of Double)
            Get
                Return Xml.Element(W + "tblGrid").Elements(W + "gridCol").Select(Function(g) CDbl(g.Attribute(W + "w"))).ToList
            End Get
        End Property

        ''' <summary>Sets a column's width (twips) in the grid and in the cells of that column.</summary>
        Public Sub SetColumnWidth(index As Integer, width As Double)
            Dim cols = Xml.Element(W + "tblGrid").Elements(W + "gridCol").ToList
            If index < 0 OrElse index >= cols.Count Then Throw New IndexOutOfRangeException("Column " & index & " of " & cols.Count)
            cols(index).SetAttributeValue(W + "w", CInt(width))
            For Each tr In Xml.Elements(W + "tr")
                Dim cells = tr.Elements(W + "tc").ToList
                If cells.Count = cols.Count Then SetChild(Props(cells(index), "tcPr"), TwipsWidth("tcW", width))
            Next
        End Sub

        Public Sub SetTableCellMargin(type As TableCellMarginType, margin As Double)
            SetChild(Child(Props(Xml, "tblPr"), "tblCellMar"), TwipsWidth(type.ToString.ToLowerInvariant, margin))
        End Sub

    End Class

    Public Class Row

        Private Shared ReadOnly W As XNamespace = WordPackage.W
        Friend ReadOnly Xml As XElement
        Private ReadOnly m_Part As DocumentPart

        Friend Sub New(tr As XElement, part As DocumentPart)
            Xml = tr
            m_Part = part
        End Sub

        Public ReadOnly Property Cells As List(Of Cell)
            Get
                Return Xml.Elements(W + "tc").Select(Function(c) New Cell(c, m_Part)).ToList
            End Get
        End Property

        ''' <summary>Repeats the row at the top of each page.</summary>
        Public WriteOnly Property TableHeader As Boolean
            Set(value As Boolean)
                Dim trPr = Props(Xml, "trPr")
                If value Then SetChild(trPr, New XElement(W + "tblHeader")) Else trPr.Elements(W + "tblHeader").Remove()
            End Set
        End Property

        Public WriteOnly Property MinHeight As Double
            Set(value As Double)
                SetChild(Props(Xml, "trPr"), New XElement(W + "trHeight", New XAttribute(W + "val", CInt(value)), New XAttribute(W + "hRule", "atLeast")))
            End Set
        End Property

        ''' <summary>Merges the cells from startIndex to endIndex into the first; their text goes along.</summary>
        Public Sub MergeCells(startIndex As Integer, endIndex As Integer)
            Dim cells = Xml.Elements(W + "tc").ToList
            Dim first = cells(startIndex)
            Dim span = 0, total = 0.0
            For i = startIndex To endIndex
                Dim tcPr = cells(i).Element(W + "tcPr")
                span += If(CType(tcPr?.Element(W + "gridSpan")?.Attribute(W + "val"), Integer?), 1)
                total += If(CType(tcPr?.Element(W + "tcW")?.Attribute(W + "w"), Double?), 0)
                If i > startIndex Then
                    first.Add(cells(i).Elements(W + "p").Where(Function(p) p.Descendants(W + "t").Any(Function(t) t.Value <> "")).ToList)
                    cells(i).Remove()
                End If
            Next
            Dim tcProps = Props(first, "tcPr")
            SetChild(tcProps, TwipsWidth("tcW", total))
            SetChild(tcProps, Val("gridSpan", span))
        End Sub

    End Class

    Public Class Cell

        Private Shared ReadOnly W As XNamespace = WordPackage.W
        Friend ReadOnly Xml As XElement
        Private ReadOnly m_Part As DocumentPart

        Friend Sub New(tc As XElement, part As DocumentPart)
            Xml = tc
            m_Part = part
        End Sub

        ''' <summary>The paragraphs directly in the cell.</summary>
        Public ReadOnly Property Paragraphs As List(Of Paragraph)
            Get
                Return Xml.Elements(W + "p").Select(Function(p) New Paragraph(p, m_Part)).ToList
            End Get
        End Property

        Public Sub RemoveParagraphAt(index As Integer)
            Xml.Elements(W + "p").ElementAt(index).Remove()
        End Sub

        Public Function InsertParagraph(text As String) As Paragraph
            Dim p = NewParagraph(text)
            Xml.Add(p)
            Return New Paragraph(p, m_Part)
        End Function

        ''' <summary>A new table at the end of the cell, as wide as the cell.</summary>
        Public Function InsertTable(rowCount As Integer, columnCount As Integer) As Table
            Dim width = If(CType(Xml.Element(W + "tcPr")?.Element(W + "tcW")?.Attribute(W + "w"), Integer?), 9000)
            Dim tbl = Table.NewTable(rowCount, columnCount, width)
            Xml.Add(tbl)
            Return New Table(tbl, m_Part)
        End Function

        Public Sub SetBorder(borderType As TableCellBorderType, border As Border)
            SetChild(Child(Props(Xml, "tcPr"), "tcBorders"), border.ToXml(W + borderType.ToString.ToLowerInvariant))
        End Sub

        Public WriteOnly Property FillColor As Color
            Set(value As Color)
                SetChild(Props(Xml, "tcPr"), New XElement(W + "shd", New XAttribute(W + "val", "clear"), New XAttribute(W + "color", "auto"), New XAttribute(W + "fill", Hex(value))))
            End Set
        End Property

        Public WriteOnly Property VerticalAlignment As VerticalAlignment
            Set(value As VerticalAlignment)
                ' The value is ignored, and center is always written. Xceed writes the vertical
                ' alignment that was passed in.
                SetChild(Props(Xml, "tcPr"), Val("vAlign", "center"))
            End Set
        End Property

        Public WriteOnly Property TextDirection As TextDirection
            Set(value As TextDirection)
                SetChild(Props(Xml, "tcPr"), Val("textDirection", value.ToString))
            End Set
        End Property

        Public WriteOnly Property MarginTop As Double
            Set(value As Double)
                SetChild(Child(Props(Xml, "tcPr"), "tcMar"), TwipsWidth("top", value))
            End Set
        End Property

    End Class

End Namespace
