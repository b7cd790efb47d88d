Imports System.Runtime.InteropServices
Imports TORTERIO.BeldeTo.Win32

Public NotInheritable Class NativeTextRenderer
    Implements IDisposable

#Region " PInvoke "

    ''' <summary>
    ''' Field order matches Matrix.Elements (M11, M12, M21, M22, Dx, Dy), so the constructor and
    ''' both widening conversions copy element for element, and a Matrix can be assigned straight to
    ''' an XFORM.
    ''' </summary>
    Public Structure XFORM
        Public Sub New(ByVal eM11 As Single, ByVal eM12 As Single, ByVal eM21 As Single, ByVal eM22 As Single, ByVal eDx As Single, ByVal eDy As Single)
            Me.eM11 = eM11
            Me.eM12 = eM12
            Me.eM21 = eM21
            Me.eM22 = eM22
            Me.eDx = eDx
            Me.eDy = eDy
        End Sub


        Public Sub New(ByVal m As System.Drawing.Drawing2D.Matrix)
            Me.New(m.Elements(0), m.Elements(1), m.Elements(2), m.Elements(3), m.Elements(4), m.Elements(5))
        End Sub


        Public Shared Widening Operator CType(ByVal xf As XFORM) As System.Drawing.Drawing2D.Matrix
            Return New System.Drawing.Drawing2D.Matrix(xf.eM11, xf.eM12, xf.eM21, xf.eM22, xf.eDx, xf.eDy)
        End Operator


        Public Shared Widening Operator CType(ByVal m As System.Drawing.Drawing2D.Matrix) As XFORM
            Dim l = m.Elements
            Return New XFORM(l(0), l(1), l(2), l(3), l(4), l(5))
        End Operator

        Public eM11 As Single
        Public eM12 As Single
        Public eM21 As Single
        Public eM22 As Single
        Public eDx As Single
        Public eDy As Single
    End Structure


    ''' <summary>
    ''' Sequential layout and field order must match the native structure that GetTextMetrics fills,
    ''' so fields must not be reordered.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure TEXTMETRIC
        Public tmHeight As Integer
        Public tmAscent As Integer
        Public tmDescent As Integer
        Public tmInternalLeading As Integer
        Public tmExternalLeading As Integer
        Public tmAveCharWidth As Integer
        Public tmMaxCharWidth As Integer
        Public tmWeight As Integer
        Public tmOverhang As Integer
        Public tmDigitizedAspectX As Integer
        Public tmDigitizedAspectY As Integer
        Public tmFirstChar As Char
        Public tmLastChar As Char
        Public tmDefaultChar As Char
        Public tmBreakChar As Char
        Public tmItalic As Byte
        Public tmUnderlined As Byte
        Public tmStruckOut As Byte
        Public tmPitchAndFamily As Byte
        Public tmCharSet As Byte
    End Structure


    ''' <summary>
    ''' Values are passed unchanged to SetMapMode by the MapMode property.
    ''' </summary>
    Public Enum MapModes
        MM_TEXT = 1
        MM_LOMETRIC = 2
        MM_HIMETRIC = 3
        MM_LOENGLISH = 4
        MM_HIENGLISH = 5
        MM_TWIPS = 6
        MM_ISOTROPIC = 7
        MM_ANISOTROPIC = 8
    End Enum


    ''' <summary>
    ''' DpiScale divides the device reading by 100 when printing and by 96 otherwise.
    ''' </summary>
    Private Const DPI_1_72 As Single = 1.0F / 72.0F
    Private Const DPI_1_100 As Single = 1.0F / 100.0F
    Private Const DPI_1_96 As Single = 1.0F / 96.0F

    ''' <summary>
    ''' Flags are combined with Or for SetTextAlign; TA_LEFT, TA_TOP and TA_NOUPDATECP are zero, so
    ''' they add nothing to the mask.
    ''' </summary>
    Private Const TA_BASELINE As Integer = &H18
    Private Const TA_BOTTOM As Integer = 8
    Private Const TA_CENTER As Integer = 6
    Private Const TA_LEFT As Integer = 0
    Private Const TA_NOUPDATECP As Integer = 0
    Private Const TA_RIGHT As Integer = 2
    Private Const TA_TOP As Integer = 0
    Private Const TA_UPDATECP As Integer = 1
    Private Const TA_RTLREADING As Integer = 256

    Private Const GM_ADVANCED As Integer = 2

    Private Const OUT_DEFAULT_PRECIS As Integer = 0
    Private Const OUT_TT_PRECIS As Integer = 4
    Private Const CLIP_DEFAULT_PRECIS = 0
    Private Const DEFAULT_QUALITY = 0
    Private Const DRAFT_QUALITY = 1
    Private Const PROOF_QUALITY = 2
    Private Const NONANTIALIASED_QUALITY = 3
    Private Const ANTIALIASED_QUALITY = 4
    Private Const CLEARTYPE_QUALITY = 5
    Private Const CLEARTYPE_NATURAL_QUALITY = 6

    Private Const VARIABLE_PITCH = 2
    Private Const FF_SWISS = 32

    Public Class PolyData
        Public Property Points As POINT()

        Public Property PointCounts As Integer()
    End Class

    ''' <summary>
    ''' There are 1440 twips per inch, so pixels times 1440 divided by the axis DPI; for example, 96
    ''' pixels at 96 DPI gives 1440.
    ''' </summary>
    Private Function ConvertPixelToTwips(lngPixel As Single, blnHorizontal As Boolean, gr As Graphics) As Single
        If blnHorizontal Then
            Return lngPixel * 1440 / gr.DpiX
        Else
            Return lngPixel * 1440 / gr.DpiY
        End If
    End Function

