' Holds one Mangel position as plain properties so it can be sent as JSON, filled from a DataRow
' of the dataset. The constructors chain down: each overload calls a shorter one and then sets its
' own flags or plan coordinates, so every path runs the row reading and the list set-up in New().
' DbNullDefault turns database nulls into defaults while the row is read. The source row is kept
' in Row but left out of the JSON.
Imports TORTERIO.BLL.FMBauDoku

''' <summary>
''' Einfache Datenklasse zum Serialisieren der Mangel Position mit Json
''' </summary>
<WebApiBase.WebDataType()>
Public Class JsonMangelPosition

#Region "Properties"
    Public Property UID As Guid
    ''' <summary>
    ''' UID der Verknüpften Mangel
    ''' </summary>
    Public Property MangelUID As Guid
    Public Property DwgPath As String
    Public Property DwgName As String
    Public Property DwfPath As String
    Public Property DwfName As String
    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double
    Public Property Z_Rel As Double
    Public Property CoordSystem As String
    Public Property ZuRkvID As String
    Public Property ZuRkvGewerkID As String
    Public Property DocID As Integer
    Public Property DateiName As String
    Public Property DateiPath As String
    Public Property Is360 As Boolean
    Public Property State As MangelState = MangelState.Unchanged
    ''' <summary>
    ''' Datenzeile aus dem Dataset, nicht serialisieren
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property Row As DataRow
    ''' <summary>
    ''' Liste von Ebenen IDs an die der Punkt geheftet wird
    ''' </summary>
    Public Property ZuRkvIDs As List(Of String)
    Public Property PosType As MangelPosRefType = MangelPosRefType.NONE
    Public Property IsFaded As Boolean
    Public Property IsOnline As Boolean

    Public Property PlanX As Double
    Public Property PlanY As Double

    Public Property AusR As Boolean

    Public Property Geschoss As String
    Public Property Objekt As String
    Public Property RoomText As String
    Public Property MangelPositionOnSamePlacement As List(Of Guid)
#End Region


#Region "Konstruktoren"

    Public Sub New()
        ' Every constructor reaches this one, so ZuRkvIDs starts as an empty list rather than
        ' Nothing.
        ZuRkvIDs = New List(Of String)
    End Sub
    Public Sub New(row As DataRow)
        Me.New()

        Me.Row = row

        ' With a Nothing row all properties keep their defaults and Row stays Nothing.
        If row IsNot Nothing Then
            UID = CType(row("POS_UID"), Guid)
            MangelUID = CType(row("MANGEL_UID"), Guid)
            DwgPath = DbNullDefault(row("DWG_PATH"), "")
            DwgName = DbNullDefault(row("DWG_NAME"), "")
            DwfPath = DbNullDefault(row("DWF_PATH"), "")
            DwfName = DbNullDefault(row("DWF_NAME"), "")
            ' Unlike the columns passed through DbNullDefault, POS_UID, MANGEL_UID, X, Y, Z,
            ' COORD_SYSTEM and IS360 are assigned directly, so the row has to carry values for
            ' them.
            X = row("X")
            Y = row("Y")
            Z = row("Z")
            Z_Rel = DbNullDefault(row("Z_REL"), 0)
            CoordSystem = row("COORD_SYSTEM")
            ZuRkvID = DbNullDefault(row("ZU_RKV_ID"), "")
            ZuRkvGewerkID = DbNullDefault(row("ZU_RKV_GEWERK_ID"), "")
            ' A document ID that is DBNull becomes -1.
            DocID = DbNullDefault(row("DOC_ID"), CType(-1, Integer))

            DateiName = DbNullDefault(row("DATEINAME"), "")
            DateiPath = DbNullDefault(row("DATEIPATH"), "")

            Is360 = row("IS360")

            ' These columns are optional in the source table; when a column is absent the property
            ' stays Nothing, whereas a present column holding DBNull gives an empty string.
            If row.Table.Columns.Contains("Geschoss") Then Geschoss = DbNullDefault(row("Geschoss"), "")
            If row.Table.Columns.Contains("Objekt") Then Objekt = DbNullDefault(row("Objekt"), "")
            If row.Table.Columns.Contains("RoomText") Then RoomText = DbNullDefault(row("RoomText"), "")

        End If
    End Sub
    Public Sub New(row As DataRow, isOnline As Boolean)
        Me.New(row)
        Me.IsOnline = isOnline
    End Sub

    Public Sub New(row As DataRow, isFaded As Boolean, posType As MangelPosRefType)
        Me.New(row)

        Me.PosType = posType
        Me.IsFaded = isFaded
    End Sub

    Public Sub New(row As DataRow, isOnline As Boolean, isFaded As Boolean, posType As MangelPosRefType)
        Me.New(row, isFaded, posType)
        Me.IsOnline = isOnline
    End Sub

    Public Sub New(row As DataRow, isOnline As Boolean, isFaded As Boolean, posType As MangelPosRefType, planX As Double, planY As Double)
        Me.New(row, isOnline, isFaded, posType)
        Me.PlanX = planX
        Me.PlanY = planY
    End Sub

    Public Sub AddZuRkvId(rkvid As String)
        ' The list can be set to Nothing after construction through the public setter, so it is
        ' recreated before adding; duplicates are not filtered.
        If ZuRkvIDs Is Nothing Then
            ZuRkvIDs = New List(Of String)
        End If
        ZuRkvIDs.Add(rkvid)
    End Sub

    ''' <summary>
    ''' Returns def only when obj is DBNull, otherwise obj unchanged; the caller's assignment
    ''' converts the result to the property type.
    ''' </summary>
    Private Function DbNullDefault(obj As Object, def As Object) As Object
        Return If(IsDBNull(obj), def, obj)
    End Function

#End Region


End Class
