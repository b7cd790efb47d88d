' Draws enhanced metafiles onto a Graphics in one of three ways. It can replay a file, or a grid
' of tile files, through GDI with a callback that drops one rectangle record. It can write a copy
' without rectangle records and play that copy. Or it can parse the records itself and redraw
' polygons, polylines, text and bitmaps with GDI+. In the parsing path, ReadMetaFile fills
' m_Records, then EnumerateMetaRecords walks them in file order; create, select and delete records
' update the object table and the current pen, brush and font that later drawing records use, and
' m_Graphics must be set before that walk, which DrawMetafile2 does.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Text.Encoding

Public Class MetaFileDrawing
    ''' <summary>
    ''' Size of the type and size fields that open each EMF record; offsets stored inside a record
    ''' count from its start, so subtracting this turns them into indexes of the payload arrays the
    ''' parsers receive.
    ''' </summary>
    Private Const hOffset As Byte = 8
    Private m_Graphics As Graphics
    Private m_FillMode As Drawing2D.FillMode
    Private m_Matrix As New Drawing2D.Matrix
    Private m_Brush As Brush
    Private m_Pen As Pen
    'aktuellen Font setzen
    Private m_Font As EmfFont
    ''' <summary>
    ''' Object-table indexes of the current brush, pen and font; DeleteObject compares a deleted
    ''' index against these to clear the matching current object, and -1 marks that no table object
    ''' is selected.
    ''' </summary>
    Private m_SelectedBrushId As Integer
    Private m_SelectedPenId As Integer
    Private m_SelectedFontId As Integer

    ''' <summary>
    ''' Maps record handle indexes to the Pen, SolidBrush or EmfFont built from create records; the
    ''' first object stored for an index stays until a delete record removes it.
    ''' </summary>
    Private m_ObjectTable As New Dictionary(Of Integer, Object)
    ''' <summary>
    ''' Records of the last file read by ReadMetaFile, in file order; each ReadMetaFile call
    ''' replaces the list.
    ''' </summary>
    Private m_Records As New List(Of EmfRecord)

    ''' <summary>
    ''' Collects each record type EnumerateMetaRecords has no case for, once per type.
    ''' </summary>
    Private m_RecordTypes As New Dictionary(Of Imaging.EmfPlusRecordType, Integer)

    <DllImport("gdi32.dll", EntryPoint:="GetEnhMetaFile")>
    Private Shared Function GetEnhMetaFile(ByVal lpszMetaFile As String) As IntPtr
    End Function

    <DllImport("gdi32.dll", EntryPoint:="DeleteEnhMetaFile")>
    Private Shared Function DeleteEnhMetaFile(ByVal hemf As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' When drawTiles is above 1, draws every file in the directory of metaFilePath whose
    ''' lowercased name matches *_?_?.emf as one cell of a drawTiles-by-drawTiles grid over rect,
    ''' taking the row and column from the two single characters; otherwise plays metaFilePath alone
    ''' into rect. Both routes go through EnumMetafileNative.
    ''' </summary>
    Public Sub DrawMetafile(ByVal g As Graphics, ByVal rect As RectangleF, paperSize As SizeF, metaFilePath As String, drawGDI As Boolean, Optional drawTiles As Integer = 0)
        Dim testDraw = True
        If drawTiles > 1 Then
            ' GetFiles gives no set order, but each tile's position depends only on its name, so
            ' order only decides which tile paints last where tiles overlap.
            Dim files = Directory.GetFiles(Path.GetDirectoryName(metaFilePath))
            ' Example: rect 900 wide and drawTiles 3 give cells 300 wide.
            Dim tileWidth As Double = (rect.Right - rect.Left) / drawTiles
            Dim tileHeight As Double = (rect.Bottom - rect.Top) / drawTiles

            Dim tileOverlapHor As Double = 0 'So läuft´s wenn tileOverlap hor und vert auf 0 gesetzt wird.
            Dim tileOverlapVert As Double = 0 'So läuft´s wenn tileOverlap hor und vert auf 0 gesetzt wird.

            'und dann halt hier alles drawen
            For Each f In files
                ' Like with ? accepts any single character, so a name such as plan_a_b.emf also
                ' matches, and converting its row and column to Integer below then throws.
                If f.ToLower Like "*_?_?.emf" Then
                    Dim paperWidth As Double
                    Dim paperHeight As Double
                    If testDraw Then
                        testDraw = False
                        Dim mtf As New Imaging.Metafile(f)
                        paperWidth = mtf.Width / mtf.HorizontalResolution * 10
                        paperHeight = mtf.Height / mtf.VerticalResolution * 10
                        mtf.Dispose()
                        mtf = Nothing
                    End If
                    ' For plan_1_2.emf the last three characters are 1_2, giving row 1 and column
                    ' 2.
                    Dim tiles = Microsoft.VisualBasic.Right(Path.GetFileNameWithoutExtension(f), 3)

                    Dim row As Integer = Microsoft.VisualBasic.Left(tiles, 1)
                    Dim column As Integer = Microsoft.VisualBasic.Right(tiles, 1)

                    Dim tilePrintRect As New RectangleF
                    ' With both overlaps at 0 the subtracted terms vanish: column 2 in 300-wide
                    ' cells starting at left 50 gives X = 650.
                    tilePrintRect.X = rect.Left + tileWidth * column - (tileOverlapHor / drawTiles * column)
                    tilePrintRect.Y = rect.Top + tileHeight * row - (tileOverlapVert / 1 * row)

                    ' Each tile is drawn 1.137 times the cell size, so it reaches past its own
                    ' cell into the next row and column.
                    tilePrintRect.Width = tileWidth * 1.137
                    tilePrintRect.Height = tileHeight * 1.137
                    EnumMetafileNative(f, tilePrintRect, g)
                End If
            Next
        Else
            EnumMetafileNative(metaFilePath, rect, g)
        End If

    End Sub

    ''' <summary>
    ''' Replays a metafile through GDI into rect, passing the records to PlayEnhMetaFileRecord
    ''' through NativeEnumMetafileCallback, which leaves out the first EMR_RECTANGLE.
    ''' </summary>
    Private Sub EnumMetafileNative(metaFile As String, rect As RectangleF, g As Graphics)
        ' Load an enhanced Windows Metafile (emf) and draw it
        ' at a specified position.
        ' Load the metafile and get its handle.
        Dim mf As IntPtr = GetEnhMetaFile(metaFile)

        Dim emfRect As Win32.RECT
        ' rect is scaled by DpiX / 100, treating it as hundredths of an inch: Left 150 at 600 dpi
        ' gives 900 device units.
        emfRect.Left = rect.Left * (g.DpiX / 100)
        emfRect.Top = rect.Top * (g.DpiX / 100)
        emfRect.Right = rect.Right * (g.DpiX / 100)
        emfRect.Bottom = rect.Bottom * (g.DpiX / 100)

        ' Play the metafile to the device context.
        Dim pic_hdc As IntPtr = g.GetHdc()
        ' The delegate routes every record to the shared callback; g stays locked to its HDC until
        ' ReleaseHdc below, so no GDI+ drawing on g may happen in between.
        Dim target As Win32.EnhMetaFileProc = New Win32.EnhMetaFileProc(AddressOf NativeEnumMetafileCallback)

        Dim rectPtr As IntPtr
        ' EnumEnhMetaFile takes the destination rectangle as a pointer, so the RECT is copied into
        ' unmanaged memory, which is freed as soon as the enumeration returns.
        rectPtr = Marshal.AllocHGlobal(Marshal.SizeOf(emfRect))
        Marshal.StructureToPtr(emfRect, rectPtr, True)

        ' Reset before each enumeration so that one rectangle is skipped per file; the flag is
        ' Shared, so two enumerations must not run at the same time.
        m_FirstRect = True
        Win32.GDI.EnumEnhMetaFile(pic_hdc, mf, target, IntPtr.Zero, rectPtr)

        Dim lsterror = Marshal.GetLastWin32Error

        Marshal.FreeHGlobal(rectPtr)

        ' Release the device context.
        g.ReleaseHdc(pic_hdc)

        ' Delete the metafile handle.
        DeleteEnhMetaFile(mf)
    End Sub
    Private Shared m_FirstRect As Boolean
    ''' <summary>
    ''' Called by GDI once per record. Every type &amp;H2B record after the first, and every record
    ''' of another type, is played unchanged. Returning 1 tells GDI to go on with the next record.
    ''' </summary>
    Public Shared Function NativeEnumMetafileCallback(ByVal hdc As IntPtr, ByVal lpht As IntPtr, <[In]> ByRef lpmr As Win32.ENHMETARECORD, ByVal hHandles As Integer, ByVal data As IntPtr) As Integer
        If (lpmr.iType = &H2B) AndAlso (m_FirstRect) Then
            'Skip the first  EMR_RECTANGLE record
            m_FirstRect = False

        Else
            Win32.GDI.PlayEnhMetaFileRecord(hdc, lpht, lpmr, hHandles)
        End If

        Return 1
    End Function

    ''' <summary>
    ''' Reads the records first in both modes. With drawGDI, it writes the file without any
    ''' EmfRectangle record, not just the first, into tempwRect.emf beside the source and plays that
    ''' copy through GDI; otherwise it redraws the records with GDI+ inside rect.
    ''' </summary>
    Public Sub DrawMetafile2(ByVal g As Graphics, ByVal rect As RectangleF, paperSize As SizeF, metaFilePath As String, drawGDI As Boolean)
        ReadMetaFile(metaFilePath, drawGDI)

        If drawGDI Then
            Dim fileName = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(metaFilePath), "tempwRect.emf")

            ' An existing temporary file is removed so OpenOrCreate starts empty instead of
            ' overwriting only a prefix of older, longer content.
            If File.Exists(fileName) Then
                File.Delete(fileName)
            End If
            Using emfFile As New FileStream(fileName, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                For Each record In m_Records
                    If Not record.RecordType = EmfPlusRecordType.EmfRectangle Then
                        emfFile.Write(record.BufferAll, 0, record.BufferAll.Length)
                    End If
                Next
            End Using

            Dim drawRec As New Drawing.Rectangle(rect.X,
                                                         rect.Y,
                                                         rect.Width + 1,
                                                         rect.Height + 1)

            ' The handle is opened after the Using block has closed the stream, so GDI reads the
            ' finished file.
            Dim mf As IntPtr = GetEnhMetaFile(fileName)
            ' Get the metafile's header.
            Dim mf_header As Win32.ENHMETAHEADER = GetMetaHeader(mf)

            ' Draw the metafile.
            Dim g_hdc As IntPtr = g.GetHdc()
            Dim dst_rect As Win32.RECT
            dst_rect.Left = 0
            dst_rect.Top = 0

            ' Plays into a rectangle at the origin sized by the header's szlDevice, independent of
            ' rect.
            dst_rect.Right = mf_header.szlDevice.cx
            dst_rect.Bottom = mf_header.szlDevice.cy
            Win32.GDI.PlayEnhMetaFile(g_hdc, mf, dst_rect)
            g.ReleaseHdc(g_hdc)
            DeleteEnhMetaFile(mf)

        Else

            'MapTransfrm berechnen
            m_Graphics = g
            ' The original transform is cloned so it can be restored after drawing, undoing the
            ' scale and translation applied below.
            Dim mapTransform = g.Transform.Clone

            ' Zoom maps metafile units to the target: DpiX 100, rect 800 wide and paper 400 wide
            ' give 2.
            Dim mapZoom As Double = 100 / g.DpiX * (rect.Width / paperSize.Width)
            Dim mapZoomY As Double = 100 / g.DpiY * (rect.Height / paperSize.Height)

            m_Graphics.ScaleTransform(CSng(mapZoom), CSng(mapZoomY))
            ' ScaleTransform prepends, so this translation is in scaled units; dividing by the
            ' zoom puts the origin at rect.X: 100 / 2 = 50 units, scaled back to 100.
            m_Graphics.TranslateTransform(CSng(rect.X / mapZoom), CSng(rect.Y / mapZoomY))


            m_Graphics.SmoothingMode = Drawing2D.SmoothingMode.None
            m_Graphics.InterpolationMode = Drawing2D.InterpolationMode.Default

            'und dann halt hier alles drawen
            EnumerateMetaRecords()


            g.Transform = mapTransform

        End If
    End Sub
    ''' <summary>
    ''' Requests 100 bytes of the header into the managed structure; the caller uses only szlDevice
    ''' from it.
    ''' </summary>
    Private Function GetMetaHeader(ByVal handle As IntPtr) As Win32.ENHMETAHEADER
        Dim meta_header As New Win32.ENHMETAHEADER
        Win32.GDI.GetEnhMetaFileHeader(handle, 100, meta_header)
        Return meta_header
    End Function

    ''' <summary>
    ''' Walks the file record by record. Each record starts with a 32-bit type and a 32-bit size
    ''' that counts the whole record, and the next record begins size bytes later; for example, a
    ''' first record of size 108 puts the next one at offset 108.
    ''' </summary>
    Private Sub ReadMetaFile(ByVal metaFilePath As String, createExtendedBuffer As Boolean)

        Using fstr As New FileStream(metaFilePath, FileMode.Open, FileAccess.Read)

            m_Records = New List(Of EmfRecord)

            Dim intOffset = 0


            Do
                Dim dwType = EmfRecord.GetInt32(fstr, intOffset)
                Dim dwSize = EmfRecord.GetInt32(fstr, intOffset + 4)
                Dim buffer As Byte() = Nothing
                Dim bufferSize As Byte() = Nothing

                ' Stops on a negative size or one that runs past the end of the file, so no
                ' partial record is read.
                If dwSize < 0 OrElse dwSize > fstr.Length - intOffset Then
                    Exit Do
                End If


                    bufferSize = New Byte(dwSize - 1) {}
                    ' The stream is moved back to the record start, so the whole record, header
                    ' included, is read.
                    fstr.Position = intOffset
                    fstr.Read(bufferSize, 0, dwSize)

                m_Records.Add(New EmfRecord(DirectCast(dwType, Integer), buffer, bufferSize, intOffset))
                bufferSize = Nothing

                ' A zero size would never advance the offset, so reading ends there instead of
                ' looping forever.
                If dwSize = 0 Then
                    Exit Sub
                Else
                    intOffset += dwSize
                End If
            Loop While intOffset < fstr.Length

        End Using

    End Sub

    ''' <summary>
    ''' Dispatches records in file order. Create, select and delete records only change state, and
    ''' each drawing case uses the pen, brush and font current at that point, so the order of
    ''' records decides the result.
    ''' </summary>
    Private Sub EnumerateMetaRecords()
        Dim dwType As Imaging.EmfPlusRecordType
        For Each record In m_Records
            dwType = record.RecordType

            Select Case dwType
                Case EmfPlusRecordType.EmfSetPolyFillMode
                    m_FillMode = GetPolyFillMode(record.Buffer)
                Case EmfPlusRecordType.EmfDeleteObject
                    DeleteObject(record.Buffer)
                Case EmfPlusRecordType.EmfSelectObject
                    SelectObject(record.Buffer)
                Case EmfPlusRecordType.EmfCreateBrushIndirect ' 39
                    GetBrush(record.Buffer)
                Case EmfPlusRecordType.EmfExtCreatePen ' 95
                    GetPenEx(record.Buffer)
                Case EmfPlusRecordType.EmfCreatePen '  38
                    GetPen(record.Buffer)
                Case EmfPlusRecordType.EmfModifyWorldTransform
                Case EmfPlusRecordType.EmfExtCreateFontIndirect ' 82
                    GetFont(record)

                    '+++ Schreibbefehle 
                Case EmfPlusRecordType.EmfPolygon16 '86,
                    ' Filled when a brush is selected, otherwise outlined with the pen; with
                    ' neither, nothing is drawn.
                    Dim mPoints = GetPointsPoly(record.Buffer, m_Matrix)
                    If m_Brush IsNot Nothing Then
                        m_Graphics.FillPolygon(m_Brush, mPoints, FillMode.Winding)
                    Else
                        If m_Pen IsNot Nothing Then
                            m_Graphics.DrawLines(m_Pen, mPoints)
                        End If

                    End If
                ' Each polyline in the record is drawn separately with the current pen, and
                ' nothing is drawn without one.
                Case EmfPlusRecordType.EmfPolyPolyline16 ' 90
                    If m_Pen IsNot Nothing Then
                        Dim mListPoints = GetPointsPolyPoly(record.Buffer, m_Matrix)
                        For Each element In mListPoints
                            m_Graphics.DrawLines(m_Pen, element)
                        Next
                    End If
                Case EmfPlusRecordType.EmfSetDIBitsToDevice ' 80
                    DrawBitMap(record.Buffer)

                Case EmfPlusRecordType.EmfExtTextOutW ' 84
                    DrawTextOutW(record.Buffer)

                Case EmfPlusRecordType.EmfSetTextAlign ' 22 
                    GetTextAlign(record.Buffer)
                Case Else
                    ' Unhandled types are only noted here; they do not change the drawing.
                    If Not m_RecordTypes.ContainsKey(record.RecordType) Then
                        m_RecordTypes.Add(record.RecordType, 0)
                    End If
            End Select
        Next record
    End Sub

    ''' <summary>
    ''' The first payload byte holds the mode: 1 gives Alternate, any other value gives Winding.
    ''' </summary>
    Private Function GetPolyFillMode(ByVal data() As Byte) As FillMode
        If data(0) = 1 Then
            Return FillMode.Alternate
        Else
            Return FillMode.Winding
        End If

    End Function
    ''' <summary>
    ''' Reads the handle index at 0, the width at 24 and the color at 32 as red, green and blue
    ''' bytes. The pen is stored under that index unless the index is already taken, in which case
    ''' the earlier object stays.
    ''' </summary>
    Private Function GetPenEx(ByVal data() As Byte) As Pen
        Dim ihPen = EmfRecord.GetInt32(data, 0)
        Dim Unknown As UInt32 = EmfRecord.GetUInt32(data, 20)
        Dim Specific As UInt32 = EmfRecord.GetUInt32(data, 24)
        Dim Unknown2 As UInt32 = EmfRecord.GetUInt32(data, 28)
        Dim penColor As Color
        penColor = Color.FromArgb(data(32), data(33), data(34))

        Dim Other As UInt32 = EmfRecord.GetUInt32(data, 36)

        Dim pen = New Pen(penColor, Specific)

        If Not m_ObjectTable.ContainsKey(ihPen) Then
            m_ObjectTable.Add(ihPen, pen)
        End If
        Return pen
    End Function
    ''' <summary>
    ''' Works like GetPenEx for the plain pen record: index at 0, width from the x value at 8, color
    ''' at 16.
    ''' </summary>
    Private Function GetPen(ByVal data() As Byte) As Pen
        Dim ihPen = EmfRecord.GetInt32(data, 0)
        Dim Unknown As UInt32 = EmfRecord.GetUInt32(data, 4)
        Dim Specific As UInt32 = EmfRecord.GetUInt32(data, 8)
        Dim penColor As Color
        penColor = Color.FromArgb(data(16), data(17), data(18))

        Dim pen = New Pen(penColor, Specific)

        If Not m_ObjectTable.ContainsKey(ihPen) Then
            m_ObjectTable.Add(ihPen, pen)
        End If
        Return pen
    End Function

    ''' <summary>
    ''' Builds a SolidBrush from the color at 8, read as red, green and blue, and stores it under
    ''' the index at 0 with the same first-stored-wins rule.
    ''' </summary>
    Private Function GetBrush(ByVal data() As Byte) As Brush
        ',ihBrush,Color
        Dim ihBrush = EmfRecord.GetInt32(data, 0)
        Dim brushColor As Color
        brushColor = Color.FromArgb(data(8), data(9), data(10))

        Dim brush = New Drawing.SolidBrush(brushColor)

        If Not m_ObjectTable.ContainsKey(ihBrush) Then
            m_ObjectTable.Add(ihBrush, brush)
        End If
        Return brush
    End Function


    ''' <summary>
    ''' EmfFont parses the record; the font is stored under its own ihFont index, with the same
    ''' first-stored-wins rule as pens and brushes.
    ''' </summary>
    Private Sub GetFont(ByVal record As EmfRecord)
        '82
        Dim emrFont = New EmfFont(record.RecordType, record.Buffer, 0)
        If Not m_ObjectTable.ContainsKey(emrFont.ihFont) Then
            m_ObjectTable.Add(emrFont.ihFont, emrFont)
        End If
    End Sub
    ''' <summary>
    ''' The payload holds the 16-byte bounds, then the graphics mode, x scale and y scale, so the
    ''' text structure starts at 28 and is copied out for DrawEmrString.
    ''' </summary>
    Private Sub DrawTextOutW(ByVal data() As Byte)
#Region "Pseudocode loaded : EmrExtTextOutW"
        'typedef struct tagEMREXTTEXTOUTA {
        '  EMR      emr;
        '  EMREXTTEXTOUT ; emrtext 
        '} EMREXTTEXTOUTA, EMREXTTEXTOUTW, In PEMREXTTEXTOUTA, PEMREXTTEXTOUTW
#End Region
        Dim nGraphicsMode As UInteger = EmfRecord.GetInt32(data, 16)      ''NT: Graphics mode (allows other pages to control display 
        Dim exScale As Single = BitConverter.ToSingle(data, 20) ''NT: X scale (how much of the extent you actually use)
        Dim eyScale As Single = BitConverter.ToSingle(data, 24)      ''NT: Y scale (how much of the extent you actually use)
        ' New Byte(n) makes n + 1 elements, so this array holds exactly the data.Length - 28 bytes
        ' copied below.
        Dim arrayPart = New Byte(data.Length - (28 + 1)) {}
        System.Array.Copy(data, 28, arrayPart, 0, data.Length - 28)

        DrawEmrString(arrayPart, exScale, eyScale, nGraphicsMode)
    End Sub
    Private Sub DrawEmrString(ByVal data() As Byte, exScale As Single, eyScale As Single, graphicsMode As UInteger)
#Region "Pseudocode loaded : EmrText"
        'typedef struct tagEMRTEXT {
        '  POINTL  ptlReference;
        '  DWORD   nChars;
        '  DWORD   offString;
        '  DWORD   fOptions;
        '  RECTL   rcl;
        '  DWORD   offDx;
        '} EMRTEXT, PEMREXTRTEXT
#End Region
        Dim ptlReference As PointF
        ptlReference.X = EmfRecord.GetInt32(data, 0)      ''NT: Starting point for the output
        ptlReference.Y = EmfRecord.GetInt32(data, 4)      ''NT: Starting point for the output
        Dim nChars As UInteger = EmfRecord.GetInt32(data, 8)        ''NT: Number of glyphs in the output string
        Dim offString As UInteger = EmfRecord.GetInt32(data, 12)        ''NT: Offset to the output string (from the beginning of the EMR_EXT[W]TEXTOUT record 

        ' offString counts from the record start, so 28 + hOffset (36) is subtracted to index
        ' arrayPart. Offsets before that point, or strings running past the end, are skipped, and
        ' Long arithmetic keeps large values from overflowing. Example: offString 76 with 5
        ' characters reads 10 UTF-16 bytes from index 40.
        If offString < (28 + hOffset) OrElse CLng(offString) - (28 + hOffset) + CLng(nChars) * 2 > data.Length Then
            Return
        End If

        Dim cs As String = System.Text.Encoding.GetEncoding("UTF-16LE").GetString(data, offString - (28 + hOffset), nChars * 2)

        ' No text is drawn unless a font is selected.
        If m_Font IsNot Nothing Then
            Dim f = m_Font.GetFont(m_Font.EMSize)
            Dim charactersFitted As Integer = 0
            Dim linesFilled As Integer = -1
            ' Measures the string at the font's EM size in an unbounded layout with typographic
            ' spacing, as the base for the scaling below.
            Dim fSize = m_Graphics.MeasureString(cs, f, New SizeF(Single.MaxValue, Single.MaxValue), StringFormat.GenericTypographic, charactersFitted, linesFilled)


            ' Both sides are scaled by exScale / 10, so the box keeps the measured proportions.
            Dim sizeScale = New SizeF(fSize.Width * (exScale / 10), fSize.Height * (exScale / 10))


            Dim rect = New RectangleF(ptlReference.X, ptlReference.Y, sizeScale.Width, sizeScale.Height)
            ' rect.Width is fSize.Width times exScale / 10, so this reduces to m_Font.Size *
            ' exScale / 10: Size 12 with exScale 2 gives 2.4.
            Dim fontSize = rect.Width / fSize.Width * m_Font.Size

            Dim f2 = m_Font.GetFont(fontSize)


            ' Ascent and descent in design units give the share of the box that lies below the
            ' baseline.
            Dim cellHeightOriginal = f2.FontFamily.GetCellAscent(f2.Style)
            Dim cellDec = f2.FontFamily.GetCellDescent(f2.Style)
            Dim cellHeight = cellHeightOriginal + cellDec


            ' Moves the box up so the reference point becomes the baseline: height 100 with ascent
            ' 80 and descent 20 gives top = Y - 100 + 20 = Y - 80.
            rect.Y = rect.Y - rect.Height + (rect.Height / cellHeight) * cellDec

            m_Graphics.DrawRectangle(Pens.Red, rect.X, rect.Y, rect.Width, rect.Height)

            ' Text needs a brush; without one it is skipped.
            If m_Brush IsNot Nothing Then
                Dim oldTrans As Drawing.Drawing2D.Matrix = Nothing
                ' A non-zero orientation rotates the drawing by its negative around the box's
                ' top-left corner, and the cloned transform is put back after drawing.
                If m_Font.Orientation <> 0 Then
                    oldTrans = m_Graphics.Transform.Clone
                    Dim trans = m_Graphics.Transform.Clone
                    trans.RotateAt(-m_Font.Orientation, New PointF(rect.X, rect.Y))
                    m_Graphics.Transform = trans
                End If
                m_Graphics.DrawString(cs, f2, m_Brush, rect.X, rect.Y, StringFormat.GenericTypographic)
                m_Graphics.DrawString("xxxx", New Font("Arial", 120), Brushes.Green, ptlReference)
                m_Graphics.DrawString("xxxx", f2, Brushes.Yellow, rect.X, rect.Y, StringFormat.GenericTypographic)
                If m_Font.Orientation <> 0 Then
                    m_Graphics.Transform = oldTrans
                End If
            End If


        End If
    End Sub

    Private Sub GetTextAlign(ByVal data() As Byte)
        'TextAlign
        Dim test = Hex(EmfRecord.GetUInt32(data, 0))
    End Sub
    ''' <summary>
    ''' Reads 16-bit x,y pairs from offset 20, after the 16-byte bounds and the count, and maps each
    ''' one through ma as x' = m11*x + m21*y + dx, y' = m12*x + m22*y + dy. Example: m11 = m22 = 2
    ''' and dx = 10 turn (3,4) into (16,8).
    ''' </summary>
    Private Function GetPointsPoly(ByVal data() As Byte, ByVal ma As Drawing2D.Matrix) As PointF()
        Dim dwPointCount As Byte = data(16) + (data(17) << (8 And &H7)) + (data(17) << (16 And &H7)) + (data(17) << (24 And &H7))

        Dim mListPoints(dwPointCount - 1) As PointF
        Dim iOffset = 20

        For x As Integer = 0 To dwPointCount * 4 - 1 Step 4

            Dim st As Single = EmfRecord.GetInt16(data, iOffset + x)
            Dim sl As Single = EmfRecord.GetInt16(data, iOffset + x + 2)
            Dim p As PointF
            If ma Is Nothing Then
                p.X = st
                p.Y = sl
            Else
                p.X = (ma.Elements(0) * st) + (ma.Elements(2) * sl) + ma.Elements(4)
                p.Y = (ma.Elements(1) * st) + (ma.Elements(3) * sl) + ma.Elements(5)
            End If
            ' x steps by 4, so x / 4 is the point index.
            mListPoints(x / 4) = p
        Next
        Return mListPoints
    End Function
    ''' <summary>
    ''' Layout: bounds, polyline count at 16, total point count at 20, one 32-bit count per polyline
    ''' from 24, then all points. Example: counts 3 and 2 sit at 24 and 28, so the points start at
    ''' 32 and the second polyline begins 12 bytes later, at 44.
    ''' </summary>
    Private Function GetPointsPolyPoly(ByVal data() As Byte, ByVal ma As Drawing2D.Matrix) As List(Of PointF())
        Dim mListPoints = New List(Of PointF())

        Dim dwPointNumCount As UInt32 = EmfRecord.GetUInt32(data, 16)
        Dim dwPointCount As UInt32 = EmfRecord.GetUInt32(data, 20)
        Dim iOffset2 = 24


        Dim iOffsetPoints = 24 + 4 * dwPointNumCount

        ' If the count table alone runs past the data, no polylines are returned.
        If iOffsetPoints > data.Length Then
            Return mListPoints
        End If

        For x1 = 0 To dwPointNumCount - 1

            Dim dwTemp As UInt32 = EmfRecord.GetUInt32(data, iOffset2 + (x1 * 4))

            ' Stops before a polyline whose points would run past the data, keeping the polylines
            ' already read.
            If iOffsetPoints + 4L * dwTemp > data.Length Then
                Exit For
            End If

            Dim mPoints(dwTemp - 1) As PointF


            For x2 = 0 To dwTemp - 1

                Dim st As Single = EmfRecord.GetInt16(data, iOffsetPoints + x2 * 4)
                Dim sl As Single = EmfRecord.GetInt16(data, iOffsetPoints + x2 * 4 + 2)
                Dim p As PointF
                If ma Is Nothing Then
                    p.X = st
                    p.Y = sl
                Else
                    p.X = (ma.Elements(0) * st) + (ma.Elements(2) * sl) + ma.Elements(4)
                    p.Y = (ma.Elements(1) * st) + (ma.Elements(3) * sl) + ma.Elements(5)
                End If
                mPoints(x2) = p
            Next
            mListPoints.Add(mPoints)
            iOffsetPoints += dwTemp * 4

        Next

        Return mListPoints
    End Function


    Private Function GetWorldTransform(ByVal data() As Byte, ByVal oldma As Drawing2D.Matrix) As Drawing2D.Matrix
#Region "Pseudocode loaded : EmrModifyWorldTransform"
        'EMRMODIFYWORLDTRANSFORM Structure
        'typedef struct tagXFORM {
        '  FLOAT eM11;
        '  FLOAT eM12;
        '  FLOAT eM21;
        '  FLOAT eM22;
        '  FLOAT eDx;
        '  FLOAT eDy;
        '} XFORM, *PXFORM;

        'typedef struct tagEMRMODIFYWORLDTRANSFORM  
        '{  
        ' EMR        emr;  
        ' XFORM      xform;  
        ' DWORD      iMode;  
        '} EMRMODIFYWORLDTRANSFORM; 
#End Region


        Dim m11 = System.BitConverter.ToSingle(data, 0)

        Dim m12 = System.BitConverter.ToSingle(data, 4)
        Dim m21 = System.BitConverter.ToSingle(data, 8)

        Dim m22 = System.BitConverter.ToSingle(data, 12)
        Dim dx = System.BitConverter.ToSingle(data, 16)
        Dim dy = System.BitConverter.ToSingle(data, 20)

        Dim ma = New Drawing2D.Matrix(m11, m12, m21, m22, dx, dy)
        ma.Multiply(oldma, Drawing2D.MatrixOrder.Prepend)
        Return ma

    End Function
    ''' <summary>
    ''' Rebuilds the bitmap of a SetDIBitsToDevice record and draws it at xDest, yDest, stretched to
    ''' cxSrc by cySrc under the current transform.
    ''' </summary>
    Private Sub DrawBitMap(ByVal data() As Byte)


        GetRectangleL(data, 0)
        Dim xDest As Int32 = EmfRecord.GetInt32(data, 16) ''NT: Leftmost x-coordinate of the destination rectangle in logical units.
        Dim yDest As Int32 = EmfRecord.GetInt32(data, 20)        ''NT: Uppermost y-coordinate of the destination rectangle in logical units.
        Dim xSrc As Int32 = EmfRecord.GetInt32(data, 24)        ''NT: Leftmost x-coordinate of the source rectangle in logical units.
        Dim ySrc As Int32 = EmfRecord.GetInt32(data, 28)
        Dim cxSrc As Int32 = EmfRecord.GetInt32(data, 32)
        Dim cySrc As Int32 = EmfRecord.GetInt32(data, 36)
        Dim offBmiSrc As UInt32 = EmfRecord.GetUInt32(data, 40)
        Dim cbBmiSrc As UInt32 = EmfRecord.GetUInt32(data, 44)
        Dim offBitsSrc As UInt32 = EmfRecord.GetUInt32(data, 48)
        Dim cbBitsSrc As UInt32 = EmfRecord.GetUInt32(data, 52)
        Dim iUsageSrc As UInt32 = EmfRecord.GetUInt32(data, 56)        ''NT: The source of the DIB color table, the meanings of the values are identical to those of the DIB color table, which are: DIB_PAL_COLORS = 1, DIB_RGB_COLORS = 0
        Dim uStartScan As UInt32 = EmfRecord.GetUInt32(data, 60)        ''NT: First scan line in the array
        Dim cScans As UInt32 = EmfRecord.GetUInt32(data, 64)        ''NT: Number of DIB scan lines contained in the array pointed to by the Bits member of the buffer pointed to by the BmiSrc member.

        ' offBmiSrc counts from the record start; the header must be at least 40 bytes, the size
        ' of a BITMAPINFOHEADER, and must lie wholly inside data.
        If offBmiSrc < hOffset OrElse cbBmiSrc < 40 OrElse CLng(offBmiSrc) - hOffset + cbBmiSrc > data.Length Then
            Return
        End If

        Dim bmiSrc(cbBmiSrc - 1) As Byte
        Array.Copy(data, offBmiSrc - hOffset, bmiSrc, 0, cbBmiSrc)

        Dim bmih_biSize As UInt32 = EmfRecord.GetUInt32(bmiSrc, 0)
        Dim bmih_biWidth As Int32 = EmfRecord.GetInt32(bmiSrc, 4)
        Dim bmih_biHeight As Int32 = EmfRecord.GetInt32(bmiSrc, 8)
        Dim bmih_biPlanes As UInt16 = EmfRecord.GetUInt16(bmiSrc, 12)
        Dim bmih_biBitCount As UInt16 = EmfRecord.GetUInt16(bmiSrc, 14)
        Dim bmih_biCompression As UInt32 = EmfRecord.GetUInt32(bmiSrc, 16)
        Dim bmih_biSizeImage As UInt32 = EmfRecord.GetUInt32(bmiSrc, 20)
        Dim bmih_biXPelsPerMeter As Int32 = EmfRecord.GetInt32(bmiSrc, 24)
        Dim bmih_biYPelsPerMeter As Int32 = EmfRecord.GetInt32(bmiSrc, 28)
        Dim bmih_biClrUsed As UInt32 = EmfRecord.GetUInt32(bmiSrc, 32)
        Dim bmih_biClrImportant As UInt32 = EmfRecord.GetUInt32(bmiSrc, 36)

        ' Math.Abs throws on Int32.MinValue, so such sizes are rejected before the bitmap is
        ' created.
        If bmih_biWidth = Int32.MinValue OrElse bmih_biHeight = Int32.MinValue Then
            Return
        End If
        ' Pixel data is taken as 4 bytes per pixel. The check keeps every scan line to be read
        ' inside data and allows no more lines than the bitmap height.
        If bmih_biWidth > 0 AndAlso cScans > 0 Then
            If cScans > System.Math.Abs(bmih_biHeight) OrElse offBitsSrc < 8 OrElse
               CLng(offBitsSrc) - 8 + CLng(cScans) * bmih_biWidth * 4 > data.Length Then
                Return
            End If
        End If

        Dim newBitMap = New Bitmap(System.Math.Abs(bmih_biWidth), System.Math.Abs(bmih_biHeight))


        For y = 0 To cScans - 1
            For x = 0 To bmih_biWidth - 1
                ' Example: offBitsSrc 100, width 10, y 1 and x 2 give 100 + 40 + 8 - 8 = 140; the
                ' first three bytes there are passed as red, green and blue.
                Dim index = offBitsSrc + (y * bmih_biWidth * 4) + (x * 4) - 8

                Dim pixelColor = Drawing.Color.FromArgb(data(index), data(index + 1), data(index + 2))
                newBitMap.SetPixel(x, y, pixelColor)
            Next
        Next


        m_Graphics.DrawImage(newBitMap, xDest, yDest, cxSrc, cySrc)

    End Sub
    ''' <summary>
    ''' Turns a RECTL of left, top, right and bottom into a Rectangle with width right - left and
    ''' height bottom - top.
    ''' </summary>
    Private Function GetRectangleL(ByVal data() As Byte, ByVal startindex As Integer) As Rectangle
        Dim left = EmfRecord.GetInt32(data, startindex)
        Dim top = EmfRecord.GetInt32(data, startindex + 4)
        Dim right = EmfRecord.GetInt32(data, startindex + 8)
        Dim bottom = EmfRecord.GetInt32(data, startindex + 12)

        Dim rect = New Rectangle(left, top, right - left, bottom - top)
        Return rect
    End Function


    ''' <summary>
    ''' Removes the index from the table; if it was the current brush, pen or font, that object is
    ''' cleared as well, so later drawing records skip it. Indexes not in the table are ignored.
    ''' </summary>
    Private Sub DeleteObject(ByVal data() As Byte)
        Dim ihObject = EmfRecord.GetInt32(data, 0)

        If m_ObjectTable.ContainsKey(ihObject) Then
            m_ObjectTable.Remove(ihObject)
            If m_SelectedBrushId = ihObject Then
                m_Brush = Nothing
                m_SelectedBrushId = -1
            End If
            If m_SelectedPenId = ihObject Then
                m_Pen = Nothing
                m_SelectedPenId = -1
            End If
            If m_SelectedFontId = ihObject Then
                m_Font = Nothing
                m_SelectedFontId = -1
            End If

        End If

    End Sub
    ''' <summary>
    ''' Indexes with the high bit set are stock objects, matched as hex strings. Hex gives uppercase
    ''' digits without leading zeros, and the high bit guarantees eight digits, so index
    ''' &amp;H80000005 becomes 80000005, NULL_BRUSH. A stock object with no branch leaves the
    ''' current state unchanged.
    ''' </summary>
    Private Sub SelectObject(ByVal data() As Byte)
        Dim ihObject = EmfRecord.GetUInt32(data, 0)

        If Hex(ihObject And &H80000000UL) = "80000000" Then
            Dim iStock = Hex(ihObject)
            If iStock = StockObjects.NULL_BRUSH Then
                m_Brush = Nothing
                m_SelectedBrushId = -1
            ElseIf iStock = StockObjects.NULL_PEN Then
                m_Pen = Pens.Red
                m_SelectedPenId = -1

            ElseIf iStock = StockObjects.WHITE_BRUSH Then
                m_Brush = Brushes.White
            ElseIf iStock = StockObjects.WHITE_PEN Then
                m_Pen = Pens.White
                m_SelectedPenId = -1

            ElseIf iStock = StockObjects.BLACK_PEN Then
                m_Pen = Pens.Black
                m_SelectedPenId = -1
            ElseIf iStock = StockObjects.BLACK_BRUSH Then
                m_Brush = Brushes.Black
                m_SelectedBrushId = -1

            End If

        Else
            ' Other indexes are looked up in the table and become the current brush, pen or font
            ' by their runtime type; an index not in the table changes nothing.
            If m_ObjectTable.ContainsKey(ihObject) Then
                Dim obj = m_ObjectTable(ihObject)
                If TypeOf obj Is SolidBrush Then
                    m_Brush = m_ObjectTable(ihObject)
                    m_SelectedBrushId = ihObject
                ElseIf TypeOf obj Is Pen Then
                    m_Pen = m_ObjectTable(ihObject)
                    m_SelectedPenId = ihObject
                ElseIf TypeOf obj Is EmfFont Then
                    m_Font = m_ObjectTable(ihObject)
                    m_SelectedFontId = ihObject
                End If
            End If
        End If


    End Sub

End Class
