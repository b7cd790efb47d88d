' Reads file names and file contents from a drag-and-drop DataObject that carries virtual files
' instead of paths. GetData with a FileGroupDescriptor format parses the descriptor block into an
' array of names, while GetData with a format and an index asks the COM interface of the same
' object for the content of one file as a stream. The position of a name in the first result is
' the index to pass to the second.
Imports System.Runtime.InteropServices
Imports ComTypes = System.Runtime.InteropServices.ComTypes

Namespace TORTERIO.DragDrop

    ''' <summary>
    ''' Liest virtuelle Dateien (z.B. aus Outlook gezogene Mails und Anhänge) aus den Drag-and-Drop-Daten:
    ''' "FileGroupDescriptorW" liefert die Dateinamen, "FileContents" mit Index den Inhalt der Datei.
    ''' </summary>
    Public Class OutlookDataObject

        ''' <summary>
        ''' Bytes per descriptor entry in the wide-character format; the narrow format is 260 bytes
        ''' shorter because its name field holds 260 one-byte characters instead of 520 bytes.
        ''' </summary>
        Private Const FileDescriptorSize As Integer = 592
        ''' <summary>
        ''' Position of the name field inside each entry.
        ''' </summary>
        Private Const FileNameOffset As Integer = 72
        Private ReadOnly m_Data As DataObject

        Public Sub New(data As DataObject)
            m_Data = data
        End Sub

        ''' <summary>"FileGroupDescriptorW"/"FileGroupDescriptor": die Dateinamen; sonst die Daten des Formats.</summary>
        Public Function GetData(format As String) As Object
            If format.StartsWith("FileGroupDescriptor", StringComparison.OrdinalIgnoreCase) Then
                Dim unicode As Boolean = format.EndsWith("W", StringComparison.OrdinalIgnoreCase)
                Using ms As IO.MemoryStream = CType(m_Data.GetData(format), IO.MemoryStream)
                    Dim bytes As Byte() = ms.ToArray()
                    ' The first four bytes hold the entry count; the entries follow back to back.
                    Dim count As Integer = BitConverter.ToInt32(bytes, 0)
                    Dim size As Integer = If(unicode, FileDescriptorSize, FileDescriptorSize - 260)
                    Dim names(count - 1) As String
                    For i As Integer = 0 To count - 1
                        ' E.g. the second entry (i = 1) in the wide format starts its name at 4 +
                        ' 592 + 72 = 668.
                        Dim start As Integer = 4 + i * size + FileNameOffset
                        Dim name As String = If(unicode, Text.Encoding.Unicode.GetString(bytes, start, 520), Text.Encoding.Default.GetString(bytes, start, 260))
                        ' Names are cut at the first NUL character; a name filling the whole field
                        ' is kept whole.
                        names(i) = name.Substring(0, If(name.IndexOf(ChrW(0)) >= 0, name.IndexOf(ChrW(0)), name.Length))
                    Next
                    Return names
                End Using
            End If
            Return m_Data.GetData(format)
        End Function

        ''' <summary>Inhalt der Datei mit diesem Index (Format "FileContents"), Nothing wenn er fehlt.</summary>
        Public Function GetData(format As String, index As Integer) As IO.MemoryStream
            Dim com As ComTypes.IDataObject = TryCast(m_Data, ComTypes.IDataObject)
            ' Without the COM interface only the plain data of the format is available, and it is
            ' returned for index 0 alone.
            If com Is Nothing Then Return If(index = 0, TryCast(m_Data.GetData(format), IO.MemoryStream), Nothing)
            ' lindex selects the file, and only stream storage is requested, so contents offered
            ' solely in another medium are not asked for.
            Dim fmt As New ComTypes.FORMATETC With {
                .cfFormat = CShort(DataFormats.GetFormat(format).Id), .dwAspect = ComTypes.DVASPECT.DVASPECT_CONTENT,
                .lindex = index, .ptd = IntPtr.Zero, .tymed = ComTypes.TYMED.TYMED_ISTREAM}
            Dim medium As ComTypes.STGMEDIUM
            com.GetData(fmt, medium)
            If medium.unionmember = IntPtr.Zero Then Return Nothing
            Dim stream As ComTypes.IStream = CType(Marshal.GetObjectForIUnknown(medium.unionmember), ComTypes.IStream)
            Try
                Dim stat As ComTypes.STATSTG
                stream.Stat(stat, 1)
                ' The whole stream is read in a single call into a buffer of its reported size.
                Dim data(CInt(stat.cbSize) - 1) As Byte
                stream.Read(data, data.Length, IntPtr.Zero)
                Return New IO.MemoryStream(data)
            Finally
                ' Releases the runtime wrapper of the stream even when reading throws.
                Marshal.ReleaseComObject(stream)
            End Try
        End Function

    End Class

End Namespace
