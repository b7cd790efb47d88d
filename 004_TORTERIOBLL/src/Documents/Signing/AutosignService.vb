' Sends stored documents to a remote signing service over HTTP as signature folders, polls each
' folder's status, downloads the signed result and looks up the receiving device by name.
' UploadDocument loads and decompresses the document, wraps it in a request body whose signatory
' comes from the person tables, serializes it to JSON and PUTs it either to a device-specific or a
' general folder URL, then records the outcome through FMSigning. GetSigningState and
' GetSignedDocument address the same folder by request.DocId, which is why the upload uses DocId
' rather than the request id in its URL. All calls share one HttpClient carrying the base address
' and a Basic authorization header. The nested classes and enums mirror the service's JSON
' contract.
Imports System.CodeDom.Compiler
Imports System.Collections.ObjectModel
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Newtonsoft.Json.Serialization
Imports TORTERIO.XMLStructure
Imports RKVView.BLL.Desktop
Imports TORTERIO.RKVView.BLL

Namespace Documents.Signing
Public Class AutosignService
	Implements ISignatureService

	''' <summary>
	''' Created once per service instance and reused by every call. Relative URLs starting with a
	''' slash resolve against the host root of the base address, while those without one (as in
	''' GetSigningState) resolve against its path.
	''' </summary>
	Private ReadOnly m_HttpClient As HttpClient

	''' <summary>
	''' baseUrl must be an absolute URI, otherwise the Uri constructor throws before any request can
	''' be made.
	''' </summary>
	Public Sub New (baseUrl As String)
		m_HttpClient = New HttpClient() With {
				.BaseAddress = New Uri(baseUrl)
				}

		' Basic credentials are UTF-8 bytes in Base64, added once as a default header so every
		' request carries them.
		Dim authenticationString As String = Convert.ToBase64String(Encoding.UTF8.GetBytes("x:y"))
		m_HttpClient.DefaultRequestHeaders.Add("Authorization", "Basic " & authenticationString)
	End Sub

	''' <summary>
	''' Pending and Signed keep their SignState and pass stateInfo through, while Expired becomes
	''' SignState.Error with fixed text and drops stateInfo. For example, Signed with version time
	''' text T yields (Signed, T). The dictionary covers all three enum members, and any other
	''' numeric status would make the lookup throw KeyNotFoundException.
	''' </summary>
	Private Function TranslateAutosignState (state As SignatureFolderInfoStatus, Optional stateInfo As String = Nothing) As Tuple(Of SignState, String)
		Dim dic As New Dictionary(Of SignatureFolderInfoStatus, Tuple(Of SignState, String)) From {
			{SignatureFolderInfoStatus.Pending, New Tuple(Of SignState, String)(SignState.Pending, stateInfo)},
			{SignatureFolderInfoStatus.Expired, New Tuple(Of SignState, String)(SignState.Error, "Expired")},
			{SignatureFolderInfoStatus.Signed, New Tuple(Of SignState, String)(SignState.Signed, stateInfo)}
		}
		Return dic(state)
	End Function

	''' <summary>
	''' Required.Always properties (referenceId, name, initiator, documents) must be non-null when
	''' serialized or Json.NET throws. Optional ones left Nothing are omitted from the JSON.
	''' </summary>
	<GeneratedCode("NJsonSchema", "14.0.7.0 (NJsonSchema v11.0.0.0 (Newtonsoft.Json v13.0.0.0))")>
	Public Class CreateOrUpdateSignatureFolderRequestBody
		''' <summary>
		''' Signee and SigningLocation are never set here, so they are left out of the payload. The
		''' folder always holds exactly one document.
		''' </summary>
		Public Sub New(ds As TORTERIODataSource, request As SignatureRequest, doc As BLL.Documents.Document)
			' The reference id is the signature request's id, whereas the folder id in the URL is
			' the document id.
			ReferenceId = request.Id.ToString()
			Name = doc.Name
			' The local DateTime widens to a DateTimeOffset with the local offset, and
			' DateFormatConverter then writes only the date part.
			[Date] = DateTime.Now
			Initiator = New Initiator() With {
					.Name = "Contoso Software",
					.Address = "Musterstraße 1, 1000 Musterstadt"
					}
			SignatoryParty = New SignatoryParty(ds, request.SigneePnr)
			' The file data is the Base64 of doc.Data as it stands, so the caller must decompress
			' the document first or compressed bytes would be sent labelled as pdf.
			Dim folderDocument As New Document With {
					.Id = doc.Id.ToString(),
					.DocumentType = New DocumentType With {
						.Value = "pdf",
						.DisplayValue = "pdf"
					},
					.FileData = Convert.ToBase64String(doc.Data),
					.Name = doc.Name
					}
			Documents = New List(Of Document) From {folderDocument}
		End Sub

		<JsonProperty("referenceId", Required:=Required.Always)>
		Public Property ReferenceId() As String

		<JsonProperty("name", Required:=Required.Always)>
		Public Property Name() As String

		<JsonProperty("date", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
		<JsonConverter(GetType(DateFormatConverter))>
		Public Property [Date]() As DateTimeOffset?

		<JsonProperty("initiator", Required:=Required.Always)>
		Public Property Initiator() As Initiator = New Initiator()

		<JsonProperty("signatoryParty", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property SignatoryParty() As SignatoryParty

		<JsonProperty("documents", Required:=Required.Always)>
		Public Property Documents() As ICollection(Of Document) = New Collection(Of Document)()

		<JsonProperty("signee", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Signee() As Signee

		<JsonProperty("signingLocation", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property SigningLocation() As String

	End Class

	<GeneratedCode("NJsonSchema", "14.0.7.0 (NJsonSchema v11.0.0.0 (Newtonsoft.Json v13.0.0.0))")>
	Public Class SignatoryParty
		''' <summary>
		''' The first person row for pnr supplies the name. If no row is found, rowPerson is Nothing
		''' and indexing it throws, and a DBNull IDENT makes CStr throw. Email is set only when an
		''' extended person row exists, otherwise it stays Nothing and is omitted.
		''' </summary>
		Public Sub New(ds As TORTERIODataSource, pnr As String)
			Dim rowPerson As DataRow = FMPerson.GetPersonByPNR(ds, pnr).AsEnumerable().ElementAtOrDefault(0)
			Dim rowPersonerweitert As DataRow = FMPerson.GetPersonErweitertByPNR(ds, pnr)
			Name = CStr(rowPerson("IDENT"))
			If rowPersonerweitert IsNot Nothing Then
				Email = CStr(rowPersonerweitert("EMAIL"))
			End If
		End Sub

		<JsonProperty("name", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Name() As String

		<JsonProperty("email", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Email() As String
	End Class

	''' <summary>
	''' Entries come from GET /api/clients. GetSigningRecipient matches Name case-insensitively and
	''' returns Id as the recipient id.
	''' </summary>
	<GeneratedCode("NJsonSchema", "14.0.7.0 (NJsonSchema v11.0.0.0 (Newtonsoft.Json v13.0.0.0))")>
	Public Class Client
		''' <summary>
		''' DisallowNull lets the field be absent but makes an explicit JSON null fail
		''' deserialization.
		''' </summary>
		<JsonProperty("id", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Id() As Guid

		<JsonProperty("name", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Name() As String

		<JsonProperty("active", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Active() As Boolean
	End Class

	<GeneratedCode("NJsonSchema", "14.0.7.0 (NJsonSchema v11.0.0.0 (Newtonsoft.Json v13.0.0.0))")>
	Public Class ClientInfo
		<JsonProperty("id", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Id() As Guid

		<JsonProperty("name", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Name() As String
	End Class

	<GeneratedCode("NJsonSchema", "14.0.7.0 (NJsonSchema v11.0.0.0 (Newtonsoft.Json v13.0.0.0))")>
	Public Class ClientPushInfo
		<JsonProperty("timestamp", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Timestamp() As DateTimeOffset

		<JsonProperty("clientInfo", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property ClientInfo() As ClientInfo
	End Class

	<GeneratedCode("NJsonSchema", "14.0.7.0 (NJsonSchema v11.0.0.0 (Newtonsoft.Json v13.0.0.0))")>
	Public Class Document
		<JsonProperty("id", Required:=Required.Always)>
		Public Property Id() As String

		<JsonProperty("name", Required:=Required.Always)>
		Public Property Name() As String

		<JsonProperty("fileData", Required:=Required.Always)>
		Public Property FileData() As String

		<JsonProperty("documentType", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property DocumentType() As DocumentType

	End Class

	<GeneratedCode("NJsonSchema", "14.0.7.0 (NJsonSchema v11.0.0.0 (Newtonsoft.Json v13.0.0.0))")>
	Public Class DocumentType
		<JsonProperty("value", Required:=Required.Always)>
		Public Property Value() As String

		<JsonProperty("displayValue", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property DisplayValue() As String
	End Class

	<GeneratedCode("NJsonSchema", "14.0.7.0 (NJsonSchema v11.0.0.0 (Newtonsoft.Json v13.0.0.0))")>
	Public Class EmailConfirmationInfo
		<JsonProperty("timestamp", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Timestamp() As DateTimeOffset

		<JsonProperty("recipient", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Recipient() As String
	End Class

	<GeneratedCode("NJsonSchema", "14.0.7.0 (NJsonSchema v11.0.0.0 (Newtonsoft.Json v13.0.0.0))")>
	Public Class ErrorDetails
		<JsonProperty("code", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Code() As Integer

		<JsonProperty("type", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Type() As String

		<JsonProperty("message", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Message() As String

	End Class

	<GeneratedCode("NJsonSchema", "14.0.7.0 (NJsonSchema v11.0.0.0 (Newtonsoft.Json v13.0.0.0))")>
	Public Class Initiator
		<JsonProperty("name", Required:=Required.Always)>
		Public Property Name() As String

		<JsonProperty("address", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Address() As String

	End Class

	''' <summary>
	''' Only Status and Version are read here, in GetSigningState.
	''' </summary>
	<GeneratedCode("NJsonSchema", "14.0.7.0 (NJsonSchema v11.0.0.0 (Newtonsoft.Json v13.0.0.0))")>
	Public Class SignatureFolderInfo

		<JsonProperty("id", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Id() As String

		<JsonProperty("referenceId", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property ReferenceId() As String

		<JsonProperty("name", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Name() As String

		''' <summary>
		''' The numeric status 0, 1 or 2 maps to the matching SignatureFolderInfoStatus member.
		''' </summary>
		<JsonProperty("status", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Status() As SignatureFolderInfoStatus

		''' <summary>
		''' Its Time becomes the state info text for Pending and Signed.
		''' </summary>
		<JsonProperty("version", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Version() As SignatureFolderVersionInfo

		<JsonProperty("versions", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Versions() As ICollection(Of SignatureFolderVersionInfo)

		<JsonProperty("signingDetails", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property SigningDetails() As SigningDetails

		<JsonProperty("clientPushes", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property ClientPushes() As ICollection(Of ClientPushInfo)

		<JsonProperty("emailConfirmations", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property EmailConfirmations() As ICollection(Of EmailConfirmationInfo)

	End Class

	<GeneratedCode("NJsonSchema", "14.0.7.0 (NJsonSchema v11.0.0.0 (Newtonsoft.Json v13.0.0.0))")>
	Public Class SignatureFolderVersionInfo
		<JsonProperty("id", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Id() As Guid

		<JsonProperty("number", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Number() As Integer

		<JsonProperty("time", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Time() As DateTimeOffset


	End Class

	<GeneratedCode("NJsonSchema", "14.0.7.0 (NJsonSchema v11.0.0.0 (Newtonsoft.Json v13.0.0.0))")>
	Public Class Signee
		<JsonProperty("name", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Name() As String

		<JsonProperty("email", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Email() As String
	End Class

	<GeneratedCode("NJsonSchema", "14.0.7.0 (NJsonSchema v11.0.0.0 (Newtonsoft.Json v13.0.0.0))")>
	Public Class SigningDetails

		<JsonProperty("clientInfo", NullValueHandling:=NullValueHandling.Ignore)>
		Public Property ClientInfo() As ClientInfo

		<JsonProperty("clientTime", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property ClientTime() As DateTimeOffset

		<JsonProperty("clientTimeZoneId", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property ClientTimeZoneId() As String

		<JsonProperty("signee", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Signee() As String

		<JsonProperty("signatoryParty", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property SignatoryParty() As String

		<JsonProperty("signingLocation", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property SigningLocation() As String

		<JsonProperty("email", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property Email() As String

		<JsonProperty("emailConfirmation", Required:=Required.DisallowNull, NullValueHandling:=NullValueHandling.Ignore)>
		Public Property EmailConfirmation() As Boolean
	End Class

	''' <summary>
	''' Writes and reads dates as year-month-day only, so the time of day and offset are lost on the
	''' wire.
	''' </summary>
	<GeneratedCode("NJsonSchema", "14.0.7.0 (NJsonSchema v11.0.0.0 (Newtonsoft.Json v13.0.0.0))")>
	Friend Class DateFormatConverter
		Inherits IsoDateTimeConverter
		Public Sub New()
			DateTimeFormat = "yyyy-MM-dd"
		End Sub
	End Class


	''' <summary>
	''' The message carries the status and at most the first 512 characters of the response, while
	''' the Response property keeps the full text.
	''' </summary>
	<GeneratedCode("NSwag", "14.0.7.0 (NJsonSchema v11.0.0.0 (Newtonsoft.Json v13.0.0.0))")>
	Public Class ApiException
		Inherits Exception
		Public Property StatusCode() As Integer

		Public Property Response() As String

		Public Property Headers() As IReadOnlyDictionary(Of String, IEnumerable(Of String))

		Public Sub New(message As String, statusCode As Integer, response As String, headers As IReadOnlyDictionary(Of String, IEnumerable(Of String)), innerException As Exception)
			' For a 2000-character response, the message includes characters 0 to 511 only. A
			' Nothing response appears as "(null)" instead of throwing on Substring.
			MyBase.New(message & vbLf & vbLf & "Status: " & statusCode & vbLf & "Response: " & vbLf & If(response Is Nothing, "(null)", response.Substring(0, If(response.Length >= 512, 512, response.Length))), innerException)
			Me.StatusCode = statusCode
			Me.Response = response
			Me.Headers = headers
		End Sub

		Public Overrides Function ToString() As String
			' Puts the full response before the base text, which already contains the truncated
			' copy.
			Return String.Format("HTTP Response: " & vbLf & vbLf & "{0}" & vbLf & vbLf & "{1}", Response, MyBase.ToString())
		End Function
	End Class

	''' <summary>
	''' Adds the deserialized error payload of type TResult alongside the raw text.
	''' </summary>
	<GeneratedCode("NSwag", "14.0.7.0 (NJsonSchema v11.0.0.0 (Newtonsoft.Json v13.0.0.0))")>
	Public Class ApiException(Of TResult)
		Inherits ApiException

		Public Property Result() As TResult

		Public Sub New(message As String, statusCode As Integer, response As String, headers As IReadOnlyDictionary(Of String, IEnumerable(Of String)), result As TResult, innerException As Exception)
			MyBase.New(message, statusCode, response, headers, innerException)
			Me.Result = result
		End Sub
	End Class

	''' <summary>
	''' The status code is not checked, so an error body that is not a JSON array makes
	''' deserialization throw. Any exception surfaces to the Wait in GetSigningRecipient.
	''' </summary>
	Private Async Function QueryClients() As Task(Of IReadOnlyList(Of Client))
		Dim url_ = "/api/clients"
		Dim responseMessage As HttpResponseMessage = Await m_HttpClient.GetAsync(url_)
		Dim responseData_ As String = Await responseMessage.Content.ReadAsStringAsync()
		Dim result As IReadOnlyList(Of Client) = JsonConvert.DeserializeObject(Of IReadOnlyList(Of Client))(responseData_)
		Return result
	End Function

	Public Async Function UploadDocument(ds As TORTERIODataSource, request As SignatureRequest) As Task(Of Boolean) Implements ISignatureService.UploadDocument
		' Running on the thread pool keeps the internal awaits from resuming on the caller's
		' synchronization context. The caller still awaits the Boolean result.
		Return Await Task.Run(Async Function() Await UploadDocumentInternal(ds, request))
	End Function

	''' <summary>
	''' Returns True on HTTP 200 and otherwise records an error and throws, so a completed call
	''' never yields False.
	''' </summary>
	Private Async Function UploadDocumentInternal(ds As TORTERIODataSource, request As SignatureRequest) As Task(Of Boolean)
		Dim doc = DocumentHelper.LoadDocument(request.DocId, ds)
		' Must precede building the body, which Base64-encodes doc.Data.
		doc.Decompress()
		Dim body As New CreateOrUpdateSignatureFolderRequestBody(ds, request, doc)
		' The JsonProperty names are already camel case, so the resolver leaves the wire names
		' unchanged.
		Dim serializerSettings As New JsonSerializerSettings() With {
				.ContractResolver = New CamelCasePropertyNamesContractResolver()
				}
		Dim json As String = JsonConvert.SerializeObject(body, serializerSettings)
		Dim content As New StringContent(json, Encoding.UTF8, "text/json")
		Dim url As String
		' With a device, the folder goes to that client's endpoint. Without one, it is registered
		' generally and the service returns a signing URL path. Both use DocId as the folder id
		' that the state and download calls query.
		If request.Device IsNot Nothing Then
			url = $"/api/clients/{request.Device.Id}/signature-folders/{request.DocId}"
		Else
			url = $"/api/signature-folders/{request.DocId}"
		End If

		Dim res As HttpResponseMessage = Await m_HttpClient.PutAsync(url, content)
		' Only 200 counts as success, so other 2xx codes such as 201 or 204 take the error branch.
		If res.StatusCode = Net.HttpStatusCode.OK Then
			If request.Device IsNot Nothing Then
				'Device angegeben > bei Push noch keine URL > wird nich überreicht (nur empfängerabhängige)
				FMSigning.SetSignatureState(ds, request, SignState.Pending, Nothing, Nothing, Nothing)
			Else
				' The SigningResponse supplies RegisteredClientSigningUrlPath, which is stored
				' with the Pending state for later use by the signee.
				Dim resStr As String = Await res.Content.ReadAsStringAsync()
				Dim resData As SigningResponse = JsonConvert.DeserializeObject(Of SigningResponse)(resStr)
				FMSigning.SetSignatureState(ds, request, SignState.Pending, Nothing, resData.RegisteredClientSigningUrlPath, Nothing)
			End If
			Return True
		Else
			' The response body is saved as the error info, then rethrown as the message, so the
			' UploadDocument task faults instead of returning.
			Dim resStr As String = Await res.Content.ReadAsStringAsync()
			FMSigning.SetSignatureState(ds, request, SignState.Error, resStr, Nothing, Nothing)
			Throw New Exception(resStr)
		End If
	End Function

	''' <summary>
	''' Reads the folder info for request.DocId without checking the status code. The version time,
	''' formatted with the sortable "s" pattern (date, "T", time, no offset), becomes the state
	''' info.
	''' </summary>
	Public Async Function GetSigningState(ds As TORTERIODataSource, request As SignatureRequest) As Task(Of Tuple(Of SignState, String)) Implements ISignatureService.GetSigningState
		Dim url_ = $"api/signature-folder-info/{request.DocId}"
		Dim responseMessage As HttpResponseMessage = Await m_HttpClient.GetAsync(url_).ConfigureAwait(False)
		Dim responseData_ As String = Await responseMessage.Content.ReadAsStringAsync()

		Dim result As SignatureFolderInfo = JsonConvert.DeserializeObject(Of SignatureFolderInfo)(responseData_)

		' When Version is absent, the null-conditional yields Nothing as state info rather than
		' throwing.
		Return TranslateAutosignState(result.Status, result?.Version?.Time.ToString("s"))
	End Function

	''' <summary>
	''' Returns the response body bytes as received, without checking the status code.
	''' </summary>
	Public Async Function GetSignedDocument(ds As TORTERIODataSource, request As SignatureRequest) As Task(Of Byte()) Implements ISignatureService.GetSignedDocument
		Dim url_ = $"api/signature-folders/{request.DocId}/signed-document"
		Dim responseMessage As HttpResponseMessage = Await m_HttpClient.GetAsync(url_).ConfigureAwait(False)
		Dim responseData_ As Byte() = Await responseMessage.Content.ReadAsByteArrayAsync()
		Return responseData_
	End Function

	''' <summary>
	''' A configured fixed recipient name takes precedence, otherwise the signee's pnr serves as the
	''' device name. The client list is fetched on the thread pool and waited on synchronously,
	''' which keeps the blocking Wait from deadlocking with a captured context.
	''' </summary>
	Public Function GetSigningRecipient(ds As TORTERIODataSource, signeePnr As String) As SigningRecipient Implements ISignatureService.GetSigningRecipient
		Dim clientName As String = PropertyService.Get(Of String)("RKVView.Documents.Signing.FixedSigningRecipient", String.Empty)

		Dim deviceName As String = If(clientName = String.Empty, signeePnr, clientName)

		Dim getClients As Task(Of IReadOnlyList(Of Client)) = Task.Run(Async Function() Await QueryClients())
		' Blocks for up to 10000 ms. A timeout throws, and a fault in QueryClients surfaces here
		' as an AggregateException.
		If getClients.Wait(10000) Then
			' A null or empty client list falls through to return Nothing.
			If getClients.Result IsNot Nothing AndAlso getClients.Result.Count > 0 Then
				' Both sides are lowercased, so "Tablet1" matches "tablet1".
				Dim foundClient = getClients.Result.FirstOrDefault(Function(c) c.Name.ToLower() = deviceName.ToLower())
				If foundClient Is Nothing Then
					' Without a fixed name, a missing device only means the signee has none, so
					' Nothing is returned. A configured fixed name that is not found is treated as
					' an error.
					If clientName = String.Empty Then Return Nothing
					Throw New Exception($"Es konnte kein Empfängergerät mit dem Namen ""{deviceName}"" gefunden werden.")
				End If
				Return New SigningRecipient() With {.Id = foundClient.Id.ToString(), .Name = foundClient.Name}
			End If
		Else
			Throw New Exception($"Timeout, es konnte kein Empfängergerät mit dem Namen ""{deviceName}"" gefunden werden.")
		End If

		Return Nothing
	End Function

	''' <summary>
	''' The numeric values match the status codes the service sends. The EnumMember values are the
	''' schema's labels.
	''' </summary>
	<GeneratedCode("NJsonSchema", "14.0.7.0 (NJsonSchema v11.0.0.0 (Newtonsoft.Json v13.0.0.0))")>
	Public Enum SignatureFolderInfoStatus
		<System.Runtime.Serialization.EnumMember(Value:="0 (Pending)")>
		Pending = 0

		<System.Runtime.Serialization.EnumMember(Value:="1 (Signed)")>
		Signed = 1

		<System.Runtime.Serialization.EnumMember(Value:="2 (Expired)")>
		Expired = 2
	End Enum

	<GeneratedCode("NJsonSchema", "14.0.7.0 (NJsonSchema v11.0.0.0 (Newtonsoft.Json v13.0.0.0))")>
	Public Enum SignatureFolderStatus
		Pending = 0

		Signed = 1

		Expired = 2
	End Enum

End Class
End Namespace
