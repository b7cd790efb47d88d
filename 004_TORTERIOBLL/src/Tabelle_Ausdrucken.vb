' Prints a DataGridView through the DGVPrinter helper, with page settings taken from the public
' fields and properties of this class. Callers set the title, subtitle, logo options, header
' switches and column widths first, then call Ausdrucken. That method copies each setting onto a
' fresh printer object for that call. When the report format is on, it also loads a logo bitmap
' from the HeaderImages folder under the plug-in data path and adds a footer.
Imports System.Drawing
Imports System.Windows.Forms
Public Class Tabelle_Ausdrucken
    Public m_Titel As String
    Public m_SubTitel As String
    Public m_TORTERIOReportFormat As Boolean = True
    Public m_LogoRight As Boolean = True
    Public m_PrintHeader As Boolean = True
    Public m_PrintColumnHeader As Boolean = True
    ''' <summary>
    ''' Default sizing mode; it is handed to the printer unchanged as its ColumnWidth setting.
    ''' </summary>
    Public m_SpaltenGroesseAnpassen As DGVPrinterHelper.DGVPrinter.ColumnWidthSetting = DGVPrinterHelper.DGVPrinter.ColumnWidthSetting.CellWidth
    Public m_UseLogoRight As Boolean = True
    ''' <summary>
    ''' Per-column widths keyed by column name; the SpaltenBreiten setter replaces this instance
    ''' rather than copying entries into it.
    ''' </summary>
    Public m_ColumnWidth As New Dictionary(Of String, Double)
    Public Property Titel As String
        Get
            Return m_Titel
        End Get
        Set(value As String)
            m_Titel = value
        End Set
    End Property
    ''' <summary>
    ''' Untertitel unter dem Titel
    ''' </summary>
    ''' <remarks>VWEB-1825 Titel und Untertitel auf Front- und Rückseite einer Tagesübersicht</remarks>
    Public Property SubTitel As String
        Get
            Return m_SubTitel
        End Get
        Set(value As String)
            m_SubTitel = value
        End Set
    End Property
    Public Property TORTERIO_ReportFormat As Boolean
        Get
            Return m_TORTERIOReportFormat
        End Get
        Set(value As Boolean)
            m_TORTERIOReportFormat = value
        End Set
    End Property
    Public Property ShowLogoRight As Boolean
        Get
            Return m_LogoRight
        End Get
        Set(value As Boolean)
            m_LogoRight = value
        End Set
    End Property
    ''' <summary>
    ''' Gibt an, ob das rechte (Standard) oder das linke Logo verwendet wird
    ''' </summary>
    Public Property UseLogoRight As Boolean
        Get
            Return m_UseLogoRight
        End Get
        Set(value As Boolean)
            m_UseLogoRight = value
        End Set
    End Property
    Public Property PrintHeader As Boolean
        Get
            Return m_PrintHeader
        End Get
        Set(value As Boolean)
            m_PrintHeader = value
        End Set
    End Property
    Public Property PrintColumnHeader As Boolean
        Get
            Return m_PrintColumnHeader
        End Get
        Set(value As Boolean)
            m_PrintColumnHeader = value
        End Set
    End Property
    Public Property SpaltenGroesseAnpassen As DGVPrinterHelper.DGVPrinter.ColumnWidthSetting
        Get
            Return m_SpaltenGroesseAnpassen
        End Get
        Set(value As DGVPrinterHelper.DGVPrinter.ColumnWidthSetting)
            m_SpaltenGroesseAnpassen = value
        End Set
    End Property
    ''' <summary>
    ''' Spaltenbreiten der definierten Spalte. Key = Spaltenname; Value = Breite in Pixel.
    ''' </summary>
    Public Property SpaltenBreiten As Dictionary(Of String, Double)
        Get
            Return m_ColumnWidth
        End Get
        Set(value As Dictionary(Of String, Double))
            m_ColumnWidth = value
        End Set
    End Property
    ''' <summary>
    ''' Builds a new printer on each call, so nothing from an earlier print carries over; all
    ''' properties are read at call time.
    ''' </summary>
    Public Sub Ausdrucken(dgv As DataGridView)
        Dim printer As New DGVPrinterHelper.DGVPrinter
        printer.Title = Titel
        ' With VB string comparison, Nothing counts as equal to String.Empty, so an unset subtitle
        ' is skipped as well.
        If SubTitel <> String.Empty Then printer.SubTitle = SubTitel

        'Format der Seite ermitteln
        Dim height As Integer = printer.PageSettings.PaperSize.Height 'in Hundredths of an Inch
        Dim width As Integer = printer.PageSettings.PaperSize.Width 'in Hundredth of an Inch

        'Die Funktion PrintDataGridView zentriert alle Texte. Mit den
        'beiden folgenden Befehlen wird das unterbunden
        printer.SubTitleFormatFlags = StringFormatFlags.LineLimit Or StringFormatFlags.NoClip
        printer.CellFormatFlags = StringFormatFlags.LineLimit Or StringFormatFlags.NoClip

        ' UseLogoRight chooses which logo file is loaded, while ShowLogoRight only chooses where
        ' the image is placed on the page.
        If TORTERIO_ReportFormat Then
            Dim logoName As String = ""
            Dim logo As New DGVPrinterHelper.DGVPrinter.ImbeddedImage
            logo.ImageLocation = DGVPrinterHelper.DGVPrinter.Location.Absolute
            Dim imgPath = IO.Path.Combine(PlugInLib.PlugInManager.AppDataPath, "HeaderImages")
            If IO.Directory.Exists(imgPath) Then
                ' File names are lowercased before matching, so LogoRight.PNG also matches; the
                ' pattern needs exactly three extension characters, so a name like logoright.jpeg
                ' is not picked up.
                Dim imgs = IO.Directory.GetFiles(imgPath, "logo*.*")
                ' If several files match the chosen side, the last one returned by GetFiles wins.
                For Each img In imgs
                    Dim fileName = IO.Path.GetFileName(img)
                    If fileName.ToLower Like "logoleft.???" AndAlso UseLogoRight = False Then
                        logoName = img
                    ElseIf fileName.ToLower Like "logoright.???" AndAlso UseLogoRight = True Then
                        logoName = img
                    End If
                Next
            End If
            Dim logoBMP As New Bitmap(IO.Path.Combine(imgPath, logoName))
            logo.theImage = logoBMP
            If ShowLogoRight Then
                ' Right-aligns the logo with a 10-unit margin, e.g. a page 827 wide and a 200-wide
                ' bitmap gives ImageX = 827 - 200 - 10 = 617.
                logo.ImageX = width - logoBMP.Width - 10
                logo.ImageY = 10
            Else
                logo.ImageX = 10
                logo.ImageY = 10
            End If
            printer.ImbeddedImageList.Add(logo)
            printer.PageNumbers = True
            printer.PageNumberInHeader = False
            printer.HeaderCellAlignment = StringAlignment.Near
            ' Day and month are not zero-padded, so day 5 of month 3 yields "5.3." followed by the
            ' year.
            printer.Footer = Now.Day.ToString & "." & Now.Month.ToString & "." & Now.Year.ToString
            Dim ft As New Font("Tahoma", 10, FontStyle.Regular)
            printer.FooterFont = ft
            printer.PageText = "Seite "
            printer.PartText = "Teil "
            printer.FooterSpacing = 15
            printer.FooterAlignment = StringAlignment.Near
        End If

        Dim font As New Font("Tahoma", 15, FontStyle.Regular)
        printer.TitleFont = font

        'Kopfdaten an/ausdrucken
        printer.PrintHeader = PrintHeader
        printer.PrintColumnHeaders = PrintColumnHeader

        'Spaltenbreiten bestimmen
        printer.ColumnWidth = SpaltenGroesseAnpassen
        ' Widths are converted from Double to Single because the printer's ColumnWidths collection
        ' takes Single values; column names with no entry keep the sizing mode set above.
        If m_ColumnWidth.Count > 0 Then
            For Each entry In m_ColumnWidth
                printer.ColumnWidths.Add(entry.Key, CSng(entry.Value))
            Next
        End If
        printer.PrintDataGridView(dgv)
    End Sub
End Class
