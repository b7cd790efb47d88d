Imports System.Net.Http

Namespace API
    ''' <summary>
    ''' Sends the API requests of the log tables over one HttpClient.
    ''' </summary>
    Public Class APIConsumer
        Private ReadOnly m_Client As HttpClient

        Public Sub New()
            Me.New(New HttpClient())
        End Sub

        Public Sub New(client As HttpClient)
            m_Client = client
        End Sub

        ''' <summary>
        ''' Sends the request (method, URL and content of the request) and returns the response;
        ''' with logResult the status is logged.
        ''' </summary>
        Public Async Function SendRequest(request As APIRequest, logResult As Boolean) As Task(Of HttpResponseMessage)
            Using message As New HttpRequestMessage(If(request.Method, HttpMethod.Get), request.URL) With {.Content = request.Content}
                Dim response = Await m_Client.SendAsync(message).ConfigureAwait(False)
                If logResult Then LogHandler.LogInfo(GetType(APIConsumer), $"{message.Method} {request.URL}: {CInt(response.StatusCode)} {response.ReasonPhrase}")
                Return response
            End Using
        End Function
    End Class
End Namespace
