' Holds the settings of one 360° documentation as plain properties, filled either by the caller
' after the empty constructor or from one database row through the DataRow constructor. The row
' constructor maps columns whose names differ from the properties (ViewModus to ExportType,
' ViewDist to NavDist, ViewTolerance to ViewToleranz, IsTuerNav to IsDoorNav, ElementSameRoom to
' ElementsFromSameRoom). It passes non-text columns through FMCommon.CheckDBNull with a typed
' default. Cams, StartCam, IsWeb, ProjectID, RotationBlock, DS and Rooms are not read from the
' row, so whoever builds the object sets them afterwards.
Imports TORTERIO.XMLStructure

''' <summary>
''' Settings of a 360° documentation (T_FM_BAUDOKU_360DOKUMENTATION) and, for the web, of the
''' project whose plan it shows.
''' </summary>
Public Class Doku360Info
    Public Property UID As Guid
    Public Property Name As String
    Public Property Description As String
    Public Property DisplayName As String
    Public Property CloudUrl As String
    Public Property LiegId As String
    Public Property ElementsFromSameRoom As Boolean
    Public Property ShowInfoPointsInPlan As Boolean
    Public Property ExportType As FMBauDoku.Export360Type
    Public Property NavDist As Double
    Public Property ViewToleranz As Double
    Public Property IsDoorNav As Boolean
    Public Property MangelView As FMBauDoku.MangelView
    Public Property ShowCamDescription As Boolean
    Public Property DWFName As String
    Public Property DWGName As String
    Public Property DWFPath As String
    Public Property DWGPath As String
    Public Property StartWithPlan As Boolean
    Public Property HideMinimap As Boolean
    Public Property StartPitch As Double
    Public Property StartYaw As Double
    Public Property StartHfov As Double
    Public Property DoorDist As Double
    Public Property SymbScale As Double
    Public Property MinSymbScale As Double
    Public Property MaxSymbScale As Double
    Public Property ExportFotoStart As Date?
    Public Property ExportFotoEnd As Date?
    Public Property CRUID As Integer
    Public Property CRDAT As Date
    Public Property CHUID As Integer
    Public Property CHDAT As Date
    ''' <summary>
    ''' RKV IDs of the cameras; StartCam is the one shown first.
    ''' </summary>
    Public Property Cams As New List(Of String)
    Public Property StartCam As String
    ''' <summary>
    ''' Shown in the web plan of the project ProjectID (rooms from the database) instead of the
    ''' open drawing.
    ''' </summary>
    Public Property IsWeb As Boolean
    Public Property ProjectID As Integer?
    Public Property RotationBlock As Boolean
    Public Property DS As TORTERIODataSource
    ''' <summary>
    ''' Stays Nothing until the caller sets it, because neither constructor creates it; Cams, by
    ''' contrast, starts as an empty list.
    ''' </summary>
    Public Property Rooms As Dictionary(Of String, Baudoku.Room)

    ''' <summary>
    ''' Leaves every property at its type default, so the numeric settings are 0 and ExportType and
    ''' MangelView hold enum value 0.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The row must contain every column named below, since the DataRow indexer throws
    ''' ArgumentException for an unknown column name.
    ''' </summary>
    Public Sub New(row As DataRow)
        ' Cast without a DBNull check, so the row must carry a Guid in UID; every other column
        ' below goes through ToString or CheckDBNull.
        UID = CType(row("UID"), Guid)
        ' ToString turns a DBNull column into an empty string, so the text properties are not
        ' Nothing after this constructor.
        Name = row("Name").ToString
        Description = row("Description").ToString
        DisplayName = row("DisplayName").ToString
        CloudUrl = row("CloudUrl").ToString
        LiegId = row("LIEGID").ToString
        ElementsFromSameRoom = FMCommon.CheckDBNull(row("ElementSameRoom"), False)
        ShowInfoPointsInPlan = FMCommon.CheckDBNull(row("ShowInfoPointsInPlan"), False)
        ' The stored integer is cast to the enum without a range check, so an unlisted number is
        ' kept as it is; the default given here is 0.
        ExportType = CType(FMCommon.CheckDBNull(row("ViewModus"), 0), FMBauDoku.Export360Type)
        NavDist = FMCommon.CheckDBNull(row("ViewDist"), 0.0)
        ViewToleranz = FMCommon.CheckDBNull(row("ViewTolerance"), 0.0)
        IsDoorNav = FMCommon.CheckDBNull(row("IsTuerNav"), False)
        MangelView = CType(FMCommon.CheckDBNull(row("MangelView"), 0), FMBauDoku.MangelView)
        ShowCamDescription = FMCommon.CheckDBNull(row("ShowCamDescription"), False)
        DWFName = row("DWF_NAME").ToString
        DWGName = row("DWG_NAME").ToString
        DWFPath = row("DWF_PATH").ToString
        DWGPath = row("DWG_PATH").ToString
        StartWithPlan = FMCommon.CheckDBNull(row("StartWithPlan"), False)
        HideMinimap = FMCommon.CheckDBNull(row("HideMinimap"), False)
        StartPitch = FMCommon.CheckDBNull(row("StartPitch"), 0.0)
        StartYaw = FMCommon.CheckDBNull(row("StartYaw"), 0.0)
        StartHfov = FMCommon.CheckDBNull(row("StartHfov"), 0.0)
        DoorDist = FMCommon.CheckDBNull(row("DoorDist"), 0.0)
        SymbScale = FMCommon.CheckDBNull(row("SymbScale"), 0.0)
        MinSymbScale = FMCommon.CheckDBNull(row("MinSymbScale"), 0.0)
        MaxSymbScale = FMCommon.CheckDBNull(row("MaxSymbScale"), 0.0)
        ' Read as Date? so that an empty column can stay Nothing, whereas CRDAT and CHDAT below
        ' are given Date.MinValue as their default.
        ExportFotoStart = FMCommon.CheckDBNull(Of Date?)(row("ExportFotoStart"))
        ExportFotoEnd = FMCommon.CheckDBNull(Of Date?)(row("ExportFotoEnd"))
        CRUID = FMCommon.CheckDBNull(row("CRUID"), 0)
        CRDAT = FMCommon.CheckDBNull(row("CRDAT"), Date.MinValue)
        CHUID = FMCommon.CheckDBNull(row("CHUID"), 0)
        CHDAT = FMCommon.CheckDBNull(row("CHDAT"), Date.MinValue)
    End Sub
End Class
