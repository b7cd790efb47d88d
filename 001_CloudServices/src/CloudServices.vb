' Connects to a document cloud web API over HTTP, with login, document listing, upload and
' download. One HttpClient per instance keeps the session cookie from Login, so later calls on the
' same instance run as that user. CurrentUser is shared by all instances; the shared CloudDownload
' and CloudUpload helpers read it to build a new instance and log in again, so Register or a Login
' must have set it first. Uploads turn a Document into XML plus a binary part, and downloads fetch
' the metadata and the data in two requests. Synchronous wrappers block on the async methods.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports TORTERIO.BLL.Documents
Imports Newtonsoft

Public Class CloudServices
    Public Event ProgressChanged As ProgressChangedEventHandler
    ''' <summary>Wird durch das Herunterladen eines Dokuments ausgelöst WEnn das Dokument nicht verschickt wird ist die DocId -1.</summary>
    Public Delegate Sub ProgressChangedEventHandler(docId As Integer, progress As Double)

    Shared _Encoding As Text.Encoding = Text.Encoding.UTF8
    Public Shared ReadOnly Property Encoding As Text.Encoding
        Get
            Return _Encoding
        End Get
    End Property

    ''' <summary>
    ''' All requests from this instance share this container, so the session cookie set by Login is
    ''' sent with every later request.
    ''' </summary>
    Private cookieContainer As New CookieContainer
    ''' <summary>Netzwerkkommunikation mit dem RKVView</summary>
    Private clientHandler As New HttpClientHandler
    Private client As HttpClient

    Private baseUrl As String
    ''' <summary>Vollständiger url zum CloudService oder nur BaseAdresse</summary>
    Public Sub SetUrl(url As String)
        ' The URL is trimmed and given a trailing slash, so relative paths such as "api/web/Login"
        ' resolve under it and the string concatenations in the query methods need no separator.
        url = url.Trim
        If Not url.EndsWith("/") Then url &= "/"
        ' A full service URL ending in CloudServices/CloudServices/ is cut back to its base, so
        ' callers can pass either form.
        If url.EndsWith("CloudServices/CloudServices/") Then url = url.Substring(0, url.Length - "CloudServices/CloudServices/".Length)
        client.BaseAddress = New Uri(url)
        baseUrl = url
    End Sub

    Public Sub New(url As String)
        clientHandler.CookieContainer = cookieContainer
        ' The system proxy is given the current Windows credentials, so authenticating proxies and
        ' integrated server authentication work without asking for a password.
        clientHandler.Proxy = WebRequest.DefaultWebProxy
        clientHandler.Proxy.Credentials = CredentialCache.DefaultCredentials
        clientHandler.UseDefaultCredentials = True
        client = New HttpClient(clientHandler)
        ' The timeout is one hour instead of the HttpClient default, so large uploads and
        ' downloads are not cut off.
        client.Timeout = New TimeSpan(1, 0, 0)
        SetUrl(url)
    End Sub
    ''' <summary>
    ''' Returns True at once if the server already reports a session. Otherwise it posts the
    ''' credentials as multipart form fields, and any exception becomes errorInfo instead of being
    ''' thrown.
    ''' </summary>
    Public Function Login(user As String, passwort As String, Optional ByRef errorInfo As String = "") As Boolean
        If GetLoginStatus() Then Return True
        Dim mfdc As New MultipartFormDataContent
        mfdc.Add(New StringContent(user), "username")
        mfdc.Add(New StringContent(passwort), "password")
        Try
            Dim responseMessage As HttpResponseMessage = client.PostAsync("api/web/Login", mfdc).Result
            Dim stResult = responseMessage.Content.ReadAsStringAsync.Result
            ' A 401 counts as a proper answer: the credentials are still stored in CurrentUser,
            ' but the result is False and errorInfo stays empty. Any other failure code is written
            ' to errorInfo.
            If responseMessage.IsSuccessStatusCode OrElse responseMessage.StatusCode = HttpStatusCode.Unauthorized Then
                Dim tIsLogin = responseMessage.IsSuccessStatusCode
                ' In this one-line If, both assignments after Else belong to the Else branch. A
                ' new CloudUser gets an empty URL, while an existing one keeps its URL.
                If CurrentUser Is Nothing Then CurrentUser = New CloudUser("", user, passwort) Else CurrentUser.UserName = user : CurrentUser.Password = passwort
                Return tIsLogin
            Else
                errorInfo = "Result: " & responseMessage.StatusCode
            End If
        Catch ex As Exception
            errorInfo = ex.ToString
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Shared by all instances. Register sets it with a URL; Login only creates or updates the user
    ''' name and password.
    ''' </summary>
    Public Shared CurrentUser As CloudUser

    Public Shared Sub Register(url As String, user As String, passwort As String)
        CurrentUser = New CloudUser(url, user, passwort)
    End Sub
    Public Function Logout() As Boolean
        Dim responseMessage As HttpResponseMessage = client.GetAsync("api/web/Logout").Result
        Dim stResult = responseMessage.Content.ReadAsStringAsync.Result
        If responseMessage.IsSuccessStatusCode Then Return True Else Return False
    End Function
    Public Function GetLoginStatus() As Boolean
        Dim responseMessage As HttpResponseMessage = client.GetAsync("api/web/GetUserdata").Result
        If responseMessage.IsSuccessStatusCode Then
            Try
                Dim stResult = responseMessage.Content.ReadAsStringAsync.Result
                ' The isloggedin value is cast from Object to Boolean on return. A null
                ' dictionary, a missing key, bad JSON or a failed cast all end in False.
                Dim nvcUserData = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(stResult)
                If nvcUserData?.ContainsKey("isloggedin") Then Return nvcUserData("isloggedin")
            Catch ex As Exception
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the saved file path on success, or a German message text otherwise, so callers can
    ''' only tell the outcomes apart by the returned string.
    ''' </summary>
    Public Shared Function CloudDownload() As String
        Dim SaveFileName = "" '--> das heruntergeladene Dokument auf der Platte finden
        Dim ExportDocID As String = "" '--> der ausgewählte Pfad
        Dim tExpDoc As TORTERIO.BLL.Documents.Document
        ' CurrentUser must have been set, normally by Register. Otherwise this line fails with a
        ' null reference.
        Dim CloudSrv As New CloudServices(CurrentUser.URL)
        If CloudSrv.Login(CurrentUser.UserName, CurrentUser.Password) = True Then
            ' alle Experten abrufen, die mit Dokumenten vom Typ "xxxxx" zusammenarbeiten können
            Dim selExpFrm As New FHidSelector(CloudSrv)
            If selExpFrm.ShowDialog Then
                'Expert selected?
                ExportDocID = selExpFrm.GetSelectedHID

                ' alle Dokumente aufzählen, die aus den gewählten Pfad resultieren :
                Dim selDokFrm As New FDokumentSelector(CloudSrv, ExportDocID, DOC_CAT.Dokumentenaustausch, DOC_WID.RKVExport)
                If selDokFrm.ShowDialog Then
                    ' Document selected?
                    ' das ausgewählte Dokument abrufen und in eine Datei bereitstellen:
                    SaveFileName = IO.Path.ChangeExtension(IO.Path.Combine(
                                                            IO.Path.GetDirectoryName(IO.Path.GetTempFileName),
                                                            ExportDocID & Now.ToString("yyyyMMddhhmmss")), ".rce")
                    ExportDocID = selDokFrm.GetSelectedDocID
                    ' The selected id string is converted to Integer for Download. DownloadAsync
                    ' has already tried to gunzip the data, so the file gets the expanded bytes
                    ' when the data was compressed.
                    tExpDoc = CloudSrv.Download(ExportDocID)
                    ' CreateNew throws if a file of that name already exists, for example after
                    ' two downloads of the same HID within one second.
                    Dim tBinFile As New FileStream(SaveFileName, FileMode.CreateNew)
                    Dim tBinWrite As New BinaryWriter(tBinFile)
                    tBinWrite.Write(tExpDoc.Data)
                    tBinFile.Close()
                    tBinWrite.Close()
                    Return SaveFileName
                Else
                    Return "Es wurde keine Auswahl getroffen"
                End If
            Else
                Return "Es wurde keine Auswahl getroffen"
            End If
        Else
            Return "Der User konnte nicht angemeldet werden"
        End If
    End Function
    Shared Sub CloudUpload(FileName As String, Description As String, ExportFileName As String, Optional extension As String = "")
        Dim CloudSrv As New CloudServices(CurrentUser.URL)
        ' The dialog returns Nothing when no connection could be made. Otherwise it returns four
        ' strings: name, short info, HID and an OK flag.
        Dim r() As String = Dialogs.GetSaveDialog(CloudSrv, CurrentUser.UserName, CurrentUser.Password, Nothing,
                                    FileName,
                                    Description, "Exportieren")
        If r Is Nothing Then
            MsgBox("Es konnte keine Verbindung zu den CloudServices hergestellt werden, überprüfen Sie Ihre Einstellungen!", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' Result = Docname | kurzinfo | HID | is OK 
        Dim tDocbez As String = r(0)
        Dim tKurzinfo As String = r(1)
        Dim tHID As String = r(2)
        ' The OK flag is compared as the text "True", not parsed.
        If r(3) = "True" Then
            If tHID Is Nothing OrElse String.IsNullOrWhiteSpace(tHID) Then
                MsgBox("Es wurde keine HID ausgewählt!", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            Dim tBinFile As New FileStream(ExportFileName, FileMode.Open)
            Dim tBinRead As New BinaryReader(tBinFile)
            ' The whole file is read into memory, and CInt limits it to files under 2 GB.
            Dim tBytes() As Byte = tBinRead.ReadBytes(CInt(tBinFile.Length))
            ' bereits angemeldet?
            CloudSrv.Login(CurrentUser.UserName, CurrentUser.Password)
            ' Login returns True at once when the session already exists, and UploadFile then runs
            ' either way. The file is sent as an RKV export under the exchange category, without
            ' compression.
            Dim click = CloudSrv.UploadFile(tBytes, tHID, tDocbez, tKurzinfo, DOC_CAT.Dokumentenaustausch, DOC_WID.RKVExport, , , extension)

            ' UploadAsync returns -1 for any HTTP failure or non-numeric reply, so every other
            ' value counts as success.
            If click <> -1 Then
                MsgBox("Die Daten wurden erfolgreich exportiert.", MsgBoxStyle.Information)
            Else
                MsgBox("Der Export ist fehlgeschlagen!", MsgBoxStyle.Exclamation)
            End If
        Else
            MsgBox("Sie sind nicht in der Cloud angemeldet", MsgBoxStyle.Information, "Hinweis...")
        End If
    End Sub

    ''' <summary>Enums zur Identifikation der Dokumente</summary>
    Enum DOC_CAT
        ''' <summary>Documenten austausch</summary>
        Dokumentenaustausch = 4224
    End Enum

    ''' <summary>Enums zur Identifikation der Dokumente-Ablageorte (Word)</summary>
    Enum DOC_WID
        ''' <summary>Documenten austausch</summary>
        Dokumentenaustausch = 10
        ''' <summary>AdminStudioExport</summary>
        AdminStudioExport = 11
        ''' <summary>RKV-Export</summary>
        RKVExport = 12
        ''' <summary>Markup-Export</summary>
        Markup = 13
        ''' <summary>Markup-Export bearbeitungsgespert</summary>
        MarkupClosed = 14
    End Enum

    ''' <summary>Verschickt das angegebene Document</summary>
    ''' <returns>-1 bei fehlerhaften Daten</returns>
    Public Function Upload(document As Document, Optional dataStream As Stream = Nothing) As Integer
        ' Running the async method inside Task.Run keeps its awaits off the caller's
        ' synchronization context, so blocking on Result from a UI thread does not deadlock.
        Return Task.Run(Function() UploadAsync(document, dataStream)).Result
    End Function
    Public Function UploadStream(file As IO.Stream, filename As String, hid As String, docname As String, kurzinfo As String, docCat As Integer, docWid As Integer, Optional schlagwoerter As String = "", Optional aktenzeichnung As String = "", Optional schlagwoerter2 As String = "") As Integer
        ' Das doc Objekt wird vom Server nicht "rückgegeben"
        Dim tDoc = toTORTERIODoc(Nothing, hid, docCat, docWid)
        tDoc.Name = docname
        tDoc.Label = docname
        tDoc.Bezeichnung = docname
        tDoc.Kurzinfo = kurzinfo
        tDoc.Aktenzeichnung = aktenzeichnung
        tDoc.Schlagwoerter = schlagwoerter
        tDoc.Schlagwoerter2 = schlagwoerter2
        'gleich mit Daten versorgen, kein Upload ohne Data zulassen
        tDoc.Ext = IO.Path.GetExtension(filename)
        ' Reading Length requires a seekable stream.
        tDoc.FileSize = file.Length
        tDoc.SourceFile = filename

        Return Upload(tDoc, file)
    End Function

    Public Function Download(docId As Integer) As Document
        Return Task.Run(Function() DownloadAsync(docId)).Result
    End Function
    Public Function DownloadData(docId As Integer) As Byte()
        Return Task.Run(Function() DownloadDataAsync(docId)).Result
    End Function
    Public Function GetDocumentNoData(docId As Integer) As Document
        Return Task.Run(Function() GetDocumentNoDataAsync(docId)).Result
    End Function

    Public Function GetDokumentsForHID(hid As String, cat As Integer, wid As Integer) As DataTable
        Return GetDokumentInfosForHID(hid, cat, wid)
    End Function


    Public Function GetDokumentInfosForHID(hid As String, cat As Integer, wid As Integer) As DataTable
        ' BaseAddress always ends with a slash because of SetUrl, so plain concatenation gives a
        ' valid path. The query parameters are appended without encoding.
        Dim u As New UriBuilder(client.BaseAddress.ToString & "api/cloud/GetCloudDokumente")
        u.Query = "hid=" & hid & "&cat=" & cat & "&wid=" & wid
        Dim responseMessage As HttpResponseMessage = client.GetAsync(u.Uri).Result
        If responseMessage.IsSuccessStatusCode Then
            Return DeserializeTable(responseMessage.Content.ReadAsStringAsync.Result)
        Else
            Return Nothing
        End If
    End Function
    Public Function GetHIDsForCurrentUser() As DataTable
        Dim responseMessage As HttpResponseMessage = client.GetAsync("api/cloud/GetHIDs").Result
        If responseMessage.IsSuccessStatusCode Then
            Return DeserializeTable(responseMessage.Content.ReadAsStringAsync.Result)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Fills every Document field with an empty or neutral default, so serialization to XML finds
    ''' no unset strings. Key carries the HID, and DestFile is fixed to "Web".
    ''' </summary>
    Shared Function toTORTERIODoc(tDatei() As Byte, tHID As String, tCat As Integer, tWord As Integer, Optional doZipCompress As Boolean = False) As TORTERIO.BLL.Documents.Document
        Dim tDoc = New TORTERIO.BLL.Documents.Document
        tDoc.Category = tCat
        tDoc.Word = tWord
        tDoc.Firma = -1
        tDoc.Aktenzeichnung = ""
        tDoc.Bezeichnung = ""
        tDoc.DatumBegin = Nothing
        tDoc.DatumEnde = Nothing
        tDoc.DatumErinnerung = Nothing
        tDoc.DatumVertrag = Nothing
        tDoc.EMail1 = ""
        tDoc.EMail2 = ""
        tDoc.EMail3 = ""
        tDoc.Kurzinfo = ""
        tDoc.LaufzeitBis = Nothing
        tDoc.LaufzeitVon = Nothing
        tDoc.Name = ""
        tDoc.SourceFile = ""
        tDoc.Key = tHID
        tDoc.FileChangeDate = Nothing
        tDoc.FileCreateDate = Nothing
        tDoc.Thumbnail = Nothing
        tDoc.DestFile = "Web"
        tDoc.Schlagwoerter = ""
        tDoc.Schlagwoerter2 = ""
        tDoc.Sub_Key_Type = ""
        tDoc.Sub_Key_Value = ""
        tDoc.KeyType = TORTERIO.BLL.Documents.DocumentHelper.DocumentKeyType.Human
        tDoc.DataType = TORTERIO.BLL.Documents.DocumentHelper.DocumentDataType.Xml
        tDoc.Ext = ""
        tDoc.Label = ""
        ' Compression happens only when data is present. An empty array is still compressed into a
        ' small GZip frame.
        If doZipCompress AndAlso tDatei IsNot Nothing Then
            Using zipStream As New MemoryStream()
                Using zipped As New Compression.GZipStream(zipStream, Compression.CompressionMode.Compress)
                    zipped.Write(tDatei, 0, tDatei.Length)
                End Using
                ' ToArray is called after the GZipStream is disposed, because only disposal writes
                ' the GZip trailer. MemoryStream.ToArray still works on a closed stream. On this
                ' path FileSize keeps the value Document starts with.
                tDoc.Data = zipStream.ToArray
            End Using
        Else
            ' Without compression, FileSize is the raw length, or 0 for Nothing.
            tDoc.FileSize = If(tDatei Is Nothing, 0, tDatei.Length)
            tDoc.Data = tDatei
        End If
        If tDoc.Schlagwoerter Is Nothing Then tDoc.Schlagwoerter = ""
        If tDoc.Schlagwoerter2 Is Nothing Then tDoc.Schlagwoerter2 = ""
        If tDoc.Sub_Key_Type Is Nothing Then tDoc.Sub_Key_Type = ""
        If tDoc.Sub_Key_Value Is Nothing Then tDoc.Sub_Key_Value = ""
        If tDoc.Aktenzeichnung Is Nothing Then tDoc.Aktenzeichnung = ""

        Return tDoc
    End Function
    Public Function AdminStudioExport(tDoc() As Byte, hid As String, docname As String, kurzinfo As String) As Boolean
        ' Always compresses and marks the file as XML. Any id of 0 or more counts as success.
        Return UploadFile(tDoc, hid, docname, kurzinfo, DOC_CAT.Dokumentenaustausch, DOC_WID.AdminStudioExport, , True, ".xml") > -1
    End Function

    Public Function UploadFile(doc() As Byte,
                           hid As String, docname As String, kurzinfo As String,
                           docCat As Integer, docWid As Integer,
                           Optional az As String = "", Optional doZipCompress As Boolean = False,
                           Optional extension As String = "") As Integer
        Dim tDoc As Document = toTORTERIODoc(doc, hid, docCat, docWid, doZipCompress)
        ' Whitespace is trimmed before the dot check: "xml" and " xml" both become ".xml", and
        ' ".xml" stays as it is. An empty extension becomes ".", so SourceFile then ends with a
        ' dot.
        If Not extension.TrimStart(New Char() {}).StartsWith(".") Then extension = "." & extension.TrimStart(New Char() {})
        tDoc.Name = docname
        tDoc.Label = docname
        tDoc.Bezeichnung = docname
        tDoc.Kurzinfo = kurzinfo
        tDoc.Aktenzeichnung = az
        tDoc.Ext = extension
        tDoc.SourceFile = docname & extension
        'gleich mit Daten versorgen, kein Upload ohne Data zulassen
        Return Upload(tDoc)

    End Function
    ''' <summary>
    ''' Clamps the ratio to 0..1 before raising the event. For example, 2050 bytes read of a
    ''' declared 2000 gives 1.025, which is reported as 1.
    ''' </summary>
    Friend Sub RaiseProgressEvent(docId As Integer, progress As Double)
        If progress > 1 Then progress = 1
        If progress < 0 Then progress = 0
        RaiseEvent ProgressChanged(docId, progress)
    End Sub

    ''' <summary>
    ''' Tries to expand GZip data in place. Data is replaced only after the whole stream has been
    ''' read, so data that is not GZip throws, the exception is swallowed, and the bytes stay
    ''' unchanged with a False result. Nothing data also gives False.
    ''' </summary>
    Private Shared Function TryDecompressData(ByRef tDoc As Document) As Boolean
        If tDoc.Data IsNot Nothing Then
            Try
                Using expandedStream As New MemoryStream()
                    Using zipStream As New MemoryStream(tDoc.Data)
                        ' leaveOpen True lets the outer Using blocks dispose the MemoryStream
                        ' themselves.
                        Using zipped As New Compression.GZipStream(zipStream, Compression.CompressionMode.Decompress, True)
                            Dim b As Integer = 0
                            Do
                                b = zipped.ReadByte
                                If b > -1 Then expandedStream.WriteByte(b)
                            Loop Until b = -1
                        End Using
                    End Using
                    ' BinaryFormat is set to GZip only on success. It records that the data
                    ' arrived compressed, even though Data now holds the expanded bytes.
                    tDoc.Data = expandedStream.ToArray
                    tDoc.BinaryFormat = DocumentHelper.DocumentBinaryFormat.GZip
                End Using
                Return True
            Catch ex As Exception
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Accepts either a bare JSON array or an object of the form {"table":[...]}. For the wrapped
    ''' form, the prefix and the last character are cut off, so {"table":[{"a":1}]} becomes
    ''' [{"a":1}]. Anything that does not then start with "[" returns Nothing.
    ''' </summary>
    Private Function DeserializeTable(json As String) As DataTable
        Dim s As String = json.TrimStart()
        Dim pref = "{""table"":"
        If s.StartsWith(pref) Then
            Dim start = pref.Length
            s = s.Substring(start, s.Length - start - 1)
        End If
        If s.StartsWith("[") Then
            Dim t = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(s)
            Return t
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>Lädt die Daten eines Dokuments herunter und meldet den Fortschritt</summary>
    Public Async Function DownloadDataAsync(docId As Integer) As Task(Of Byte())
        Dim u As New UriBuilder(client.BaseAddress.ToString & "api/cloud/Download")
        u.Query = "docId=" & docId
        Dim responseMessage As HttpResponseMessage = Await client.GetAsync(u.Uri)
        If responseMessage.IsSuccessStatusCode Then
            ' Without a Content-Length header, totalLength stays -1, so each ratio is negative and
            ' RaiseProgressEvent reports 0 until the end.
            Dim totalLength As Integer = -1
            If responseMessage.Content.Headers.ContentLength.HasValue Then
                totalLength = CInt(responseMessage.Content.Headers.ContentLength.Value)
            End If
            Using dataStream As Stream = Await responseMessage.Content.ReadAsStreamAsync()
                ' In VB, buffer(1024) declares 1025 bytes, the upper bound plus one.
                Dim buffer(1024) As Byte
                Dim totalRead As Integer = 0
                Using ms As New MemoryStream()
                    Dim read As Integer
                    Do
                        read = Await dataStream.ReadAsync(buffer, 0, buffer.Length)
                        If read > 0 Then
                            totalRead += read
                            ms.Write(buffer, 0, read)
                            ' Progress is raised after every chunk with the real docId, and the
                            ' integer division operands are converted so "/" gives a Double.
                            ' Example: 512 of 2048 bytes gives 0.25.
                            RaiseProgressEvent(docId, totalRead / totalLength)
                        End If
                    Loop While read > 0
                    ms.Flush()
                    Return ms.ToArray
                End Using
            End Using
        End If
        ' Any non-success status gives Nothing, which DownloadAsync stores as the document's data.
        Return Nothing
    End Function

    ''' <summary>Liefert das Dokument ohne Daten</summary>
    Public Async Function GetDocumentNoDataAsync(docId As Integer) As Task(Of Document)
        Dim u As New UriBuilder(client.BaseAddress.ToString & "api/cloud/DocumentNoData")
        u.Query = "docId=" & docId
        Dim responseMessage As HttpResponseMessage = Await client.GetAsync(u.Uri)
        If responseMessage.IsSuccessStatusCode Then
            ' The body is a JSON string literal that wraps the document XML, so it is first
            ' unwrapped to plain text and then parsed. A failure in either step gives Nothing.
            Dim stResult As String = Await responseMessage.Content.ReadAsStringAsync
            Try
                stResult = Newtonsoft.Json.JsonConvert.DeserializeObject(Of String)(stResult)
                Return Document.FromXmlString(stResult)
            Catch ex As Exception
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>Verschickt das angegebene Document</summary>
    ''' <returns>-1 bei fehlerhaften Daten</returns>
    Public Async Function UploadAsync(document As Document, Optional dataStream As Stream = Nothing) As Task(Of Integer)
        Dim uploadData As Stream = dataStream
        ' Without a stream, the document's byte Data is sent, so one of the two must be non-null.
        ' A null array makes the MemoryStream constructor throw.
        If uploadData Is Nothing Then uploadData = New MemoryStream(document.Data)
        Dim mfdc As New MultipartFormDataContent
        mfdc.Add(New StringContent(document.ToXmlString), "doc")
        ' The id -1 is used because the server has not assigned one yet. The new id only comes
        ' back in the response body.
        Dim fileContent As New StreamContentWithProgress(uploadData, 102400, Me, -1)
        fileContent.Headers.Add("Content-Type", "application/octet-stream")
        mfdc.Add(fileContent, "file", document.SourceFile)
        Dim responseMessage As HttpResponseMessage = Await client.PostAsync("api/cloud/Upload", mfdc)
        If responseMessage.IsSuccessStatusCode Then
            Dim stResult As String = Await responseMessage.Content.ReadAsStringAsync
            Dim newDocId As Integer = -1
            ' The body must parse as a plain integer. Anything else, including a JSON-quoted
            ' number, falls through to -1.
            If Integer.TryParse(stResult, newDocId) Then Return newDocId
        End If
        Return -1
    End Function

    ''' <summary>Lädt das Dokument mit seinen Daten herunter</summary>
    Public Async Function DownloadAsync(docId As Integer) As Task(Of Document)
        ' Fetches the metadata first. Only if that succeeds is a second request made for the
        ' bytes, and the result is then gunzipped if possible, so compressed and plain uploads
        ' both come back as usable data.
        Dim tDoc As Document = Await GetDocumentNoDataAsync(docId)
        If tDoc IsNot Nothing Then
            tDoc.Data = Await DownloadDataAsync(docId)
            TryDecompressData(tDoc)
            Return tDoc
        End If
        Return Nothing
    End Function

End Class
