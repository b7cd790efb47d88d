' FMVersionManager passes each version request to FMVersionLayer, together with the data source it
' was built with. The two lookup methods at its end go to FMLiegenschaftsLayer and FMObjektLayer
' instead. Those two open the shared connection first and close it again only if it was not open
' beforehand, so they can be called with the connection in either state. The Bestand filter used
' when listing versions by Ber and RKV comes from the inherited security policy's group level.
' FMVersion is a plain property holder, marked as a web data type, for one version row and its
' CR/CH user and date fields.
Imports TORTERIO.XMLStructure
Imports System.Data.Common
Imports Secure.Interface
Imports TORTERIO.PlugInLib
Imports TORTERIO.BLL.WebApiBase

''' <summary>
''' FM Version Interface
''' </summary>
Public Class FMVersionManager
    Implements IFMVersionManager

    ''' <summary>
    ''' Shared by every method of the manager; its Connection is opened and conditionally closed by
    ''' GetLiegs and GetObjectsByLiegId.
    ''' </summary>
    Private m_DataSource As XMLStructure.TORTERIODataSource
    Private m_UID As Integer

    ''' <summary>
    ''' Keeps the data source and user ID for the lifetime of the manager; the connection is neither
    ''' opened nor checked here.
    ''' </summary>
    Public Sub New(ByVal ds As XMLStructure.TORTERIODataSource, ByVal UID As Integer)
        Me.m_DataSource = ds
        Me.m_UID = UID
    End Sub

    Public Function GetVersionRanges() As DataTable Implements IFMVersionManager.GetVersionRanges
        Return FMVersionLayer.GetVersionRanges(m_DataSource)
    End Function

    ''' <summary>
    ''' The BerIds string goes to the layer unchanged; any parsing or splitting of it happens there.
    ''' </summary>
    Public Function GetVersionRanges(ByVal BerIds As String) As DataTable Implements IFMVersionManager.GetVersionRanges
        Return FMVersionLayer.GetVersionRanges(m_DataSource, BerIds)
    End Function
    ''' <summary>
    ''' Gets Versions by Ber ID
    ''' </summary>
    ''' <param name="BerID">Ber ID</param>
    ''' <returns>All Versions of Ber as DataTable</returns>
    Public Function GetVersionsByBerID(ByVal BerID As Integer) As DataTable Implements IFMVersionManager.GetVersionsByBerID
        Return FMVersionLayer.GetVersionsByBerId(m_DataSource, BerID)
    End Function

    ''' <summary>
    ''' Reads the RKV IDs used by the versions of one Ber, as returned by
    ''' FMVersionLayer.GetVersionsRKVIds.
    ''' </summary>
    Public Function GetVersionRKVIds(ByVal BerID As Integer) As DataTable Implements IFMVersionManager.GetVersionRKVIds
        Return FMVersionLayer.GetVersionsRKVIds(m_DataSource, BerID)
    End Function
    ''' <summary>
    ''' Gets Versions by Ber ID and RKV ID
    ''' </summary>
    ''' <param name="BerID">Ber ID</param>
    ''' <param name="RKVId">RKV ID</param>
    ''' <returns>All Versions by Ber ID and RKV ID as DataTable</returns>
    Public Function GetVersionsByBerIDAndRKVID(ByVal BerID As Integer, ByVal RKVId As String) As DataTable Implements IFMVersionManager.GetVersionsByBerIDAndRKVID
        ' Retrieves the inherited security policy from the plug-in security provider; the result
        ' may be Nothing.
        Dim InheritedSecPolicy As ISecurityPolicy = PlugInManager.Instance.SecurityProvider.GetInheritedSecPolicy("")
        ' A group level below 100 sets ShowOnlyBestand: level 50 gives True and level 100 gives
        ' False, while a missing policy leaves the flag without a value.
        Dim ShowOnlyBestand As Boolean? = If(InheritedSecPolicy Is Nothing, CType(Nothing, Boolean?), InheritedSecPolicy.GroupLevel < 100)
        ' The flag is unwrapped with Value and passed to the layer, which decides whether only
        ' Bestand versions are returned.
        Return FMVersionLayer.GetVersionsByBerIdAndRKVId(m_DataSource, BerID, RKVId, ShowOnlyBestand.Value)
    End Function
    ''' <summary>
    ''' Checks if Version is bestand
    ''' </summary>
    ''' <param name="ID">Version ID</param>
    ''' <returns>True if bestand, false when not</returns>
    Public Function IsVersionBestand(ByVal ID As Integer) As Boolean Implements IFMVersionManager.IsVersionBestand
        Return FMVersionLayer.IsVersionBestand(ID, m_DataSource)
    End Function
    ''' <summary>
    ''' Checks if Version is geloescht
    ''' </summary>
    ''' <param name="ID">Version ID</param>
    ''' <returns>True if geloescht</returns>
    Public Function isVersionGeloescht(ByVal ID As Integer) As Boolean Implements IFMVersionManager.isVersionGeloescht
        Return FMVersionLayer.IsVersionGeloescht(ID, m_DataSource)
    End Function
    ''' <summary>
    ''' Updates existing Version
    ''' </summary>
    ''' <param name="ID">Version ID</param>
    ''' <param name="Name">Version Name</param>
    ''' <param name="Desc">Version Beschreibung</param>
    ''' <param name="UID">UID of current user</param>
    Public Sub UpdateVersion(ByVal ID As Integer, ByVal Name As String, ByVal Desc As String, ByVal UID As Integer) Implements IFMVersionManager.UpdateVersion
        ' The UID parameter supplied by the caller is passed to the layer, not the m_UID given to
        ' the constructor.
        FMVersionLayer.UpdateVersion(m_DataSource, ID, Name, Desc, UID)
    End Sub
    ''' <summary>
    ''' Copies an Version
    ''' </summary>
    ''' <param name="ID">Version ID</param>
    ''' <param name="Name">Version Name</param>
    ''' <param name="Desc">Version Beschreibung</param>
    ''' <param name="UID">UID of current User</param>
    ''' <returns>ID of new Version</returns>
    Public Function CopyVersion(ByVal ID As Integer, ByVal Name As String, ByVal Desc As String, ByVal UID As String) As Integer Implements IFMVersionManager.CopyVersion
        ' UID arrives as a string and is converted with CInt, so "42" becomes 42, while a
        ' non-numeric string raises an InvalidCastException before the layer is called.
        Return FMVersionLayer.CopyVersion(m_DataSource, ID, Name, Desc, CInt(UID))
    End Function
    ''' <summary>
    ''' Bestands an Version
    ''' </summary>
    ''' <param name="ID">Version ID</param>
    ''' <param name="UID">UID of current user</param>
    Public Sub BestandVersion(ByVal ID As Integer, ByVal UID As Integer) Implements IFMVersionManager.BestandVersion
        ' Marks the version as Bestand through the layer, recording the given user ID.
        FMVersionLayer.BestandVersion(m_DataSource, ID, UID)
    End Sub
    ''' <summary>
    ''' Deletes an Version
    ''' </summary>
    ''' <param name="ID">Version ID</param>
    ''' <param name="UID">UID of current user</param>
    Public Sub DeleteVersion(ByVal ID As Integer, ByVal UID As Integer) Implements IFMVersionManager.DeleteVersion
        ' Deletion and RestoreVersion below both pass the caller's UID to the layer. Whether the
        ' row is removed or only flagged is left to the layer; IsVersionGeloescht reports the
        ' flag.
        FMVersionLayer.DeleteVersion(m_DataSource, ID, UID)
    End Sub
    ''' <summary>
    ''' Restores an Version
    ''' </summary>
    ''' <param name="ID">Version ID</param>
    ''' <param name="UID">UID of current user</param>
    Public Sub RestoreVersion(ByVal ID As Integer, ByVal UID As Integer) Implements IFMVersionManager.RestoreVersion
        FMVersionLayer.RestoreVersion(m_DataSource, ID, UID)
    End Sub

    Public Function NewVersion(ByVal BerID As Integer, ByVal Name As String, ByVal Desc As String, ByVal RKV_ID As String, ByVal UID As Integer) As Integer Implements IFMVersionManager.NewVersion
        Try
            Using cmd As DbCommand = m_DataSource.Connection.CreateCommand
                ' The two trailing layer arguments are passed as Nothing, and the layer's return
                ' value, the ID of the new version, is the result.
                Return FMVersionLayer.NewVersion(m_DataSource, BerID, Name, Desc, RKV_ID, UID, Nothing, Nothing)
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' True or False comes straight from the layer's check of the version with this ID.
    ''' </summary>
    Public Function VersionContainsData(ByVal ID As Integer) As Boolean Implements IFMVersionManager.VersionContainsData
        Return FMVersionLayer.VersionContainsData(m_DataSource, ID)
    End Function

    ''' <summary>
    ''' Returns the DataTable with Liegenschaften
    ''' </summary>
    ''' <returns>DataTable with Liegenschaften</returns>
    Public Function GetLiegs() As DataTable Implements IFMVersionManager.GetLiegs
        Dim dt As DataTable = Nothing
        ' The state is captured before OpenConnection so the method can restore it afterwards.
        Dim LastConnectionState As ConnectionState
        Try
            LastConnectionState = m_DataSource.Connection.State

            ' Opens the shared connection so the layer call below can run on it.
            m_DataSource.OpenConnection()
            ' The second argument is Nothing, so the layer works without any extra value from this
            ' manager.
            dt = FMLiegenschaftsLayer.GetAlleLiegenschaftenCombined(m_DataSource, Nothing)

            ' The connection is closed only if it was not open on entry. A caller that opened it
            ' keeps it open, and one that left it closed gets it back closed.
            If LastConnectionState <> ConnectionState.Open Then
                m_DataSource.Connection.Close()
            End If
        Catch ex As Exception
            ' The failure path applies the same restore rule before rethrowing, so an exception
            ' does not leave a connection open that was closed on entry.
            If LastConnectionState <> ConnectionState.Open Then
                m_DataSource.Connection.Close()
            End If
            Throw ex
        End Try
        ' Returns the table from the layer, or Nothing if the layer produced none.
        Return dt
    End Function
    ''' <summary>
    ''' Returns the DataTable with Objekte for the selected Liegenschaft
    ''' </summary>
    ''' <param name="LiegId">Liegenschaft ID</param>
    ''' <returns>Datatable with Objekte for Liegenschaft</returns>
    Public Function GetObjectsByLiegId(ByVal LiegId As String) As DataTable Implements IFMVersionManager.GetObjectsByLiegId
        Dim dt As DataTable = Nothing
        Dim LastConnectionState As ConnectionState
        Try
            LastConnectionState = m_DataSource.Connection.State

            m_DataSource.OpenConnection()
            ' Same open-and-restore pattern as GetLiegs; LiegId is passed through as a string, and
            ' Nothing again fills the last argument.
            dt = FMObjektLayer.GetAlleObjekteZuEinerLiegenschaftCombined(m_DataSource, LiegId, Nothing)

            If LastConnectionState <> ConnectionState.Open Then
                m_DataSource.Connection.Close()
            End If
        Catch ex As Exception
            ' On failure the connection is closed only if this method opened it, and the exception
            ' is then rethrown.
            If LastConnectionState <> ConnectionState.Open Then
                m_DataSource.Connection.Close()
            End If
            Throw ex
        End Try
        Return dt
    End Function


End Class

''' <summary>
''' The WebDataType attribute marks the class for use by the web API base library; the class has no
''' behaviour beyond holding values.
''' </summary>
<WebDataType>
Public Class FMVersion
#Region "Member Variables"
    Private m_ID As Integer
    ''' <summary>
    ''' Version number held separately from m_ID, which is the record ID used by the manager's ID
    ''' parameters.
    ''' </summary>
    Private m_Version As Integer
    Private m_Name As String
    Private m_Description As String
    Private m_BerID As Integer
    ''' <summary>
    ''' The RKV ID is a string, matching the RKVId parameters of the manager, while m_RkvLen below
    ''' holds a separate integer.
    ''' </summary>
    Private m_RkvID As String
    Private m_RkvLen As Integer
    ''' <summary>
    ''' Holds the Bestand flag, the same status that IsVersionBestand asks the layer about.
    ''' </summary>
    Private m_Bestand As Boolean
    ''' <summary>
    ''' The CR pair, m_CRUID and m_CRDAT, holds a user ID and a date, and so does the CH pair below.
    ''' The class itself never sets them from the clock or the current user.
    ''' </summary>
    Private m_CRUID As Integer
    Private m_CRDAT As System.DateTime
    Private m_CHUID As Integer
    Private m_CHDAT As System.DateTime

