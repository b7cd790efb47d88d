Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Threading.Tasks

''' <summary>
''' Custom HttpContent that sends the internal stream with progress notifications
''' </summary>
Friend Class StreamContentWithProgress
    Inherits HttpContent

    Private ReadOnly m_CloudService As CloudServices
    Private ReadOnly m_ContentStream As Stream
    Private ReadOnly m_BufferSize As Integer
    Private ReadOnly m_ProgressId As Integer

    Private m_ContentConsumend As Boolean

    Public Sub New(ByVal stream As Stream, ByVal bufferSize As Integer, ByVal cloud As CloudServices, ByVal id As Integer)
        If (stream Is Nothing) Then
            Throw New ArgumentNullException("stream")
        End If
        If cloud Is Nothing Then
            Throw New ArgumentNullException("cloud")
        End If
        If (bufferSize <= 0) Then
            Throw New ArgumentOutOfRangeException("bufferSize")
        End If

        m_CloudService = cloud
        m_ContentStream = stream
        m_BufferSize = bufferSize
        m_ProgressId = id
    End Sub

    Protected Overrides Function SerializeToStreamAsync(ByVal stream As Stream, ByVal context As TransportContext) As Task
        ' This runs before Task.Run, so a repeat send of a non-seekable stream throws right
        ' away.
        PrepareContent()
        ' The copy runs on a thread-pool thread, so progress events are raised off the
        ' caller's thread.
        Return Task.Run(Sub() DoSerialize(stream))
    End Function

    Private Sub DoSerialize(ByVal stream As Stream)
        ' In VB the array bound is the upper index, so the buffer holds m_BufferSize + 1
        ' bytes, and Read is given buffer.Length.
        Dim buffer = New Byte(m_BufferSize) {}
        Dim size As Long = m_ContentStream.Length
        Dim uploaded As Long = 0

        Using m_ContentStream
            Dim length As Integer = -1
            ' read data from m_ContentStream in a loop
            Do
                length = m_ContentStream.Read(buffer, 0, buffer.Length)
                If (length > 0) Then
                    ' write the data into the target stream
                    stream.Write(buffer, 0, length)
                    uploaded += length
                    ' Progress is the fraction already sent, from 0 to 1. For example, 2048 of
                    ' 8192 bytes gives 0.25. An empty stream never reaches this line, so there
                    ' is no division by zero.
                    m_CloudService.RaiseProgressEvent(m_ProgressId, CDbl(uploaded) / CDbl(size))
                End If
            Loop While (length > 0) ' end when Read(...) returns 0
        End Using
    End Sub

    ''' <summary>
    ''' Returning True lets the request carry a fixed Content-Length.
    ''' </summary>
    Protected Overrides Function TryComputeLength(ByRef length As Long) As Boolean
        length = m_ContentStream.Length
        Return True
    End Function

    ''' <summary>
    ''' This content owns the stream and disposes it here.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If (disposing) Then
            m_ContentStream.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub PrepareContent()
        If (m_ContentConsumend) Then
            If (m_ContentStream.CanSeek) Then
                ' Reset the stream position to 0 so the stream gets copied to the network buffer again.
                m_ContentStream.Position = 0
            Else
                Throw New InvalidOperationException("SR.net_http_content_stream_already_read")
            End If
        End If
        ' Mark the content as consumed so the Stream doesn't get copied to the network buffer again 
        ' for every request.
        m_ContentConsumend = True
    End Sub

End Class
