' Holds the plumbing shared by the AI calls. LLMConfig carries the endpoint, key, timeout and
' model; GeneralUtils builds an authenticated HttpClient from it, and SendAsync sends each
' request, turning an error status into an exception and the response body into JSON. File upload
' and deletion both go through SendAsync. ClearOutput and ProcessPromptOutput turn a model's
' free-text reply into JSON and then into three text fields. The enums supply the lower-case
' strings sent to the service, and PromptFilterObject builds the "Type|Value;..." filter text.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace TORTERIO.LLMConnector

    ''' <summary>Wie ein Dokument von der KI verarbeitet wird.</summary>
    Public Enum AIProcessingOption
        ''' <summary>Kategorisieren; die Antwort ist JSON.</summary>
        Category
        ''' <summary>Nur nach dem gespeicherten Prompt, ohne Formatvorgabe.</summary>
        ImageOnly
    End Enum

    ''' <summary>
    ''' The members are lower-case with underscores so their names match the status strings that
    ''' GetThreadStatusAsync returns.
    ''' </summary>
    Public Enum ThreadRunStatus
        queued
        in_progress
        requires_action
        cancelling
        cancelled
        failed
        completed
        incomplete
        expired
    End Enum

    Public Enum UploadPurposes
        ''' <summary>
        ''' The member name is sent as the "purpose" form field in UploadFileAsync.
        ''' </summary>
        assistants
        vision
    End Enum

    Public Enum EFileTools
        file_search
        code_interpreter
    End Enum

    Public Class GeneralAIConsts
        Public Enum Errors
            NoMessages
        End Enum
    End Class

    ''' <summary>
    ''' Zugang zum KI-Dienst. Endpoint ist die Basisadresse einer OpenAI-kompatiblen API (Einstellung AI_Endpoint,
    ''' ohne Angabe die von OpenAI); Provider "Azure" meldet sich mit api-key statt Bearer an.
    ''' </summary>
    Public Class LLMConfig
        Public Const OpenAIEndpoint As String = "https://api.openai.com/v1"

        Public Property Provider As String
        Public Property ApiKey As String
        Public Property Endpoint As String
        Public Property AssistantId As String
        ''' <summary>Timeout in Millisekunden.</summary>
        Public Property TimeOut As Integer
        Public Property Model As String

        Public Shared Function CreateLLMConfig(provider As String, apiKey As String, endpoint As String, assistantId As String, timeOut As Integer, model As String) As LLMConfig
            ' An empty or missing endpoint falls back to the OpenAI base address. A trailing slash
            ' is removed so that Url never produces "//"; for example, a base ending in "/v1/"
            ' becomes ".../v1", and Url("files") gives ".../v1/files".
            Return New LLMConfig With {.Provider = provider, .ApiKey = apiKey, .Endpoint = If(String.IsNullOrEmpty(endpoint), OpenAIEndpoint, endpoint.TrimEnd("/"c)),
                                       .AssistantId = assistantId, .TimeOut = timeOut, .Model = model}
        End Function

        Public Function Url(path As String) As String
            ' Expects a path without a leading slash.
            Return Endpoint & "/" & path
        End Function
    End Class

    ''' <summary>Eine Datei, die dem KI-Dienst übergeben wird.</summary>
    Public Class UploadDocConfig
        Public Property FileName As String
        Public Property Data As Byte()
        Public Property MimeType As String
        Public Property Purpose As UploadPurposes

        Public Sub New(fileName As String, data As Byte(), mimeType As String, purpose As UploadPurposes)
            Me.FileName = fileName
            Me.Data = data
            Me.MimeType = mimeType
            Me.Purpose = purpose
        End Sub
    End Class

    ''' <summary>Werkzeug, mit dem der Assistent eine angehängte Datei liest.</summary>
    Public Class FileTool
        <JsonProperty("type")>
        Public Property Type As String

        Public Sub New(tool As EFileTools)
            Type = tool.ToString()
        End Sub
    End Class

    Public Class GeneralUtils

        Public Shared Function GetHttpClient(cfg As LLMConfig) As HttpClient
            ' A TimeOut of zero or less means 45000 ms, that is 45 seconds.
            Dim client As New HttpClient With {.Timeout = TimeSpan.FromMilliseconds(If(cfg.TimeOut > 0, cfg.TimeOut, 45000))}
            ' The provider name is compared case-insensitively, so "azure" also selects the
            ' api-key header.
            If String.Equals(cfg.Provider, "Azure", StringComparison.OrdinalIgnoreCase) Then
                client.DefaultRequestHeaders.Add("api-key", cfg.ApiKey)
            Else
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", cfg.ApiKey)
            End If
            ' Every request built from this client carries the header, including chat and file
            ' calls.
            client.DefaultRequestHeaders.Add("OpenAI-Beta", "assistants=v2")
            Return client
        End Function

        ''' <summary>Sendet eine Anfrage und liefert die JSON-Antwort; ein Fehlerstatus wirft mit dem Text der Antwort.</summary>
        Friend Shared Async Function SendAsync(cfg As LLMConfig, method As HttpMethod, path As String, Optional body As Object = Nothing) As Task(Of JToken)
            ' A fresh client is created for each request and disposed together with it.
            Using client = GetHttpClient(cfg), request As New HttpRequestMessage(method, cfg.Url(path))
                ' Ready-made HttpContent, such as the multipart upload, is sent as is. Any other
                ' non-null body is serialized to UTF-8 JSON, and Nothing sends no body, as for GET
                ' and DELETE.
                If TypeOf body Is HttpContent Then
                    request.Content = CType(body, HttpContent)
                ElseIf body IsNot Nothing Then
                    request.Content = New StringContent(JsonConvert.SerializeObject(body), Text.Encoding.UTF8, "application/json")
                End If
                Using response = Await client.SendAsync(request)
                    ' The body is read before the status check so the exception message can
                    ' include the service's error text.
                    Dim text As String = Await response.Content.ReadAsStringAsync()
                    ' The message looks like "404 files/abc: " followed by the response body.
                    If Not response.IsSuccessStatusCode Then Throw New HttpRequestException(String.Format("{0} {1}: {2}", CInt(response.StatusCode), path, text))
                    ' An empty body yields an empty JObject, so callers that index a field get
                    ' Nothing instead of a parse error.
                    Return If(String.IsNullOrWhiteSpace(text), New JObject, JToken.Parse(text))
                End Using
            End Using
        End Function

        ''' <summary>Lädt die Datei hoch und liefert ihre Id.</summary>
        Public Shared Async Function UploadFileAsync(cfg As LLMConfig, upload As UploadDocConfig) As Task(Of String)
            Dim content As New MultipartFormDataContent
            content.Add(New StringContent(upload.Purpose.ToString()), "purpose")
            Dim file As New ByteArrayContent(upload.Data)
            ' Falls back to a generic binary type when no MIME type is given.
            file.Headers.ContentType = New MediaTypeHeaderValue(If(String.IsNullOrEmpty(upload.MimeType), "application/octet-stream", upload.MimeType))
            ' A null file name becomes "upload", so the file field always has a name.
            content.Add(file, "file", If(upload.FileName, "upload"))
            Dim result = Await SendAsync(cfg, HttpMethod.Post, "files", content)
            Return result("id").ToString()
        End Function

        Public Shared Async Function DeleteFileAsync(cfg As LLMConfig, fileId As String) As Task
            Await SendAsync(cfg, HttpMethod.Delete, "files/" & fileId)
        End Function

        ''' <summary>
        ''' Bereinigt eine JSON-Antwort der KI (Markdown-Zaun, Text um das JSON) zu einer Liste von Objekten;
        ''' Item2 sagt, ob das gelungen ist.
        ''' </summary>
        Public Shared Function ClearOutput(reply As String) As Tuple(Of JArray, Boolean)
            ' Markdown fences are removed wherever they occur, not only at the ends of the reply.
            Dim text As String = If(reply, "").Replace("```json", "").Replace("```", "").Trim()
            Dim first As Integer = text.IndexOfAny({"["c, "{"c})
            ' Keeps the span from the first opening bracket to the last closing one. For example,
            ' 'Result: {"a":1} done' leaves '{"a":1}'.
            Dim last As Integer = Math.Max(text.LastIndexOf("]"c), text.LastIndexOf("}"c))
            ' If there is no bracket, or the last closing bracket comes before the first opening
            ' one, the result is an empty array and False.
            If first < 0 OrElse last < first Then Return Tuple.Create(New JArray, False)
            Try
                Dim token As JToken = JToken.Parse(text.Substring(first, last - first + 1))
                ' A single object is wrapped in a one-element array, so callers handle both reply
                ' shapes the same way.
                Dim arr As JArray = If(TypeOf token Is JArray, CType(token, JArray), New JArray(token))
                ' Success also requires the first element to be an object. For example, "[1,2]"
                ' parses but still returns False.
                Return Tuple.Create(arr, arr.Count > 0 AndAlso TypeOf arr(0) Is JObject)
            Catch ex As JsonException
                Return Tuple.Create(New JArray, False)
            End Try
        End Function

        ''' <summary>Bezeichnung, Schlagwörter und Schlagwörter 2 aus dem ersten Objekt der Antwort (Listen mit ";" verbunden).</summary>
        Public Shared Function ProcessPromptOutput(output As JArray) As Tuple(Of String, String, String)
            ' An empty array or a non-object first element gives Nothing, and then all three
            ' fields come back as "".
            Dim obj As JObject = TryCast(output.FirstOrDefault(), JObject)
            ' The alternative key spellings are tried in order, and the first key present wins.
            Return Tuple.Create(Field(obj, "bezeichnung"), Field(obj, "schlagwörter", "schlagwoerter", "schlagworte"), Field(obj, "schlagwörter2", "schlagwoerter2", "schlagworte2"))
        End Function

        Private Shared Function Field(obj As JObject, ParamArray keys() As String) As String
            If obj Is Nothing Then Return ""
            For Each k In keys
                Dim t As JToken = obj.GetValue(k, StringComparison.OrdinalIgnoreCase)
                If t Is Nothing Then Continue For
                ' Array items are joined with ";". For example, ["Riss","Wand"] becomes
                ' "Riss;Wand", without quotes, because JValue.ToString returns the raw value.
                If TypeOf t Is JArray Then Return String.Join(";", t.Select(Function(x) x.ToString()))
                Return t.ToString()
            Next
            Return ""
        End Function
    End Class

    ''' <summary>Filter der Prompt-Zuordnungen; ToString ergibt "Modul|x;Bereich|y;SubBereich|z" (leere Teile entfallen).</summary>
    Public Class PromptFilterObject
        Public Property Modul As String
        Public Property Bereich As String
        Public Property SubBereich As String

        Public Overrides Function ToString() As String
            Dim parts As New List(Of String)
            ' For example, Modul "WebPlan" with SubBereich "Kategorisierung" gives
            ' "Modul|WebPlan;SubBereich|Kategorisierung".
            If Not String.IsNullOrEmpty(Modul) Then parts.Add(Prompts.TypeKeys.Modul.ToString() & "|" & Modul)
            If Not String.IsNullOrEmpty(Bereich) Then parts.Add(Prompts.TypeKeys.Bereich.ToString() & "|" & Bereich)
            If Not String.IsNullOrEmpty(SubBereich) Then parts.Add(Prompts.TypeKeys.SubBereich.ToString() & "|" & SubBereich)
            Return String.Join(";", parts)
        End Function
    End Class

    ''' <summary>Ein gespeicherter Prompt (T_AI_Prompts) mit seinen Zuordnungen.</summary>
    Public Class PromptDBEntry
        Public Property ID As String
        Public Property DisplayName As String
        Public Property Content As String
        Public Property Assigns As Dictionary(Of Prompts.TypeKeys, String)
    End Class

End Namespace