#End Region

    ''' <summary>
    ''' The same Graphics that produced _hdc is kept so that Dispose can call ReleaseHdc on it; _hdc
    ''' is set to zero once released.
    ''' </summary>
    Private ReadOnly _g As Drawing.Graphics
    Private _hdc As IntPtr
#Disable Warning IDE1006 ' Benennungsstile
    ''' <summary>
    ''' The correction factors multiply incoming coordinates, and X also multiplies font heights in
    ''' GetHFont; 1.0 leaves MM_TEXT pixel values unchanged.
    ''' </summary>
    Private pMapMode As MapModes = MapModes.MM_TEXT
    Private pMapModeCorrectionX As Double = 1.0
    Private pMapModeCorrectionY As Double = 1.0
    Private pIsPrinting As Boolean
#Enable Warning IDE1006 ' Benennungsstile
    ''' <summary>
    ''' The setter stores the mode and applies it to the DC at once; the getter returns the stored
    ''' value without querying the DC.
    ''' </summary>
    Public Property MapMode As MapModes
        Set(ByVal value As MapModes)
            pMapMode = value
            SetMapMode(_hdc, CInt(value))
        End Set
        Get
            Return pMapMode
        End Get
    End Property

    Public Property MapModeCorrectionX() As Double
        Set(value As Double)
            pMapModeCorrectionX = value
        End Set
        Get
            Return pMapModeCorrectionX
        End Get
    End Property

    Public Property MapModeCorrectionY() As Double
        Set(value As Double)
            pMapModeCorrectionY = value
        End Set
        Get
            Return pMapModeCorrectionY
        End Get
    End Property

    ''' <summary>
    ''' For example, a reading of 144 on screen gives 144 / 96 = 1.5, and a reading of 600 when
    ''' printing gives 6.
    ''' </summary>
    Public ReadOnly Property DpiScale As Single
        Get
            Dim dpi As Single = GDI.GetDeviceCaps(_hdc, 88)
            Return dpi * If(pIsPrinting, DPI_1_100, DPI_1_96)
        End Get
    End Property

    ''' <summary>
    ''' The MapMode property is used instead of a direct call so that pMapMode and the DC agree.
    ''' GM_ADVANCED must be active for the later SetWorldTransform calls to take effect.
    ''' </summary>
    Public Sub New(ByVal g As System.Drawing.Graphics, isPrinting As Boolean)
        _g = g
        _hdc = g.GetHdc()
        pIsPrinting = isPrinting

        SetBkMode(_hdc, 1)
        Me.MapMode = MapModes.MM_TEXT

        SetGraphicsMode(_hdc, GM_ADVANCED)

        SetTextAlignBaseline()
    End Sub

