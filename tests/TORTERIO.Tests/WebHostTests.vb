' Sends real HTTP requests to a listening host. xUnit builds a new instance per test, so every
' test gets its own database copy, server and cookie jar, and Dispose stops the server and then
' closes the connection. Send is the single request path: Call decodes its answer as UTF-8 text,
' and Ok also asserts success. Parts and Sql shorten multipart bodies and parameterised inserts.
' The session cookie set by the login lands in the shared container, which is how later calls in
' the same test carry the login. The Theory runs one case per area name; each case seeds tables
' directly and reads the effect back through the host.
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Documents
Imports TORTERIO.WebHost
Imports TORTERIO.XMLStructure

''' <summary>
''' The web server stand-in (stubs/WebHost) over HTTP on a free localhost port, on a fresh database from db/: login,
''' a refused call, the cloud API as 001's CloudServices sends it, and one web function job of 004 per area. Alone (collection
''' WebHost), since the host sets the process-wide PlugInManager per request.
''' </summary>
<Collection("WebHost")>
Public Class WebHostTests
    Implements IDisposable

    ''' <summary>
    ''' Assigned at field initialisation, before the constructor body runs, so the constructor can
    ''' already pass it to StartServer.
    ''' </summary>
    Private ReadOnly m_Ds As TORTERIODataSource = TestDatabase.Create()
    Private ReadOnly m_Server As WebServer
    Private ReadOnly m_Base As String
    Private ReadOnly m_Cookies As New CookieContainer

    Public Sub New()
        Dim host = StartServer(m_Ds)
        m_Server = host.Server
        ' Every relative url given to Send is appended to this base.
        m_Base = "http://localhost:" & host.Port & "/RKVViewWeb/api/"
    End Sub

    ''' <summary>Gives the first user (admin) of ds the password "geheim" and starts the host on ds at a free localhost port.</summary>
    Friend Shared Function StartServer(ds As TORTERIODataSource) As (Server As WebServer, Port As Integer)
        ' Sets the password that the login tests use for user 1. The wrong-password test expects
        ' any other value to be refused.
        FMWebLayer.SetPassword(ds, 1, "geheim")
        ' Port 0 lets the system pick a free port. The probe is stopped again before the host
        ' binds that same number.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim server As New WebServer(ds, port)
        server.Start()
        Return (server, port)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Server.Stop()
        m_Ds.CloseConnection()
    End Sub

    ''' <summary>
    ''' GET, or POST of a body: JSON text, form fields (Dictionary) or multipart parts (name and text or file bytes),
    ''' with the session cookie. The answer's status and body.
    ''' </summary>
    Private Function Send(url As String, Optional body As Object = Nothing) As (Status As HttpStatusCode, Data As Byte())
        ' Each call builds one request. The container it shares with all earlier calls of the
        ' instance sends and stores the session cookie.
        Dim req = CType(WebRequest.Create(m_Base & url), HttpWebRequest)
        req.CookieContainer = m_Cookies
        If body IsNot Nothing Then
            Dim data As Byte()
            ' The body's type picks the encoding: a String is sent as JSON, a Dictionary as form
            ' fields, and anything else must be a list of name/value pairs and is sent as
            ' multipart; other types fail at the cast.
            If TypeOf body Is String Then
                req.ContentType = "application/json"
                data = Encoding.UTF8.GetBytes(CStr(body))
            ElseIf TypeOf body Is Dictionary(Of String, String) Then
                req.ContentType = "application/x-www-form-urlencoded"
                ' Only the values are escaped. For example, {language, en} becomes "language=en".
                data = Encoding.UTF8.GetBytes(String.Join("&", CType(body, Dictionary(Of String, String)).Select(Function(kv) kv.Key & "=" & Uri.EscapeDataString(kv.Value))))
            Else
                Dim boundary = Guid.NewGuid().ToString("N")
                ' A fresh GUID without dashes serves as the boundary and is quoted in the header.
                req.ContentType = "multipart/form-data; boundary=""" & boundary & """"
                Using ms As New IO.MemoryStream
                    For Each part In CType(body, List(Of KeyValuePair(Of String, Object)))
                        ' A byte-array part becomes a file part named after its key plus ".bin",
                        ' with octet-stream type. Any other value is sent as its UTF-8 text.
                        Dim isFile = TypeOf part.Value Is Byte()
                        Dim head = Encoding.UTF8.GetBytes("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & part.Key & """" &
                                                          If(isFile, "; filename=""" & part.Key & ".bin""" & vbCrLf & "Content-Type: application/octet-stream", "") & vbCrLf & vbCrLf)
                        Dim value = If(isFile, CType(part.Value, Byte()), Encoding.UTF8.GetBytes(CStr(part.Value)))
                        ms.Write(head, 0, head.Length)
                        ms.Write(value, 0, value.Length)
                        ms.Write(Encoding.ASCII.GetBytes(vbCrLf), 0, 2)
                    Next
                    ' The closing delimiter carries the trailing "--" that ends the multipart
                    ' body.
                    Dim tail = Encoding.ASCII.GetBytes("--" & boundary & "--" & vbCrLf)
                    ms.Write(tail, 0, tail.Length)
                    data = ms.ToArray()
                End Using
            End If
            ' Without a body the request stays a GET.
            req.Method = "POST"
            Using s = req.GetRequestStream()
                s.Write(data, 0, data.Length)
            End Using
        End If
        Dim resp As HttpWebResponse
        Try
            resp = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        Using resp
            Dim ms As New IO.MemoryStream
            ' The whole body is copied into bytes, so downloads can be compared byte for byte.
            resp.GetResponseStream().CopyTo(ms)
            Return (resp.StatusCode, ms.ToArray())
        End Using
    End Function

    Private Function [Call](url As String, Optional body As Object = Nothing) As (Status As HttpStatusCode, Text As String)
        Dim r = Send(url, body)
        Return (r.Status, Encoding.UTF8.GetString(r.Data))
    End Function

    Private Function Ok(url As String, Optional body As Object = Nothing) As String
        Dim r = [Call](url, body)
        ' 204 also counts as success. The failure message carries the url, the status number and
        ' the body.
        Assert.True(r.Status = HttpStatusCode.OK OrElse r.Status = HttpStatusCode.NoContent, url & ": " & CInt(r.Status) & " " & r.Text)
        Return r.Text
    End Function

    Private Shared Function Parts(ParamArray nameValues As Object()) As List(Of KeyValuePair(Of String, Object))
        ' Pairs consecutive arguments as name and value. With an odd count the integer division
        ' drops the last one, so 5 arguments give 2 pairs.
        Return Enumerable.Range(0, nameValues.Length \ 2).Select(Function(i) New KeyValuePair(Of String, Object)(CStr(nameValues(2 * i)), nameValues(2 * i + 1))).ToList()
    End Function

    ''' <summary>The login as CloudServices.Login sends it (multipart username, password).</summary>
    Private Function Login(password As String) As HttpStatusCode
        Return Send("web/Login", Parts("username", "admin", "password", password)).Status
    End Function

    Private Sub Sql(text As String, ParamArray values As Object())
        ' Values are bound by position as @p0, @p1 and so on, so the SQL text must use exactly
        ' those names.
        m_Ds.ExcecuteNonQuery(text, values.Select(Function(v, i) m_Ds.GetNewParameter("@p" & i, v)).ToArray())
    End Sub

    <Fact>
    Public Sub Login_SessionCookie_Logout()
        ' Both logins go through the same cookie jar, and only the second, with the right
        ' password, is expected to open a session.
        Assert.Equal(HttpStatusCode.Unauthorized, Login("falsch"))
        Assert.Equal(HttpStatusCode.OK, Login("geheim"))
        Dim data = JObject.Parse(Ok("web/GetUserdata"))
        Assert.True(CBool(data("isloggedin")))
        Assert.Equal("Administrator", CStr(data("username")))
        Ok("web/Logout")
        Assert.False(CBool(JObject.Parse(Ok("web/GetUserdata"))("isloggedin")))
    End Sub

    <Fact>
    Public Sub Refused_WithoutSession_AndByCustomSecurityFunction()
        ' Without a login, both the company route and the cloud route answer 401 rather than 403.
        Assert.Equal(HttpStatusCode.Unauthorized, [Call]("firmen/GetGewerke").Status)
        Assert.Equal(HttpStatusCode.Unauthorized, [Call]("cloud/GetHIDs").Status)
        Login("geheim")
        ' auftrag/GetKategorien is checked by IsAllowedBereich: area 99 is none of the user's areas.
        Assert.Equal(HttpStatusCode.Forbidden, [Call]("auftrag/GetKategorien?bereich=99").Status)
        ' firmen/SaveFirma wants POST.
        Assert.Equal(HttpStatusCode.MethodNotAllowed, [Call]("firmen/SaveFirma").Status)
    End Sub

    <Fact>
    Public Sub Cloud_UploadDownload_SameBytes()
        ' A DOX element that the user's DOX group reaches (group -> app space -> type), as GetHIDs lists it.
        Dim type = Guid.NewGuid(), app = Guid.NewGuid()
        Sql("INSERT INTO TORTERIO_DOX.TYPES (NAME, TYPE_UID) VALUES (@p0, @p1)", "Experte", type)
        Sql("INSERT INTO TORTERIO_DOX.APPSPACES (APPSPACE_UID, NAME, WEBCONTENT, SORT) VALUES (@p0, @p1, 1, 1)", app, "Cloud")
        Sql("INSERT INTO TORTERIO_DOX.SEC_ASSIGN (ID1, Id2, XID) VALUES (@p0, '7', 3), ('1', '7', 1), (@p1, @p0, 4)", app.ToString(), type.ToString())
        Sql("INSERT INTO TORTERIO_DOX.PIDX (HID, NAME, TYPE_UID) VALUES (@p0, @p1, @p2)", "001.002", "Haustechnik Müller", type)
        Login("geheim")
        Dim hids = JArray.Parse(Ok("cloud/GetHIDs"))
        Assert.Equal("001.002", CStr(Assert.Single(hids)("hid")))

        ' As CloudServices.UploadFile sends it: the document as XML and the file as octet-stream.
        Dim bytes = Enumerable.Range(0, 5000).Select(Function(i) CByte(i * 7 Mod 256)).ToArray()
        Dim doc = CloudServices.CloudServices.toTORTERIODoc(Nothing, "001.002", 4224, 12)
        doc.Name = "Export" : doc.Label = "Export" : doc.Ext = ".rce" : doc.SourceFile = "Export.rce"
        ' The upload answers with the new document id as plain text.
        Dim docId = Integer.Parse(Ok("cloud/Upload", Parts("doc", doc.ToXmlString(), "file", bytes)))

        ' DocumentNoData returns the XML wrapped in a JSON string, so it is decoded from JSON
        ' first and then parsed as a document.
        Dim meta = Document.FromXmlString(Newtonsoft.Json.JsonConvert.DeserializeObject(Of String)(Ok("cloud/DocumentNoData?docId=" & docId)))
        Assert.Equal("Export", meta.Name)
        Assert.Equal(4224, meta.Category)
        ' Send is used here rather than Call, so the raw bytes are compared instead of decoded
        ' text.
        Assert.Equal(bytes, Send("cloud/Download?docId=" & docId).Data)
        ' Filtering by the same hid, category 4224 and wid 12 given at creation is expected to
        ' return just this document.
        Dim list = JArray.Parse(Ok("cloud/GetCloudDokumente?hid=001.002&cat=4224&wid=12"))
        Assert.Equal(docId, CInt(Assert.Single(list)("id")))
    End Sub

    ''' <summary>
    ''' Each area name is wrapped in a one-element array, the row shape MemberData expects, so the
    ''' 24 names give 24 runs. Select Case compares case-sensitively here, so "Kostenstellen" must
    ''' keep its capital.
    ''' </summary>
    Public Shared ReadOnly Property Areas As IEnumerable(Of Object())
        Get
            Return {"auftrag", "baudoku", "web", "ticket", "firmen", "lieferscheine", "phs", "flaechenmanagement", "Kostenstellen", "energie",
                    "reinigung", "projektmanagement", "digitaleBaustelle", "liegenschaftsuebersicht", "prozessdokumente", "liegenschaftsmanagement",
                    "rkv", "version", "tesla", "dokumente", "buch", "approvals", "plan", "arbeitsplatz"}.Select(Function(a) New Object() {a})
        End Get
    End Property

    ''' <summary>One web function job per area: data inserted or saved first, then read back through the host.</summary>
    <Theory, MemberData(NameOf(Areas))>
    Public Sub WebFunctionJob(area As String)
        ' The inserts are deferred, so only the cases that need a property or a version run them.
        ' On a fresh database they get the ids the routes below use, such as version 1.
        Dim lieg = Sub() Sql("INSERT INTO T_LIEGENSCHAFT (LIEGID, Wirtschaftskoerper) VALUES (@p0, @p1)", "L00001", "Amtshaus")
        Dim version = Sub() Sql("INSERT INTO T_FM_VERSION (NAME, VERSION, BER_ID, Bestand, RKV_ID) VALUES (@p0, 1, 1, 1, @p1)", "Bestand 2026", "L00001")
        ' Two areas are called without a session, as public routes.
        If area <> "buch" AndAlso area <> "tesla" Then Assert.Equal(HttpStatusCode.OK, Login("geheim"))
        Select Case area
            Case "auftrag"
                Sql("INSERT INTO ATV_Bereich (Name, Sort) VALUES (@p0, 1)", "Haustechnik")
                Sql("INSERT INTO ATV_Kategorie (Kategorie, IsPos, SORT) VALUES (@p0, 0, 1)", "Heizung")
                ' Assigns area 1 to group 1 and category 1 to area 1, so the category is listed
                ' for area 1.
                Sql("INSERT INTO ATV_Bereich_Assign (TypeName, AssignedKey, BereichId, GroupId) VALUES ('Bereich', NULL, 1, 1), ('Kategorie', '1', 1, NULL)")
                Assert.Contains("""kategorie"":""Heizung""", Ok("auftrag/GetKategorien?bereich=1"))
            Case "baudoku"
                Dim pos = Guid.NewGuid()
                Sql("INSERT INTO T_FM_BAUDOKU_POSITION (POS_UID, Z_REL) VALUES (@p0, 0)", pos)
                ' The JSON body sends 1.75 for the position, which is then read back from Z_REL
                ' directly.
                Ok("baudoku/saveMangelPositionHigh", "{""positionUID"":""" & pos.ToString() & """,""value"":1.75}")
                Assert.Equal(1.75, CDbl(m_Ds.GetValue("SELECT Z_REL FROM T_FM_BAUDOKU_POSITION WHERE POS_UID = @p0", m_Ds.GetNewParameter("@p0", pos))))
            Case "web"
                ' A form-encoded POST; the route answers with the text true.
                Assert.Equal("true", Ok("web/SetUserLanguage", New Dictionary(Of String, String) From {{"language", "en"}}))
                Assert.Equal("en", CStr(JObject.Parse(Ok("web/GetUserdata"))("lang")))
            Case "ticket"
                Dim type = Guid.NewGuid(), app = Guid.NewGuid()
                Sql("INSERT INTO TORTERIO_DOX.TYPES (NAME, TYPE_UID) VALUES (@p0, @p1)", "Störmeldung", type)
                Sql("INSERT INTO TORTERIO_DOX.APPSPACES (APPSPACE_UID, NAME, WEBCONTENT, SORT) VALUES (@p0, @p1, 1, 1)", app, "Service")
                Sql("INSERT INTO TORTERIO_DOX.SEC_ASSIGN (ID1, Id2, XID) VALUES (@p0, '7', 3), ('1', '7', 1), (@p1, @p0, 4)", app.ToString(), type.ToString())
                ' A type is listed when it has a web mask or an external link (type setting APPSPACE_URL).
                Sql("INSERT INTO TORTERIO_DOX.SETTINGS ([KEY], NAME, TYPE_UID, VALUE) VALUES ('Ticketsystem', 'APPSPACE_URL', @p0, @p1)", type, "stoerung.html")
                Assert.Contains("""externallink"":""stoerung.html""", Ok("ticket/GetTicketTypes"))
            Case "firmen"
                ' The answer is the new company id, used unchanged in the next query.
                Dim id = Ok("firmen/SaveFirma", "{""frm"":{""firmenid"":0,""firma"":""Elektro Huber"",""ort"":""Graz"",""gewerk"":""Elektro"",""liegid"":""L00001""}}")
                Assert.Contains("""firma"":""Elektro Huber""", Ok("firmen/GetFirmaForEdit?firmenid=" & id))
            Case "lieferscheine"
                ' The number is fetched first. The note is then saved with an empty scheinnr and
                ' is expected to be found under the fetched number.
                Dim nr = Newtonsoft.Json.JsonConvert.DeserializeObject(Of String)(Ok("lieferscheine/GetNewScheinNr"))
                Ok("lieferscheine/SaveLieferschein", "{""scheinnr"":"""",""kunde"":""Stadtwerke"",""ort"":""Graz"",""datum"":""2026-12-01"",""Verrechenbar"":true,""Kontrolle"":false," &
                   """positionen"":{""data"":[{""t_lf_bes_beschreibung"":""Kabel verlegt"",""t_lf_bes_anzahl"":""3"",""t_lf_bes_einheit"":""m"",""t_lf_bes_servicenr"":""S1""}]}}")
                Assert.Contains("""t_lf_bes_beschreibung"":""Kabel verlegt""", Ok("lieferscheine/GetBeschreibungen?t_lf_scheinnr=" & nr))
            Case "phs"
                ' The new type id comes back as a JSON string, so its quotes are trimmed.
                ' SelectToken "*['id']" finds that key under any top-level property.
                Dim typeUid = Ok("phs/AddExtensionType?systemUID=" & Guid.NewGuid().ToString() & "&name=Durchwahl").Trim(""""c)
                Assert.Equal("Durchwahl", CStr(JObject.Parse(Ok("phs/GetExtensionTypes")).SelectToken("*['" & typeUid & "']")))
            Case "flaechenmanagement"
                version()
                Assert.Equal("true", Ok("flaechenmanagement/SetBauteil?RKV_IDs=L00001-01-001-R01&VersionID=1&bauteilText=Bauteil%20A"))
                Assert.Contains("Bauteil A", Ok("flaechenmanagement/GetAktuelleBauteil?RKV_ID=L00001-01-001-R01&VersionID=1"))
            Case "Kostenstellen"
                Ok("Kostenstellen/NewKostenstelle", New Dictionary(Of String, String) From {{"kostID", "4711"}})
                Assert.Equal("4711", CStr(JObject.Parse(Ok("Kostenstellen/SelectKostenstelleByID?id=4711"))("id")))
            Case "energie"
                Sql("INSERT INTO T_EM_ZAEHLER (ZAEHLER_NAME, ZAEHLER_NR) VALUES (@p0, @p1)", "Strom EG", "105")
                Ok("energie/AddNewDataRowToZaehler?zaehlerID=1&verbrauchswert=42.5&zeit_von=2026.11.01&zeit_bis=2026.11.30")
                Dim reading = JObject.Parse(Ok("energie/GetLetzteAblesungDatum?Zaehler_ID=1"))
                Assert.Equal(42.5, CDbl(reading("verbrauchswert")))
            Case "reinigung"
                Sql("INSERT INTO T_REINKAT (REINKAT_ID, REINKAT_BEZ) VALUES (1, @p0)", "Büro")
                ' The change set is keyed by category id 1. The listed name then combines the new
                ' description with the area per hour, as "Büro täglich (120 m2/h)".
                Ok("reinigung/UpdateReinKatWeb", "{""changes"":{""1"":{""reinkat_id"":1,""reinkat_bez"":""Büro täglich"",""reinkat_def"":""Boden"",""taetigkeiten"":""Saugen"",""m2prostd"":120}}}")
                Assert.Contains("""name"":""Büro täglich (120 m2/h)""", Ok("reinigung/GetReinCategories"))
            Case "projektmanagement"
                Ok("projektmanagement/ProjektAnlegen?projektBez=Neubau%20Halle&projektDatum=20261201&projektLeiter=&liegID=L00001")
                Assert.Contains("""projektname"":""Neubau Halle""", Ok("projektmanagement/GetAlleProjekte"))
            Case "digitaleBaustelle"
                Ok("digitaleBaustelle/InsertProjektGroup?projectId=1&groupName=Bauleitung")
                ' The group created through the digitaleBaustelle route is read back through the
                ' projektmanagement route for project 1.
                Assert.Contains("""name"":""Bauleitung""", Ok("projektmanagement/GetAllProjectGroups?projectID=1"))
            Case "liegenschaftsuebersicht"
                lieg()
                Assert.Equal("Amtshaus", CStr(JObject.Parse(Ok("liegenschaftsuebersicht/GetLiegenschaftForLiegenschafgtsuebersicht?liegId=L00001"))("wirtschaftskoerper")))
            Case "prozessdokumente"
                lieg()
                Sql("INSERT INTO T_PM_DOC_LIEGZUW (VertragRefID, LiegID) VALUES (7, @p0)", "L00001")
                Assert.Contains("""wirtschaftskoerper"":""Amtshaus""", Ok("prozessdokumente/GetZusLiegenschaften?reportid=7"))
            Case "liegenschaftsmanagement"
                lieg()
                ' Overwrites the inserted property's name, which must then appear in the list that
                ' includes inactive properties.
                Assert.Equal("true", Ok("liegenschaftsmanagement/SaveLiegenschaft", "{""liegId"":""L00001"",""liegData"":{""LIEGID"":""L00001"",""Wirtschaftskoerper"":""Rathaus"",""Ort"":""Graz""}}"))
                Assert.Contains("Rathaus", Ok("liegenschaftsmanagement/QueryLiegList?ShowOnlyActiveLiegs=false"))
            Case "rkv"
                Assert.Equal("true", Ok("rkv/UploadPlanPackage", Parts("name", "Plan EG", "file", New Byte() {1, 2, 3, 4})))
                ' The stored upload is expected to be exactly the 4-byte file part.
                Assert.Equal(4, CType(m_Ds.GetValue("SELECT UPLOAD_DATA FROM RKV.T_UEBERNAHME_UPLOAD WHERE NAME = @p0", m_Ds.GetNewParameter("@p0", "Plan EG")), Byte()).Length)
            Case "version"
                version()
                ' The version text ends in "(Bestand)" because the version was inserted with
                ' Bestand = 1.
                Assert.Contains("""versionstext"":""Bestand 2026(Bestand)""", Ok("version/GetVersionsByBerIdAndRKVId", New Dictionary(Of String, String) From {{"BerId", "1"}, {"RKVId", "L00001"}}))
            Case "tesla"
                ' Public; the function checks its WebConfig entries before it would call the vendor's service.
                Dim r = [Call]("tesla/teslaauth?code=abc")
                Assert.Equal(HttpStatusCode.InternalServerError, r.Status)
                Assert.Contains("TeslaConfig Failed to Create", r.Text)
            Case "dokumente"
                ' Signing is switched off (WebConfig Documents_Signing_EnableSigning): no signing request is made.
                Assert.Equal("""""", Ok("dokumente/StartSignatureProcessWeb?docId=1"))
            Case "buch"
                Dim bib = Guid.NewGuid()
                Sql("INSERT INTO T_BU_BIBLIOTHEK (UID, NAME, ONLINE_FREIGABE) VALUES (@p0, @p1, 1)", bib, "Fachbibliothek")
                Sql("INSERT INTO T_BU_INVENTAR (InvNr, Titel, BIBL_ID, anzahl) VALUES (@p0, @p1, @p2, 1)", "B-1", "Baurecht", bib)
                ' Public: without a session only books of released libraries are listed.
                Assert.Contains("""titel"":""Baurecht""", Ok("buch/GetBuecherFuerBibliothek"))
            Case "approvals"
                Dim approval = Guid.NewGuid(), person = Guid.NewGuid()
                ' User 1 gets the same PNR as the approval person below, so the approval counts as
                ' the current user's.
                Sql("UPDATE ixUser SET PNR = @p0 WHERE Id = 1", "P001")
                Sql("INSERT INTO T_FM_APPROVAL (APPROVAL_UID, NAME, DESCRIPTION) VALUES (@p0, @p1, @p2)", approval, "Umbau", "Freigabe Umbau EG")
                Sql("INSERT INTO T_FM_APPROVAL_PERSON (APPROVAL_PERSON_UID, APPROVAL_UID, PNR, DVERNR) VALUES (@p0, @p1, @p2, '1')", person, approval, "P001")
                Assert.Contains("""Name"":""Umbau""", Ok("approvals/GetApprovalsFromCurrentUser"))
                Assert.Equal("true", Ok("approvals/SetApprovedStateForApprovalPerson?approvalPersonUid=" & person.ToString() & "&isApproved=true"))
                ' Once approved, the current user's approvals come back as JSON null.
                Assert.Equal("null", Ok("approvals/GetApprovalsFromCurrentUser"))
            Case "plan"
                ' The door links an inner room and an outer room, and the answer row shows each
                ' room's usage.
                Sql("INSERT INTO RKV.QRR_TUER (RKV_ID, ZU_RAUM_INNEN, ZU_RAUM_AUSSEN) VALUES (@p0, @p1, @p2)", "L00001-01-001-T01", "L00001-01-001-R01", "L00001-01-001-R02")
                Sql("INSERT INTO RKV.QRR_RAUM (RKV_ID, NUTZUNG) VALUES (@p0, @p1), (@p2, @p3)", "L00001-01-001-R01", "Büro", "L00001-01-001-R02", "Gang")
                Dim row = JArray.Parse(Ok("plan/SelectTuerFensterRaumInnenAussen?rkvId=L00001-01-001-T01&gewerkId=47")).Single()
                Assert.Equal("Büro", CStr(row("innen_nutzung")))
                Assert.Equal("Gang", CStr(row("aussen_nutzung")))
            Case "arbeitsplatz"
                ' GetArbeitsplatz runs an empty statement (as in the first commit): an empty list.
                Assert.Equal("[]", Ok("arbeitsplatz/GetArbeitsplatz"))
        End Select
    End Sub

End Class
