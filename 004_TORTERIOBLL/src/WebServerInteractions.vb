' Shared events let any code raise Unzip360Data and UserForToken through the Raise methods, and
' subscribers answer by writing into the argument objects; WebServerPath, Version and BuildDate
' are process-wide shared values.
Imports TORTERIO.BLL.Documents
Imports Secure.Interface

Public Class WebServerInteractions
    Public Shared WebServerPath As String
    Public Shared Version As Version
    Public Shared BuildDate As Date

    ''' <summary>
    ''' With no subscribers, RaiseEvent does nothing, so the argument fields keep their defaults.
    ''' </summary>
    Public Shared Event Unzip360Data(sender As Object, e As Unzip360DataEventArgs)
    Public Shared Event UserForToken(sender As Object, e As UserForTokenArgs)

    Public Shared Sub RaiseUnzipDataEvent(sender As Object, e As Unzip360DataEventArgs)
        RaiseEvent Unzip360Data(sender, e)
    End Sub

    Public Shared Sub RaiseUserForToken(sender As Object, e As UserForTokenArgs)
        RaiseEvent UserForToken(sender, e)
    End Sub


    Public Class Unzip360DataEventArgs
        Inherits WebServerEventArgs

        Public Path As String
        Public Doc As Document
        ''' <summary>
        ''' Stays empty until a handler assigns it.
        ''' </summary>
        Public PathGuid As String = ""

        Public Sub New(security As SecurityProviderBase, path As String, doc As Document)
            MyBase.New(security)
            Me.Path = path
            Me.Doc = doc
        End Sub
    End Class

    Public Class UserForTokenArgs
        Inherits EventArgs

        Public token As String
        ''' <summary>
        ''' Stays Nothing unless a handler sets it while the event is being raised.
        ''' </summary>
        Public User As WebApiBase.RKVViewWebUser = Nothing
        Public Sub New(token As String)
            Me.token = token
        End Sub
    End Class

    Public Class WebServerEventArgs
        Inherits EventArgs

        Public Security As SecurityProviderBase
        Public Sub New(security As SecurityProviderBase)
            Me.Security = security
        End Sub
    End Class

End Class
