' Wraps one conversation on the Assistants API. GetAIThreadAsync creates the thread and stores its
' id in ThreadId, which every instance method uses to build its request path. A run reads the
' messages already on the thread, so AddUserMessageAsync has to come before RunThreadAsync. The
' run's state is then polled with GetThreadStatusAsync, and the reply is read with
' GetMessagesAsync and GetMessageByIDAsync. All calls go through GeneralUtils.SendAsync, so any
' error status surfaces as an HttpRequestException.
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace TORTERIO.LLMConnector.Threads

    ''' <summary>Eine Datei, die einer Nachricht mit den Werkzeugen angehängt wird, die sie lesen.</summary>
    Public Class AttachmentObject
        ''' <summary>
        ''' Serialized with JArray.FromObject, so the JSON names are "file_id" and "tools", and each
        ''' tool becomes an object with a "type" field.
        ''' </summary>
        <JsonProperty("file_id")>
        Public Property FileId As String
        <JsonProperty("tools")>
        Public Property Tools As FileTool()

        Public Sub New(fileId As String, tools As FileTool())
            Me.FileId = fileId
            Me.Tools = tools
        End Sub
    End Class

    ''' <summary>Ein Gesprächsfaden der Assistants-API: Nachrichten anhängen, den Assistenten laufen lassen, Antwort lesen.</summary>
    Public Class LLMThreadBase
        Public Property ThreadId As String

        Public Shared Async Function GetAIThreadAsync(cfg As LLMConfig) As Task(Of LLMThreadBase)
            ' The empty object sends "{}", which creates a thread without any messages.
            Dim result = Await GeneralUtils.SendAsync(cfg, HttpMethod.Post, "threads", New JObject)
            Return New LLMThreadBase With {.ThreadId = result("id").ToString()}
        End Function

        Public Async Function AddUserMessageAsync(prompt As String, cfg As LLMConfig, attachments As AttachmentObject()) As Task(Of Boolean)
            Dim body As New JObject From {{"role", "user"}, {"content", prompt}}
            ' The attachments key is added only when there is at least one attachment; Nothing or
            ' an empty array sends a plain message.
            If attachments IsNot Nothing AndAlso attachments.Length > 0 Then body("attachments") = JArray.FromObject(attachments)
            Dim result = Await GeneralUtils.SendAsync(cfg, HttpMethod.Post, "threads/" & ThreadId & "/messages", body)
            ' An error status has already thrown in SendAsync, so this checks only that the
            ' response carries an id.
            Return result("id") IsNot Nothing
        End Function

        ''' <summary>Wartet (bis zum Timeout der Konfiguration), bis der Dienst die Datei verarbeitet hat.</summary>
        Public Async Function IsDocumentProcessedAsync(fileId As String, cfg As LLMConfig) As Task(Of Boolean)
            ' The deadline comes from TimeOut, with the same 45-second default as the HTTP client.
            Dim until As Date = Now.AddMilliseconds(If(cfg.TimeOut > 0, cfg.TimeOut, 45000))
            Do
                ' A missing status gives Nothing, which matches neither case below, so polling
                ' continues until the deadline.
                Dim status As String = (Await GeneralUtils.SendAsync(cfg, HttpMethod.Get, "files/" & fileId))("status")?.ToString()
                If status = "processed" Then Return True
                ' The deadline is checked after each poll, so at least one request is always made.
                ' With one-second pauses, the default allows about 45 polls plus request time.
                If status = "error" OrElse Now > until Then Return False
                Await Task.Delay(1000)
            Loop
        End Function

        ''' <summary>Startet den Assistenten der Konfiguration auf dem Faden und liefert die Id des Laufs.</summary>
        Public Async Function RunThreadAsync(cfg As LLMConfig) As Task(Of String)
            ' Starts the assistant whose id is set in the configuration.
            Dim result = Await GeneralUtils.SendAsync(cfg, HttpMethod.Post, "threads/" & ThreadId & "/runs", New JObject From {{"assistant_id", cfg.AssistantId}})
            Return result("id").ToString()
        End Function

        ''' <summary>Status des Laufs (Name aus ThreadRunStatus).</summary>
        Public Async Function GetThreadStatusAsync(runId As String, cfg As LLMConfig) As Task(Of String)
            Return (Await GeneralUtils.SendAsync(cfg, HttpMethod.Get, "threads/" & ThreadId & "/runs/" & runId))("status").ToString()
        End Function

        ''' <summary>Id der neuesten Antwort des Assistenten, sonst GeneralAIConsts.Errors.NoMessages.</summary>
        Public Async Function GetMessagesAsync(cfg As LLMConfig) As Task(Of String)
            Dim result = Await GeneralUtils.SendAsync(cfg, HttpMethod.Get, "threads/" & ThreadId & "/messages?order=desc")
            ' With order=desc the newest messages come first, so the first assistant message is
            ' the latest reply. If the response has no "data", msg is Nothing.
            Dim msg = result("data")?.FirstOrDefault(Function(m) m("role")?.ToString() = "assistant")
            Return If(msg Is Nothing, GeneralAIConsts.Errors.NoMessages.ToString(), msg("id").ToString())
        End Function

        ''' <summary>Text der Nachricht, sonst GeneralAIConsts.Errors.NoMessages.</summary>
        Public Async Function GetMessageByIDAsync(messageId As String, cfg As LLMConfig) As Task(Of String)
            Dim result = Await GeneralUtils.SendAsync(cfg, HttpMethod.Get, "threads/" & ThreadId & "/messages/" & messageId)
            ' Only text parts are read; other part types are skipped, and several text parts are
            ' joined with line feeds.
            Dim texts = result("content")?.Where(Function(c) c("type")?.ToString() = "text").Select(Function(c) c("text")("value").ToString()).ToList()
            ' Returns the same "NoMessages" marker as GetMessagesAsync, so callers can check both
            ' results against the enum name.
            Return If(texts Is Nothing OrElse texts.Count = 0, GeneralAIConsts.Errors.NoMessages.ToString(), String.Join(vbLf, texts))
        End Function
    End Class

End Namespace
