Namespace WebApiBase
''' <summary>
''' Unless they are set, a web function uses GET, needs a login, extends the session, reads the
''' session only and is exported as FUNC.
''' </summary>
Public Class WebFunction
    Inherits Attribute
#Region "Statische Werte"
    ''' <summary>
    ''' Area names to pass to the constructor. They are lower case, except PersonalZuweisung, which
    ''' keeps its capital Z.
    ''' </summary>
    Public Class Bereiche

        Public Const Auftrag = "auftrag"
        Public Const AR = "ar"
        Public Const Arbeitsplatz = "arbeitsplatz"
        Public Const Baudoku = "baudoku"
        Public Const Buch = "buch"
        Public Const Cloud = "cloud"
        Public Const Comments = "comments"
        Public Const Dokumentationen = "dokumentationen"
        Public Const Dokumente = "dokumente"
        Public Const DOX = "dox"
        Public Const Firmen = "firmen"
        Public Const Lieferscheine = "lieferscheine"
        Public Const Plan = "plan"
        Public Const Services = "services"
        Public Const Ticket = "ticket"
        Public Const Web = "web"
        Public Const Energie = "energie"
        Public Const ProzessDokumente = "prozessdokumente"
        Public Const Liegenschaftsuebersicht = "liegenschaftsuebersicht"
        Public Const PersonalZuweisung = "personalZuweisung"

        Public Const WebSync = "websync"
    End Class
#End Region

    ''' <summary>
    ''' Sagt aus ob die Funktion Lesend oder schreibend auf die Session zugreift.
    ''' Wichtig wenn die Session in der Funktion ausgelesen wird.
    ''' </summary>
    Private _sessionWrite As Boolean = False
    ''' <summary>
    ''' Keep False unless the function writes to the session. True is needed only for writes.
    ''' </summary>
    Public Property sessionWrite As Boolean
        Get
            Return _sessionWrite
        End Get
        Set(value As Boolean)
            _sessionWrite = value
        End Set
    End Property

    ''' <summary>
    ''' Name des Bereiches
    ''' </summary>
    Dim _bereich As String
    ''' <summary>
    ''' There is no default. The constructor is the only place that sets it.
    ''' </summary>
    Public Property bereich As String
        Get
            Return _bereich
        End Get
        Set(value As String)
            _bereich = value
        End Set
    End Property

    ''' <summary>
    ''' Name der Function
    ''' </summary>
    Dim _functionName As String = ""
    Public Property functionName As String
        Get
            Return _functionName
        End Get
        Set(value As String)
            _functionName = value
        End Set
    End Property

    ''' <summary>
    ''' Request-typ zu Nutzung der Webfunction
    ''' </summary>
    Private _requestType As RequestTypes = RequestTypes.GET
    Public Property requestType As RequestTypes
        Get
            Return _requestType
        End Get
        Set(value As RequestTypes)
            _requestType = value
        End Set
    End Property

    ''' <summary>
    ''' Security Type zur Nutzung der Webfunction
    ''' </summary>
    Dim _securityType As WebSecurityType = WebSecurityType.LOGIN
    ''' <summary>
    ''' LOGIN is the default, so a function is public only when PUBLIC is set explicitly.
    ''' </summary>
    Public Property securityType As WebSecurityType
        Get
            Return _securityType
        End Get
        Set(value As WebSecurityType)
            _securityType = value
        End Set
    End Property

    ''' <summary>
    ''' Gibt an, ob die Session für diese Functions verlängert werden soll.
    ''' Default ist true
    ''' </summary>
    Dim _extendsSession As Boolean = True
    Public Property extendsSession As Boolean
        Get
            Return _extendsSession
        End Get
        Set(value As Boolean)
            _extendsSession = value
        End Set
    End Property


    ''' <summary>
    ''' A POST body that is plain text (not JSON) is handed to the function as it is.
    ''' </summary>
    Public Property allowPlainTextPost As Boolean = False

    Private _exportType As JSExportType = JSExportType.FUNC
    Public Property exportType As JSExportType
        Get
            Return _exportType
        End Get
        Set(value As JSExportType)
            _exportType = value
        End Set
    End Property

    ''' <summary>
    ''' IF a custom function should be used to do security check, this static function needs to have the following signature
    ''' securityFuncName = "MySecurityFunctionName"
    ''' Public Shared Function MySecurityFunctionName(user as RKVViewWebUser, security as Secure.Interface.ISecurityProvider, functionParameters as Dictionary(Of String, Object)) as Boolean
    '''    Return false 'has access or not
    ''' End Function
    ''' </summary>
    Dim _securityFuncName As String = ""
    Public Property securityFuncName As String
        Get
            Return _securityFuncName
        End Get
        Set(value As String)
            _securityFuncName = value
        End Set
    End Property

    ''' <summary>
    ''' Type containing the custom security funcName, if not set, just use the default type where the web function is defined in
    ''' </summary>
    Dim _securityFuncType As Type = Nothing
    ''' <summary>
    ''' Used only when securityFuncName is set. Otherwise it is ignored.
    ''' </summary>
    Public Property securityFuncType As Type
        Get
            Return _securityFuncType
        End Get
        Set(value As Type)
            _securityFuncType = value
        End Set
    End Property

    ''' <summary>
    ''' Geht the custom security function for this web function if set, otherwise nothing
    ''' </summary>
    ''' <param name="defaultType">Default type if no custom type is set</param>
    ''' <returns></returns>
    Public Function GetSecurityFunction(ByVal defaultType As Type) As System.Reflection.MethodInfo
        ' A name that is empty or only whitespace counts as unset, and the result is Nothing.
        If Not String.IsNullOrWhiteSpace(securityFuncName) Then
            Dim type = defaultType
            If Me.securityFuncType IsNot Nothing Then
                type = Me.securityFuncType
            End If

            ' GetMethod(String) finds only public methods and matches the name case-sensitively.
            ' It returns Nothing when no such method exists and throws AmbiguousMatchException for
            ' overloads. Neither the Shared modifier nor the SecurityFunction signature is checked
            ' here.
            Return type.GetMethod(securityFuncName)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The area is required. Use a Bereiche constant so the name matches the listed areas.
    ''' </summary>
    Public Sub New(bereich As String)
        MyBase.New
        Me.bereich = bereich
    End Sub

    ''' <summary>
    ''' Unterscheidet Request-Typen von WebFunctions
    ''' </summary>
    Public Enum RequestTypes
        POST
        [GET]
        ' Writing requests of the modules; they are sent as POST.
        UPDATE = POST
        edit = POST
        Save = POST
        ISHOBJ = POST
        requestGet = [GET]
        ' GET or POST.
        requestAny
    End Enum

    ''' <summary>
    ''' A custom security method named by securityFuncName must have this signature.
    ''' </summary>
    Public Delegate Function SecurityFunction(ByVal user As RKVViewWebUser, ByVal security As Secure.Interface.ISecurityProvider, ByVal functionParameters As Dictionary(Of String, Object)) As Boolean

    ''' <summary>
    ''' Unterscheidet Security Types von WebFunctions
    ''' </summary>
    Public Enum WebSecurityType
        [PUBLIC]
        LOGIN
        None = [PUBLIC]
        Authenticated = LOGIN
    End Enum

    Public Enum JSExportType
        NONE
        FUNC
        URL
        FUNCANDURL
    End Enum

    ''' <summary>
    ''' ToString returns the content exactly as passed in, including Nothing.
    ''' </summary>
    Public Class JsonString

        Private m_Content As String

        Public Sub New(ByVal content As String)
            m_Content = content
        End Sub

        Public Overrides Function ToString() As String
            Return m_Content
        End Function

    End Class

    Public Class ListSeperator
        Inherits Attribute

        ''' <summary>
        ''' This initializer runs before the constructor body, so the constructor argument always
        ''' replaces ";".
        ''' </summary>
        Private seperator = ";"

        Public Sub New(ByVal seperator As String)
            Me.seperator = seperator
        End Sub

        Public Function getSeperator() As String
            Return seperator
        End Function

    End Class

    ''' <summary>
    ''' A base with no members. Concrete subclasses supply the meaning.
    ''' </summary>
    Public MustInherit Class SecurableID
        Inherits Attribute
    End Class

