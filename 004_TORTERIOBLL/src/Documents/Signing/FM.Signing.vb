' Records document-signing requests and tracks their progress. SignatureRequest mirrors one
' T_DOC_SIGN row and inserts new rows, while FMSigning drives the flow through a signing service
' that it creates once and caches. Starting a process stores a request, uploads the document, then
' builds a signing URL from the stored row. A state query asks the service for the current state
' and writes it back to the row; when a request first turns Signed, it replaces the stored
' document with the signed copy. Comment is a change-notifying model of a document comment built
' from a data row.
Imports System.ComponentModel
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms
Imports TORTERIO.BLL.Documents
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure
Imports Newtonsoft.Json

Namespace Documents.Signing

''' <summary>
''' In-memory form of one T_DOC_SIGN row, keyed by Id; a new instance starts in state New and gets a
''' fresh Guid.
''' </summary>
<WebApiBase.WebDataType>
Public Class SignatureRequest

  Public Property Id As Guid

  Public Property DocId As Integer

  Public Property Device As SigningRecipient

  Public Property Url As String

  Public Property State As SignState

  Public Property StateMessage As String

  Public Property SigneePnr As String

  Public Property CRDAT As Date

  Public Property CHDAT As Date

  Public Property CHUID As Integer

  Public Property CRUID As Integer

  Public Sub New(ds As TORTERIODataSource, docid As Integer, device As SigningRecipient, signeePnr As String, cruid As Integer)
    MyClass.New()
    Id = Guid.NewGuid
    Me.DocId = docid
    Me.Device = device
    Url = Url
    Me.SigneePnr = signeePnr
    CRDAT = CRDAT
    Me.CRUID = cruid
    CHUID = cruid
    CHDAT = CRDAT
    State = SignState.[New]
  End Sub

  ''' <summary>
  ''' Runs the base constructor, then replaces its generated Guid with signeeId, so the caller's id
  ''' becomes the row key.
  ''' </summary>
  Public Sub New(ds As TORTERIODataSource, docid As Integer, device As SigningRecipient, signeePnr As String, cruid As Integer, signeeId As Guid)
    MyClass.New(ds, docid, device, signeePnr, cruid)
    Id = signeeId
  End Sub

  Private Sub New()
  End Sub

  ''' <summary>
  ''' Loads the row through GetSignatureRequestRow, which throws when no row has this id; url and
  ''' state_message go through ToString, so a DBNull there becomes an empty string.
  ''' </summary>
  Public Shared Function FromRequestId(ds As TORTERIODataSource, requestId As Guid) As SignatureRequest
    Dim sr = FMSigning.GetSignatureRequestRow(ds, requestId)
    Dim request As New SignatureRequest With {.Id = CType(sr("id"), Guid), .DocId = CInt(sr("doc_Id")), .Device = New SigningRecipient With {.Name = CStr(sr("recipient_name")), .Id = CStr(sr("recipient_id"))}, .Url = sr("url").ToString, .SigneePnr = CStr(sr("signee_pnr")), .CRDAT = CDate(sr("crdat")), .CRUID = CInt(sr("cruid")), .CHUID = CInt(sr("chuid")), .CHDAT = CDate(sr("chdat")), .State = CType(sr("state"), SignState), .StateMessage = sr("state_message").ToString}
    Return request
  End Function

  ''' <summary>
  ''' Inserts this request as a new row; a missing Device or SigneePnr is stored as empty strings.
  ''' </summary>
  Public Sub Create(ds As TORTERIODataSource, userId As Integer)
    Dim im = New InsertUpateManager(ds, "T_DOC_SIGN")
    im.AddDataParameter("id", Id)
    im.AddDataParameter("doc_id", DocId)
    im.AddDataParameter("recipient_name", If(Device Is Nothing, "", Device.Name))
    im.AddDataParameter("recipient_id", If(Device Is Nothing, "", Device.Id))
    im.AddDataParameter("url", Url)
    im.AddDataParameter("state", State)
    im.AddDataParameter("signee_pnr", If(SigneePnr Is Nothing, "", SigneePnr))
    im.AddCRParameters(userId)
    im.PerformInsert()
  End Sub

End Class

Public Class SigningRecipient

  Public Property Id As String

  Public Property Name As String
End Class

Public Class SigningResponse

  <JsonProperty("id")>
  Public Property Id As String

  <JsonProperty("versionId")>
  Public Property VersionId As String

  <JsonProperty("signingUrlPath")>
  Public Property SigningUrlPath As String

  <JsonProperty("signingExternalUrl")>
  Public Property SigningExternalUrl As String

  <JsonProperty("registeredClientSigningUrlPath")>
  Public Property RegisteredClientSigningUrlPath As String

End Class


''' <summary>
''' Shared entry points for signing; every call goes through the cached service from
''' GetSigningService.
''' </summary>
Public Class FMSigning

  ''' <summary>
  ''' Created on first use and kept for the life of the process, so a later change to the configured
  ''' URL is not picked up.
  ''' </summary>
  Shared m_SigningService As ISignatureService

  ''' <summary>
  ''' Looks up the URL first in the property service and then in the web config; VB's = treats
  ''' Nothing as equal to an empty string, so a setting missing from both places also reaches the
  ''' throw.
  ''' </summary>
  Private Shared Function GetSigningService(ds As TORTERIODataSource) As ISignatureService
    If m_SigningService Is Nothing Then

      Dim url As String = PropertyService.Get(Of String)("RKVView.Documents.Signing.Signing_URL", String.Empty)

      If url = String.Empty Then
        url = FMWebLayer.GetWebConfigProperty(ds, "Documents_Signing_URL", Nothing)
      End If

      If url = String.Empty Then
        Throw New InvalidOperationException("Signingservice Url not configured.")
      End If

      m_SigningService = New AutosignService(url)
    End If

    Return m_SigningService
  End Function

  <WebFunction("dokumente")>
  Public Shared Function StartSignatureProcessWeb(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, docId As Integer) As String
    Dim enableSigning = FMWebLayer.GetWebConfigBoolean(ds, "Documents_Signing_EnableSigning", False)

    If enableSigning Then
      Dim signingServiceUrl = FMWebLayer.GetWebConfigProperty(ds, "Documents_Signing_URL", Nothing)

      Dim signState = QuerySignatureState(ds, docId)

      If signState = SignState.Signed Then
        ' File is already signed
        Return Nothing
      End If

      Dim fixSigner = FMWebLayer.GetWebConfigProperty(ds, "Documents_Signing_FixedSigningRecipient", Nothing)
      ' An unset fixed recipient compares equal to String.Empty, so the current user's PNR becomes
      ' the signee.
      If fixSigner = String.Empty Then
        fixSigner = security.CurrentUser.PNR
      End If

      ' Runs the async creation on the thread pool and blocks for at most 60 seconds; on timeout
      ' the method falls through to return an empty string.
      Dim requestTask = Task.Run(Async Function() Await CreateSignatureRequest(ds, docId, fixSigner, security.CurrentUser.ID))
      If requestTask.Wait(60000) Then
        Dim reqRow = FMSigning.GetSignatureRequestRow(ds, requestTask.Result)

        If reqRow("url") IsNot DBNull.Value Then
          Return Replace(signingServiceUrl & reqRow("url").ToString, "//", "/")
        Else
          ' When the service stored no URL, it falls back to a registered-device path under the
          ' root, ending in the request id.
          Return signingServiceUrl & "registered-device/signature-folder/" & requestTask.Result.ToString
        End If
      End If
    End If

    Return ""
  End Function

  ''' <summary>
  ''' Fetches the state and message from the service and persists them first. The check then
  ''' compares against request.State as it was loaded, before the update, so the signed document is
  ''' fetched only when the state changes to Signed.
  ''' </summary>
  Public Shared Function QuerySignatureState(ds As TORTERIODataSource, request As SignatureRequest) As SignState
    Dim state = GetSigningService(ds).GetSigningState(ds, request).GetAwaiter.GetResult
    SetSignatureState(ds, request, state.Item1, state.Item2)

    If state.Item1 = SignState.Signed And request.State <> SignState.Signed Then
      ' Getting new Document if temporary or expitration
      Dim org = FMDocuments.SelectDocument(ds, request.DocId)
      Dim doc = GetSigningService(ds).GetSignedDocument(ds, request).GetAwaiter.GetResult
      org.Data = doc
      ' Compresses the signed bytes before both updates write the document back.
      org.CompressData()
      FMDocuments.UpdateDocument(ds, org, 0)
      FMDocuments.UpdateDocumentDBData(ds, org, 0)
    End If

    Return state.Item1
  End Function

  ''' <summary>
  ''' Picks the row with the highest chuid for the document and returns None when the document has
  ''' no request.
  ''' </summary>
  Public Shared Function QuerySignatureState(ds As TORTERIODataSource, docId As Integer) As SignState
    Dim sql As String = "SELECT top 1 id from T_DOC_SIGN WHERE doc_id = @docid order by chuid desc"
    Dim requestId = ds.GetValue(sql, ds.GetNewParameter("docid", docId))

    If FMCommon.IsSomething(requestId) Then
      Dim id = CType(requestId, Guid)
      Dim request = SignatureRequest.FromRequestId(ds, id)
      Return QuerySignatureState(ds, request)
    End If
    Return SignState.None
  End Function

  ''' <summary>
  ''' Throws when the id matches no row, so callers never receive an empty result.
  ''' </summary>
  Public Shared Function GetSignatureRequestRow(ds As TORTERIODataSource, requestId As Guid) As DataRow
    Dim sql As String = "select * from T_DOC_SIGN WHERE id = @id"
    Dim dt = ds.RunQuery(sql, ds.GetNewParameter("id", requestId))
    If dt.Rows.Count = 0 Then Throw New Exception("Signaturanfrage nicht gefunden.")
    Return dt.Rows(0)
  End Function

  ''' <summary>
  ''' Returns every request for the document; the table is empty when there are none.
  ''' </summary>
  Public Shared Function GetSignatureRequestByDocId(ds As TORTERIODataSource, docId As Integer) As DataTable
    Dim sql As String = "select * from T_DOC_SIGN WHERE doc_id = @id"
    Dim dt = ds.RunQuery(sql, ds.GetNewParameter("id", docId))
    Return dt
  End Function

  ''' <summary>
  ''' Writes state_message on every call, so leaving out the message clears it; url and ext_url
  ''' change only when the new value is non-empty. The change user is taken from request.CRUID.
  ''' </summary>
  Public Shared Sub SetSignatureState(ds As TORTERIODataSource, request As SignatureRequest, signState As SignState, Optional stateMessage As String = Nothing, Optional signUrl As String = Nothing, Optional signExtUrl As String = Nothing)
    Dim im As New InsertUpateManager(ds, "T_DOC_SIGN")
    im.AddDataParameter("state", signState)
    im.AddDataParameter("state_message", stateMessage)

    If Not String.IsNullOrEmpty(signUrl) Then
      im.AddDataParameter("url", signUrl)
    End If

    If Not String.IsNullOrEmpty(signExtUrl) Then
      im.AddDataParameter("ext_url", signExtUrl)
    End If

    im.AddWhereParameter("id", request.Id)
    im.AddCHParameters(request.CRUID)
    im.PerformUpdate()
  End Sub

  <WebFunction("dokumente")>
  Public Shared Function GetSignatureRequest(ds As TORTERIODataSource, docId As Integer) As SignatureRequest
    Dim sql As String = "SELECT top 1 id from T_DOC_SIGN WHERE doc_id = @docid order by chuid desc"
    Dim requestId = ds.GetValue(sql, ds.GetNewParameter("docid", docId))

    If FMCommon.IsSomething(requestId) Then
      Dim id = CType(requestId, Guid)
      Dim request = SignatureRequest.FromRequestId(ds, id)
      QuerySignatureState(ds, request)

      request = SignatureRequest.FromRequestId(ds, id)
      Dim signingRooUrl = FMWebLayer.GetWebConfigProperty(ds, "Documents_Signing_URL", Nothing)
      request.Url = $"{signingRooUrl.TrimEnd("/"c)}/{request.Url.TrimStart("/"c)}"

      Return request
    End If

    Return Nothing
  End Function

  ''' <summary>
  ''' Resolves the recipient, then inserts the row in state New before uploading, so the row exists
  ''' even if the upload fails; the caller receives the new row id.
  ''' </summary>
  Public Shared Async Function CreateSignatureRequest(ds As TORTERIODataSource, docId As Integer, signeePnr As String, userId As Integer) As Task(Of Guid)
    Dim device As SigningRecipient = GetSigningService(ds).GetSigningRecipient(ds, signeePnr)
    Dim request As New SignatureRequest(ds, docId, device, signeePnr, userId)
    request.Create(ds, userId)
    Dim res = Await GetSigningService(ds).UploadDocument(ds, request)
    Return request.Id
  End Function

End Class

End Namespace

Namespace Documents

''' <summary>
''' Comment model whose property setters raise PropertyChanged for bound views.
''' </summary>
Public Class Comment : Implements INotifyPropertyChanged

  Private m_UserID As Integer
  Private m_DatePosted As DateTime?
  Private m_Message As String
  Private m_Attachment As Documents.Document

  ''' <summary>
  ''' Plain fields, so changing them raises no notification.
  ''' </summary>
  Public AssignType As DocumentAssignType
  Public AssignKey As String

  Public Property UserID As Integer
    Get
      Return m_UserID
    End Get
    Set(value As Integer)
      m_UserID = value
      OnPropertyChanged("User")
    End Set
  End Property

  Public Property DatePosted As DateTime?
    Get
      Return m_DatePosted
    End Get
    Set(value As DateTime?)
      m_DatePosted = value
      OnPropertyChanged("DatePosted")
    End Set
  End Property

  Public Property Message As String
    Get
      Return m_Message
    End Get
    Set(value As String)
      m_Message = value
      OnPropertyChanged("Message")
    End Set
  End Property

  Public Property Attachment As Document
    Get
      Return m_Attachment
    End Get
    Set(value As Document)
      m_Attachment = value
      OnPropertyChanged("Attachment")
    End Set
  End Property

  ''' <summary>
  ''' Builds the attachment from the image and Ext columns even when there is no image; a DBNull
  ''' image, crdat or CRUID becomes Nothing, Nothing or 0, and the message comes from Bezeichnung.
  ''' </summary>
  Public Shared Function FromDataRow(ds As XMLStructure.TORTERIODataSource, dr As DataRow) As Comment

    Dim imageData As Byte() = FMCommon.CheckDBNull(dr("image"), CType(Nothing, Byte()))

    Dim attachment = New Document With {.Data = imageData, .Ext = $"{dr("Ext")}"}
    Dim postDate As DateTime? = FMCommon.CheckDBNull(dr("crdat"), CType(Nothing, DateTime?))
    Dim uID As Integer = FMCommon.CheckDBNull(dr("CRUID"), 0)

    Return New Comment With {.Attachment = attachment, .Message = dr("Bezeichnung").ToString, .DatePosted = postDate, .UserID = uID}
  End Function

  ''' <summary>
  ''' RaiseEvent does nothing when no handler is attached, so setters are usable on an unbound
  ''' instance.
  ''' </summary>
  Private Sub OnPropertyChanged(propertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
End Namespace
