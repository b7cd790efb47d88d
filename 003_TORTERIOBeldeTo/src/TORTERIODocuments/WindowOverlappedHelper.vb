' Walks the windows that lie before a starting window in z-order and reports whether any visible
' one intersects the control's screen rectangle. The start is the main window when a handle is
' given, else the control itself; the walk follows GW_HWNDPREV until GetWindow returns no handle.
Imports TORTERIO.BeldeTo.Win32

Namespace TORTERIODocuments

    ''' <summary>
    ''' Prüft, ob ein sichtbares Fenster, das in der Z-Reihenfolge über dem Hauptfenster liegt, das
    ''' Steuerelement (ganz oder teilweise) verdeckt.
    ''' </summary>
    Public NotInheritable Class WindowOverlappedHelper

        Private Const GW_HWNDPREV As UInteger = 3

        Private Declare Function GetWindow Lib "user32.dll" (hWnd As IntPtr, uCmd As UInteger) As IntPtr
        Private Declare Function IsWindowVisible Lib "user32.dll" (hWnd As IntPtr) As Boolean
        Private Declare Function GetWindowRect Lib "user32.dll" (hWnd As IntPtr, ByRef lpRect As RECT) As Boolean

        Public Shared Function IsOverlapped(ctlHwnd As IntPtr, mainHwnd As IntPtr) As Boolean
            Dim ctlRect As RECT
            ' Without a control handle or a readable rectangle the control counts as not
            ' overlapped.
            If ctlHwnd = IntPtr.Zero OrElse Not GetWindowRect(ctlHwnd, ctlRect) Then Return False
            Dim h As IntPtr = GetWindow(If(mainHwnd = IntPtr.Zero, ctlHwnd, mainHwnd), GW_HWNDPREV)
            While h <> IntPtr.Zero
                Dim r As RECT
                ' The tests are strict, so windows that only touch at an edge do not count: a
                ' window with Right 100 beside a control with Left 100 fails r.Right >
                ' ctlRect.Left.
                If IsWindowVisible(h) AndAlso GetWindowRect(h, r) AndAlso r.Left < ctlRect.Right AndAlso r.Right > ctlRect.Left AndAlso r.Top < ctlRect.Bottom AndAlso r.Bottom > ctlRect.Top Then
                    Return True
                End If
                h = GetWindow(h, GW_HWNDPREV)
            End While
            Return False
        End Function

    End Class

    ''' <summary>Lage des Plankopfs (Schriftfeld) beim Drucken.</summary>
    Public NotInheritable Class cPlkPos
        ''' <summary>Unten.</summary>
        Public Const U As String = "U"
    End Class

End Namespace
