' Holds shared constants and static helpers for construction documentation: the recognised camera
' and 360° standpoint block names, folder paths resolved against the currently loaded XML
' document, and room helpers. GetAllPlanRooms reads the rooms either from the loaded graph
' document or from the web plan source. GetCombinedRooms then builds a symmetric adjacency map by
' testing each room's vertices against every other room's segments. The path properties return an
' empty string when no XML document is loaded. PointcloudPath and GeometryPath are built on
' BIMPath, so in that case they degrade to bare relative folder names.
Imports System.IO
Imports TORTERIO.XMLStructure
Imports TORTERIO.BeldeTo
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.BeldeTo.Math
Imports TORTERIOObjectLibrary
Imports TORTERIOObjectLibrary.Classes
Imports TORTERIOObjectLibrary.DB
Imports TORTERIOObjectLibrary.Doxs
Imports TORTERIOObjectLibrary.Interfaces.ObjectModel
Imports TORTERIOObjectLibrary.ObjectModel
Imports RKVView.IFC.BLL
Imports RKVView_BLL.WebApiBase
Imports Secure.Presentation

Namespace Baudoku
    Public Class Base

        Public Const ISHTHUMB = "ISHTHUMB"

#Region "Eigenschaft 306"
        Public Const PropertyDateTimeID As Integer = 306
#End Region
#Region "EigenschaftEquipMakeID"
        Public Const PropertyEquipMakeID As Integer = 271
#End Region
#Region "EigenschaftEquipModelID"
        Public Const PropertyEquipModelID As Integer = 272
