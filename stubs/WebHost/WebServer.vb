' Stand-in for the product's web server (it is not in the checkout): it does the server's part for 004's web
' functions and for the cloud API of 001, and no more. One request at a time (the data source holds one connection).
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Secure.Interface
Imports TORTERIO.BLL
Imports TORTERIO.BLL.Documents
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.PlugInLib
Imports TORTERIO.SecurityService
Imports TORTERIO.XMLStructure

''' <summary>
''' Answers http://localhost:port/.../api/&lt;bereich&gt;/&lt;method&gt;: the Public Shared methods of 004 marked WebFunction
''' (request type, login and custom security function as the attribute says), api/web/Login|Logout through FMWebLayer's
''' login and session functions, and api/cloud/* through 004's document classes. Results are JSON (Newtonsoft).
''' </summary>
Public Class WebServer

    ''' <summary>Cookie that holds the session (WEB_Sessions.SESSION_UID).</summary>
    Public Const SessionCookie As String = "TORTERIOSession"

    Private ReadOnly m_Ds As TORTERIODataSource
    Private ReadOnly m_Listener As New HttpListener
    Private ReadOnly m_Functions As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly JsonSettings As New JsonSerializerSettings With {.ReferenceLoopHandling = ReferenceLoopHandling.Ignore}

    ''' <summary>Error of a request: HTTP status and text.</summary>
    Private Class WebError
        Inherits Exception
        Public ReadOnly Status As HttpStatusCode
        Public Sub New(status As HttpStatusCode, message As String)
            MyBase.New(message)
            Me.Status = status
        End Sub
    End Class

    ''' <summary>Security provider of a request without session: the anonymous web user without rights.</summary>
    Private Class AnonymousSecurity
        Inherits SecurityProviderBase
    End Class

    Public Sub New(ds As TORTERIODataSource, port As Integer)
        m_Ds = ds
        m_Listener.Prefixes.Add("http://localhost:" & port & "/")
        Dim types As Type()
        Try
            types = GetType(FMWebLayer).Assembly.GetTypes()
        Catch ex As ReflectionTypeLoadException
            types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
        End Try
        For Each t In types
            Dim methods As MethodInfo() = {}
            Try
                methods = t.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
            Catch ex As TypeLoadException ' classes on WPF, which Mono does not have
            End Try
            For Each m In methods
                Dim wf = GetWebFunction(m)
                If wf IsNot Nothing Then m_Functions(wf.bereich & "/" & If(String.IsNullOrEmpty(wf.functionName), m.Name, wf.functionName)) = m
            Next
        Next
    End Sub

    Private Shared Function GetWebFunction(m As MethodInfo) As WebFunction
        Try
            Return CType(m.GetCustomAttributes(GetType(WebFunction), False).FirstOrDefault(), WebFunction)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>The web functions found, as "bereich/method".</summary>
    Public ReadOnly Property Functions As ICollection(Of String)
        Get
            Return m_Functions.Keys
        End Get
    End Property

    Public Sub Start()
        m_Listener.Start()
        Dim worker As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Public Sub [Stop]()
        m_Listener.Close()
    End Sub

    Private Sub Serve()
        While m_Listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = m_Listener.GetContext()
            Catch ex As Exception
                Exit While
            End Try
            Try
                Handle(ctx)
            Catch ex As Exception
                Dim inner = If(TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
                Dim status = If(TypeOf inner Is WebError, CType(inner, WebError).Status, HttpStatusCode.InternalServerError)
                If status = HttpStatusCode.InternalServerError Then LogHandler.LogError(GetType(WebServer), ctx.Request.RawUrl, inner)
                Try
                    Send(ctx, status, "application/json", JsonConvert.SerializeObject(inner.Message))
                Catch
                End Try
            End Try
        End While
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim segs = ctx.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
        If segs.Length < 3 OrElse Not segs(segs.Length - 3).Equals("api", StringComparison.OrdinalIgnoreCase) Then Throw New WebError(HttpStatusCode.NotFound, "Unbekannte Adresse")
        Dim bereich = segs(segs.Length - 2), name = segs(segs.Length - 1)
        Dim args = ReadArguments(ctx.Request)

        ' Session: cookie -> WEB_Sessions -> ixUser
        Dim sid As Guid, user As RKVViewWebUser = Nothing
        Dim cookie = ctx.Request.Cookies(SessionCookie)
        If cookie IsNot Nothing AndAlso Guid.TryParse(cookie.Value, sid) Then user = FMWebLayer.GetUserFromSession(m_Ds, sid)

        If bereich.Equals("web", StringComparison.OrdinalIgnoreCase) AndAlso name.Equals("Login", StringComparison.OrdinalIgnoreCase) Then
            Dim row = FMWebLayer.GetUserRowFromLogin(m_Ds, CStr(ConvertValue(Arg(args, "username"), GetType(String))), False, CStr(ConvertValue(Arg(args, "password"), GetType(String))))
            If row Is Nothing Then Throw New WebError(HttpStatusCode.Unauthorized, "Anmeldung fehlgeschlagen")
            sid = Guid.NewGuid()
            user = New RKVViewWebUser(row)
            FMWebLayer.InsertNewSession(m_Ds, sid, user.ID)
            ctx.Response.SetCookie(New Cookie(SessionCookie, sid.ToString(), "/") With {.HttpOnly = True})
            Reply(ctx, FMWebLayer.GetUserdata(m_Ds, user, New SecurityProvider(m_Ds, user.ID)))
            Return
        ElseIf bereich.Equals("web", StringComparison.OrdinalIgnoreCase) AndAlso name.Equals("Logout", StringComparison.OrdinalIgnoreCase) Then
            Dim closed = user IsNot Nothing AndAlso FMWebLayer.CloseSession(m_Ds, sid)
            ctx.Response.SetCookie(New Cookie(SessionCookie, "", "/") With {.Expires = Date.Now.AddDays(-1)})
            Reply(ctx, closed)
            Return
        End If

        Dim m As MethodInfo = Nothing, wf As WebFunction = Nothing
        Dim isCloud = bereich.Equals("cloud", StringComparison.OrdinalIgnoreCase)
        If Not isCloud Then
            If Not m_Functions.TryGetValue(bereich & "/" & name, m) Then Throw New WebError(HttpStatusCode.NotFound, "Unbekannte Funktion " & bereich & "/" & name)
            wf = GetWebFunction(m)
            Dim isPost = ctx.Request.HttpMethod.Equals("POST", StringComparison.OrdinalIgnoreCase)
            If wf.requestType <> WebFunction.RequestTypes.requestAny AndAlso (wf.requestType = WebFunction.RequestTypes.POST) <> isPost Then Throw New WebError(HttpStatusCode.MethodNotAllowed, "Erwartet: " & If(isPost, "GET", "POST"))
        End If
        If user Is Nothing AndAlso (isCloud OrElse wf.securityType = WebFunction.WebSecurityType.LOGIN) Then Throw New WebError(HttpStatusCode.Unauthorized, "Nicht angemeldet")
        If user IsNot Nothing AndAlso (isCloud OrElse wf.extendsSession) Then FMWebLayer.ExtendSession(m_Ds, sid)

        Dim security As SecurityProviderBase
        If user IsNot Nothing Then
            security = New SecurityProvider(m_Ds, user.ID)
        Else
            user = FMWebLayer.GetAnonymousUser(m_Ds)
            security = If(user.ID > 0, New SecurityProvider(m_Ds, user.ID), New AnonymousSecurity With {.CurrentUser = user})
        End If
        ' Code below the web functions that asks the host for the user finds this request's user.
        PlugInManager.Instance = New PlugInManager With {.SecurityProvider = security}

        If isCloud Then
            Cloud(ctx, name, args, user)
            Return
        End If

        Dim pars = m.GetParameters()
        Dim values = pars.Select(Function(p) Bind(p, args, user, security)).ToArray()
        If Not String.IsNullOrWhiteSpace(wf.securityFuncName) Then
            Dim check = wf.GetSecurityFunction(m.DeclaringType)
            If check Is Nothing Then Throw New WebError(HttpStatusCode.InternalServerError, "Sicherheitsfunktion " & wf.securityFuncName & " fehlt")
            ' Parameters of the check: injected ones by type, a Securable* parameter from the function's parameter with the
            ' same attribute, the others by name; a Dictionary(Of String, Object) gets all of the function's parameters.
            Dim named = pars.Select(Function(p, i) New KeyValuePair(Of String, Object)(p.Name, values(i))).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value, StringComparer.OrdinalIgnoreCase)
            Dim checkValues = check.GetParameters().Select(
                Function(p)
                    If p.ParameterType Is GetType(Dictionary(Of String, Object)) Then Return CObj(named)
                    Dim securable = p.GetCustomAttributes(GetType(WebFunction.SecurableID), False).FirstOrDefault()
                    Dim source = If(securable Is Nothing, Nothing, pars.FirstOrDefault(Function(fp) fp.GetCustomAttributes(securable.GetType(), False).Any()))
                    Dim checkArgs As New Dictionary(Of String, Object)(named, StringComparer.OrdinalIgnoreCase)
                    If source IsNot Nothing Then checkArgs(p.Name) = named(source.Name)
                    Return Bind(p, checkArgs, user, security)
                End Function).ToArray()
            If Not CBool(check.Invoke(Nothing, checkValues)) Then Throw New WebError(HttpStatusCode.Forbidden, "Keine Berechtigung")
        End If
        Dim result = m.Invoke(Nothing, values)
        If m.ReturnType Is GetType(Void) Then
            Send(ctx, HttpStatusCode.NoContent, Nothing, New Byte() {})
        Else
            Reply(ctx, result)
        End If
    End Sub

    ''' <summary>The cloud API that 001's CloudServices calls, on 004's document classes.</summary>
    Private Sub Cloud(ctx As HttpListenerContext, name As String, args As Dictionary(Of String, Object), user As RKVViewWebUser)
        Dim docId = CInt(If(ConvertValue(Arg(args, "docId"), GetType(Integer)), 0))
        Select Case name.ToLowerInvariant()
            Case "upload"
                Dim doc = Document.FromXmlString(CStr(ConvertValue(Arg(args, "doc"), GetType(String))))
                doc.Data = CType(ConvertValue(Arg(args, "file"), GetType(Byte())), Byte())
                Send(ctx, HttpStatusCode.OK, "text/plain", DocumentHelper.AddDocument(doc, m_Ds, PlugInManager.Instance, user.ID).ToString())
            Case "download"
                ' As stored (gzip or plain); CloudServices unpacks gzip itself.
                Using data = DocumentHelper.OpenDocumentAsStream(docId, m_Ds, True), ms As New MemoryStream
                    If data Is Nothing Then Throw New WebError(HttpStatusCode.NotFound, "Kein Dokument " & docId)
                    data.CopyTo(ms)
                    Send(ctx, HttpStatusCode.OK, "application/octet-stream", ms.ToArray())
                End Using
            Case "documentnodata"
                Dim doc = DocumentHelper.LoadDocumentWithoutData(docId, m_Ds)
                If doc Is Nothing Then Throw New WebError(HttpStatusCode.NotFound, "Kein Dokument " & docId)
                Reply(ctx, doc.ToXmlString())
            Case "getclouddokumente"
                Reply(ctx, FMDocuments.SelectDocuments(m_Ds, DocumentHelper.DocumentKeyType.Human, CStr(ConvertValue(Arg(args, "hid"), GetType(String))),
                                                       CInt(ConvertValue(Arg(args, "cat"), GetType(Integer))), CInt(ConvertValue(Arg(args, "wid"), GetType(Integer)))))
            Case "gethids"
                ' The DOX elements (TORTERIO_DOX.PIDX) of the types that the user's DOX groups reach through their app spaces.
                Dim types = FMTicketLayer.GetTicketTypes(m_Ds, user.ID, False).Rows.Cast(Of DataRow)().Select(Function(r, i) m_Ds.GetNewParameter("@t" & i, r("TYPE_UID"))).ToArray()
                Reply(ctx, m_Ds.RunQuery("SELECT HID, NAME FROM TORTERIO_DOX.PIDX WHERE TYPE_UID IN (" & If(types.Length = 0, "NULL", String.Join(",", types.Select(Function(p) p.ParameterName))) & ") ORDER BY HID", types))
            Case Else
                Throw New WebError(HttpStatusCode.NotFound, "Unbekannte Funktion cloud/" & name)
        End Select
    End Sub

    Private Shared Function Arg(args As Dictionary(Of String, Object), name As String) As Object
        Dim value As Object = Nothing
        Return If(args.TryGetValue(name, value), value, Nothing)
    End Function

    ''' <summary>The value of a parameter: data source, security provider and user by type, else the request's value of that name.</summary>
    Private Function Bind(p As ParameterInfo, args As Dictionary(Of String, Object), user As RKVViewWebUser, security As SecurityProviderBase) As Object
        Dim t = p.ParameterType
        If t IsNot GetType(Object) Then
            If t.IsInstanceOfType(m_Ds) Then Return m_Ds
            If t.IsInstanceOfType(security) Then Return security
            If t.IsInstanceOfType(user) Then Return user
        End If
        Dim raw As Object = Nothing
        If args.TryGetValue(p.Name, raw) Then
            Try
                Return ConvertValue(raw, t)
            Catch ex As Exception
                Throw New WebError(HttpStatusCode.BadRequest, "Parameter " & p.Name & ": " & ex.Message)
            End Try
        End If
        If p.HasDefaultValue AndAlso p.DefaultValue IsNot Nothing AndAlso Not IsDBNull(p.DefaultValue) Then Return p.DefaultValue
        Return If(t.IsValueType, Activator.CreateInstance(t), Nothing)
    End Function

    ''' <summary>A request value (text, list of texts, JSON token or uploaded part) as the parameter's type.</summary>
    Private Shared Function ConvertValue(raw As Object, t As Type) As Object
        If raw Is Nothing OrElse t.IsInstanceOfType(raw) Then Return raw
        If TypeOf raw Is HttpContent Then
            Dim content = CType(raw, HttpContent)
            If t Is GetType(Byte()) Then Return content.ReadAsByteArrayAsync().Result
            If t Is GetType(String) Then Return content.ReadAsStringAsync().Result
            If GetType(Stream).IsAssignableFrom(t) Then Return content.ReadAsStreamAsync().Result
        End If
        Dim token As JToken
        If TypeOf raw Is String Then
            Dim s = CStr(raw)
            Dim isList = t IsNot GetType(String) AndAlso GetType(IEnumerable).IsAssignableFrom(t) AndAlso Not GetType(IDictionary).IsAssignableFrom(t)
            If s = "" AndAlso t IsNot GetType(String) Then Return If(t.IsValueType AndAlso Nullable.GetUnderlyingType(t) Is Nothing, Activator.CreateInstance(t), Nothing)
            If t IsNot GetType(String) AndAlso (s.TrimStart().StartsWith("[") OrElse s.TrimStart().StartsWith("{")) Then
                token = JToken.Parse(s)
            ElseIf isList Then
                token = New JArray(s.Split(","c))
            Else
                token = New JValue(s)
            End If
        ElseIf TypeOf raw Is JToken Then
            token = CType(raw, JToken)
        Else
            token = JToken.FromObject(raw)
        End If
        Return token.ToObject(t)
    End Function

    ''' <summary>Query string, then the body: form fields, multipart parts (files as StreamContent) or the properties of a JSON object.</summary>
    Private Shared Function ReadArguments(req As HttpListenerRequest) As Dictionary(Of String, Object)
        Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim addAll = Sub(values As Specialized.NameValueCollection)
                         For Each key In values.AllKeys.Where(Function(k) k IsNot Nothing)
                             Dim v = values.GetValues(key)
                             args(key) = If(v.Length = 1, CObj(v(0)), New JArray(v))
                         Next
                     End Sub
        addAll(req.QueryString)
        If Not req.HasEntityBody Then Return args
        Dim body As Byte()
        Using ms As New MemoryStream
            req.InputStream.CopyTo(ms)
            body = ms.ToArray()
        End Using
        Dim contentType = If(req.ContentType, "")
        If contentType.StartsWith("multipart/", StringComparison.OrdinalIgnoreCase) Then
            ReadMultipart(body, contentType, args)
        ElseIf contentType.StartsWith("application/x-www-form-urlencoded", StringComparison.OrdinalIgnoreCase) Then
            addAll(Web.HttpUtility.ParseQueryString(Encoding.UTF8.GetString(body)))
        Else
            Dim text = Encoding.UTF8.GetString(body).Trim()
            If text.StartsWith("{") Then
                For Each prop In JObject.Parse(text).Properties()
                    args(prop.Name) = prop.Value
                Next
            End If
        End If
        Return args
    End Function

    Private Shared Sub ReadMultipart(body As Byte(), contentType As String, args As Dictionary(Of String, Object))
        Dim boundaryParam = Headers.MediaTypeHeaderValue.Parse(contentType).Parameters.First(Function(p) p.Name.Equals("boundary", StringComparison.OrdinalIgnoreCase))
        Dim boundary = Encoding.ASCII.GetBytes(vbCrLf & "--" & boundaryParam.Value.Trim(""""c))
        Dim pos = IndexOf(body, boundary.Skip(2).ToArray(), 0)
        While pos >= 0
            Dim start = pos + boundary.Length ' past "--boundary" and its CRLF
            Dim [next] = IndexOf(body, boundary, start)
            If [next] < 0 Then Exit While
            Dim headEnd = IndexOf(body, Encoding.ASCII.GetBytes(vbCrLf & vbCrLf), start)
            Dim part As New StreamContent(New MemoryStream(body, headEnd + 4, [next] - headEnd - 4))
            For Each line In Encoding.UTF8.GetString(body, start, headEnd - start).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim colon = line.IndexOf(":"c)
                If colon > 0 Then part.Headers.TryAddWithoutValidation(line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim())
            Next
            Dim disposition = part.Headers.ContentDisposition
            If disposition?.Name IsNot Nothing Then args(disposition.Name.Trim(""""c)) = If(disposition.FileName Is Nothing, CObj(part.ReadAsStringAsync().Result), part)
            pos = [next] + 2
        End While
    End Sub

    Private Shared Function IndexOf(data As Byte(), pattern As Byte(), start As Integer) As Integer
        For i = start To data.Length - pattern.Length
            Dim j = 0
            While j < pattern.Length AndAlso data(i + j) = pattern(j)
                j += 1
            End While
            If j = pattern.Length Then Return i
        Next
        Return -1
    End Function

    ''' <summary>A result as JSON; DataTable/DataRow with lower-case column names (FMWebLayer.Prepare*); TORTERIOWebResponse and JsonString as they say.</summary>
    Private Shared Sub Reply(ctx As HttpListenerContext, result As Object)
        If TypeOf result Is TORTERIOWebResponse Then
            Dim r = CType(result, TORTERIOWebResponse)
            If r.MimeType Is Nothing Then
                Send(ctx, r.Status, "application/json", JsonConvert.SerializeObject(r.RawData, JsonSettings))
            Else
                If r.FileName IsNot Nothing Then ctx.Response.AddHeader("Content-Disposition", If(r.Inline, "inline", "attachment") & "; filename=""" & r.FileName & """")
                Send(ctx, r.Status, r.MimeType, If(TypeOf r.RawData Is Byte(), CType(r.RawData, Byte()), If(r.ContentEncoding, Encoding.UTF8).GetBytes(CStr(r.RawData))))
            End If
            Return
        End If
        If TypeOf result Is WebFunction.JsonString Then
            Send(ctx, HttpStatusCode.OK, "application/json", result.ToString())
            Return
        End If
        If TypeOf result Is DataTable Then result = FMWebLayer.PrepareDataTable(CType(result, DataTable))
        If TypeOf result Is DataRow Then result = FMWebLayer.PrepareDataRow(CType(result, DataRow))
        Send(ctx, HttpStatusCode.OK, "application/json", JsonConvert.SerializeObject(result, JsonSettings))
    End Sub

    Private Shared Sub Send(ctx As HttpListenerContext, status As HttpStatusCode, contentType As String, text As String)
        Send(ctx, status, contentType & "; charset=utf-8", Encoding.UTF8.GetBytes(If(text, "")))
    End Sub

    Private Shared Sub Send(ctx As HttpListenerContext, status As HttpStatusCode, contentType As String, data As Byte())
        ctx.Response.StatusCode = CInt(status)
        If contentType IsNot Nothing Then ctx.Response.ContentType = contentType
        ctx.Response.ContentLength64 = data.Length
        ctx.Response.OutputStream.Write(data, 0, data.Length)
        ctx.Response.Close()
    End Sub

End Class
