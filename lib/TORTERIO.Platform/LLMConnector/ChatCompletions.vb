' Models the JSON body of a chat-completions request: a model name and an ordered list of
' messages, each with a role and a list of typed parts (text or an inline JPEG image). Newtonsoft
' serializes the classes by their JsonProperty names. Each part subclass sets the shared "type"
' field in its constructor, so the service can tell "text" from "image_url".
Imports Newtonsoft.Json

Namespace TORTERIO.LLMConnector.ChatCompletions

    Public Enum MessageRoles
        ''' <summary>
        ''' The names are lower-case because MessageContainer sends the value's ToString() unchanged
        ''' as the role.
        ''' </summary>
        system
        user
        assistant
    End Enum

    ''' <summary>Ein Teil einer Nachricht (Text oder Bild).</summary>
    Public MustInherit Class ContentObject
        <JsonProperty("type")>
        Public Property Type As String
    End Class

    Public Class TextContentObject
        Inherits ContentObject

        <JsonProperty("text")>
        Public Property Text As String

        Public Sub New(text As String)
            Type = "text"
            Me.Text = text
        End Sub
    End Class

    ''' <summary>Ein Bild als Data-URL (JPEG, Base64).</summary>
    Public Class ImageContainer
        <JsonProperty("url")>
        Public Property Url As String

        Public Sub New(base64 As String)
            ' Expects bare Base64 JPEG data. The data-URL prefix is added here, so passing a
            ' complete data URL would duplicate the prefix.
            Url = "data:image/jpeg;base64," & base64
        End Sub
    End Class

    Public Class ImageContentObject
        Inherits ContentObject

        <JsonProperty("image_url")>
        Public Property ImageUrl As ImageContainer

        Public Sub New(image As ImageContainer)
            Type = "image_url"
            ImageUrl = image
        End Sub
    End Class

    ''' <summary>Eine Nachricht des Gesprächs.</summary>
    Public Class MessageContainer
        <JsonProperty("role")>
        Public Property Role As String
        <JsonProperty("content")>
        Public ReadOnly Property Content As New List(Of ContentObject)

        Public Sub New(role As MessageRoles)
            Me.Role = role.ToString()
        End Sub

        Public Sub AddMessage(content As ContentObject)
            Me.Content.Add(content)
        End Sub
    End Class

    ''' <summary>Anfrage an die Chat-Completions-API; JsonConvert.SerializeObject ergibt den Rumpf der Anfrage.</summary>
    Public Class ChatCompletionBase
        <JsonProperty("model")>
        Public Property Model As String
        <JsonProperty("messages")>
        Public ReadOnly Property Messages As New List(Of MessageContainer)

        ''' <summary>Eine Anfrage mit Bildern an das Modell der Konfiguration.</summary>
        Public Shared Function GetImageChatCompletion(cfg As LLMConfig) As ChatCompletionBase
            ' Only the model is set. Messages are added afterwards with AddMessageContainer,
            ' before the object is serialized.
            Return New ChatCompletionBase With {.Model = cfg.Model}
        End Function

        Public Sub AddMessageContainer(message As MessageContainer)
            Messages.Add(message)
        End Sub

        Public Function GetChatCompletionEndpoint(cfg As LLMConfig) As String
            ' Appends "chat/completions" to the configured base address through LLMConfig.Url.
            Return cfg.Url("chat/completions")
        End Function
    End Class

End Namespace
