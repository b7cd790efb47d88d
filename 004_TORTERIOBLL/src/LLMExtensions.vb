' Sends stored documents to a configured LLM and returns its answers as JSON strings, and manages
' the prompt texts, prompt assignments and access checks around that. Web entry points resolve the
' prompt selection and then block on the async pipeline. CategorizeDoc resolves the prompt text,
' adds output-format instructions, and routes by file extension. Office-style and text files go
' through a file upload and an assistant thread run (CategorizePDF). Images are sent inline as a
' thumbnail in one chat completion (CategorizeImage). Failures are reported as small JSON objects
' with an "error" key rather than as exceptions, so callers must check the returned text.
Imports TORTERIO.BLL.Documents
Imports TORTERIO.LLMConnector
Imports TORTERIO.LLMConnector.Prompts
Imports TORTERIO.LLMConnector.Secure
Imports TORTERIO.LLMConnector.ChatCompletions
Imports Newtonsoft.Json
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure
Public Class LLMExtensions
    ''' <summary>
    ''' Prompt IDs used when a caller selects "Default" (document prompts) or "WPDefault" (web plan
    ''' prompts); both are looked up like any other prompt ID.
    ''' </summary>
    Public Const DefaultDocPromptID As String = "C5CB3B3E-E69A-47D0-B5C2-473409014F74"
    Public Const DefaultMangelPromptID As String = "F76A38D1-F50B-44E3-8F13-614991A9FA99"

    ''' <summary>
    ''' Runs one web plan analysis synchronously and returns only the prepared analysis, dropping
    ''' the plan file name that the logic method also returns.
    ''' </summary>
    <WebFunction("web", requestType:=WebFunction.RequestTypes.POST, securityFuncName:="IsBaudokuAIAllowed")>
    Public Shared Function CategorizeDocWebPlan(ByVal ds As TORTERIODataSource, ByVal sec As Secure.Interface.ISecurityProvider, ByVal docId As Integer, ByVal promptSelection As String) As WebApiBase.WebFunction.JsonString
        ' SecurityProtocol is a process-wide static setting, so this forces TLS 1.2 for every
        ' later outbound HTTPS call in the process, not just this request.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        If promptSelection = "WPDefault" Then promptSelection = DefaultMangelPromptID
        ' Task.Run plus Wait blocks the request thread until the whole async pipeline, including
        ' thread polling, has finished.
        Dim task As Task(Of (String, String)) = Task.Run(Function() CategorizeWebPlanLogic(ds, sec, docId, promptSelection))
        task.Wait()
        Return New WebApiBase.WebFunction.JsonString(task.Result.Item1)
    End Function

    ''' <summary>
    ''' Analyses several documents one after another; each document waits for the previous one to
    ''' finish.
    ''' </summary>
    <WebFunction("web", requestType:=WebFunction.RequestTypes.POST, securityFuncName:="IsBaudokuAIAllowed")>
    Public Shared Function CategorizeDocsWebPlan(ByVal ds As TORTERIODataSource, ByVal sec As Secure.Interface.ISecurityProvider, ByVal docIds As Integer(), ByVal promptSelection As String) As WebApiBase.WebFunction.JsonString
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        If promptSelection = "WPDefault" Then promptSelection = DefaultMangelPromptID
        Dim analyses As New List(Of String)
        Dim namesList As New List(Of String)
        ' The analyses and namesList lists grow in step, so index i in both refers to docIds(i);
        ' PrepareOutputsForClient receives them paired that way.
        For i As Integer = 0 To docIds.Length - 1
            Dim task As Task(Of (String, String)) = Task.Run(Function() CategorizeWebPlanLogic(ds, sec, docIds(i), promptSelection))
            task.Wait()
            analyses.Add(task.Result.Item1)
            namesList.Add(task.Result.Item2)
        Next

        ' An error JSON from one document is still added as that document's analysis, so the
        ' combined output can mix results and error objects.
        Dim prepResults = WebPlan.PrepareOutputsForClient(analyses, namesList)

        Return New WebApiBase.WebFunction.JsonString(prepResults)
    End Function

    ''' <summary>
    ''' Unlike the web plan variants, this passes promptSelection to CategorizeDoc as a prompt ID
    ''' with customprompt False, so it is looked up in the prompt store rather than used as literal
    ''' text.
    ''' </summary>
    <WebFunction("web", requestType:=WebFunction.RequestTypes.POST, securityFuncName:="IsDokumentAIAllowed")>
    Public Shared Function CategorizeDocWeb(ByVal ds As TORTERIODataSource, ByVal sec As Secure.Interface.ISecurityProvider, ByVal docId As String, ByVal promptSelection As String) As WebApiBase.WebFunction.JsonString
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Dim doc As Document
        doc = DocumentHelper.GetDocumentWeb(docId, ds, True)
        Dim task As Task(Of String) = Task.Run(Function() CategorizeDoc(ds, sec, doc, AIProcessingOption.Category, promptSelection, Nothing, False))
        ' Reading task.Result blocks until the categorization finishes.
        Return New WebApiBase.WebFunction.JsonString(task.Result)
    End Function

#Region "LLM Config"

    ''' <summary>
    ''' Builds a full config only to test it; a missing key or assistant ID is therefore also logged
    ''' as an error on every check.
    ''' </summary>
    Public Shared Function IsLLLMConfigured(ByVal ds As TORTERIODataSource) As Boolean
        Dim ll = CreateLLMConfig(ds)
        Return ll IsNot Nothing

    End Function
    ''' <summary>
    ''' Returns Nothing unless both an API key and an assistant ID are configured; provider,
    ''' endpoint, timeout and model fall back to their defaults.
    ''' </summary>
    Public Shared Function CreateLLMConfig(ByVal ds As TORTERIODataSource) As LLMConfig
        Dim ApiKey As String = GetAPIKey(ds)
        If ApiKey Is Nothing Then
            LogHandler.LogError(GetType(LLMExtensions), "No Api-Key Specified")
            Return Nothing
        End If
        Dim assistantID As String = GetAssistantID(ds)
        ' VB's = Nothing on a string is also true for an empty string, so an empty AI_AssistantID
        ' counts as missing, whereas the API key check above only catches a missing value.
        If assistantID = Nothing Then
            LogHandler.LogError(GetType(LLMExtensions), "No Assistant ID specified.")
            Return Nothing
        End If


        ' The timeout is passed in milliseconds; with the default 45 seconds, GetLLMTimeOut yields
        ' "45000" and CInt makes it 45000.
        Return LLMConfig.CreateLLMConfig(
            GetProvider(ds),
            ApiKey,
            GetEndPoint(ds),
            assistantID,
            CInt(GetLLMTimeOut(ds)),
            GetModelName(ds))

    End Function

    Public Shared Function GetAssistantID(ByVal ds As TORTERIODataSource) As String
        Return FMWebLayer.GetWebConfigProperty(ds, "AI_AssistantID", Nothing)
    End Function
    Public Shared Function IsServerInternetConnectionEnabled(ByVal ds As TORTERIODataSource) As Boolean
        Return FMWebLayer.GetWebConfigBoolean(ds, "RKVView_InternetConnectionEnabled", True)
    End Function

    Public Shared Function GetProvider(ByVal ds As TORTERIODataSource) As String
        Return FMWebLayer.GetWebConfigProperty(ds, "AI_Provider", "OpenAI")
    End Function
    Public Shared Function GetEndPoint(ByVal ds As TORTERIODataSource) As String
        Return FMWebLayer.GetWebConfigProperty(ds, "AI_Endpoint", Nothing)
    End Function

    Public Shared Function GetAPIKey(ByVal ds As TORTERIODataSource) As String
        Return FMWebLayer.GetWebConfigProperty(ds, "AI_ApiKey", Nothing)
    End Function

    Public Shared Function GetLLMTimeOut(ByVal ds As TORTERIODataSource) As String
        ' AI_TimeOut is read in seconds and returned in milliseconds as text, e.g. "30" becomes
        ' "30000"; a value that is not numeric makes CDbl throw.
        Return CStr(CDbl(FMWebLayer.GetWebConfigProperty(ds, "AI_TimeOut", CStr(45))) * 1000)
    End Function

    Public Shared Function GetModelName(ByVal ds As TORTERIODataSource) As String
        Return FMWebLayer.GetWebConfigProperty(ds, "AI_ModelName", "gpt-4o")
    End Function

#End Region


    Public Shared Function GetDocThumbnailAsBase64(ByVal docId As String, ds As TORTERIODataSource) As String
        Dim doc As Document
        doc = DocumentHelper.GetDocumentWeb(docId, ds, True)

        Return GetDocThumbnailAsBase64(doc, ds)
    End Function
    Public Shared Function GetDocThumbnailAsBase64(ByVal doc As Document, ds As TORTERIODataSource) As String
        ' The thumbnail is limited to 1000 by 1000 pixels before encoding, which keeps the inline
        ' image payload for the chat request bounded.
        Return Convert.ToBase64String(DocumentHelper.GetThumbnail(doc.Data, 1000, 1000))
    End Function

    ''' <summary>
    ''' Extracts the text of the first choice that has a message from a chat completion response;
    ''' returns an empty string if no choice qualifies.
    ''' </summary>
    Public Shared Function GetMessageContainerFromLLMResponse(ByVal response As Newtonsoft.Json.Linq.JToken) As String
        Dim returnStr As String = String.Empty
        For Each c In response("choices")
            ' Comparing a string with Nothing in VB treats Nothing as "", so a choice whose
            ' message text is empty is skipped.
            If c("message").ToString <> Nothing Then
                returnStr = c("message")("content")
                Exit For
            End If

        Next
        Return returnStr
    End Function

#Region "Prompts"

    ''' <summary>
    ''' Builds placeholder substitutions for prompt text: "$Schlagwörter$" and "$Schlagwörter2$"
    ''' each map to a dictionary whose keys and values are the keyword itself.
    ''' </summary>
    Public Shared Function GetDefaultDocumentAnalyzePrompt(ds As TORTERIODataSource, schlag1datatable As DataTable, schlag2datatable As DataTable) As Dictionary(Of String, Dictionary(Of String, String))
        Dim PropDict2 As New Dictionary(Of String, Dictionary(Of String, String))

        Dim Schlagwörterdict As New Dictionary(Of String, String)
        Dim Schlagwörter2dict As New Dictionary(Of String, String)

        ' Dictionary.Add throws on a repeated key, so each table must not contain the same
        ' Schlagwort twice.
        For Each R1 As DataRow In schlag1datatable.Rows
            Schlagwörterdict.Add(CStr(R1("Schlagwort")), CStr(R1("Schlagwort")))
        Next
        PropDict2.Add("$Schlagwörter$", Schlagwörterdict)

        For Each R2 As DataRow In schlag2datatable.Rows
            Schlagwörter2dict.Add(CStr(R2("Schlagwort")), CStr(R2("Schlagwort")))
        Next
        PropDict2.Add("$Schlagwörter2$", Schlagwörter2dict)

        Return PropDict2
    End Function

    Public Shared Function GetDocumentCategories(ByVal ds As TORTERIODataSource) As Dictionary(Of String, String)
        ' Only categories with ID up to 100 and the provider name 'Objektmanagement' are returned,
        ' ordered by category name; the result maps ID text to category name.
        Dim Query As String = "SELECT CategoryID,Category FROM T_DOC_CAT DCat WHERE DCat.CategoryID <= 100 AND DCat.ProvidedName = 'Objektmanagement' ORDER BY CATEGORY"
        Dim catDict As New Dictionary(Of String, String)
        Dim dt As DataTable = ds.RunQuery(Query)
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                For Each R As DataRow In dt.Rows
                    catDict.Add(R("CategoryID").ToString, R("Category").ToString)
                Next
            End If
        End If
        Return catDict
    End Function


    ''' <summary>
    ''' Web variant that takes the Bereich filter as plain text and returns PromptID to DisplayName
    ''' pairs.
    ''' </summary>
    <WebFunction("baudoku", securityFuncName:="IsAIAllowed")>
    Public Shared Function GetPromptsForAIWeb(ds As TORTERIODataSource, bereich As String) As Dictionary(Of String, String)
        Dim dict As New Dictionary(Of String, String)
        GetPromptsForAI(ds, bereich, dict)
        Return dict
    End Function

    ''' <summary>
    ''' Same lookup, with the filter object converted by its ToString.
    ''' </summary>
    Public Shared Function GetPromptsForAI(ds As TORTERIODataSource, filter As LLMConnector.PromptFilterObject) As Dictionary(Of String, String)

        Dim dict As New Dictionary(Of String, String)
        GetPromptsForAI(ds, filter.ToString, dict)
        Return dict
    End Function

    ''' <summary>
    ''' Fills the caller's dictionary rather than replacing it, so entries already present remain; a
    ''' PromptID that is already in it makes Add throw.
    ''' </summary>
    Public Shared Sub GetPromptsForAI(ds As TORTERIODataSource, Filter As String, ByRef outDict As Dictionary(Of String, String))
        Dim dt As DataTable = Prompts.GetPromptAssignsByBereich(ds, Filter)
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                For Each R As DataRow In dt.Rows
                    outDict.Add(R("PromptID").ToString, R("DisplayName").ToString)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns ASSIGN_TYPE to ASSIGN_VALUE for one prompt. A null ID gives Nothing, while a prompt
    ''' without rows gives an empty dictionary.
    ''' </summary>
    Public Shared Function GetPromptAssignsByID(ds As TORTERIODataSource, promptId As String) As Dictionary(Of String, String)
        Dim query As String = "Select * from T_AI_Prompts_ASSIGN WHERE PromptID = @promptid"
        Dim dict As New Dictionary(Of String, String)
        If promptId Is Nothing Then Return Nothing

        Dim dt As DataTable = ds.RunQuery(query, New Data.Common.DbParameter() {ds.GetNewParameter("@promptid", promptId)})
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                For Each R As DataRow In dt.Rows
                    Dim key = R("ASSIGN_TYPE").ToString
                    ' When several rows share an ASSIGN_TYPE, only the first row returned by the
                    ' query is kept.
                    If Not dict.ContainsKey(key) Then
                        dict.Add(key, R("ASSIGN_VALUE").ToString)
                    End If
                Next
            End If
        End If
        Return dict
    End Function

    ''' <summary>
    ''' Returns the distinct assigned values for one assignment type across all prompts; a null type
    ''' gives Nothing instead of an empty list.
    ''' </summary>
    Public Shared Function GetPromptAssignKeys(ds As TORTERIODataSource, key As String) As List(Of String)
        Dim query As String = "Select DISTINCT ASSIGN_TYPE, ASSIGN_VALUE from T_AI_Prompts_ASSIGN Where ASSIGN_TYPE = @key"
        Dim l As New List(Of String)

        If key Is Nothing Then Return Nothing

        Dim dt As DataTable = ds.RunQuery(query, New Data.Common.DbParameter() {ds.GetNewParameter("@key", key)})
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                For Each R As DataRow In dt.Rows
                    l.Add(R("ASSIGN_VALUE").ToString)
                Next
            End If
        End If
        Return l
    End Function

    ''' <summary>
    ''' Overwrites the Prompt column of the row whose UID equals the entry's ID.
    ''' </summary>
    Public Shared Sub UpdatePromptContent(ds As TORTERIODataSource, promptEntry As LLMConnector.PromptDBEntry)
        Dim manager As New InsertUpateManager(ds, "T_AI_Prompts")
        manager.AddDataParameter("Prompt", promptEntry.Content)
        manager.AddWhereParameter("UID", promptEntry.ID)
        manager.PerformUpdate()
    End Sub

    ''' <summary>
    ''' assigns holds the assignment types already stored for this prompt, such as the result of
    ''' GetPromptAssignsByID, and decides between update and insert for each entry of
    ''' promptEntry.Assigns.
    ''' </summary>
    Public Shared Sub SavePromptAssigns(ds As TORTERIODataSource, assigns As Dictionary(Of String, String), promptEntry As LLMConnector.PromptDBEntry)
        Dim manager As New InsertUpateManager(ds, "T_AI_Prompts_Assign")
        For Each keypair In promptEntry.Assigns
            ' The value "NONE" removes the assignment of that type instead of storing it.
            If keypair.Value = "NONE" Then
                DeleteAssign(ds, promptEntry.ID.ToString, CInt(keypair.Key))
            Else
                manager.AddDataParameter("ASSIGN_VALUE", keypair.Value)
                ' An existing type is updated in place by PromptID and ASSIGN_TYPE; a new type
                ' gets a row inserted with both as data columns.
                If assigns.ContainsKey(keypair.Key.ToString) Then
                    manager.AddWhereParameter("PromptID", promptEntry.ID)
                    manager.AddWhereParameter("ASSIGN_TYPE", keypair.Key.ToString)
                    manager.PerformUpdate()
                Else
                    manager.AddDataParameter("PromptID", promptEntry.ID)
                    manager.AddDataParameter("ASSIGN_TYPE", keypair.Key.ToString)
                    manager.PerformInsert()
                End If
                ' A fresh manager is created after each write, so each entry starts with no
                ' parameters from the previous one.
                manager = New InsertUpateManager(ds, "T_AI_Prompts_Assign")
            End If
        Next
    End Sub

#End Region

#Region "Security"

    ''' <summary>
    ''' Access is granted when the inherited "Baudokumentation_KI" policy has a group level of 500
    ''' or less.
    ''' </summary>
    Public Shared Function IsBaudokuAIAllowed(ByVal sec As Secure.Interface.SecurityProviderBase) As Boolean
        Dim sp As Secure.Interface.SecurityPolicy = sec.GetInheritedSecPolicy("Baudokumentation_KI")
        Return sp.GroupLevel <= 500
    End Function

    Public Shared Function IsDokumentAIAllowed(ByVal sec As Secure.Interface.SecurityProviderBase) As Boolean
        Dim sp As Secure.Interface.SecurityPolicy = sec.GetInheritedSecPolicy("Dokumente_KI")
        Return sp.GroupLevel <= 500
    End Function

    Public Shared Function IsAIAllowed(ByVal sec As Secure.Interface.SecurityProviderBase) As Boolean
        ' The non-short-circuit Or evaluates both policy lookups even when the first already
        ' allows access.
        Return IsBaudokuAIAllowed(sec) Or IsDokumentAIAllowed(sec)
    End Function

#End Region

#Region "AI"

#Region "Categorize"

    ''' <summary>
    ''' Sends the prompt and the base64 thumbnail as one user message with a text block followed by
    ''' an image block, posts the serialized request to the provider's chat completion endpoint, and
    ''' returns the extracted answer text.
    ''' </summary>
    Public Shared Async Function CategorizeImage(ds As TORTERIODataSource, sec As Secure.Interface.ISecurityProvider, doc As Document, prompt As String, llmConfig As LLMConfig) As Task(Of String)

        Dim base64Thumb As String = GetDocThumbnailAsBase64(doc, ds)
        Dim chatCompletion As ChatCompletionBase = ChatCompletionBase.GetImageChatCompletion(llmConfig)

        Dim Message As New MessageContainer(MessageRoles.user)

        Dim TextBlock As New TextContentObject(prompt)
        Dim imageBlock As New ImageContentObject(New ImageContainer(base64Thumb))

        Message.AddMessage(TextBlock)
        Message.AddMessage(imageBlock)

        chatCompletion.AddMessageContainer(Message)

        Dim json_request As String = JsonConvert.SerializeObject(chatCompletion)

        Dim Content As New Net.Http.StringContent(json_request, System.Text.Encoding.UTF8, "application/json")
        Dim HttpClient = GeneralUtils.GetHttpClient(llmConfig)
        Dim endpoint As String = chatCompletion.GetChatCompletionEndpoint(llmConfig)
        Dim Response As Net.Http.HttpResponseMessage = Await HttpClient.PostAsync(endpoint, Content)
        Dim ResponseString As String = Await Response.Content.ReadAsStringAsync()
        ' The response body is parsed without checking the HTTP status first, so an error body
        ' that has no "choices" fails inside the extraction.
        Dim Answer As String = GetMessageContainerFromLLMResponse(JsonConvert.DeserializeObject(ResponseString))
        Return Answer
    End Function

    ''' <summary>
    ''' Returns the prepared analysis together with the plan's file name; on error the first item is
    ''' an error JSON and the name is empty.
    ''' </summary>
    Public Shared Async Function CategorizeWebPlanLogic(ByVal ds As TORTERIODataSource, ByVal sec As Secure.Interface.ISecurityProvider, ByVal docId As Integer, ByVal promptSelection As String) As Task(Of (String, String))
        ' RKVView_InternetConnectionEnabled defaults to True, so only an explicit False setting
        ' blocks the outbound call.
        If IsServerInternetConnectionEnabled(ds) = False Then
            Return ("{" & """error""" & ":" & """Internet Connection Disabled""" & "}", "")
        End If

        Dim doc As Document
        doc = DocumentHelper.GetDocumentWeb(docId, ds, True)
        Dim prompt As String = WebPlan.MakeWebPlanPrompt(ds, promptSelection)

        ' The prompt built from promptSelection is passed as literal text (customprompt True), so
        ' CategorizeDoc uses it without a lookup unless it equals the default document prompt ID.
        Dim analyze As String = Await CategorizeDoc(ds, sec, doc, AIProcessingOption.Category, prompt, Nothing, True)
        ' The file name is read through a separate load without document data, because the
        ' analysis does not return it.
        Dim namePlan As String = DocumentHelper.LoadDocumentWithoutData(docId, ds).FileName
        Dim prepResults As String = WebPlan.PrepareDataForClient(ds, analyze)

        Return (prepResults, namePlan)
    End Function

    ''' <summary>
    ''' Loads the document by numeric ID and then runs CategorizeDoc unchanged.
    ''' </summary>
    Public Shared Async Function CategorizeDocID(ds As TORTERIODataSource, sec As Secure.Interface.ISecurityProvider, docId As Integer, processingtype As LLMConnector.AIProcessingOption, prompt As String, propDict As Dictionary(Of String, Dictionary(Of String, String)), customprompt As Boolean) As Task(Of String)


        Return Await CategorizeDoc(ds, sec, DocumentHelper.GetDocumentWeb(docId, ds, True), processingtype, prompt, propDict, customprompt)
    End Function

    ''' <summary>
    ''' Central dispatcher: checks the config, resolves the prompt, adds output-format rules, then
    ''' chooses the upload path or the image path based on the extension.
    ''' </summary>
    Public Shared Async Function CategorizeDoc(ds As TORTERIODataSource, sec As Secure.Interface.ISecurityProvider, Doc As Document, processingtype As LLMConnector.AIProcessingOption, prompt As String, propDict As Dictionary(Of String, Dictionary(Of String, String)), customprompt As Boolean) As Task(Of String)


        Dim LLMconfig As LLMConnector.LLMConfig = CreateLLMConfig(ds)
        If LLMconfig Is Nothing Then
            Return "{" & """error""" & ":" & """No API Key""" & "}"

        End If

        Dim usePrompt As String = String.Empty
        ' "Default" is mapped to the default prompt ID before the custom check, so it is always
        ' looked up and never sent as literal text.
        If prompt = "Default" Then prompt = DefaultDocPromptID
        ' With customprompt True the prompt argument is the prompt text itself; otherwise it is a
        ' prompt ID, and propDict, when given, supplies placeholder values for the stored text.
        If customprompt = True And prompt <> DefaultDocPromptID Then
            usePrompt = prompt

        Else
            If IsNothing(propDict) Then
                usePrompt = Prompts.GetPromptByID(ds, prompt)
            Else
                usePrompt = Prompts.GetPromptByID(ds, prompt, propDict)
            End If
        End If

        ' A lookup that returns Nothing or an empty string both count as no prompt.
        If usePrompt = Nothing Then
            Return "{" & """error""" & ":" & """No Prompt Found""" & "}"

        End If

        Select Case processingtype
            Case AIProcessingOption.Category

                ' For category output the German instructions ask for raw JSON only, lowercase
                ' keys, no Markdown, indentation or escape characters, and selection fields given
                ' as value pairs separated by semicolons.
                usePrompt = usePrompt & "Gib diese Antwort im JSON format zurück und NUR DAS JSON NICHTS ANDERES. Gib die JSON-Keys immer klein zurück. Formatiere es nicht mit Markdown oder Einrückungen." _
                    & "Nutze keine Escape-Character." _
                    & "Gebe bei Feldern mit Auswahl immer DAS PAAR AN WERTEN MIT getrennt mit Strichpunkten """";"""" und ohne Klammern. Wen ein Feld keine Auswahl hat gebe normal aus."

        End Select

        ' The lower-cased extension picks the path; anything not listed returns an error JSON.
        Select Case Doc.Ext.ToLower
            Case "pdf", ".xml", ".docx", ".doc", ".pptx", ".ppt", ".xlsx", ".xls", ".txt"

                ' Result blocks on the inner pipeline here instead of awaiting it.
                Return CategorizePDF(ds, sec, Doc, usePrompt, LLMconfig).Result
            Case "png", "jpeg", "jpg"
                Return CategorizeImage(ds, sec, Doc, usePrompt, LLMconfig).Result
            Case Else
                Return "{" & """error""" & ":" & """Not supported File Type""" & "}"
        End Select


    End Function

    ''' <summary>
    ''' Uploads the document for assistant use, attaches it to a new thread message with the
    ''' file_search tool, runs the thread, polls its status and returns the reply text.
    ''' </summary>
    Public Shared Async Function CategorizePDF(ds As TORTERIODataSource, sec As Secure.Interface.ISecurityProvider, doc As Document, prompt As String, llmConfig As LLMConfig) As Task(Of String)

        Dim UploadConfig As New UploadDocConfig(doc.FileName, doc.Data, doc.MimeType, UploadPurposes.assistants)
        Dim FileID As String = Await GeneralUtils.UploadFileAsync(llmConfig, UploadConfig)

        Dim Files As New List(Of Threads.AttachmentObject)
        Files.Add(New Threads.AttachmentObject(FileID, New FileTool() {New FileTool(EFileTools.file_search)}))
        Console.WriteLine($"FileID: {FileID}")

        Dim LLMThread As Threads.LLMThreadBase = Await Threads.LLMThreadBase.GetAIThreadAsync(llmConfig)
        Dim AddedOK As Boolean = Await LLMThread.AddUserMessageAsync(prompt, llmConfig, Files.ToArray)

        If AddedOK = False Then
            Return "{" & """error""" & ":" & """Failed to Add Message to Thread""" & "}"
        End If
        ' The thread is only run once the provider reports the uploaded file as processed.
        If LLMThread.IsDocumentProcessedAsync(FileID, llmConfig).Result = False Then
            Return "{" & """error""" & ":" & """File Upload Failed""" & "}"
        End If

        Dim RunID = Await LLMThread.RunThreadAsync(llmConfig)
        ' Initial wait is one tenth of the configured timeout, e.g. 45000 ms becomes 4500 ms,
        ' before the first status poll.
        Task.Delay(CInt(Integer.Parse(GetLLMTimeOut(ds)) / 10)).Wait()

        Dim ThreadStatus As String
        ' Polls at most 11 times, waiting 5 seconds after each poll that is not final, so with the
        ' default timeout the wait is about 4.5 s plus up to 55 s.
        For Runloop = 0 To 10

            ThreadStatus = Await LLMThread.GetThreadStatusAsync(RunID, llmConfig)
            If ThreadStatus = TORTERIO.LLMConnector.ThreadRunStatus.completed.ToString Then
                Exit For

            ElseIf ThreadStatus = ThreadRunStatus.failed.ToString Then
                LogHandler.LogError(GetType(LLMExtensions), $"Thread Failed to Run ID:{RunID}")
                Return "{" & """error""" & ":" & """Thread Failed to Run ID:" & RunID & """}"
            End If
            Task.Delay(5000).Wait()

        Next
        ' Still not completed after the last poll is reported as a timeout.
        If ThreadStatus <> TORTERIO.LLMConnector.ThreadRunStatus.completed.ToString Then Return "{" & """error""" & ":" & """Timeout at Thread_Run_Result""" & "}"

        ' GetMessagesAsync returns a message ID, or the NoMessages error name as text when nothing
        ' is available.
        Dim MessageId = Await LLMThread.GetMessagesAsync(llmConfig)
        If MessageId = GeneralAIConsts.Errors.NoMessages.ToString Then
            Await GeneralUtils.DeleteFileAsync(llmConfig, FileID)
            LogHandler.LogError(GetType(LLMExtensions), "No AssistantID set, Webconfig.AI_AssistantID")
            Return "{" & """error""" & ":" & """No MessageIds Found""" & "}"
        End If

        Dim Answer = Await LLMThread.GetMessageByIDAsync(MessageId, llmConfig)
        If Answer = TORTERIO.LLMConnector.GeneralAIConsts.Errors.NoMessages.ToString Then
            Await GeneralUtils.DeleteFileAsync(llmConfig, FileID)
            Return "{" & """error""" & ":" & """No Messages Found""" & "}"
        End If

        ' Deletes the uploaded file from the provider before returning the answer.
        Await GeneralUtils.DeleteFileAsync(llmConfig, FileID)

        Return Answer

    End Function
#End Region 'Categorize


#End Region 'AI


End Class
