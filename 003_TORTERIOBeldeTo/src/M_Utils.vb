''' <summary>
''' Copies a rectangular region of a Graphics surface into a new Bitmap. CaptureImageFromGraphics
''' creates a bitmap of the region's size at the source's resolution and takes a device context from
''' both Graphics objects. GDI BitBlt with SRCCOPY then copies the pixels starting at
''' reg.Left/reg.Top of the source to the bitmap's origin. Both contexts are released before the
''' bitmap is returned, which must happen before either Graphics can be drawn on again; the caller
''' owns the returned bitmap.
''' </summary>
Module M_Utils
    Private Declare Function BitBlt Lib "gdi32.dll" (
    ByVal hdcDest As IntPtr,
    ByVal nXDest As Int32,
    ByVal nYDest As Int32,
    ByVal nWidth As Int32,
    ByVal nHeight As Int32,
    ByVal hdcSrc As IntPtr,
    ByVal nXSrc As Int32,
    ByVal nYSrc As Int32,
    ByVal dwRop As Int32) As Int64

    'raster operation that copies the source rectangle directly to the destination rectangle
    Private Const SRCCOPY As Integer = &HCC0020
    Private memoryImage As Bitmap
    Public Function CaptureImageFromGraphics(ByVal g_src As System.Drawing.Graphics, ByVal reg As System.Drawing.Rectangle) As Bitmap
        Dim img As New Bitmap(reg.Width, reg.Height, g_src)
        Dim gdest As System.Drawing.Graphics
        gdest = System.Drawing.Graphics.FromImage(img)
        Dim hdcsrc As IntPtr, hdcdest As IntPtr
        hdcsrc = g_src.GetHdc
        hdcdest = gdest.GetHdc
        BitBlt(hdcdest, 0, 0, reg.Width, reg.Height, hdcsrc, reg.Left, reg.Top, SRCCOPY)
        g_src.ReleaseHdc(hdcsrc)
        gdest.ReleaseHdc(hdcdest)
        Return img
    End Function
End Module
