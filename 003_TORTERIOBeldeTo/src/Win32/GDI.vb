' Declares gdi32 entry points for path drawing and for replaying enhanced metafiles, plus the
' callback type EnumEnhMetaFile calls for each record. Most use Declare; GetPath uses DllImport so
' its arrays can be marked In and Out and filled by the native call.
Imports System.Runtime.InteropServices

Namespace Win32

    ''' <summary>Aufruf eines EMF-Datensatzes durch EnumEnhMetaFile; 0 beendet die Aufzählung.</summary>
    Public Delegate Function EnhMetaFileProc(hdc As IntPtr, lpht As IntPtr, <[In]> ByRef lpmr As ENHMETARECORD, hHandles As Integer, data As IntPtr) As Integer

    ''' <summary>Funktionen aus gdi32 (Gerätekontext, Pfade, Pinsel, Metadateien).</summary>
    Public Class GDI

        Public Declare Function GetDeviceCaps Lib "gdi32.dll" (hdc As IntPtr, nIndex As Integer) As Integer
        Public Declare Function BeginPath Lib "gdi32.dll" (hdc As IntPtr) As Boolean
        Public Declare Function EndPath Lib "gdi32.dll" (hdc As IntPtr) As Boolean
        ''' <summary>
        ''' Turns curves of the current path into line segments, so GetPath afterwards returns only
        ''' points of straight lines.
        ''' </summary>
        Public Declare Function FlattenPath Lib "gdi32.dll" (hdc As IntPtr) As Boolean

        ''' <summary>
        ''' With nSize 0 it returns the number of points in the path; both arrays must then be sized
        ''' to that count for a second call that fills them.
        ''' </summary>
        <DllImport("gdi32.dll")>
        Public Shared Function GetPath(hdc As IntPtr, <[In], Out> lpPoints As POINT(), <[In], Out> lpTypes As Byte(), nSize As Integer) As Integer
        End Function

        ''' <summary>
        ''' Returns the previously selected object; a GDI object still selected into a DC must not
        ''' be deleted, so the old one is selected back first.
        ''' </summary>
        Public Declare Function SelectObject Lib "gdi32.dll" (hdc As IntPtr, hgdiobj As IntPtr) As IntPtr
        Public Declare Function PolyPolygon Lib "gdi32.dll" (hdc As IntPtr, lpPoints As POINT(), lpPolyCounts As Integer(), nCount As Integer) As Boolean
        Public Declare Function DeleteObject Lib "gdi32.dll" (hObject As IntPtr) As Boolean
        ''' <summary>
        ''' crColor is a COLORREF with red in the low byte, not a .NET ARGB value.
        ''' </summary>
        Public Declare Function CreateSolidBrush Lib "gdi32.dll" (crColor As Integer) As IntPtr
        Public Declare Function CreatePen Lib "gdi32.dll" (fnPenStyle As Integer, nWidth As Integer, crColor As Integer) As IntPtr
        Public Declare Function EnumEnhMetaFile Lib "gdi32.dll" (hdc As IntPtr, hemf As IntPtr, lpEnhMetaFunc As EnhMetaFileProc, lpData As IntPtr, lpRect As IntPtr) As Boolean
        ''' <summary>
        ''' Plays one record handed to the callback, with the callback's handle table and count.
        ''' </summary>
        Public Declare Function PlayEnhMetaFileRecord Lib "gdi32.dll" (hdc As IntPtr, lpHandletable As IntPtr, ByRef lpEnhMetaRecord As ENHMETARECORD, nHandles As Integer) As Boolean
        Public Declare Function PlayEnhMetaFile Lib "gdi32.dll" (hdc As IntPtr, hemf As IntPtr, ByRef lpRect As RECT) As Boolean
        ''' <summary>
        ''' cbBuffer limits how many bytes are written into lpemh; the result is the number of bytes
        ''' copied, 0 on failure.
        ''' </summary>
        Public Declare Function GetEnhMetaFileHeader Lib "gdi32.dll" (hemf As IntPtr, cbBuffer As Integer, ByRef lpemh As ENHMETAHEADER) As Integer

    End Class

End Namespace
