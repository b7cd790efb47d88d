' Part of the stand-in for Microsoft Report Viewer (Microsoft.Reporting.WinForms): the plain output of a
' report. Pages are laid out in points (A4) and drawn with System.Drawing, for the viewer, the printer,
' JPEG images and PDF (pages as JPEG images); Excel output goes through EPPlus, Word output through the
' DocX stand-in.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports OfficeOpenXml

Namespace Microsoft.Reporting.WinForms

    ''' <summary>What a report shows.</summary>
    Friend Class ReportContent

        Friend Title As String = ""
        Friend ReadOnly Parameters As New List(Of KeyValuePair(Of String, String))
        Friend ReadOnly Tables As New List(Of KeyValuePair(Of String, DataTable))

        ''' <summary>A DataTable of a data source's value (DataTable, DataView or list of objects).</summary>
        Friend Shared Function ToTable(value As Object) As DataTable
            If TypeOf value Is DataTable Then Return value
            If TypeOf value Is DataView Then Return CType(value, DataView).ToTable
            Dim dt As New DataTable
            Dim items = CType(value, IEnumerable).Cast(Of Object).ToList
            If items.Count = 0 Then Return dt
            Dim props = ComponentModel.TypeDescriptor.GetProperties(items(0))
            For Each p As ComponentModel.PropertyDescriptor In props
                dt.Columns.Add(p.Name)
            Next
            For Each item In items
                dt.Rows.Add(props.Cast(Of ComponentModel.PropertyDescriptor).Select(Function(p) p.GetValue(item)).ToArray)
            Next
            Return dt
        End Function

        Friend Shared Function Text(v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            ' Dates use the current culture's short date pattern, or its general date-time pattern
            ' when there is a time of day. The RDLC text boxes' Format settings, which the real
            ' renderer applies, are never read.
            If TypeOf v Is Date Then Return If(CDate(v).TimeOfDay = TimeSpan.Zero, CDate(v).ToShortDateString, CDate(v).ToString("g"))
            Return v.ToString
        End Function

    End Class

    Friend Class ReportRenderer

        ''' <summary>
        ''' Every page is A4 portrait with 36-point margins and the same fonts and cell grid,
        ''' whatever page size, margins and layout the RDLC defines. The real renderer draws the
        ''' report's own design.
        ''' </summary>
        Friend Const PageWidth As Single = 595, PageHeight As Single = 842, Margin As Single = 36

        ''' <summary>The pages of a report, each a list of drawing steps in points.</summary>
        Friend Shared Function Layout(content As ReportContent) As List(Of List(Of Action(Of Graphics, Single)))
            Dim pages As New List(Of List(Of Action(Of Graphics, Single)))
            Dim page As List(Of Action(Of Graphics, Single)) = Nothing
            Dim y As Single = 0
            Dim bottom = PageHeight - Margin - 20
            Dim width = PageWidth - 2 * Margin
            Dim titleFont As New Font(FontFamily.GenericSansSerif, 14, FontStyle.Bold, GraphicsUnit.Pixel)
            Dim headFont As New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold, GraphicsUnit.Pixel)
            Dim textFont As New Font(FontFamily.GenericSansSerif, 8, FontStyle.Regular, GraphicsUnit.Pixel)
            Dim cellBold As New Font(textFont, FontStyle.Bold)
            ' Fonts at the scale of the drawing (libgdiplus does not scale text with a transform).
            Dim scaledFonts As New Dictionary(Of Tuple(Of Font, Single), Font)
            Dim scaled = Function(f As Font, k As Single) As Font
                             Dim key = Tuple.Create(f, k)
                             If Not scaledFonts.ContainsKey(key) Then scaledFonts(key) = New Font(f.FontFamily, f.Size * k, f.Style, GraphicsUnit.Pixel)
                             Return scaledFonts(key)
                         End Function
            Dim newPage = Sub()
                              page = New List(Of Action(Of Graphics, Single))
                              pages.Add(page)
                              Dim n = pages.Count
                              page.Add(Sub(g, k) g.DrawString(content.Title & "   -   " & n, scaled(textFont, k), Brushes.Gray, Margin * k, (PageHeight - Margin - 10) * k))
                              y = Margin
                          End Sub
            Dim text = Sub(s As String, f As Font, x As Single, top As Single)
                           page.Add(Sub(g, k) g.DrawString(s, scaled(f, k), Brushes.Black, x * k, top * k))
                       End Sub
            Dim lineH As Single, titleH As Single, headH As Single
            Using bmp As New Bitmap(1, 1), mg = Graphics.FromImage(bmp)
                lineH = mg.MeasureString("Xg", textFont).Height + 4
                titleH = mg.MeasureString("Xg", titleFont).Height
                headH = mg.MeasureString("Xg", headFont).Height
            End Using
            newPage()
            text(content.Title, titleFont, Margin, y)
            y += titleH + 8
            For Each p In content.Parameters
                text(p.Key & ": " & p.Value, textFont, Margin, y)
                y += lineH
            Next
            Using bmp As New Bitmap(1, 1), mg = Graphics.FromImage(bmp)
                For Each t In content.Tables
                    Dim dt = t.Value
                    y += 10
                    If y + headH + 2 * lineH > bottom Then newPage()
                    text(t.Key, headFont, Margin, y)
                    y += headH + 4
                    If dt.Columns.Count = 0 Then Continue For
                    ' Column widths follow the widest text of the first rows, shrunk together to the page width.
                    Dim widths = dt.Columns.Cast(Of DataColumn).Select(Function(c) Math.Min(200.0F, Math.Max(mg.MeasureString(c.ColumnName, cellBold).Width,
                                     dt.Rows.Cast(Of DataRow).Take(50).Select(Function(r) mg.MeasureString(ReportContent.Text(r(c)), textFont).Width).DefaultIfEmpty(0).Max)) + 6).ToArray
                    Dim total = widths.Sum
                    If total > width Then widths = widths.Select(Function(w) w * width / total).ToArray
                    Dim row = Sub(cells As String(), f As Font, shade As Boolean)
                                  Dim x = Margin, top = y
                                  Dim ws = widths
                                  page.Add(Sub(g, k)
                                               Using fmt As New StringFormat(StringFormatFlags.NoWrap) With {.Trimming = StringTrimming.EllipsisCharacter}
                                                   Dim cx = x
                                                   For i = 0 To cells.Length - 1
                                                       Dim r As New RectangleF(cx * k, top * k, ws(i) * k, lineH * k)
                                                       If shade Then g.FillRectangle(Brushes.LightGray, r)
                                                       g.DrawRectangle(Pens.Black, r.X, r.Y, r.Width, r.Height)
                                                       g.DrawString(cells(i), scaled(f, k), Brushes.Black, New RectangleF(r.X + 2 * k, r.Y + 2 * k, r.Width - 4 * k, r.Height - 2 * k), fmt)
                                                       cx += ws(i)
                                                   Next
                                               End Using
                                           End Sub)
                                  y += lineH
                              End Sub
                    Dim header = dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray
                    row(header, cellBold, True)
                    For Each r As DataRow In dt.Rows
                        If y + lineH > bottom Then
                            newPage()
                            row(header, cellBold, True)
                        End If
                        row(r.ItemArray.Select(Function(v) ReportContent.Text(v)).ToArray, textFont, False)
                    Next
                Next
            End Using
            Return pages
        End Function

        ''' <summary>Draws one page at a resolution (dots per inch) onto a white bitmap.</summary>
        Friend Shared Function PageBitmap(page As List(Of Action(Of Graphics, Single)), dpi As Single) As Bitmap
            Dim bmp As New Bitmap(CInt(PageWidth / 72 * dpi), CInt(PageHeight / 72 * dpi))
            bmp.SetResolution(dpi, dpi)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                DrawPage(g, page)
            End Using
            Return bmp
        End Function

        Friend Shared Sub DrawPage(g As Graphics, page As List(Of Action(Of Graphics, Single)))
            g.PageUnit = GraphicsUnit.Pixel
            g.TextRenderingHint = Global.System.Drawing.Text.TextRenderingHint.AntiAlias
            For Each stepOf In page
                stepOf(g, g.DpiX / 72.0F)
            Next
        End Sub

        Private Shared Function JpegBytes(bmp As Bitmap) As Byte()
            Using ms As New MemoryStream
                bmp.Save(ms, ImageFormat.Jpeg)
                Return ms.ToArray
            End Using
        End Function

        ''' <summary>All pages one below the other in one JPEG image (96 dpi).</summary>
        Friend Shared Function Jpeg(content As ReportContent) As Byte()
            Dim bitmaps = Layout(content).Select(Function(p) PageBitmap(p, 96)).ToList
            Using all As New Bitmap(bitmaps(0).Width, bitmaps.Sum(Function(b) b.Height))
                Using g = Graphics.FromImage(all)
                    Dim top = 0
                    For Each b In bitmaps
                        g.DrawImageUnscaled(b, 0, top)
                        top += b.Height
                        b.Dispose()
                    Next
                End Using
                Return JpegBytes(all)
            End Using
        End Function

        ''' <summary>A PDF whose pages are the report pages as JPEG images (150 dpi).</summary>
        Friend Shared Function Pdf(content As ReportContent) As Byte()
            ' Each page is embedded only as a JPEG image, so the PDF holds no text that can be
            ' selected, searched or copied, unlike the PDF output of Report Viewer.
            Dim pages = Layout(content)
            Using ms As New MemoryStream
                Dim offsets As New List(Of Long)
                Dim write = Sub(s As String)
                                Dim b = Encoding.ASCII.GetBytes(s)
                                ms.Write(b, 0, b.Length)
                            End Sub
                Dim startObj = Sub()
                                   offsets.Add(ms.Position)
                                   write(offsets.Count & " 0 obj" & vbLf)
                               End Sub
                write("%PDF-1.4" & vbLf)
                startObj() : write("<< /Type /Catalog /Pages 2 0 R >>" & vbLf & "endobj" & vbLf)
                Dim kids = String.Join(" ", Enumerable.Range(0, pages.Count).Select(Function(i) (3 + i * 3) & " 0 R"))
                startObj() : write("<< /Type /Pages /Kids [" & kids & "] /Count " & pages.Count & " >>" & vbLf & "endobj" & vbLf)
                Dim inv = Globalization.CultureInfo.InvariantCulture
                For i = 0 To pages.Count - 1
                    Dim pageObj = 3 + i * 3
                    Dim jpg As Byte(), w, h As Integer
                    Using bmp = PageBitmap(pages(i), 150)
                        jpg = JpegBytes(bmp)
                        w = bmp.Width : h = bmp.Height
                    End Using
                    Dim draw = String.Format(inv, "q {0} 0 0 {1} 0 0 cm /Im0 Do Q", PageWidth, PageHeight)
                    startObj() : write(String.Format("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {0} {1}] /Resources << /XObject << /Im0 {2} 0 R >> >> /Contents {3} 0 R >>", PageWidth, PageHeight, pageObj + 2, pageObj + 1) & vbLf & "endobj" & vbLf)
                    startObj() : write("<< /Length " & draw.Length & " >>" & vbLf & "stream" & vbLf & draw & vbLf & "endstream" & vbLf & "endobj" & vbLf)
                    startObj() : write("<< /Type /XObject /Subtype /Image /Width " & w & " /Height " & h & " /ColorSpace /DeviceRGB /BitsPerComponent 8 /Filter /DCTDecode /Length " & jpg.Length & " >>" & vbLf & "stream" & vbLf)
                    ms.Write(jpg, 0, jpg.Length)
                    write(vbLf & "endstream" & vbLf & "endobj" & vbLf)
                Next
                Dim xref = ms.Position
                write("xref" & vbLf & "0 " & (offsets.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
                For Each o In offsets
                    write(o.ToString("0000000000") & " 00000 n " & vbLf)
                Next
                write("trailer" & vbLf & "<< /Size " & (offsets.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
                Return ms.ToArray
            End Using
        End Function

        ''' <summary>A workbook: the parameters on a first sheet, then one sheet per table.</summary>
        Friend Shared Function Xlsx(content As ReportContent) As Byte()
            Using p As New ExcelPackage
                Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim sheetName = Function(n As String) As String
                                    Dim s = New String(n.Select(Function(ch) If(":\/?*[]".Contains(ch), "_"c, ch)).ToArray)
                                    If s.Length > 28 Then s = s.Substring(0, 28)
                                    If s = "" Then s = "Tabelle"
                                    Dim candidate = s, k = 1
                                    While used.Contains(candidate)
                                        k += 1
                                        candidate = s & "_" & k
                                    End While
                                    used.Add(candidate)
                                    Return candidate
                                End Function
                Dim ws = p.Workbook.Worksheets.Add(sheetName(content.Title))
                ws.Cells(1, 1).Value = content.Title
                ws.Cells(1, 1).Style.Font.Bold = True
                For i = 0 To content.Parameters.Count - 1
                    ws.Cells(i + 3, 1).Value = content.Parameters(i).Key
                    ws.Cells(i + 3, 2).Value = content.Parameters(i).Value
                Next
                For Each t In content.Tables
                    ws = p.Workbook.Worksheets.Add(sheetName(t.Key))
                    If t.Value.Columns.Count = 0 Then Continue For
                    ws.Cells(1, 1).LoadFromDataTable(t.Value, True)
                    ws.Row(1).Style.Font.Bold = True
                    For c = 0 To t.Value.Columns.Count - 1
                        ' Date columns always get the dd.mm.yyyy number format, whatever format
                        ' the report sets for that field.
                        If t.Value.Columns(c).DataType Is GetType(Date) Then ws.Column(c + 1).Style.Numberformat.Format = "dd.mm.yyyy"
                    Next
                    If ws.Dimension IsNot Nothing Then ws.Cells(ws.Dimension.Address).AutoFitColumns()
                Next
                Return p.GetAsByteArray
            End Using
        End Function

        ''' <summary>A Word document: title, parameters, and one table per data table.</summary>
        Friend Shared Function Docx(content As ReportContent) As Byte()
            Dim W = Xceed.Words.NET.WordPackage.W
            Using ms As New MemoryStream
                Using doc = Xceed.Words.NET.DocX.Create(ms)
                    Dim body = doc.Body, sect = body.Element(W + "sectPr")
                    Dim para = Function(s As String, bold As Boolean)
                                   Dim p = Xceed.Words.NET.WordXml.NewParagraph(s)
                                   If bold Then p.Descendants(W + "r").ToList.ForEach(Sub(r) r.AddFirst(New XElement(W + "rPr", New XElement(W + "b"))))
                                   Return p
                               End Function
                    sect.AddBeforeSelf(para(content.Title, True))
                    For Each p In content.Parameters
                        sect.AddBeforeSelf(para(p.Key & ": " & p.Value, False))
                    Next
                    For Each t In content.Tables
                        sect.AddBeforeSelf(para(t.Key, True))
                        If t.Value.Columns.Count = 0 Then Continue For
                        Dim tbl = doc.AddTable(t.Value.Rows.Count + 1, t.Value.Columns.Count)
                        Dim border As New Xceed.Words.NET.Border(Xceed.Words.NET.BorderStyle.Tcbs_single, Xceed.Words.NET.BorderSize.one, 0, Color.Black)
                        Dim sides = {Xceed.Words.NET.TableCellBorderType.Top, Xceed.Words.NET.TableCellBorderType.Bottom, Xceed.Words.NET.TableCellBorderType.Left, Xceed.Words.NET.TableCellBorderType.Right}
                        Dim rows = tbl.Rows
                        For c = 0 To t.Value.Columns.Count - 1
                            rows(0).Cells(c).Paragraphs(0).Append(t.Value.Columns(c).ColumnName).Bold()
                            For r = 0 To t.Value.Rows.Count - 1
                                rows(r + 1).Cells(c).Paragraphs(0).Append(ReportContent.Text(t.Value.Rows(r)(c)))
                            Next
                            For r = 0 To t.Value.Rows.Count
                                For Each side In sides
                                    rows(r).Cells(c).SetBorder(side, border)
                                Next
                            Next
                        Next
                        sect.AddBeforeSelf(tbl.Xml)
                        sect.AddBeforeSelf(para("", False))
                    Next
                    doc.Save()
                End Using
                Return ms.ToArray
            End Using
        End Function

    End Class

End Namespace
