' Shapes the chat completions request body, whose public fields are serialized as they are.
' GPTPrompt holds one user message whose content list has a text part with the prompt and an image
' part, whose URL GPT_ImageObject builds as a base64 JPEG data URL.
Namespace GPT
Public Class GPTPrompt
    Public model As String
    Public messages As List(Of Dictionary(Of String, Object))
    Public temperature As Integer = 1

    Public Sub New(model As String, prompt As String, content As String, Optional isImage As Boolean = True)
        ' Any model outside these three names falls back to "gpt-4mini".
        If model = "gpt-4o" OrElse model = "gpt-3.5-turbo" OrElse model = "gpt-4mini" Then
            Me.model = model
        Else
            Me.model = "gpt-4mini"
        End If

        Dim tMessage As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        messages = New List(Of Dictionary(Of String, Object))

        Dim tValuesList As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object))

        Dim tDictText As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

        tDictText.Add("type", "text")
        tDictText.Add("text", prompt)

        tValuesList.Add(tDictText)

        Dim tDictImg As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

        tDictImg.Add("type", "image_url")
        tDictImg.Add("image_url", New GPT_ImageObject(content))

        tValuesList.Add(tDictImg)

        tMessage.Add("role", "user")
        tMessage.Add("content", tValuesList)

        messages.Add(tMessage)
    End Sub


End Class

Friend Class GPT_ImageObject
    Public url As String
    Public Sub New(url As String)
        ' Prefixes the base64 payload so the API receives the image inline as a data URL.
        Me.url = "data:image/jpeg;base64," & url
    End Sub
End Class
End Namespace