#End Region
#Region "Properties"

    Public Property ID() As Integer
        Get
            Return m_ID
        End Get
        Set(ByVal value As Integer)
            m_ID = value
        End Set
    End Property

    Public Property Version() As Integer
        Get
            Return m_Version
        End Get
        Set(ByVal value As Integer)
            m_Version = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal value As String)
            m_Description = value
        End Set
    End Property

    Public Property BerID() As Integer
        Get
            Return m_BerID
        End Get
        Set(ByVal value As Integer)
            m_BerID = value
        End Set
    End Property

    Public Property RkvID() As String
        Get
            Return m_RkvID
        End Get
        Set(ByVal value As String)
            m_RkvID = value
        End Set
    End Property

    Public Property RkvLen() As Integer
        Get
            Return m_RkvLen
        End Get
        Set(ByVal value As Integer)
            m_RkvLen = value
        End Set
    End Property

    Public Property Bestand() As Boolean
        Get
            Return m_Bestand
        End Get
        Set(ByVal value As Boolean)
            m_Bestand = value
        End Set
    End Property

    Public Property CRUID() As Integer
        Get
            Return m_CRUID
        End Get
        Set(ByVal value As Integer)
            m_CRUID = value
        End Set
    End Property

    Public Property CRDAT() As System.DateTime
        Get
            Return m_CRDAT
        End Get
        Set(ByVal value As System.DateTime)
            m_CRDAT = value
        End Set
    End Property

    Public Property CHUID() As Integer
        Get
            Return m_CHUID
        End Get
        Set(ByVal value As Integer)
            m_CHUID = value
        End Set
    End Property

    Public Property CHDAT() As System.DateTime
        Get
            Return m_CHDAT
        End Get
        Set(ByVal value As System.DateTime)
            m_CHDAT = value
        End Set
    End Property


#End Region
#Region "Create"

    ''' <summary>
    ''' Copies all twelve arguments straight into the fields with no checks, so Nothing strings and
    ''' default dates are stored as given. Desc fills Description and RKV_Len fills RkvLen.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal Version As Integer, ByVal Name As String, ByVal Desc As String, ByVal BerId As Integer, ByVal RkvId As String, ByVal RKV_Len As Integer, ByVal Bestand As Boolean, ByVal CRUID As Integer, ByVal CRDAT As Date, ByVal CHUID As Integer, ByVal CHDAT As Date)
        m_ID = ID
        m_Version = Version
        m_Name = Name
        m_Description = Desc
        m_BerID = BerId
        m_RkvID = RkvId
        m_RkvLen = RKV_Len
        m_Bestand = Bestand
        m_CRUID = CRUID
        m_CRDAT = CRDAT
        m_CHUID = CHUID
        m_CHDAT = CHDAT
    End Sub

#End Region

End Class
