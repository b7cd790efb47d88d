' Opens the default mail program's compose window through Simple MAPI. AddRecipientTo and
' AddAttachment collect addresses and file paths. SendMailPopup then copies them into unmanaged
' arrays of MapiRecipDesc and MapiFileDesc, points a MapiMessage at those arrays and calls
' MAPISendMail with the logon-UI and dialog flags. Each ToArray call registers a cleanup action,
' and SendMailPopup runs all of them in its Finally block, so the native memory only lives for the
' duration of the call. Nothing clears the two lists, so calling SendMailPopup a second time on
' the same instance reuses every earlier recipient and attachment.
Imports System.Runtime.InteropServices

Namespace SendEmailTo
    ''' <summary>
    ''' Opens the mail window of the default mail program (Simple MAPI, MAPISendMail) with
    ''' recipients and attachments filled in.
    ''' </summary>
    Public Class MAPI
        Private ReadOnly m_Recipients As New List(Of String)
        Private ReadOnly m_Attachments As New List(Of String)

        ''' <summary>
        ''' MAPI_LOGON_UI lets MAPI prompt for a logon, and MAPI_DIALOG shows the compose window
        ''' instead of sending at once. MAPI_TO marks a recipient as a primary (To) recipient.
        ''' </summary>
        Private Const MAPI_LOGON_UI As Integer = &H1
        Private Const MAPI_DIALOG As Integer = &H8
        Private Const MAPI_TO As Integer = 1

        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
        Private Class MapiMessage
            Public reserved As Integer
            Public subject As String
            Public noteText As String
            Public messageType As String
            Public dateReceived As String
            Public conversationID As String
            Public flags As Integer
            Public originator As IntPtr
            Public recipCount As Integer
            Public recips As IntPtr
            Public fileCount As Integer
            Public files As IntPtr
        End Class

        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
        Private Structure MapiRecipDesc
            Public reserved As Integer
            Public recipClass As Integer
            ''' <summary>
            ''' These ANSI strings are allocated by StructureToPtr and released by DestroyStructure
            ''' in the cleanup action that ToArray registers.
            ''' </summary>
            Public name As String
            Public address As String
            Public eIDSize As Integer
            Public entryID As IntPtr
        End Structure

        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
        Private Structure MapiFileDesc
            Public reserved As Integer
            Public flags As Integer
            Public position As Integer
            Public path As String
            Public name As String
            Public type As IntPtr
        End Structure

        <DllImport("MAPI32.DLL", CharSet:=CharSet.Ansi)>
        Private Shared Function MAPISendMail(session As IntPtr, hwnd As IntPtr, message As MapiMessage, flags As Integer, reserved As Integer) As Integer
        End Function

        Public Sub AddRecipientTo(address As String)
            m_Recipients.Add(address)
        End Sub

        Public Sub AddAttachment(path As String)
            m_Attachments.Add(path)
        End Sub

        ''' <summary>
        ''' Shows the mail window; returns the MAPI result (0 = sent, 1 = cancelled).
        ''' </summary>
        Public Function SendMailPopup(subject As String, body As String) As Integer
            Dim msg As New MapiMessage With {.subject = subject, .noteText = body, .recipCount = m_Recipients.Count, .fileCount = m_Attachments.Count}
            Dim frees As New List(Of Action)
            Try
                ' The "SMTP:" prefix gives the address type, while name carries the bare address
                ' for display.
                msg.recips = ToArray(m_Recipients.Select(Function(a) New MapiRecipDesc With {.recipClass = MAPI_TO, .name = a, .address = "SMTP:" & a}), frees)
                ' A position of -1 means the attachment is not placed at a point in the body text.
                msg.files = ToArray(m_Attachments.Select(Function(f) New MapiFileDesc With {.position = -1, .path = f, .name = IO.Path.GetFileName(f)}), frees)
                ' Passing zero for both the session and the window handle means there is no
                ' existing session and no parent window.
                Return MAPISendMail(IntPtr.Zero, IntPtr.Zero, msg, MAPI_LOGON_UI Or MAPI_DIALOG, 0)
            Finally
                ' This also runs when marshalling or MAPISendMail throws. Because ToArray
                ' registers its cleanup before copying, a partly filled block is freed as well.
                For Each free In frees
                    free()
                Next
            End Try
        End Function

        ''' <summary>
        ''' Copies the structures into one unmanaged block; frees gets what releases the strings in it
        ''' and the block.
        ''' </summary>
        Private Shared Function ToArray(Of T As Structure)(items As IEnumerable(Of T), frees As List(Of Action)) As IntPtr
            Dim list = items.ToList
            ' An empty list yields a null pointer, which matches the count of zero already set in
            ' the message, and registers no cleanup.
            If list.Count = 0 Then Return IntPtr.Zero
            Dim size = Marshal.SizeOf(GetType(T))
            Dim block = Marshal.AllocHGlobal(size * list.Count)
            ' copied counts only the structures actually written, so DestroyStructure never
            ' touches uninitialised slots if StructureToPtr throws partway through.
            Dim copied = 0
            ' The lambda captures copied by reference, so it sees the final count when it runs
            ' later in SendMailPopup.
            frees.Add(Sub()
                          For i = 0 To copied - 1
                              Marshal.DestroyStructure(block + i * size, GetType(T))
                          Next
                          Marshal.FreeHGlobal(block)
                      End Sub)
            For i = 0 To list.Count - 1
                ' For three recipients the block holds 3*size bytes, and the structures go to
                ' offsets 0, size and 2*size. fDeleteOld is False because fresh AllocHGlobal
                ' memory holds no earlier structure.
                Marshal.StructureToPtr(list(i), block + i * size, False)
                copied += 1
            Next
            Return block
        End Function
    End Class
End Namespace
