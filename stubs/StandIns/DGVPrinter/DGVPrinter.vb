' Stand-in for DGVPrinter (DGVPrinterHelper.DGVPrinter), a printing helper for a DataGridView that no
' registry serves here. It asks for a printer with the print dialog and prints the grid's visible
' rows and columns through a PrintDocument: images, title, subtitle, column headers, cells, footer
' and page numbers, with the members its callers set.
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms

Namespace DGVPrinterHelper

    Public Class DGVPrinter

        Public Enum ColumnWidthSetting
            ''' <summary>Each column keeps the width it has in the grid.</summary>
            CellWidth
        End Enum

        Public Enum Location
            ''' <summary>The image sits at ImageX/ImageY on the page (hundredths of an inch).</summary>
            Absolute
        End Enum

        Public Class ImbeddedImage
            Public ImageLocation As Location = Location.Absolute
            Public theImage As Image
            Public ImageX As Integer
            Public ImageY As Integer
        End Class

        Public Property Title As String = ""
        Public Property SubTitle As String = ""
        Public Property TitleFont As Font = New Font("Tahoma", 18, FontStyle.Bold)
        Private ReadOnly SubTitleFont As New Font("Tahoma", 12, FontStyle.Regular)
        Public Property SubTitleFormatFlags As StringFormatFlags = StringFormatFlags.NoWrap
        Public Property CellFormatFlags As StringFormatFlags = StringFormatFlags.NoWrap
        Public Property HeaderCellAlignment As StringAlignment = StringAlignment.Center
        Public Property ImbeddedImageList As New List(Of ImbeddedImage)
        Public Property PageNumbers As Boolean = True
        Public Property PageNumberInHeader As Boolean = False
        Public Property PageText As String = "Page "
        Public Property PartText As String = " - Part "
        Public Property Footer As String = ""
        Public Property FooterFont As Font = New Font("Tahoma", 10, FontStyle.Bold)
        Public Property FooterSpacing As Single
        Public Property FooterAlignment As StringAlignment = StringAlignment.Center
        Public Property PrintHeader As Boolean = True
        Public Property PrintColumnHeaders As Boolean = True
        Public Property ColumnWidth As ColumnWidthSetting = ColumnWidthSetting.CellWidth
        ''' <summary>Widths by column name, in grid pixels; they win over the grid's widths.</summary>
        Public Property ColumnWidths As New Dictionary(Of String, Single)

        Private m_PageSettings As PageSettings

        Public ReadOnly Property PageSettings As PageSettings
            Get
                If m_PageSettings Is Nothing Then m_PageSettings = New PageSettings()
                Return m_PageSettings
            End Get
        End Property

        Private m_Grid As DataGridView
        Private m_Columns As List(Of DataGridViewColumn)
        Private m_Rows As List(Of DataGridViewRow)
        Private m_NextRow As Integer
        Private m_Page As Integer

        ''' <summary>Shows the print dialog and prints the grid on the printer chosen there.</summary>
        Public Sub PrintDataGridView(dgv As DataGridView)
            m_Grid = dgv
            m_Columns = dgv.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex).ToList
            m_Rows = dgv.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Visible AndAlso Not r.IsNewRow).ToList
            Using doc As New PrintDocument
                doc.DocumentName = Title
                doc.DefaultPageSettings = PageSettings
                AddHandler doc.BeginPrint, Sub(s, e)
                                               m_NextRow = 0
                                               m_Page = 0
                                           End Sub
                AddHandler doc.PrintPage, AddressOf PrintPage
                Using dlg As New PrintDialog With {.Document = doc, .UseEXDialog = True}
                    If dlg.ShowDialog() = DialogResult.OK Then doc.Print()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The page is drawn on a bitmap (200 dpi) and printed as an image: Mono's printer graphics
        ''' place shapes and text at different scales.
        ''' </summary>
        Private Sub PrintPage(sender As Object, e As PrintPageEventArgs)
            Dim bounds = e.PageBounds
            Using bmp As New Bitmap(bounds.Width * 2, bounds.Height * 2)
                bmp.SetResolution(100, 100)
                Using g = Graphics.FromImage(bmp)
                    g.Clear(Color.White)
                    g.ScaleTransform(2, 2)
                    e.HasMorePages = DrawPage(g, e.MarginBounds)
                End Using
                e.Graphics.DrawImage(bmp, bounds)
            End Using
        End Sub

        ''' <summary>Draws the next page (units: hundredths of an inch); True while rows are left.</summary>
        Private Function DrawPage(g As Graphics, area As RectangleF) As Boolean
            Dim y As Single = area.Top
            m_Page += 1
            Dim pageLabel = PageText & m_Page.ToString

            ' Images at their own size (hundredths of an inch); an image without resolution counts as 96 dpi.
            For Each img In ImbeddedImageList
                If img.theImage Is Nothing Then Continue For
                Dim dpiX = If(img.theImage.HorizontalResolution > 0, img.theImage.HorizontalResolution, 96.0F)
                Dim dpiY = If(img.theImage.VerticalResolution > 0, img.theImage.VerticalResolution, 96.0F)
                g.DrawImage(img.theImage, img.ImageX, img.ImageY, img.theImage.Width * 100.0F / dpiX, img.theImage.Height * 100.0F / dpiY)
            Next

            If PrintHeader Then
                y += DrawText(g, Title, TitleFont, New RectangleF(area.Left, y, area.Width, area.Height), StringAlignment.Center, StringFormatFlags.NoWrap)
                If Not String.IsNullOrEmpty(SubTitle) Then y += DrawText(g, SubTitle, SubTitleFont, New RectangleF(area.Left, y, area.Width, area.Height), StringAlignment.Center, SubTitleFormatFlags)
                If PageNumbers AndAlso PageNumberInHeader Then y += DrawText(g, pageLabel, FooterFont, New RectangleF(area.Left, y, area.Width, area.Height), StringAlignment.Far, StringFormatFlags.NoWrap)
                y += 10
            End If

            ' Footer: its text and, unless they go into the header, the page number.
            Dim footerText = Footer
            If PageNumbers AndAlso Not PageNumberInHeader Then footerText = (footerText & "   " & pageLabel).Trim
            Dim footerHeight = g.MeasureString("X", FooterFont).Height
            Dim bottom = area.Bottom - footerHeight - FooterSpacing
            If footerText <> String.Empty Then DrawText(g, footerText, FooterFont, New RectangleF(area.Left, area.Bottom - footerHeight, area.Width, footerHeight), FooterAlignment, StringFormatFlags.NoWrap)

            ' Column widths in hundredths of an inch, shrunk together when they are wider than the page.
            Dim widths = m_Columns.Select(Function(c) If(ColumnWidths.ContainsKey(c.Name), ColumnWidths(c.Name), CSng(c.Width)) * 100.0F / 96.0F).ToArray
            Dim total = widths.Sum
            If total > area.Width Then widths = widths.Select(Function(w) w * area.Width / total).ToArray

            Dim cellFont = If(m_Grid.DefaultCellStyle.Font, m_Grid.Font)
            If PrintColumnHeaders Then
                Dim headerFont = If(m_Grid.ColumnHeadersDefaultCellStyle.Font, cellFont)
                Dim headers = m_Columns.Select(Function(c) c.HeaderText).ToArray
                Dim headerHeight = RowHeight(g, headers, headerFont, widths)
                DrawRow(g, headers, headerFont, area.Left, y, widths, headerHeight, HeaderCellAlignment, True)
                y += headerHeight
            End If

            While m_NextRow < m_Rows.Count
                Dim row = m_Rows(m_NextRow)
                Dim texts = m_Columns.Select(Function(c) Convert.ToString(row.Cells(c.Index).FormattedValue)).ToArray
                Dim h = RowHeight(g, texts, cellFont, widths)
                If y + h > bottom AndAlso y > area.Top + 1 AndAlso m_NextRow > 0 AndAlso h < bottom - area.Top Then Exit While
                DrawRow(g, texts, cellFont, area.Left, y, widths, h, StringAlignment.Near, False)
                y += h
                m_NextRow += 1
            End While
            Return m_NextRow < m_Rows.Count
        End Function

        Private Function RowHeight(g As Graphics, texts As String(), font As Font, widths As Single()) As Single
            Dim h As Single = g.MeasureString("X", font).Height + 4
            Using fmt As New StringFormat(CellFormatFlags)
                For i = 0 To texts.Length - 1
                    h = Math.Max(h, g.MeasureString(texts(i), font, New SizeF(Math.Max(widths(i) - 4, 1), 10000), fmt).Height + 4)
                Next
            End Using
            Return h
        End Function

        ''' <summary>Draws a row at the height that RowHeight gave for it.</summary>
        Private Sub DrawRow(g As Graphics, texts As String(), font As Font, x As Single, y As Single, widths As Single(), h As Single, align As StringAlignment, bold As Boolean)
            Using fmt As New StringFormat(CellFormatFlags) With {.Alignment = align, .LineAlignment = StringAlignment.Center, .Trimming = StringTrimming.EllipsisCharacter},
                  f As New Font(font, If(bold, FontStyle.Bold, font.Style))
                For i = 0 To texts.Length - 1
                    Dim r As New RectangleF(x, y, widths(i), h)
                    If bold Then g.FillRectangle(Brushes.LightGray, r)
                    g.DrawRectangle(Pens.Black, r.X, r.Y, r.Width, r.Height)
                    g.DrawString(texts(i), f, Brushes.Black, New RectangleF(r.X + 2, r.Y + 2, r.Width - 4, r.Height - 4), fmt)
                    x += widths(i)
                Next
            End Using
        End Sub

        Private Function DrawText(g As Graphics, text As String, font As Font, r As RectangleF, align As StringAlignment, flags As StringFormatFlags) As Single
            Using fmt As New StringFormat(flags) With {.Alignment = align}
                Dim size = g.MeasureString(text, font, New SizeF(r.Width, r.Height), fmt)
                g.DrawString(text, font, Brushes.Black, New RectangleF(r.X, r.Y, r.Width, size.Height), fmt)
                Return size.Height
            End Using
        End Function

    End Class

End Namespace
