' Sends a stored document's thumbnail and a prompt held in the database to the OpenAI chat
' completions endpoint, then turns the model's JSON answer into lookup IDs. CategorizeDoc drives
' the path: MakeContent builds the base64 thumbnail, MakeWebPlanPromptString loads the prompt and
' appends output rules and option lists, GPTPrompt shapes the request body, MakeAPIRequest posts
' it, InsertLog records the exchange, and GetRawResponseMessage with ReplaceValueStrings maps the
' answer. The selection fields Gewerk, Dringlichkeit, Art and Gefaehrdung are paired with
' RG_LOOKUP subareas in two separate dictionaries that must stay in step. GetPromptsForBereich
' separately lists the prompts available for an area.
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.BLL.WebApiBase.WebFunction
Imports TORTERIO.XMLStructure
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Text

Namespace GPT
Public Class GPTIntegration
    ''' <summary>
    ''' Prompt UID used when the caller passes either "WPDefault" or this same value.
    ''' </summary>
    Const WepPlanDefaultGUID As String = "4E63F1E8-2F29-43B6-A47B-78DF5C28B019"

    Const OpenAIURL As String = "https://api.openai.com/v1/chat/completions"

    ''' <summary>
    ''' GET entry point that fixes the model to gpt-4o and the JSON output option, so the answer has
    ''' the shape ReplaceValueStrings parses.
    ''' </summary>
    <WebFunction("web", requestType:=RequestTypes.[Get])>
    Public Shared Function CategorizeDocGPTWeb(ds As TORTERIODataSource, sec As Secure.Interface.ISecurityProvider, docId As String, promptSelection As String) As JsonString
        ' ServicePointManager is process-wide, so this sets TLS 1.2 for every later HTTPS call,
        ' including the post in MakeAPIRequest.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        Return New JsonString(CStr(CategorizeDoc(ds, sec, docId, "gpt-4o", GPTProcessingOption.JSON, promptSelection)))
    End Function

    ''' <summary>
    ''' Returns either the mapped JSON string or an error text, and both are plain strings, so
    ''' callers can only tell them apart by content.
    ''' </summary>
    Public Shared Function CategorizeDoc(ds As TORTERIODataSource, sec As Secure.Interface.ISecurityProvider, docId As String, model As String, processingtype As GPTProcessingOption, Optional prompt As String = "WPDefault")
        Dim tBase64Thumbnail As String = MakeContent(docId, ds)
        Dim promptString As String

        ' The alias and the explicit default GUID both resolve to the same default prompt row.
        If prompt = "WPDefault" OrElse prompt = WepPlanDefaultGUID Then
            promptString = MakeWebPlanPromptString(ds, WepPlanDefaultGUID, processingtype)
        Else
            promptString = MakeWebPlanPromptString(ds, prompt, processingtype)
        End If


        If promptString = String.Empty Then
            Return "ERROR No Prompt"
        End If

        Dim tPrompt As GPTPrompt = New GPTPrompt(model, promptString, tBase64Thumbnail)

        ' The start time is taken just before the request, so the logged ReqStart to ReqEnd span
        ' covers the API round trip.
        Dim responseSTart As Date = Date.Now
        Dim response = MakeAPIRequest(ds, tPrompt)

        ' The log row is written before the answer is parsed, so a failing reply is still
        ' recorded, and an "error" key in the reply sets the Error flag.
        InsertLog(ds, sec, docId, promptString, responseSTart, DateTime.Now, response.ToString(), response.ContainsKey("error"))

        Return GetRawResponseMessage(ds, response)
    End Function

    ''' <summary>
    ''' Loads the document, shrinks it to a thumbnail within 1000 by 1000, and base64-encodes it for
    ''' the image part of the prompt.
    ''' </summary>
    Public Shared Function MakeContent(docId As String, ds As TORTERIODataSource) As String
        Dim tDocBin = Documents.DocumentHelper.GetDocumentWeb(docId, ds, True)

        Return System.Convert.ToBase64String(Documents.DocumentHelper.GetThumbnail(tDocBin.Data, 1000, 1000))
    End Function

    Public Shared Function MakeAPIRequest(ds As TORTERIODataSource, prompt As GPTPrompt)
        ' The key comes from web configuration, and "None" is the default returned when the
        ' setting is absent.
        Dim apikey = FMWebLayer.GetWebConfigProperty(ds, "RalraBex_OpenAIKey", "None")

        If apikey = "None" Then
            LogHandler.LogError(GetType(GPTIntegration), "No API-Key Specialized")
            Return New JsonString("{""""Mangeltitel"""":""""Fehler""""")
        End If

        Dim tClient As HttpClient = New HttpClient

        tClient.DefaultRequestHeaders.Add("Authorization", "Bearer " & apikey)

        ' Serializes GPTPrompt's public fields (model, messages, temperature) as the JSON request
        ' body.
        Dim json As String = JsonConvert.SerializeObject(prompt)
        Dim content As StringContent = New StringContent(json, Encoding.UTF8, "application/json")

        Dim TRequestStart = DateTime.Now

        ' Runs the async post on the thread pool and blocks on Wait, so callers get a synchronous
        ' result, and any exception surfaces from Wait wrapped in an AggregateException.
        Dim result = Task.Run(Async Function()
                                  Dim response = Await tClient.PostAsync(OpenAIURL, content)
                                  Return Await response.Content.ReadAsStringAsync()
                              End Function)

        result.Wait()

        Dim TRequestEnd = DateTime.Now

        ' Returns the parsed reply as a JSON token, so callers can index "choices" or check for an
        ' "error" key.
        Return JsonConvert.DeserializeObject(result.Result)
    End Function

    Public Shared Function GetRawResponseMessage(ds As TORTERIODataSource, content As JToken)
        Dim tResponseStrng As String = String.Empty

        ' Uses the content text of the first choice that carries a message, and logs that text.
        For Each tsuggestion In content("choices")
            If tsuggestion("message").ToString() <> Nothing Then
                LogHandler.LogInfo(GetType(GPTIntegration), tsuggestion("message")("content").ToString())
                tResponseStrng = tsuggestion("message")("content")
                Exit For
            End If
        Next

        Return ReplaceValueStrings(ds, tResponseStrng)
    End Function

    ''' <summary>
    ''' Replaces each selection field in the model's JSON with a lookup ID. For example,
    ''' "(Maler;42)" splits into "(Maler" and "42)", and stripping the parenthesis stores "42". A
    ''' lone "Maler" is instead looked up under subarea Gewerke and replaced by the matching row's
    ''' ID.
    ''' </summary>
    Public Shared Function ReplaceValueStrings(ds As TORTERIODataSource, tResponse As String)
        Dim tQuery As String = "select ID from BGH.RG_LOOKUP where Bereich = 'BauDokuMangel' and SUBBEREICH = @subid and VALUE_STR = @value Order By Sort, Value_STR"
        Dim tJParam As JObject = JsonConvert.DeserializeObject(tResponse)

        Dim tDictPlaceHolders As Dictionary(Of String, String) = New Dictionary(Of String, String)

        tDictPlaceHolders.Add("Gewerk", "Gewerke")
        tDictPlaceHolders.Add("Dringlichkeit", "Dringlichkeiten")
        tDictPlaceHolders.Add("Art", "Art")
        tDictPlaceHolders.Add("Gefaehrdung", "Gefaehrdungen")

        For Each tpair As KeyValuePair(Of String, String) In tDictPlaceHolders
            If tJParam.ContainsKey(tpair.Key) Then
                ' Empty segments are dropped, so "a;;b" still yields two parts.
                Dim tValueStringArray = tJParam(tpair.Key).ToString().Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

                ' Two parts means value and ID came back as the prompt asked, and the second part
                ' is taken as the ID.
                If tValueStringArray.Length = 2 Then
                    Dim tStringWEnding = tValueStringArray(1)
                    tStringWEnding = tStringWEnding.Replace(")", "")

                    tJParam(tpair.Key) = New JValue(tStringWEnding)

                Else

                    ' Any part count other than two ends up here and only the first part is looked
                    ' up, while an empty field ends the whole mapping with an error payload.
                    If tValueStringArray.Length = 0 Then Return "{""""Mangeltitel"""":""""NO Value String""""}"
                    Dim tResult = ds.RunQuery(tQuery, {ds.GetNewParameter("@value", tValueStringArray(0)), ds.GetNewParameter("@subid", tpair.Value)})

                    ' A value with no matching lookup row stops processing and returns an error
                    ' naming the field.
                    If tResult?.Rows.Count = 0 Then
                        Return String.Format("ERROR WITH DB ({0})", tpair.Key)
                    End If

                    ' When several rows match, the first one by Sort and then VALUE_STR wins.
                    Dim tID = tResult(0)("ID")

                    tJParam(tpair.Key) = New JValue(tID)

                End If
            End If
        Next

        Return tJParam.ToString
    End Function

    ''' <summary>
    ''' Builds the prompt from the stored prompt text, then the output rules for the chosen option,
    ''' then an option list for each placeholder found.
    ''' </summary>
    Public Shared Function MakeWebPlanPromptString(ds As TORTERIODataSource, tpromptID As String, outputOption As GPTProcessingOption)
        Dim TPromptString As String = String.Empty
        Dim tGetPromptQuery = "select * from T_DOC_GPT_COMMON_PROMPTS where UID = @id"
        Dim tPromptTable As DataTable = ds.RunQuery(tGetPromptQuery, {ds.GetNewParameter("@id", tpromptID)})

        ' An unknown UID yields this error text rather than an empty string.
        If tPromptTable.Rows.Count = 0 Then
            Return "ERROR No Body"
        End If

        TPromptString = TPromptString & tPromptTable(0)("Prompt").ToString()

        TPromptString = TPromptString & GPTConstants.GetProcessingString(outputOption)

        TPromptString = ReplacePlaceHolders(ds, TPromptString)

        Return TPromptString
    End Function

    ''' <summary>
    ''' For each placeholder present (compared case-insensitively), appends "Auswahl
    ''' &lt;subarea&gt;:" and one "(VALUE_STR;ID)," entry per lookup row to the end of the prompt,
    ''' leaving the placeholder token in place. ReplaceValueStrings later splits these parenthesised
    ''' pairs.
    ''' </summary>
    Private Shared Function ReplacePlaceHolders(ByVal ds As TORTERIODataSource, tPromptString As String)
        Dim tGetPresetsQuery = "select ID,VALUE_STR from BGH.RG_LOOKUP where SUBBEREICH= @subid"

        Dim tDictPlaceHolders As Dictionary(Of String, String) = New Dictionary(Of String, String)

        tDictPlaceHolders.Add("$Gewerk$", "Gewerke")
        tDictPlaceHolders.Add("$Dringlichkeit$", "Dringlichkeiten")
        tDictPlaceHolders.Add("$Art$", "Art")
        tDictPlaceHolders.Add("$Gefaehrdung$", "Gefaehrdungen")

        For Each tpair As KeyValuePair(Of String, String) In tDictPlaceHolders
            If tPromptString.ToLower.Contains(tpair.Key.ToLower) Then
                Dim tStringPresets As DataTable = ds.RunQuery(tGetPresetsQuery, {ds.GetNewParameter("@subid", tpair.Value)})

                Dim tValuesString As String = "Auswahl " & tpair.Value & ":" & vbNewLine

                ' When the lookup returns no rows, only the heading line is appended.
                If tStringPresets?.Rows.Count > 0 Then
                    For Each tRow As DataRow In tStringPresets.Rows
                        tValuesString = tValuesString & String.Format("({0};{1}),", tRow("VALUE_STR"), tRow("ID"))
                    Next
                End If

                tPromptString = tPromptString & tValuesString & vbNewLine
            End If
        Next

        Return tPromptString
    End Function

    ''' <summary>
    ''' Stores one T_DOC_GPT row per request, holding the prompt, the timing, the response text, the
    ''' error flag and the current user's ID.
    ''' </summary>
    Private Shared Function InsertLog(ds As TORTERIODataSource, sec As Secure.Interface.ISecurityProvider, docId As Integer, prompt As String, reqstart As Date, reqend As Date, response As String, isFailed As Boolean)
        Console.WriteLine(response)
        Dim tInsert As InsertUpateManager = New InsertUpateManager(ds, "dbo.T_DOC_GPT")

        tInsert.AddDataParameter("DocID", docId)
        tInsert.AddDataParameter("Prompt", prompt)
        tInsert.AddDataParameter("ReqStart", reqstart)
        tInsert.AddDataParameter("ReqEnd", reqend)
        ' Regex.Unescape turns escape sequences in the raw reply, such as \", back into plain
        ' characters before storing.
        tInsert.AddDataParameter("ReqResponse", System.Text.RegularExpressions.Regex.Unescape(response))
        tInsert.AddDataParameter("Error", isFailed)
        tInsert.AddDataParameter("CRUID", sec.CurrentUser.ID)

        tInsert.PerformInsert()

        Return 0
    End Function

    ''' <summary>
    ''' Fills the caller's dictionary with prompt UIDs and display names for an area and subarea.
    ''' When the area is empty or nothing matches, a single Guid.Empty entry carries the reason
    ''' instead.
    ''' </summary>
    Public Shared Sub GetPromptsForBereich(ds As TORTERIODataSource, sec As Secure.Interface.ISecurityProvider, bereich As String, subBereich As String, ByRef outdict As Dictionary(Of Guid, String))
        Dim tQuery = "select UID,DisplayName from T_DOC_GPT_COMMON_PROMPTS where Bereich = @bereichid AND SubBereich = @subbereichid"

        If String.IsNullOrEmpty(bereich) Then
            outdict.Add(Guid.Empty, "No Area")
            Exit Sub
        End If

        Dim tResult = ds.RunQuery(tQuery, {ds.GetNewParameter("@bereichid", bereich), ds.GetNewParameter("@subbereichid", subBereich)})

        If tResult?.Rows.Count = 0 Then
            outdict.Add(Guid.Empty, "No Prompts found")
            Exit Sub
        End If


        For Each tRow As DataRow In tResult.Rows
            ' Skips UIDs already present, so filling the same dictionary again does not throw on
            ' duplicates.
            If Not outdict.ContainsKey(tRow("UID")) Then
                outdict.Add(tRow("UID"), tRow("DisplayName"))
            End If
        Next

    End Sub
End Class

End Namespace
