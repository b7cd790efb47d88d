' Declares the Win32 structures passed to gdi32 and user32 calls. Sequential layout keeps every
' field in declaration order, so each structure matches the native memory image byte for byte.
' POINT also converts implicitly to System.Drawing.Point; the others are plain field holders.
Option Explicit On
Option Infer Off

Imports System.Runtime.InteropServices

Namespace Win32

    ''' <summary>Die Strukturen, die Win32_Structs.vb (ABC … CIEXYZTRIPLE) nennt oder die Aufrufer brauchen.</summary>

    <StructLayout(LayoutKind.Sequential)>
    Public Structure BITMAPINFOHEADER
        ''' <summary>
        ''' Must hold the structure's own size, 40 bytes here: nine Int32 and two Int16 fields.
        ''' </summary>
        Public biSize As Int32
        Public biWidth As Int32
        ''' <summary>
        ''' Positive means a bottom-up bitmap, negative a top-down one.
        ''' </summary>
        Public biHeight As Int32
        Public biPlanes As Int16
        Public biBitCount As Int16
        Public biCompression As Int32
        Public biSizeImage As Int32
        Public biXPelsPerMeter As Int32
        Public biYPelsPerMeter As Int32
        Public biClrUsed As Int32
        Public biClrImportant As Int32
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure ENHMETAHEADER
        Public iType As Int32
        Public nSize As Int32
        ''' <summary>
        ''' rclBounds is in device units; rclFrame is in hundredths of a millimetre.
        ''' </summary>
        Public rclBounds As RECT
        Public rclFrame As RECT
        Public dSignature As Int32
        Public nVersion As Int32
        Public nBytes As Int32
        Public nRecords As Int32
        ''' <summary>
        ''' Two Int16 fields side by side keep nDescription on a four-byte boundary.
        ''' </summary>
        Public nHandles As Int16
        Public sReserved As Int16
        Public nDescription As Int32
        Public offDescription As Int32
        Public nPalEntries As Int32
        ''' <summary>
        ''' szlDevice is the reference device in pixels, szlMillimeters the same device in
        ''' millimetres.
        ''' </summary>
        Public szlDevice As SIZE
        Public szlMillimeters As SIZE
        Public cbPixelFormat As Int32
        Public offPixelFormat As Int32
        Public bOpenGL As Int32
    End Structure

    ''' <summary>Kopf eines EMF-Datensatzes mit dem ersten Parameter.</summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure ENHMETARECORD
        ''' <summary>
        ''' Only the first parameter is declared; nSize counts the whole record in bytes including
        ''' the eight-byte type and size head, so a copy of this structure holds just its start.
        ''' </summary>
        Public iType As Int32
        Public nSize As Int32
        Public dParm As Int32
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure FONTSIGNATURE
        ''' <summary>
        ''' The marshaller expects exactly four elements here and two in fsCsb.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        Public fsUsb() As Int32
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public fsCsb() As Int32
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure POINT
        Public X As Int32
        Public Y As Int32

        Public Sub New(x As Int32, y As Int32)
            Me.X = x
            Me.Y = y
        End Sub

        ''' <summary>
        ''' Widening lets a POINT be used wherever a System.Drawing.Point is expected without a
        ''' cast.
        ''' </summary>
        Public Shared Widening Operator CType(p As POINT) As System.Drawing.Point
            Return New System.Drawing.Point(p.X, p.Y)
        End Operator
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure RECT
        ''' <summary>
        ''' Right and Bottom lie just outside the area, which is why overlap tests compare them
        ''' strictly.
        ''' </summary>
        Public Left As Int32
        Public Top As Int32
        Public Right As Int32
        Public Bottom As Int32
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure RGBQUAD
        ''' <summary>
        ''' Blue comes first, matching the byte order of palette entries in memory.
        ''' </summary>
        Public rgbBlue As Byte
        Public rgbGreen As Byte
        Public rgbRed As Byte
        Public rgbReserved As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure RGBTRIPLE
        Public rgbtBlue As Byte
        Public rgbtGreen As Byte
        Public rgbtRed As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure SIZE
        Public cx As Int32
        Public cy As Int32
    End Structure

End Namespace
