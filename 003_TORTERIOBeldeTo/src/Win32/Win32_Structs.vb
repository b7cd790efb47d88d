Option Explicit On
Option Infer Off

Imports System.Runtime.InteropServices

Namespace Win32

#Region " Structure ABC "


    ''' <summary>The ABC structure contains the A, B, and C spacing for a TrueType character.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure ABC
        ''' <summary>Integer value specifying the A spacing of the character in device-independent logical units. A spacing is the distance to add to the current position before drawing the character glyph.
        '''  </summary>
        Public abcA As Int32

        ''' <summary>Integer value specifying the B width of the character in device-independent logical units. B width is the width of the drawn portion of the character glyph.
        '''  </summary>
        Public abcB As Int32

        ''' <summary>Integer value specifying the C spacing of the character. C spacing is the distance to add to the current position to provide white space to the right of the character glyph.
        '''  </summary>
        Public abcC As Int32

    End Structure

#End Region

#Region " Structure ABCFLOAT "


    ''' <summary>The ABCFLOAT structure contains the A, B, and C spacing of a character. 
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure ABCFLOAT
        ''' <summary>Value specifying the A spacing of the character. The A spacing is the distance to add to the current position before drawing the character glyph. 
        ''' </summary>
        Public abcfA As Double

        ''' <summary>Value specifying the B width of the character. The B width is the width of the drawn portion of the character glyph.
        ''' </summary>
        Public abcfB As Double

        ''' <summary>value specifying the C spacing of the character. C spacing is the distance to add to the current position to provide white space to the right of the character glyph. 
        ''' </summary>
        Public abcfC As Double
    End Structure

#End Region

#Region " Structure BITMAPCOREHEADER "


    ''' <summary>The BITMAPCOREHEADER structure contains information about the dimensions and color format of a device-independent bitmap (DIB).
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure BITMAPCOREHEADER

        ''' <summary>Specifies the number of bytes required by the structure.
        ''' </summary>
        Public bcSize As Int32

        ''' <summary>Specifies the width of the bitmap, in pixels. 
        ''' </summary>
        Public bcWidth As Int16

        ''' <summary>Specifies the height of the bitmap, in pixels. 
        ''' </summary>
        Public bcHeight As Int16

        ''' <summary>Specifies the number of planes for the target device. This value must be set to 1.
        ''' </summary>
        Public bcPlanes As Int16

        ''' <summary>Specifies the number of bits per pixel. 
        ''' </summary>
        Public bcBitCount As Int16

    End Structure

#End Region

#Region " Structure BITMAPCOREINFO "


    ''' <summary>The BITMAPCOREINFO structure contains a BITMAPCOREHEADER structure that specifies the dimensions and color format for a device-independent bitmap (DIB).
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure BITMAPCOREINFO

        ''' <summary>specifies a BITMAPCOREHEADER structure that contains information about the dimensions of a Windows 3.0 or later bitmap.
        ''' </summary>
        Public bmciHeader As BITMAPCOREHEADER

        ''' <summary>contains one RGBTRIPLE structure. 
        ''' </summary>
        Public bmciColors As RGBTRIPLE

    End Structure

#End Region

#Region " Structure BITMAPFILEHEADER "


    ''' <summary>The BITMAPFILEHEADER structure contains information about the type, size, and layout of a device-independent bitmap (DIB) file.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure BITMAPFILEHEADER

        ''' <summary>Specifies the file type, which must be BM.
        ''' </summary>
        Public bfType As Int16

        ''' <summary>Specifies the size, in bytes, of the bitmap file.
        ''' </summary>
        Public bfSize As Int32

        ''' <summary>Reserved; must be zero.
        ''' </summary>
        Public bfReserved1 As Int16

        ''' <summary>Reserved; must be zero.
        ''' </summary>
        Public bfReserved2 As Int16

        ''' <summary>Specifies the offset, in bytes, from the BITMAPFILEHEADER structure to the bitmap bits.
        ''' </summary>
        Public bfOffBits As Int32

    End Structure

#End Region

#Region " Structure BITMAPINFO "


    ''' <summary>The BITMAPINFO structure defines the dimensions and color information for a device-independent bitmap (DIB).
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure BITMAPINFO

        ''' <summary>contains a BITMAPINFOHEADER structure that specifies dimensions and color format.
        ''' </summary>
        Public bmiHeader As BITMAPINFOHEADER

        ''' <summary>Not documented
        ''' </summary>
        Public bmiColors As RGBQUAD

    End Structure

#End Region

#Region " Structure CHARSETINFO "


    ''' <summary>The CHARSETINFO structure contains character set data.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure CHARSETINFO
        ''' <summary>Returns an integer value that represents character set values.
        ''' </summary>
        Public ciCharset As Int32

        ''' <summary>Not documented
        ''' </summary>
        Public ciACP As Int32

        ''' <summary>Not documented
        ''' </summary>
        Public fs As FONTSIGNATURE
    End Structure

#End Region

#Region " Structure CIEXYZ "


    ''' <summary>The CIEXYZ structure specifies the x, y, and z coordinates of a color in the CIE color space. This structure can represent an endpoint in an RGB triple for an additive or subtractive device-independent bitmap (DIB), or a point in a logical color profile.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure CIEXYZ
        ''' <summary>Specifies the x coordinates of the color.
        ''' </summary>
        Public ciexyzX As Int32

        ''' <summary>Specifies the y coordinates of the color.
        ''' </summary>
        Public ciexyzY As Int32

        ''' <summary>Specifies the z coordinates of the color.
        ''' </summary>
        Public ciexyzZ As Int32
    End Structure

#End Region

#Region " Structure CIEXYZTRIPLE "


    ''' <summary>The CIEXYZTRIPLE structure defines the x, y, and z coordinates of the three colors that correspond to the red, green, and blue endpoints for a logical color profile, or for a device-independent bitmap (DIB).
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure CIEXYZTRIPLE

        ''' <summary>Specifies x, y, and z coordinates of the red endpoint. 
        ''' </summary>
        Public ciexyzRed As CIEXYZ

        ''' <summary>Specifies x, y, and z coordinates of the green endpoint.
        ''' </summary>
        Public ciexyzGreen As CIEXYZ

        ''' <summary>Specifies x, y, and z coordinates of the blue endpoint.
        ''' </summary>
        Public ciexyBlue As CIEXYZ

    End Structure

#End Region

End Namespace

#Region " Enumerator DIBCompressions "


    ''' <summary>
    ''' Compression codes for the compression field of a DIB header. The underlying type is Long,
    ''' which is 64-bit, so narrow the value to 32 bits before writing it into a marshalled header.
    ''' </summary>
    Public Enum DIBCompressions As Long
        ''' <summary>
        ''' Uncompressed pixels. This is what a zero-filled header means.
        ''' </summary>
        BI_RGB = 0
        ''' <summary>
        ''' Run-length encodings. RLE8 is for 8-bit images and RLE4 is for 4-bit images.
        ''' </summary>
        BI_RLE8 = 1
        BI_RLE4 = 2
        ''' <summary>
        ''' The pixels are uncompressed, but colour masks follow the header in place of a palette.
        ''' </summary>
        BI_BITFIELDS = 3
        ''' <summary>
        ''' The pixel data is a complete image stream in that format.
        ''' </summary>
        BI_JPEG = 4
        BI_PNG = 5
        ''' <summary>
        ''' Values 6 to 10 are not declared here. The CMYK codes start at 11.
        ''' </summary>
        BI_CMYK = 11
        BI_CMYKRLE8 = 12
        BI_CMYKRLE4 = 13
    End Enum

#End Region