#End Region
#Region "Gewerk"
        Public Const GewerkID360FotoStandpunkt = 1001
        ''' <summary>
        ''' There are four spellings each for still-camera and 360° standpoint blocks.
        ''' CheckKameraBlockName and Check360KameraBlockName accept any of the four of their kind,
        ''' ignoring case.
        ''' </summary>
        Public Const KAMERA_BLOCKNAME_OLD As String = "AL_FO_STANPUNKT"
        Public Const PANO360_BLOCKNAME_OLD As String = "AL_FO_STANPUNKT_360"
        Public Const KAMERA_BLOCKNAME_NORM As String = "A-_SY_STANDORT-FOTO"
        Public Const PANO360_BLOCKNAME_NORM As String = "A-_SY_STANDORT-FOTO-360"
        Public Const KAMERA_BLOCKNAME_NORM2 As String = "AL_SY_STANDORT-FOTO"
        Public Const PANO360_BLOCKNAME_NORM2 As String = "AL_SY_STANDORT-FOTO-360"
        Public Const KAMERA_BLOCKNAME As String = "AL_FO_STANDPUNKT"
        Public Const PANO360_BLOCKNAME As String = "AL_FO_STANDPUNKT_360"
#End Region

        Public Const Markup_DefaultName = "Baudokumentation_Kameras"
        Public Const Markup_DefaultName360 = "Baudokumentation_Kameras360"
        Public Const GRIPPOINT_306KAM_NAME = "GRIPPOINT_306KAM_NAME"
        Public Const PANO360_KAM_LINELENGTH As Single = 3

        'Script
        'Der Script Icon Handler ist als Global hier abgelegt. Damit man Werte per Interface übergeben kann
        Public Const DoxGenericScriptIconHandlerName = "DOX_GENERIC"
        'Der Doc-Root
        Public Const DocCatId As Integer = 4000
        Public Const DocWordId As Integer = 1

        'Startseite
        Public Const FakeRoomID = "000000-000-000-000-000"

        'Mängelscript
        Public Const MangelScriptIcoHandlerName = "BAUDOKU_MANGEL"

        Public Const WebExceptionText = "Noch nicht für WEB hergerichtet!"

        ''' <summary>
        ''' Reads the configured root (default "..\..\Baudokumentation") and combines it with the
        ''' folder of the loaded XML file. A file in folder X\Y\Z yields
        ''' X\Y\Z\..\..\Baudokumentation, because Path.Combine does not collapse "..". An absolute
        ''' configured value is returned unchanged.
        ''' </summary>
        Public Shared ReadOnly Property ImagePath As String
            Get
                If XMLDocument.XMLDoc.CurrentXMLDoc IsNot Nothing Then
                    Dim bauPath = PropertyService.Get(Of String)("RKVView.Baudokumentation.RootPath", "..\..\Baudokumentation")
                    Return IO.Path.Combine(IO.Path.GetDirectoryName(XMLDocument.XMLDoc.CurrentXMLDoc.XMLPath), bauPath)
                Else
                    ' With no document loaded the result is empty, not a folder, so callers must
                    ' check before building file names on it.
                    Return String.Empty
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same resolution as ImagePath, with its own setting and the default "..\..\BIM";
        ''' PointcloudPath and GeometryPath depend on it.
        ''' </summary>
        Public Shared ReadOnly Property BIMPath As String
            Get
                If XMLDocument.XMLDoc.CurrentXMLDoc IsNot Nothing Then
                    Dim bauPath = PropertyService.Get(Of String)("RKVView.BIM.RootPath", "..\..\BIM")
                    Return IO.Path.Combine(IO.Path.GetDirectoryName(XMLDocument.XMLDoc.CurrentXMLDoc.XMLPath), bauPath)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same resolution as ImagePath, but the default climbs only one level, to "..\WEBPLAENE".
        ''' </summary>
        Public Shared ReadOnly Property WebPlaenePath As String
            Get
                If XMLDocument.XMLDoc.CurrentXMLDoc IsNot Nothing Then
                    Dim bauPath = PropertyService.Get(Of String)("RKVView.Baudokumentation.WebPlanPath", "..\WEBPLAENE")
                    Return IO.Path.Combine(IO.Path.GetDirectoryName(XMLDocument.XMLDoc.CurrentXMLDoc.XMLPath), bauPath)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public Shared ReadOnly Property PointcloudPath As String
            Get
                ' When BIMPath is empty, Path.Combine returns just "POINTCLOUD", which resolves
                ' against the process working directory.
                Return Path.Combine(BIMPath, "POINTCLOUD")
            End Get
        End Property
        Public Shared ReadOnly Property GeometryPath As String
            Get
                Return Path.Combine(BIMPath, "IFCGEOMETRY")
            End Get
        End Property

        ''' <summary>
        ''' Picks the 360° or the still-camera name check by flag, so callers can test a block
        ''' without branching themselves.
        ''' </summary>
        Public Shared Function CheckKameraBlockName(blkName As String, is360 As Boolean) As Boolean
            If is360 Then
                Return Check360KameraBlockName(blkName)
            Else
                Return CheckKameraBlockName(blkName)
            End If
        End Function

        Public Shared Function CheckKameraBlockName(blkName As String) As Boolean

            ' A Nothing name returns False before ToLower is reached. The comparison lowercases
            ' both sides with the current culture.
            Return Not (blkName Is Nothing) AndAlso (blkName.ToLower = KAMERA_BLOCKNAME.ToLower OrElse blkName.ToLower = KAMERA_BLOCKNAME_OLD.ToLower OrElse blkName.ToLower = KAMERA_BLOCKNAME_NORM.ToLower OrElse blkName.ToLower = KAMERA_BLOCKNAME_NORM2.ToLower)
        End Function

        Public Shared Function Check360KameraBlockName(blkName As String) As Boolean

            Return Not (blkName Is Nothing) AndAlso (blkName.ToLower = PANO360_BLOCKNAME.ToLower OrElse blkName.ToLower = PANO360_BLOCKNAME_OLD.ToLower OrElse blkName.ToLower = PANO360_BLOCKNAME_NORM.ToLower OrElse blkName.ToLower = PANO360_BLOCKNAME_NORM2.ToLower)
        End Function
        ''' <summary>
        ''' Returns every room of trade 49, sorted ascending by vertex count.
        ''' </summary>
        Public Shared Function GetAllPlanRooms(dokuInfo As Doku360Info) As List(Of Room)
            Dim rooms As New List(Of Room)
            If Not dokuInfo.IsWeb Then
                ' Every graph object is cast to ISHGBase, so a single object of another type
                ' throws InvalidCastException. Matching objects must also be ISHGPolyLine to be
                ' wrapped as Room.
                rooms = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects.Cast(Of Object)().Select(Function(baseRoom As Object) DirectCast(baseRoom, ISHGBase)).Where(Function(baseRoom As ISHGBase) baseRoom.GewerkID = 49).Select(Function(baseRoom As ISHGBase) New Room(CType(baseRoom, ISHGPolyLine))).ToList()
            Else
                ' ProjectID.Value throws if the info carries no project ID in web mode.
                rooms = FMWebPlan.GetAreas(dokuInfo.DS, dokuInfo.ProjectID.Value, 49, Nothing)
            End If
            ' Rooms whose Points is Nothing yield a Nothing key, which the default Nullable
            ' comparer sorts before all counts.
            Return rooms.OrderBy(Function(o) o.Points?.Count).ToList
        End Function

        Public Shared Function GetCombinedRooms(dokuInfo As Doku360Info, toleranz As Double) As Dictionary(Of String, List(Of String))
            Return GetCombinedRooms(dokuInfo.Rooms, toleranz)
        End Function

        ''' <summary>
        ''' Two rooms count as combined when any vertex of one lies within toleranz of any segment
        ''' of the other. Only rooms with at least one neighbour appear as keys. The cost grows with
        ''' rooms squared times vertices times segments.
        ''' </summary>
        Public Shared Function GetCombinedRooms(rooms As Dictionary(Of String, Room), toleranz As Double) As Dictionary(Of String, List(Of String))
            Dim result As New Dictionary(Of String, List(Of String))

            If rooms IsNot Nothing AndAlso rooms.Count > 0 Then
                For Each katRoom In rooms
                    Dim roomKat = katRoom.Value
                    Dim kategorieUid = katRoom.Key
                    Dim combined = False

                    For Each subRoom In rooms
                        Dim subRoomValue = subRoom.Value
                        Dim subKategorieUid = subRoom.Key
                        Dim subRoomSegments = subRoomValue.GetSegmentPoints
                        ' Reset for each candidate, so a hit from the previous pair cannot mark
                        ' this pair as combined.
                        combined = False

                        ' Dictionary keys are unique, so comparing keys is enough to skip a room
                        ' tested against itself.
                        If kategorieUid <> subKategorieUid Then
                            For Each pnt In roomKat.Points
                                For Each seg In subRoomSegments
                                    combined = BeldeTo.Math.Math.PointOnLine(seg.Item1, seg.Item2, pnt, toleranz)
                                    ' Leaves the segment loop on the first hit; the following
                                    ' check leaves the vertex loop too.
                                    If combined Then Exit For
                                Next seg
                                If combined Then Exit For
                            Next pnt
                        End If
                        ' The test is one-sided, but both directions are recorded. If a vertex of
                        ' A touches an edge of B, result(A) gets B and result(B) gets A. When B is
                        ' later the outer room and hits A, the Contains checks prevent duplicates.
                        If combined Then
                            If Not result.ContainsKey(kategorieUid) Then
                                result.Add(kategorieUid, New List(Of String))
                            End If
                            If Not result.ContainsKey(subKategorieUid) Then
                                result.Add(subKategorieUid, New List(Of String))
                            End If
                            If Not result(kategorieUid).Contains(subKategorieUid) Then
                                result(kategorieUid).Add(subKategorieUid)
                            End If
                            If Not result(subKategorieUid).Contains(kategorieUid) Then
                                result(subKategorieUid).Add(kategorieUid)
                            End If
                        End If

                    Next subRoom
                Next katRoom
            End If
            Return result
        End Function
    End Class
End Namespace