End Class
    ''' <summary>
    ''' Status defaults to OK. MimeType, ContentEncoding and FileName stay Nothing unless a
    ''' constructor sets them.
    ''' </summary>
    Public Class TORTERIOWebResponse
        Public Property Status As Net.HttpStatusCode = Net.HttpStatusCode.OK
        Public Property MimeType As String = Nothing
        Public Property ContentEncoding As Text.Encoding = Nothing
        Private _RawData As Object
        ''' <summary>
        ''' the mime type and enc are not serialized
        ''' </summary>
        ''' <returns></returns>
        Public Property RawData As Object
            Get
                Return _RawData
            End Get
            Set(value As Object)
                _RawData = value
            End Set
        End Property
        Public Property FileName As String = Nothing
        Public Property Inline As Boolean = True
        ''' <summary>
        ''' Leaves MimeType and ContentEncoding as Nothing, so only the data and the status are set.
        ''' </summary>
        Public Sub New(ByVal data As Object, Optional status As Net.HttpStatusCode = Net.HttpStatusCode.OK)
            Me.RawData = data
            Me.Status = status
        End Sub
        ''' <summary>
        ''' RawData stays Nothing, for a response that has a status but no body.
        ''' </summary>
        Public Sub New(ByVal status As Net.HttpStatusCode)
            Me.Status = status
        End Sub
        ''' <summary>
        ''' ContentEncoding stays Nothing because the bytes are already encoded. Inline defaults to
        ''' True.
        ''' </summary>
        Public Sub New(ByVal mimeType As String, ByVal rawBytes As Byte(), ByVal fileName As String, Optional ByVal inline As Boolean = True, Optional status As Net.HttpStatusCode = Net.HttpStatusCode.OK)
            Me.MimeType = mimeType
            Me.RawData = rawBytes
            Me.Status = status
            Me.FileName = fileName
            Me.Inline = inline
        End Sub
        Public Sub New(ByVal mimeType As String, ByVal rawString As String, Optional status As Net.HttpStatusCode = Net.HttpStatusCode.OK)
            ' A string without an explicit encoding is given UTF-8.
            Me.New(mimeType, Text.Encoding.UTF8, rawString, status)
        End Sub
        ''' <summary>
        ''' FileName stays Nothing and Inline stays True for string content.
        ''' </summary>
        Public Sub New(ByVal mimeType As String, ByVal encoding As Text.Encoding, ByVal rawString As String, Optional status As Net.HttpStatusCode = Net.HttpStatusCode.OK)
            Me.MimeType = mimeType
            Me.ContentEncoding = encoding
            Me.RawData = rawString
            Me.Status = status
        End Sub
    End Class

End Namespace