#Region " PInvoke "

    <DllImport("gdi32.dll")>
    Private Shared Function MoveToEx(ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal lpPoint As IntPtr) As Boolean
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function LineTo(ByVal hdc As IntPtr, ByVal nXEnd As Integer, ByVal nYEnd As Integer) As Boolean
    End Function

    <DllImport("gdi32.dll", EntryPoint:="TextOutW")>
    Private Shared Function TextOut(ByVal hdc As IntPtr, ByVal x As Integer, ByVal y As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal str As String, ByVal len As Integer) As Boolean
    End Function

    Private Declare Function CreateFont Lib "gdi32" Alias "CreateFontA" (ByVal nHeight As Integer, ByVal nWidth As Integer, ByVal nEscapement As Integer, ByVal nOrientation As Integer, ByVal fnWeight As Integer, ByVal fdwItalic As UInteger, ByVal fdwUnderline As UInteger, ByVal fdwStrikeOut As UInteger, ByVal fdwCharSet As Integer, ByVal fdwOutputPrecision As UInteger, ByVal fdwClipPrecision As UInteger, ByVal fdwQuality As UInteger, ByVal fdwPitchAndFamily As UInteger, ByVal lpszFace As String) As IntPtr

    <DllImport("gdi32.dll")>
    Private Shared Function SetBkMode(ByVal hdc As IntPtr, ByVal mode As Integer) As Integer
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function SelectObject(ByVal hdc As IntPtr, ByVal hgdiObj As IntPtr) As Integer
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function SetTextColor(ByVal hdc As IntPtr, ByVal color As Integer) As Integer
    End Function

    <DllImport("gdi32.dll", EntryPoint:="GetTextExtentPoint32W")>
    Private Shared Function GetTextExtentPoint32(ByVal hdc As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal str As String, ByVal len As Integer, ByRef size As System.Drawing.Size) As Integer
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function SelectClipRgn(ByVal hdc As IntPtr, ByVal hrgn As IntPtr) As Integer
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function

    Public Declare Function SetWorldTransform Lib "gdi32" (ByVal hDC As Integer, ByRef lpXform As XFORM) As Integer

    <DllImport("gdi32.dll")>
    Public Shared Function SetTextAlign(ByVal hdc As IntPtr, ByVal fMode As UInteger) As UInteger
    End Function

    <DllImport("gdi32.dll")>
    Public Shared Function SetGraphicsMode(ByVal hdc As IntPtr, ByVal iMode As Integer) As Integer
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function SetMapMode(ByVal hdc As IntPtr, ByVal fnMapMode As Integer) As Integer
    End Function

    <DllImport("Gdi32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function GetTextMetrics(ByVal hdc As IntPtr, ByRef lptm As TEXTMETRIC) As Boolean
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function LPtoDP(ByVal hdc As IntPtr, <[In], Out> ByVal lpPoints As System.Drawing.Point(), ByVal nCount As Integer) As Boolean
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function SetWindowExtEx(ByVal hdc As IntPtr, ByVal nXExtent As Integer, ByVal nYExtent As Integer, ByVal lpSize As IntPtr) As Boolean
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function SetViewportExtEx(ByVal hdc As IntPtr, ByVal nXExtent As Integer, ByVal nYExtent As Integer, ByVal lpSize As IntPtr) As Boolean
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function ModifyWorldTransform(ByVal hdc As IntPtr, <[In]> ByRef lpXform As XFORM, ByVal iMode As UInteger) As Boolean
    End Function

#End Region

    ''' <summary>
    ''' Shared across all instances and keyed by GetFontDefAsString, so each distinct family, size,
    ''' bold and italic combination runs the iterative GetFontSize only once.
    ''' </summary>
    Private Shared pFontHeightDic As New Dictionary(Of String, Double)
    ''' <summary>
    ''' The rotation is negated and converted to an escapement by GetHFont, the extent is measured,
    ''' and the width is scaled afterwards; for example, a width of 100 with breitenFaktor 1.2 gives
    ''' 120, rounded because Size.Width is an Integer.
    ''' </summary>
    Public Function MeasureString(str As String, ByVal font As System.Drawing.Font, Optional rotation As Integer = 0, Optional breitenFaktor As Double = 1) As Drawing.Size
        Dim result As New System.Drawing.Size
        Dim hFont As IntPtr
        Dim alpha As Single
        Dim r As Integer
        r = -rotation
        hFont = GetHFont(font, r, alpha)

        result = MeasureString(str, hFont)

        DeleteObject(hFont)
        result.Width = result.Width * breitenFaktor
        Return result
    End Function

    ''' <summary>
    ''' Selects hFont into the DC and measures with it; the font stays selected in the DC after this
    ''' returns.
    ''' </summary>
    Public Function MeasureString(str As String, hFont As IntPtr) As System.Drawing.Size

        SelectObject(_hdc, hFont)

        Dim result As System.Drawing.Size

        result = MeasureString(str)

        DeleteObject(hFont)
        Return result
    End Function

    ''' <summary>
    ''' Measures with whatever font is currently selected in the DC and returns the extent in
    ''' logical units; str must not be Nothing because its Length is read.
    ''' </summary>
    Public Function MeasureString(ByVal str As String) As Drawing.Size
        Dim result As New System.Drawing.Size
        GetTextExtentPoint32(_hdc, str, str.Length, result)

        Return result
    End Function


    ''' <summary>
    ''' Both alignments leave the current position unchanged. The top-left variant makes TextOut's y
    ''' the top edge of the text, and the baseline variant, used by the constructor, makes it the
    ''' baseline.
    ''' </summary>
    Public Sub SetTextAlignTopLeft()
        SetTextAlign(_hdc, TA_LEFT Or TA_TOP Or TA_NOUPDATECP Or TA_LEFT)
    End Sub
    Public Sub SetTextAlignBaseline()
        SetTextAlign(_hdc, TA_BASELINE Or TA_LEFT Or TA_NOUPDATECP Or TA_LEFT)
    End Sub
    ''' <summary>
    ''' Draws with TextOut under a pure scaling world transform. It returns early when font.Size *
    ''' scaleX is 4 or less; for example, 8 pt at scaleX 0.5 draws nothing.
    ''' </summary>
    Public Sub DrawString_Org(str As String, ByVal font As Drawing.Font, ByVal color As Drawing.Color, ByVal point As Drawing.PointF, Optional ByVal rotation As Double = 0, Optional ByVal scaleX As Double = 1.0, Optional scaleY As Double = 1.0, Optional ByVal flipX As Boolean = False, Optional ByVal flipY As Boolean = False, Optional breitenFaktor As Double = 1, Optional shadow As Boolean = False, Optional shadowColor As System.Drawing.Color = Nothing)
        Dim dpiScale = Me.DpiScale

        If (font.Size * scaleX) <= 4 Then Exit Sub 'Text ist zu klein

        Dim newPoint As PointF
        newPoint = New PointF(point.X * pMapModeCorrectionX, point.Y * pMapModeCorrectionY)
        Dim matrix As New Drawing2D.Matrix

        Dim faktor As Single = 1.0F
        Dim alpha As Single
        Dim hFont = GetHFont(font, 0, alpha)

        ' The scale includes dpiScale and divides out the correction factors that the point
        ' already carries, so the TextOut coordinates below are given in pre-scale units.
        matrix.Scale(scaleX * breitenFaktor * faktor * dpiScale / pMapModeCorrectionX, scaleY * faktor * dpiScale / pMapModeCorrectionY, Drawing2D.MatrixOrder.Append)
        Dim xf As XFORM = matrix

        ' Negating M22 mirrors around y = 0, and adding 2·Y moves the mirror axis to newPoint.Y:
        ' y' = -y + 2Y maps Y onto itself. Flipping X works the same way.
        If flipY Then
            xf.eM22 *= -1
            xf.eDy += newPoint.Y * 2
        End If
        If flipX Then
            xf.eM11 *= -1
            xf.eDx += newPoint.X * 2
        End If

        ' The transform applies only to the TextOut calls below and is reset to identity
        ' afterwards, so later GDI drawing on this DC is not scaled.
        SetWorldTransform(_hdc, xf)

        ' The previous font is kept so it can be reselected after drawing.
        Dim hOldFont As Integer = SelectObject(_hdc, hFont)
        If shadow Then
            ' An unset shadowColor compares equal to Nothing and falls back to white.
            If shadowColor = Nothing Then shadowColor = Drawing.Color.White
            SetTextColor(shadowColor)

            TextOut(_hdc, (newPoint.X / scaleX) + (MapModeCorrectionX * 1), (newPoint.Y / scaleY) + (MapModeCorrectionX * 1), str, str.Length)

        End If
        SetTextColor(color)
        TextOut(_hdc, (newPoint.X / scaleX / breitenFaktor / faktor) * pMapModeCorrectionX, (newPoint.Y / scaleY / faktor) * pMapModeCorrectionY, str, str.Length)

        SetWorldTransform(_hdc, New XFORM(New Drawing2D.Matrix))
        SelectObject(_hdc, hOldFont)

        DeleteObject(hFont)
    End Sub
    Private Shared ReadOnly XFormIdentity As New XFORM(New System.Drawing.Drawing2D.Matrix)

    Public Sub DrawString(str As String, ByVal font As Drawing.Font, ByVal color As Drawing.Color, ByVal point As Drawing.PointF, Optional ByVal rotation As Double = 0, Optional ByVal scaleX As Double = 1.0, Optional scaleY As Double = 1.0, Optional ByVal flipX As Boolean = False, Optional ByVal flipY As Boolean = False, Optional breitenFaktor As Double = 1, Optional shadow As Boolean = False, Optional shadowColor As System.Drawing.Color = Nothing)
        Dim dpiScale = Me.DpiScale

        ' The size check includes dpiScale; for example, 6 pt at scaleX 1 with dpiScale 0.8 gives
        ' 4.8, so nothing is drawn.
        If (font.Size * scaleX * dpiScale) <= 5 Then Exit Sub 'Text ist zu klein

        ' Zero factors become 1 so the divisions when computing x and y cannot divide by zero;
        ' this runs after the size check.
        If scaleX = 0 Then scaleX = 1
        If scaleY = 0 Then scaleY = 1
        If breitenFaktor = 0 Then breitenFaktor = 1
        ' dpiScale is folded into both scales and the point, so the world transform carries the
        ' device scaling.
        scaleX *= dpiScale
        scaleY *= dpiScale

        Dim newPoint As PointF
        newPoint = New PointF(point.X * pMapModeCorrectionX * dpiScale, point.Y * pMapModeCorrectionY * dpiScale)

        Dim alpha As Single
        ' The outline is captured at 200 points and shrunk by zoomFaktor in the transform; for
        ' example, a 10 pt font gives a zoomFaktor of 0.05.
        Dim refFont = New Drawing.Font(font.FontFamily, 200, font.Style)
        Dim zoomFaktor = font.Size / refFont.Size

        Dim hFont = GetHFont(refFont, 0, alpha)
        Dim hOldFont As Integer = SelectObject(_hdc, hFont)

        Dim matrix As New Drawing2D.Matrix
        ' Scale is applied first, about the origin, and then a rotation of `rotation` degrees is
        ' appended around newPoint, so the text turns about its anchor point.
        matrix.Scale(scaleX * breitenFaktor * zoomFaktor, scaleY * zoomFaktor, System.Drawing.Drawing2D.MatrixOrder.Append)
        matrix.RotateAt(rotation, New Drawing.PointF(newPoint.X, newPoint.Y), System.Drawing.Drawing2D.MatrixOrder.Append)
        Dim xf As XFORM = matrix

        If flipY Then
            xf.eM22 *= -1
            xf.eDy += newPoint.Y * 2
        End If
        If flipX Then
            xf.eM11 *= -1
            xf.eDx += newPoint.X * 2
        End If

        Dim lngReturn As Integer
        Dim lngIndex As Integer
        ' TextOut between BeginPath and EndPath records glyph outlines instead of painting them.
        ' FlattenPath turns curves into line segments, so only vertices and figure-closing markers
        ' remain.
        GDI.BeginPath(_hdc)
        ' The coordinates are divided by the same factors the transform multiplies by, so the text
        ' lands at newPoint. For example, X 100 with scaleX 1, breitenFaktor 1 and zoomFaktor 0.05
        ' gives x = 2000, and 2000 × 0.05 = 100. The Integer conversion rounds the value.
        Dim x As Integer = (newPoint.X / scaleX / breitenFaktor / zoomFaktor)
        Dim y As Integer = (newPoint.Y / scaleY / zoomFaktor)
        TextOut(_hdc, x, y, str, str.Length)
        GDI.EndPath(_hdc)
        Call GDI.FlattenPath(_hdc)

        ' Called first with a zero count to get the number of path points, which sizes the arrays
        ' filled by the second call.
        lngReturn = GDI.GetPath(_hdc, Nothing, Nothing, 0)
        If lngReturn > 0 Then
            Dim points(lngReturn - 1) As Win32.POINT
            Dim types(lngReturn - 1) As Byte
            Dim numberOfPoints As Integer
            Dim coud As List(Of Integer)
            Dim hBrush As IntPtr
            Dim hPen As IntPtr


            GDI.GetPath(_hdc, points, types, lngReturn)

            numberOfPoints = 0
            coud = New List(Of Integer)

            ' Each point whose type byte is 3 closes a polygon and is counted in it. For example,
            ' types 6, 2, 2, 3 yield one polygon of 4 points. Points after the last such marker
            ' add no count.
            For lngIndex = 0 To points.Length - 1
                If types(lngIndex) = 3 Then
                    coud.Add(numberOfPoints + 1)
                    numberOfPoints = 0
                Else
                    numberOfPoints += 1
                End If
            Next

            ' The transform is set only after the path is captured, so the path holds
            ' untransformed logical points and only the fill is scaled, rotated and flipped.
            SetWorldTransform(_hdc, xf)

            hBrush = CreateBrush(color)
            ' The pen has width 1 and the same color as the brush, so the polygon edges match the
            ' fill.
            hPen = CreatePen(color)

            GDI.SelectObject(_hdc, hBrush)
            GDI.SelectObject(_hdc, hPen)

            GDI.PolyPolygon(_hdc, points, coud.ToArray, coud.Count)

            GDI.DeleteObject(hBrush)
            GDI.DeleteObject(hPen)

            ' The transform is reset so that later output on this DC is not affected; the path
            ' branch is skipped entirely when GetPath reports no points.
            SetWorldTransform(_hdc, XFormIdentity)
        End If

        SelectObject(_hdc, hOldFont)
        DeleteObject(hFont)
    End Sub
    ''' <summary>
    ''' ReleaseHdc runs at most once because _hdc is zeroed afterwards, so repeated Dispose calls do
    ''' nothing; the shared font-height cache is not touched.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _hdc <> IntPtr.Zero Then
            _g.ReleaseHdc(_hdc)
            _hdc = IntPtr.Zero
        End If
    End Sub

    ''' <summary>
    ''' Draws a cross centered on x, y with arms of 15 units scaled by the X correction and a line
    ''' width of 2.
    ''' </summary>
    Private Sub DebugDrawCross(hdc As IntPtr, x As Integer, y As Integer, col As Drawing.Color)
        Dim rx = CInt(15 * pMapModeCorrectionX)
        Dim lw = 2
        DrawLine(hdc, x - rx, y, x + rx, y, col, lw)
        DrawLine(hdc, x, y + rx, x, y - rx, col, lw)
    End Sub
    Private Sub DrawLine(hdc As IntPtr, x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer, color As Drawing.Color, width As Integer)
    End Sub

    ''' <summary>
    ''' Gets the height from the cache or from GetFontSize, multiplies it by the X correction and
    ''' passes it negated to CreateFont, which GDI reads as a character height rather than a cell
    ''' height. The rotation is multiplied by 10 because GDI escapement is in tenths of a degree. On
    ''' any exception the error is logged with the font key and IntPtr.Zero is returned.
    ''' </summary>
    Private Function GetHFont(ByRef font As Drawing.Font, rotation As Integer, ByRef resultFontHeight As Single) As IntPtr
        Dim hFont As IntPtr
        Dim lastFontDef As String = ""
        Try

            Dim width As Double = 0


            lastFontDef = GetFontDefAsString(font)

            Dim height As Single
            If Not pFontHeightDic.ContainsKey(lastFontDef) Then
                'Mit der alten Messmethode neue Werte ermitteln
                height = GetFontSize(font)
                pFontHeightDic.Add(lastFontDef, height)
            Else
                'Vorhandene Messwerte übernehmen
                height = pFontHeightDic.Item(lastFontDef)
            End If

            height = height * pMapModeCorrectionX
            Dim alpha As Double = rotation * 10

            resultFontHeight = -height
            hFont = CreateFont(font, -height, width, alpha)

        Catch ex As Exception
            LogHandler.LogError(GetType(NativeTextRenderer), "Error while get hFont from font." & vbCrLf & lastFontDef, ex)
        End Try
        Return hFont
    End Function


    ''' <summary>
    ''' Searches for the point size whose "A" outline is as tall as font.Size. Each step multiplies
    ''' the size by target / measured height and measures again. It stops within 0.001 or after 10
    ''' measurements; for example, target 10 with a measured height of 7 first tries about 14.29.
    ''' </summary>
    Public Shared Function GetFontSize(font As Drawing.Font) As Single
        Dim refFont As Drawing.Font
        refFont = font
        Dim newFontSize As Single = font.Size
        Dim dblMeasureDiff As Double = 0
        Dim newTextHeight As Double = 0
        Dim counter As Integer = 1
        newTextHeight = NativeTextRenderer.GetCharHeight(refFont, "A")
        Do While System.Math.Abs(font.Size - newTextHeight) > 0.001 And counter < 10
            dblMeasureDiff = font.Size / newTextHeight
            newFontSize *= dblMeasureDiff
            refFont = New Drawing.Font(font.FontFamily.Name, newFontSize, font.Style)

            newTextHeight = NativeTextRenderer.GetCharHeight(refFont, "A")
            counter += 1
        Loop
        Return newFontSize
    End Function
    ''' <summary>
    ''' Returns the bounding height of the glyph outline at font.Size in a GraphicsPath; the
    ''' typographic format keeps layout padding out of the bounds.
    ''' </summary>
    Public Shared Function GetCharHeight(font As Drawing.Font, ByVal measureChar As String) As Double

        Dim gp As New Drawing2D.GraphicsPath
        gp.AddString(measureChar, font.FontFamily, font.Style, font.Size, New Point(0, 0), StringFormat.GenericTypographic)
        Dim boxF As RectangleF = gp.GetBounds()
        gp.Dispose()

        Return boxF.Height


    End Function
    ''' <summary>
    ''' Uses weight 700 for bold and 400 otherwise. Height, width and rotation are rounded to
    ''' integers, and the rotation serves as both escapement and orientation. Precision, clipping
    ''' and quality stay at their defaults.
    ''' </summary>
    Private Function CreateFont(font As Drawing.Font, height As Double, Optional width As Double = 0, Optional rotation As Double = 0) As IntPtr

        Dim fw As Integer = 400
        If font.Bold Then fw = 700

        Dim fh As Integer = CInt(height)
        Dim fbw As Integer = CInt(width)
        Dim fa As Integer = CInt(rotation)
        Dim fb As Integer = CInt(rotation)
        Dim fc As Integer = fw
        Dim fd As Integer = CInt(font.Italic)
        Dim fe As Integer = CInt(font.Underline)
        Dim ff As Integer = CInt(font.Strikeout)
        Dim fg As Byte = font.GdiCharSet
        Dim fi As Integer = OUT_DEFAULT_PRECIS
        Dim fl As Integer = CLIP_DEFAULT_PRECIS
        Dim fm As Integer = DEFAULT_QUALITY
        Dim fn As Integer = 0
        Dim fp As String = font.FontFamily.Name

        Return CreateFont(fh, fbw, fa, fb, fc, fd, fe, ff, fg, fi, fl, fm, fn, fp)
    End Function


    ''' <summary>
    ''' Packs the color as a GDI color value, with red in the low byte, then green, then blue; alpha
    ''' is dropped. For example, R 255, G 128, B 0 gives &amp;H0080FF.
    ''' </summary>
    Private Sub SetTextColor(color As Drawing.Color)
        Dim rgbt As Integer = ((CInt(color.B) And &HFF) << 16) Or ((CInt(color.G) And &HFF) << 8) Or (CInt(color.R))
        SetTextColor(_hdc, rgbt)
    End Sub
    Private Function CreateBrush(color As Drawing.Color) As IntPtr
        Return GDI.CreateSolidBrush(((CInt(color.B) And &HFF) << 16) Or ((CInt(color.G) And &HFF) << 8) Or (CInt(color.R)))
    End Function

    Private Function CreatePen(color As Drawing.Color) As IntPtr
        Dim rgbt As Integer = ((CInt(color.B) And &HFF) << 16) Or ((CInt(color.G) And &HFF) << 8) Or (CInt(color.R))

        Return GDI.CreatePen(0, 1, rgbt)
    End Function

    ''' <summary>
    ''' The font is left selected in the DC after the metrics are read.
    ''' </summary>
    Private Function GetTextMetrics(hFont As IntPtr) As TEXTMETRIC

        Dim result As New TEXTMETRIC
        SelectObject(_hdc, hFont)
        GetTextMetrics(_hdc, result)

        Return result
    End Function
    ''' <summary>
    ''' Creates a temporary font, reads its metrics and deletes it again.
    ''' </summary>
    Private Function GetTextMetrics(font As Drawing.Font, height As Double, Optional width As Double = 0, Optional rotation As Double = 0) As TEXTMETRIC
        Dim hFont As IntPtr = CreateFont(font, height, width, rotation)
        Dim result = GetTextMetrics(hFont)
        DeleteObject(hFont)
        Return result
    End Function

    ''' <summary>
    ''' Builds the cache key, for example "Arial/12/True/False". Size.ToString follows the current
    ''' culture, and underline and strikeout are not in the key, so fonts differing only in those
    ''' share a cached height.
    ''' </summary>
    Private Function GetFontDefAsString(font As Drawing.Font) As String
        Return font.FontFamily.Name & "/" & font.Size.ToString & "/" & font.Bold.ToString & "/" & font.Italic.ToString
    End Function
    Private Function GetFontDefAsStringWithoutHeight(font As Drawing.Font) As String
        Return font.FontFamily.Name & "/" & font.Bold.ToString & "/" & font.Italic.ToString
    End Function

End Class
