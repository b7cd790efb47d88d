' Declares kernel32 global-memory functions and flag constants as shared P/Invoke entry points,
' used to allocate, lock, size, unlock and free global memory blocks by handle.
Imports System.Runtime.InteropServices


Namespace Win32

Public MustInherit Class Kernel
#Region "enum and const"
    ''' <summary>
    ''' GlobalAlloc flag for a movable block, which must be locked with GlobalLock to get a usable
    ''' pointer.
    ''' </summary>
    Public Const GMEM_MOVEABLE As Integer = &H2
    Public Const GMEM_ZEROPOINT As Integer = &H40
    Public Const GMEM_ZEROINIT As Integer = &H40
#End Region

#Region "Kernel32 Api Procedures"

    <DllImport("kernel32.dll", EntryPoint:="GlobalSize", ExactSpelling:=True)>
    Public Shared Function GlobalSize(ByVal handle As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GlobalAlloc")>
    Public Shared Function GlobalAlloc(ByVal wFlags As Integer, ByVal dwBytes As Integer) As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GlobalUnlock")>
    Public Shared Function GlobalUnlock(ByVal hMem As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GlobalFree")>
    Public Shared Function GlobalFree(ByVal hMem As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Returns a pointer into the block; each lock is paired with a GlobalUnlock call.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GlobalLock")>
    Public Shared Function GlobalLock(ByVal hMem As IntPtr) As IntPtr
    End Function

#End Region

End Class

End Namespace
