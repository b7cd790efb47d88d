''' <summary>
''' Versions of the planning data (FMVersionLayer) as the version presenters use them.
''' </summary>
Public Interface IFMVersionManager
    ''' <summary>
    ''' The second overload takes BerIds as one String, while the other members take a single BerID
    ''' as an Integer.
    ''' </summary>
    Function GetVersionRanges() As DataTable
    Function GetVersionRanges(ByVal BerIds As String) As DataTable
    Function GetVersionsByBerID(ByVal BerID As Integer) As DataTable
    Function GetVersionRKVIds(ByVal BerID As Integer) As DataTable
    Function GetVersionsByBerIDAndRKVID(ByVal BerID As Integer, ByVal RKVId As String) As DataTable
    Function IsVersionBestand(ByVal ID As Integer) As Boolean
    Function isVersionGeloescht(ByVal ID As Integer) As Boolean
    ''' <summary>
    ''' Every write member takes the acting user as UID. CopyVersion takes it as a String and the
    ''' others as an Integer, so a caller holding the view's Integer UID converts it for that call.
    ''' </summary>
    Sub UpdateVersion(ByVal ID As Integer, ByVal Name As String, ByVal Desc As String, ByVal UID As Integer)
    ''' <summary>
    ''' CopyVersion and NewVersion return an Integer, unlike the other write members, which are
    ''' Subs.
    ''' </summary>
    Function CopyVersion(ByVal ID As Integer, ByVal Name As String, ByVal Desc As String, ByVal UID As String) As Integer
    Sub BestandVersion(ByVal ID As Integer, ByVal UID As Integer)
    Sub DeleteVersion(ByVal ID As Integer, ByVal UID As Integer)
    Sub RestoreVersion(ByVal ID As Integer, ByVal UID As Integer)
    Function NewVersion(ByVal BerID As Integer, ByVal Name As String, ByVal Desc As String, ByVal RKV_ID As String, ByVal UID As Integer) As Integer
    Function VersionContainsData(ByVal ID As Integer) As Boolean
    Function GetLiegs() As DataTable
    ''' <summary>
    ''' GetObjectsByLiegId takes the LiegId as a String, so an id taken from the GetLiegs table is
    ''' passed as text.
    ''' </summary>
    Function GetObjectsByLiegId(ByVal LiegId As String) As DataTable
End Interface

''' <summary>
''' The version list view (ucVersionAdmin) that FMVersionPresenter drives.
''' </summary>
Public Interface IFMVersionView
    ''' <summary>
    ''' BerId and RKVId are read-write, while VersionID, VersionDesc, VersionName and UID are
    ''' read-only, so a presenter can set the range and RKV ID but can only read the version fields
    ''' and the user.
    ''' </summary>
    Property BerId() As Integer
    Property RKVId() As String
    ReadOnly Property VersionID() As Integer
    ReadOnly Property VersionDesc() As String
    ReadOnly Property VersionName() As String
    ReadOnly Property UID() As Integer
    Property AllowBestand() As Boolean
    Property AllowCopy() As Boolean
    Property AllowDelete() As Boolean
    Property AllowNew() As Boolean
    Property AllowEdit() As Boolean
    Property BerIdSelectable() As Boolean
    Property RKVIdSelectable() As Boolean
    Property Caption() As String
    Property VersionList() As DataTable
    Property VersionRangeList() As DataTable
    ''' <summary>
    ''' VersionRKVIdList is a DataView, while GetVersionRKVIds returns a DataTable, so a view over
    ''' that table fits here.
    ''' </summary>
    Property VersionRKVIdList() As DataView
    Property ErrorMessage() As String
    Property SucessMessage() As String
    Property WarningMessage() As String
    ''' <summary>
    ''' UserMessage returns the MsgBoxResult so that the caller can branch on the user's answer; the
    ''' three message properties carry text without any reply.
    ''' </summary>
    Function UserMessage(ByVal Message As String, ByVal Style As MsgBoxStyle, ByVal Titel As String) As MsgBoxResult
    Property Presenter As FMVersionPresenter
    Sub AttachPresenter(ByVal presenter As FMVersionPresenter)
End Interface

''' <summary>
''' The view for a new or copied version (ucNewVersion) that FMNewVersionPresenter drives.
''' </summary>
Public Interface IFMNewVersionView
    ''' <summary>
    ''' Unlike IFMVersionView, this view takes its presenter only through AttachPresenter and
    ''' exposes no Presenter property.
    ''' </summary>
    Sub AttachPresenter(ByVal presenter As FMNewVersionPresenter)
    Property Caption As String
    Property VersionID As Integer
    Property Bereich As String
    Property Desc As String
    Property VersionName As String
    Property RkvId As String
    Property RkvIdList As DataView
    Property ObjectList As DataView
    Property ObjectSplit As Boolean
    ''' <summary>
    ''' Mode is a plain Integer; this interface does not fix its allowed values.
    ''' </summary>
    Property Mode As Integer
    Property RKVIdSelectable As Boolean
    Property ErrorMessage As String
    Property WarningMessage As String
    Property SucessMessage As String
End Interface
