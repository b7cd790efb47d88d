' Models a polyline or polygon stored as CAD-coordinate vertices, and draws it through the owning
' document's coordinate transforms. It supports interactive creation (BeginDraw, then AddPoint and
' SetCurrentPoint, then EndDraw), move previews by delta, selection through grip points, hit
' testing and snapping. It can show measurement labels for area, running lengths and single
' segment lengths. Those labels are ISHGText objects added to the document's GraphObjects and
' tracked in name-keyed lists, each with an offset point that keeps a user's displacement from its
' anchor. Property setters request a redraw from the document, while label regeneration runs with
' document notifications suppressed.
Imports System.Runtime.Serialization
Imports TORTERIO.TypeConverters
Imports TORTERIO.BeldeTo.Math
Imports System.Drawing
Imports System.Reflection
Imports System.ComponentModel

Namespace TORTERIOGraphObjects
<Serializable()>
Public Class ISHGPolyLine
    Inherits ISHGBase
    Implements Runtime.Serialization.ISerializable
    Implements IDeserializationCallback
    Implements ISnapPointPopulate

    ''' <summary>
    ''' Holds the two endpoints of one polyline segment; GetSegments returns lists of these.
    ''' </summary>
    Public Class TORTERIOSegment
        Public Property Point0 As TORTERIOGeometrics.TORTERIOPoint
        Public Property Point1 As TORTERIOGeometrics.TORTERIOPoint

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Chains to the empty constructor, then stores both endpoints as given.
        ''' </summary>
        Public Sub New(point0 As TORTERIOGeometrics.TORTERIOPoint, point1 As TORTERIOGeometrics.TORTERIOPoint)
            Me.New()
            Me.Point0 = point0
            Me.Point1 = point1
        End Sub
    End Class

#Region "Consts"
#End Region

#Region "Private Variables"

    ''' <summary>
    ''' Vertices in CAD coordinates; while drawing is in progress the last element is the moving
    ''' current point.
    ''' </summary>
    Private pPoints() As TORTERIOGeometrics.TORTERIOPoint
    ''' <summary>
    ''' Fill only takes effect in Draw when the polygon is closed, has more than two points and is
    ''' not being drawn.
    ''' </summary>
    Private pFilled As Boolean = True
    ''' <summary>
    ''' Controls whether the last vertex links back to the first; Area, Perimeter, the label loops,
    ''' Draw and PointInObject all branch on it.
    ''' </summary>
    Private pClosed As Boolean = False
    ''' <summary>
    ''' True from BeginDraw until EndDraw; while set, Draw strokes open lines even for a closed
    ''' polygon.
    ''' </summary>
    Private pBeginDraw As Boolean = False
    ''' <summary>
    ''' Screen-space vertices used in place of pPoints when FixedScreen is on; the FixedScreen
    ''' setter fills them.
    ''' </summary>
    Private pScreenPoints As PointF()
    ''' <summary>
    ''' Backs AnnotationPoint (element 0) and AnnotationPoints.
    ''' </summary>
    Private pAnnoPoints As ArrayList

    'Messen Eigenschaften
    Private pM_Redraw As Boolean = True
    ''' <summary>
    ''' Master switch for measurement labels; while it is False, GenerateMeasuringObjects removes
    ''' every label and creates none.
    ''' </summary>
    Private pM_Show As Boolean = False
    Private pM_SingleLengths As Boolean = False
    Private pM_GesLength As Boolean = False
    Private pM_PointLengths As Boolean = False
    Private pM_Area As Boolean = False

    ''' <summary>
    ''' Each label kind pairs a list of ISHGText objects with a list of ISHGPoint offsets under the
    ''' same name, holding how far the label was moved from its anchor.
    ''' </summary>
    Private pM_PntObjects As TORTERIOCollections.TORTERIOHashArrayList
    Private pM_PntObjOffsets As TORTERIOCollections.TORTERIOHashArrayList
    Private pM_LineObjects As TORTERIOCollections.TORTERIOHashArrayList
    Private pM_LineObjOffsets As TORTERIOCollections.TORTERIOHashArrayList
    Private pM_AreaObjects As TORTERIOCollections.TORTERIOHashArrayList
    Private pM_AreaObjOffsets As TORTERIOCollections.TORTERIOHashArrayList
    ''' <summary>
    ''' Format strings are passed to VB Format together with the scaled value.
    ''' </summary>
    Private pM_AreaFormat As String = "#0.00 m²"
    Private pM_PntLenFormat As String = "#0.00"
    Private pM_LineLenFormat As String = "#0.00"
    Private pM_GesLenFormat As String = "#0.00"
    Private pM_PntColor As Color = Color.FromArgb(255, 0, 128, 255)
    ''' <summary>
    ''' Alpha values are copied onto the label texts during regeneration.
    ''' </summary>
    Private pM_PntAlpha As Short = 255
    Private pM_PntFont As Font = New Drawing.Font("Arial Black", 12, FontStyle.Regular)
    ''' <summary>
    ''' Factors scale the raw geometric value before formatting, e.g. a length of 12.5 with factor 2
    ''' and "#0.00" shows "25.00".
    ''' </summary>
    Private pM_PntFaktor As Double = 1
    Private pM_LineColor As Color = Color.FromArgb(255, 0, 128, 255)
    Private pM_LineAlpha As Short = 255
    Private pM_LineFont As Font = New Drawing.Font("Arial Black", 12, FontStyle.Regular)
    Private pM_LineFaktor As Double = 1
    ''' <summary>
    ''' Built from a packed ARGB integer rather than separate channels.
    ''' </summary>
    Private pM_AreaColor As Color = Color.FromArgb(-16744384)
    Private pM_AreaAlpha As Short = 255
    Private pM_AreaFont As Font = New Drawing.Font("Arial Black", 12, FontStyle.Regular)
    Private pM_AreaFaktor As Double = 1
    Private pM_GesLenColor As Color = Color.Red
    Private pM_GesLenAlpha As Short = 255
    Private pM_GesLenFont As Font = New Drawing.Font("Arial Black", 12, FontStyle.Bold)
    Private pM_GesLenFaktor As Double = 1
#End Region

#Region "Shared Variables"
    ''' <summary>
    ''' Shared map from field name to FieldInfo for every field not marked NonSerialized;
    ''' GetClassTypeInfos rebuilds it.
    ''' </summary>
    <NonSerialized()> Private Shared m_TypeFieldInfo As Dictionary(Of String, FieldInfo)
#End Region

#Region "Class Variables"
    ''' <summary>
    ''' Public list that GetAnnPnt clears on each computation; it is separate from pAnnoPoints.
    ''' </summary>
    <NonSerialized()> Public AnnoPoints As ArrayList
    ''' <summary>
    ''' Reused output buffer for ApplyMatrix, excluded from serialization.
    ''' </summary>
    <NonSerialized()> Private pMatrixTransformedPoints() As TORTERIOGeometrics.TORTERIOPoint
#End Region

#Region "Properties"
    ''' <summary>
    ''' The setter stores the value, updates AE info and requests a redraw. It then sets pM_Area
    ''' straight to True, without the closed check the M_Area setter makes, and regenerates every
    ''' label kind.
    ''' </summary>
    <DisplayName("Geschlossen")>
    <Category("Polygoninfo")>
    <TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))>
    Public Property Closed As Boolean
        Get
            Return pClosed
        End Get
        Set(value As Boolean)
            pClosed = value
            SetAEInfo()
            Me.Document.NotifySubscribers(Nothing, New TORTERIODocuments.RequestRedrawEventArgs("Poly Prop Closed Set"))

            pM_Area = True

            GenerateMeasuringObjects(True, True, True)
        End Set
    End Property

    ''' <summary>
    ''' Only stores the flag and requests a redraw; Draw decides whether the fill is actually used.
    ''' </summary>
    <DisplayName("Gefüllt")>
    <Category("Polygoninfo")>
    <TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))>
    Public Property Filled As Boolean
        Get
            Return pFilled
        End Get
        Set(value As Boolean)
            pFilled = value
            SetAEInfo()
            Me.Document.NotifySubscribers(Nothing, New TORTERIODocuments.RequestRedrawEventArgs("Poly Prop Filled Set"))
        End Set
    End Property

    ''' <summary>
    ''' The setter calls SetAEInfo before the new array is stored and does not regenerate
    ''' measurement labels; the array is kept by reference.
    ''' </summary>
    <Browsable(False)>
    Public Property Points As TORTERIOGeometrics.TORTERIOPoint()
        Get
            Return pPoints
        End Get
        Set(value As TORTERIOGeometrics.TORTERIOPoint())
            SetAEInfo()
            pPoints = value
            Me.Document.NotifySubscribers(Nothing, New TORTERIODocuments.RequestRedrawEventArgs("Poly Prop Points Set"))
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when the list is missing or empty; the setter creates the list on demand and
    ''' then appends or replaces element 0.
    ''' </summary>
    <Browsable(False)>
    Public Property AnnotationPoint As TORTERIOGeometrics.TORTERIOPoint
        Get
            If Not pAnnoPoints Is Nothing AndAlso pAnnoPoints.Count > 0 Then
                Return pAnnoPoints(0)
            Else
                Return Nothing
            End If
        End Get
        Set(value As TORTERIOGeometrics.TORTERIOPoint)
            If pAnnoPoints Is Nothing Then pAnnoPoints = New ArrayList
            If pAnnoPoints.Count = 0 Then
                pAnnoPoints.Add(value)
            Else
                pAnnoPoints(0) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposes the list itself, so callers share and can change the instance.
    ''' </summary>
    <Browsable(False)>
    Public Property AnnotationPoints As ArrayList
        Get
            Return pAnnoPoints
        End Get
        Set(value As ArrayList)
            pAnnoPoints = value
        End Set
    End Property

    <Browsable(False)>
    Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
        Get
            Return GraphObjectType.PolyLine
        End Get
    End Property

    ''' <summary>
    ''' When this is False, GenerateMeasuringObjects does nothing. Setting it to True first records
    ''' each existing label's displacement from its anchor, so the next regeneration keeps that
    ''' displacement.
    ''' </summary>
    <Browsable(False)>
    Public Property M_Redraw As Boolean
        Get
            Return Me.pM_Redraw
        End Get
        Set(value As Boolean)
            Me.pM_Redraw = value
            If value = True Then GetOffsetPnts()
        End Set
    End Property

    ''' <summary>
    ''' Regenerates all three label kinds; with False, every label is removed because the removal
    ''' branches test pM_Show first.
    ''' </summary>
    <DisplayName("Messwerte anzeigen")>
    <Category("Messen-Allgemein")>
    <TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))>
    Public Property M_Show As Boolean
        Get
            Return pM_Show
        End Get
        Set(value As Boolean)
            pM_Show = value
            GenerateMeasuringObjects(True, True, True)
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    ''' <summary>
    ''' Only the per-segment length labels depend on this flag, so only they are regenerated.
    ''' </summary>
    <DisplayName("Einzellängen")>
    <Category("Messen-Allgemein")>
    <TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))>
    Public Property M_SingleLengths As Boolean
        Get
            Return pM_SingleLengths
        End Get
        Set(value As Boolean)
            pM_SingleLengths = value
            GenerateMeasuringObjects(False, False, True)
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    ''' <summary>
    ''' The total length is shown as the last label of the running-length sequence, so it
    ''' regenerates the point-length labels.
    ''' </summary>
    <DisplayName("Gesamtlänge")>
    <Category("Messen-Allgemein")>
    <TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))>
    Public Property M_GesLength As Boolean
        Get
            Return pM_GesLength
        End Get
        Set(value As Boolean)
            pM_GesLength = value
            GenerateMeasuringObjects(False, True, False)
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    ''' <summary>
    ''' Shares the running-length loop with the total, so it regenerates the same label kind.
    ''' </summary>
    <DisplayName("Abschnittlängen")>
    <Category("Messen-Allgemein")>
    <TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))>
    Public Property M_PointLengths As Boolean
        Get
            Return pM_PointLengths
        End Get
        Set(value As Boolean)
            pM_PointLengths = value
            GenerateMeasuringObjects(False, True, False)
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    ''' <summary>
    ''' A value is only accepted on a closed polygon; on an open one the flag is forced to False
    ''' whatever is passed.
    ''' </summary>
    <DisplayName("Fläche")>
    <Category("Messen-Allgemein")>
    <TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))>
    Public Property M_Area As Boolean
        Get
            Return pM_Area
        End Get
        Set(value As Boolean)
            If pClosed = True Then pM_Area = value Else pM_Area = False
            GenerateMeasuringObjects(True, False, False)
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property


    ''' <summary>
    ''' This and the following format, font, color, alpha and factor setters only store the value
    ''' and request a redraw. The label texts take the new style or value at their next
    ''' GenerateMeasuringObjects run.
    ''' </summary>
    <DisplayName("Format")>
    <Category("Messen-Fläche")>
    Public Property M_AreaFormat As String
        Get
            Return pM_AreaFormat
        End Get
        Set(value As String)
            pM_AreaFormat = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    <DisplayName("Format")>
    <Category("Messen-Abschnittslängen")>
    Public Property M_PntLenFormat As String
        Get
            Return pM_PntLenFormat
        End Get
        Set(value As String)
            pM_PntLenFormat = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    <DisplayName("Format")>
    <Category("Messen-Gesamtlänge")>
    Public Property M_GEsLenFormat As String
        Get
            Return pM_GesLenFormat
        End Get
        Set(value As String)
            pM_GesLenFormat = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    <DisplayName("Format")>
    <Category("Messen-Einzellängen")>
    Public Property M_LineLenFormat As String
        Get
            Return pM_LineLenFormat
        End Get
        Set(value As String)
            pM_LineLenFormat = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    <DisplayName("Schriftart")>
    <Category("Messen-Fläche")>
    Public Property M_AreaFont As Font
        Get
            Return pM_AreaFont
        End Get
        Set(value As Font)
            pM_AreaFont = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    <DisplayName("Schriftart")>
    <Category("Messen-Abschnittslängen")>
    Public Property M_PntFont As Font
        Get
            Return pM_PntFont
        End Get
        Set(value As Font)
            pM_PntFont = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    <DisplayName("Schriftart")>
    <Category("Messen-Gesamtlänge")>
    Public Property M_GesLenFont As Font
        Get
            Return pM_GesLenFont
        End Get
        Set(value As Font)
            pM_GesLenFont = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    <DisplayName("Schriftart")>
    <Category("Messen-Einzellängen")>
    Public Property M_LineFont As Font
        Get
            Return pM_LineFont
        End Get
        Set(value As Font)
            pM_LineFont = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    <DisplayName("Farbe")>
    <Category("Messen-Fläche")>
    Public Property M_AreaColor As Color
        Get
            Return pM_AreaColor
        End Get
        Set(value As Color)
            pM_AreaColor = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    <DisplayName("Farbe")>
    <Category("Messen-Abschnittslängen")>
    Public Property M_PntColor As Color
        Get
            Return pM_PntColor
        End Get
        Set(value As Color)
            pM_PntColor = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    <DisplayName("Farbe")>
    <Category("Messen-Gesamtlänge")>
    Public Property M_GesLenColor As Color
        Get
            Return pM_GesLenColor
        End Get
        Set(value As Color)
            pM_GesLenColor = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    <DisplayName("Farbe")>
    <Category("Messen-Einzellängen")>
    Public Property M_LineColor As Color
        Get
            Return pM_LineColor
        End Get
        Set(value As Color)
            pM_LineColor = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    <DisplayName("Alpha")>
    <Category("Messen-Fläche")>
    Public Property M_AreaAlpha As Short
        Get
            Return pM_AreaAlpha
        End Get
        Set(value As Short)
            pM_AreaAlpha = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    <DisplayName("Alpha")>
    <Category("Messen-Abschnittslängen")>
    Public Property M_PntAlpha As Short
        Get
            Return pM_PntAlpha
        End Get
        Set(value As Short)
            pM_PntAlpha = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    <DisplayName("Alpha")>
    <Category("Messen-Gesamtlänge")>
    Public Property M_GesLenAlpha As Short
        Get
            Return pM_GesLenAlpha
        End Get
        Set(value As Short)
            pM_GesLenAlpha = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    <DisplayName("Alpha")>
    <Category("Messen-Einzellängen")>
    Public Property M_LineAlpha As Short
        Get
            Return pM_LineAlpha
        End Get
        Set(value As Short)
            pM_LineAlpha = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    <DisplayName("Längenfaktor")>
    <Category("Messen-Gesamtlänge")>
    Public Property M_GesLenFaktor As Double
        Get
            Return pM_GesLenFaktor
        End Get
        Set(value As Double)
            pM_GesLenFaktor = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    <DisplayName("Faktor")>
    <Category("Messen-Abschnittslängen")>
    Public Property M_PntFaktor As Double
        Get
            Return pM_PntFaktor
        End Get
        Set(value As Double)
            pM_PntFaktor = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    <DisplayName("Faktor")>
    <Category("Messen-Fläche")>
    Public Property M_AreaFaktor As Double
        Get
            Return pM_AreaFaktor
        End Get
        Set(value As Double)
            pM_AreaFaktor = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    <DisplayName("Faktor")>
    <Category("Messen-Einzellängen")>
    Public Property M_LineFaktor As Double
        Get
            Return pM_LineFaktor
        End Get
        Set(value As Double)
            pM_LineFaktor = value
            Me.Document.NotifySubscribers(Nothing, Nothing)
        End Set
    End Property

    ''' <summary>
    ''' Copies the vertices into an ArrayList for CalcArea; an open polyline reports 0.
    ''' </summary>
    <DisplayName("Fläche")>
    <Category("Geometrie")>
    Public ReadOnly Property Area As Double
        Get
            If pClosed = True Then
                Dim pntList As New ArrayList
                For i = 0 To pPoints.Length - 1
                    pntList.Add(pPoints(i))
                Next
                Return CalcArea(pntList)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sums consecutive vertex distances and adds the closing edge on the last iteration when
    ''' closed. For example, the unit square (0,0),(1,0),(1,1),(0,1) gives 4 closed and 3 open;
    ''' fewer than two points give 0.
    ''' </summary>
    <DisplayName("Umfang/Länge")>
    <Category("Geometrie")>
    Public ReadOnly Property Perimeter As Double
        Get
            Dim tmp As Double = 0
            If Not pPoints Is Nothing AndAlso pPoints.Length > 1 Then
                For i = 0 To pPoints.Length - 2
                    tmp += GetDist2d(pPoints(i), pPoints(i + 1))
                    If pClosed = True AndAlso i = pPoints.Length - 2 Then tmp += GetDist2d(pPoints(i + 1), pPoints(0))
                Next
            End If
            Return tmp
        End Get
    End Property

    ''' <summary>
    ''' Switching on takes a snapshot of the vertices in current screen coordinates; switching off
    ''' converts that snapshot back to CAD coordinates. Both use the document's view at the moment
    ''' of the switch, and SetAEInfo runs before pFixedScreen changes.
    ''' </summary>
    Public Overrides Property FixedScreen As Boolean
        Get
            Return pFixedScreen
        End Get
        Set(value As Boolean)
            If value = True Then 'Point is fixed to the screen Coords
                If Not Me.pDocument Is Nothing Then pScreenPoints = Me.pDocument.TransformPoints(pPoints)
            Else 'Point is fixed to the cad-coords
                If Not Me.pDocument Is Nothing Then Me.pPoints = Me.pDocument.TransformPointsCAD(pScreenPoints)
            End If
            SetAEInfo()
            pFixedScreen = value
        End Set
    End Property

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Passes the type tag "POLY" to the base; the points stay unset until drawing or assignment.
    ''' </summary>
    Public Sub New(ByVal Name As String)
        MyBase.New(Name, "POLY")
    End Sub

    ''' <summary>
    ''' Stores the array by reference and only sets the show flag; labels appear at the first
    ''' GenerateMeasuringObjects call.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Points As TORTERIOGeometrics.TORTERIOPoint(), Optional ShowMeasure As Boolean = False)
        MyBase.New(Name, "POLY")
        pPoints = Points
        pM_Show = ShowMeasure
    End Sub

    ''' <summary>
    ''' Seeds the annotation list with one point, with measurements off.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Points As TORTERIOGeometrics.TORTERIOPoint(), ByVal AnnoPoint As TORTERIOGeometrics.TORTERIOPoint)
        MyBase.New(Name, "POLY")
        pPoints = Points
        pM_Show = False
        pAnnoPoints = New ArrayList
        pAnnoPoints.Add(AnnoPoint)
    End Sub

    ''' <summary>
    ''' Like the previous constructor, with the measurement switch taken from the caller.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Points As TORTERIOGeometrics.TORTERIOPoint(), ByVal ShowMeasure As Boolean, ByVal AnnoPoint As TORTERIOGeometrics.TORTERIOPoint)
        MyBase.New(Name, "POLY")
        pPoints = Points
        pM_Show = ShowMeasure
        pAnnoPoints = New ArrayList
        pAnnoPoints.Add(AnnoPoint)
    End Sub

    ''' <summary>
    ''' Keeps the caller's annotation list itself, not a copy made here.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Points As TORTERIOGeometrics.TORTERIOPoint(), ByVal AnnoPoints As ArrayList)
        MyBase.New(Name, "POLY")
        pPoints = Points
        pM_Show = False
        pAnnoPoints = AnnoPoints
    End Sub

    ''' <summary>
    ''' Combines the caller's measurement switch with the caller's annotation list.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Points As TORTERIOGeometrics.TORTERIOPoint(), ByVal ShowMeasure As Boolean, ByVal AnnoPoints As ArrayList)
        MyBase.New(Name, "POLY")
        pPoints = Points
        pM_Show = ShowMeasure
        pAnnoPoints = AnnoPoints
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Resolves the vertices to screen points, by the fixed screen snapshot, by the matrix plus
    ''' document transform, or by the move preview. It then picks a pen width and fills and outlines
    ''' closed shapes or strokes open ones. Any exception is swallowed, so a failed draw leaves the
    ''' frame without this object.
    ''' </summary>
    Public Overrides Sub Draw(ByVal g As System.Drawing.Graphics)
        Try
            Dim bFilled As Boolean = pFilled

            ' A polygon with two points has no area, so fill is switched off for it.
            If bFilled = True AndAlso Points.Length = 2 Then bFilled = False

            ' Assigns a default layer name before Layer is read for the frozen and plot checks.
            If Me.Layer Is Nothing Then Me.LayerName = "TORTERIO"

            If Me.Layer.Frozen = False And Me.LayerPlotable = True Then
                If Not Me.Document.Graph Is Nothing Then
                    If Not pPoints Is Nothing Then
                        Dim points = ApplyMatrix(pPoints)
                        Dim pntList() As PointF
                        ' Screen-fixed shapes use the stored screen points directly, with neither
                        ' matrix nor move delta applied.
                        If pFixedScreen = True Then
                            pntList = pScreenPoints
                        Else
                            ' During a move preview the delta is added in CAD units before
                            ' transforming; pPoints itself stays unchanged until MoveEnd.
                            If Me.pMoveDelta Is Nothing Then
                                pntList = Me.Document.TransformPoints(points)
                            Else
                                'Translate points for MoveEffect
                                Dim temp(points.Length - 1) As TORTERIOGeometrics.TORTERIOPoint
                                For i = 0 To points.Length - 1
                                    temp(i) = New TORTERIOGeometrics.TORTERIOPoint(points(i).X + pMoveDelta.X, points(i).Y + pMoveDelta.Y)
                                Next
                                pntList = Me.Document.TransformPoints(temp)
                            End If
                        End If

                        Dim pen As Pen = Me.Document.BrushManager.GetPenForElement(Me)

                        ' A LineWidth of -1 means the width comes from LineWidthCAD scaled by the
                        ' matrix X scale and converted to screen distance; e.g. 0.5 with ScaleX 2
                        ' becomes TransformDist2d(1.0).
                        If Me.LineWidth = -1.0F AndAlso Me.LineWidthCAD > 0.0F Then
                            pen.Width = Me.Document.TransformDist2d(Me.LineWidthCAD * If(Me.Matrix IsNot Nothing, Me.Matrix.ScaleX, 1.0))
                        ElseIf Me.LineWidth > 0.0F Then
                            pen.Width = 1
                        End If

                        ' Closed shapes are filled and outlined only once drawing has ended;
                        ' during drawing, or when open, they are stroked as a line chain.
                        If pntList.Length > 0 AndAlso pBeginDraw = False AndAlso pClosed = True Then
                            If bFilled = True AndAlso pBeginDraw = False Then
                                Dim brush As Brush = Me.Document.BrushManager.GetBrushForElement(Me)
                                ' When area, running lengths and segment lengths are all shown, a
                                ' fixed light grey brush with RGB (230,230,230) takes the place of
                                ' the element's brush.
                                If bFilled = True And M_Area = True And M_PointLengths = True And M_SingleLengths = True Then
                                    brush = New SolidBrush(Color.FromArgb(230, 230, 230))
                                End If

                                g.FillPolygon(brush, pntList)
                            End If

                            ' The outline takes a fresh pen from BrushManager, not the pen whose
                            ' width was set above.
                            g.DrawPolygon(Me.Document.BrushManager.GetPenForElement(Me), pntList)
                        Else
                            ' DrawLines rejects fewer than two points, and such an error is
                            ' swallowed here.
                            Try
                                g.DrawLines(pen, pntList)
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' With no matrix, or an identity matrix, the input comes back unchanged. Otherwise each vertex
    ''' of pPoints is copied into the reused buffer and converted by Matrix.ConvertCoords; the
    ''' buffer is sized from pPoints on first use and then reused.
    ''' </summary>
    Protected Overrides Function ApplyMatrix(points As TORTERIOGeometrics.TORTERIOPoint()) As TORTERIOGeometrics.TORTERIOPoint()
        If Me.Matrix IsNot Nothing AndAlso Not Me.Matrix.IsIdentity Then
            If pMatrixTransformedPoints Is Nothing Then ReDim pMatrixTransformedPoints(pPoints.Length - 1)
            For i = 0 To pMatrixTransformedPoints.Length - 1
                If pMatrixTransformedPoints(i) Is Nothing Then pMatrixTransformedPoints(i) = New TORTERIOGeometrics.TORTERIOPoint
                pMatrixTransformedPoints(i).X = pPoints(i).X
                pMatrixTransformedPoints(i).Y = pPoints(i).Y
                Me.Matrix.ConvertCoords(pMatrixTransformedPoints(i).X, pMatrixTransformedPoints(i).Y)
            Next
            Return pMatrixTransformedPoints
        Else
            Return points
        End If
    End Function
    ''' <summary>
    ''' Saves the document's DropNotifySubscribers flag, sets it so label adds and removes raise no
    ''' notifications, and restores it at the end. A kind named by a Regen flag is deleted and
    ''' rebuilt; other kinds are looked up by name and updated in place. Exceptions are swallowed,
    ''' so the restore always runs.
    ''' </summary>
    Public Sub GenerateMeasuringObjects(ByVal RegenArea As Boolean, ByVal RegenPntLens As Boolean, ByVal RegenLineLens As Boolean)
        Dim temp As Boolean = pDocument.DropNotifySubscribers
        Try
            Me.pDocument.DropNotifySubscribers = True
            'Remove measure-objects
            If Me.pM_Redraw = True Then
                ' Each kind is removed from the document and its list cleared when measurements
                ' are hidden or that kind is being regenerated.
                If pM_Show = False OrElse RegenArea = True Then
                    If Not pM_AreaObjects Is Nothing Then
                        For Each pnt As ISHGText In pM_AreaObjects
                            Me.pDocument.GraphObjects.Remove(pnt.Name)
                        Next
                        Me.pM_AreaObjects.Clear()
                    End If
                End If

                If pM_Show = False OrElse RegenPntLens = True Then
                    If Not pM_PntObjects Is Nothing Then
                        For Each pnt As ISHGText In pM_PntObjects
                            Me.pDocument.GraphObjects.Remove(pnt.Name)
                        Next
                        Me.pM_PntObjects.Clear()
                    End If
                End If

                If pM_Show = False OrElse RegenLineLens = True Then
                    If Not pM_LineObjects Is Nothing Then
                        For Each pnt As ISHGText In pM_LineObjects
                            Me.pDocument.GraphObjects.Remove(pnt.Name)
                        Next
                        pM_LineObjects.Clear()
                    End If
                End If

                'Append measure-objects
                If pM_Show = True AndAlso Not pPoints Is Nothing Then
                    Dim posX As Double
                    Dim posY As Double
                    ' The area label is named "<Name>_Area" and is looked up only when the area
                    ' list already exists.
                    If pM_Area = True Then
                        Dim txtArea As ISHGText
                        If pM_AreaObjects IsNot Nothing Then txtArea = Me.pDocument.GraphObjects(Me.Name & "_Area") Else txtArea = Nothing
                        ' An existing area label gets new text and is placed at the point from
                        ' GetAnnPntF.
                        If Not txtArea Is Nothing Then
                            'Update Text and position
                            txtArea.Text = Format(Me.Area * pM_AreaFaktor, pM_AreaFormat)
                            Dim ord As ISHGPoint = pM_AreaObjOffsets(Me.Name & "_Area")
                            Dim pntAnno As PointF = GetAnnPntF()
                            posX = pntAnno.X
                            posY = pntAnno.Y
                            txtArea.X = posX
                            txtArea.Y = posY
                        Else
                            ' A new area label starts at the first vertex, and its rotation
                            ' negates the document rotation in degrees. A fresh list replaces the
                            ' old area list.
                            Dim ord As ISHGPoint
                            pM_AreaObjects = New TORTERIOCollections.TORTERIOHashArrayList
                            If pM_AreaObjOffsets Is Nothing Then pM_AreaObjOffsets = New TORTERIOCollections.TORTERIOHashArrayList
                            ord = pM_AreaObjOffsets(Me.Name & "_Area")

                            txtArea = New ISHGText(pName & "_Area", New TORTERIOGeometrics.TORTERIOPoint(pPoints(0).X, pPoints(0).Y, 0, 0), Format(Me.Area * pM_AreaFaktor, pM_AreaFormat))
                            txtArea.Document = Me.pDocument
                            txtArea.LayerName = Me.pLayerName
                            txtArea.Parent = Me
                            txtArea.Rotation = RadToDegree(-Me.Document.Rotation)
                            pDocument.GraphObjects.Add(txtArea, txtArea.Name)

                            pM_AreaObjects.Add(txtArea, txtArea.Name)

                            'Add offset object
                            Dim pntOffset As New ISHGPoint(txtArea.Name)
                            pntOffset.X = 0
                            pntOffset.Y = 0
                            pntOffset.Z = 0
                            ' An offset record is only added when none exists under that name, so
                            ' an earlier displacement survives the rebuild.
                            If ord Is Nothing Then pM_AreaObjOffsets.Add(pntOffset, pntOffset.Name)
                        End If
                        ' Style is applied in both branches, so style changes take effect here.
                        txtArea.Color = pM_AreaColor
                        txtArea.Alpha = pM_AreaAlpha
                        txtArea.Font = pM_AreaFont
                    End If
                    ' Builds the running-length labels "<Name>_PntLen_<i+1>", each at the end
                    ' vertex of segment i and showing the sum so far. The last label shows the
                    ' total with the total's factor, format and style. With only the total
                    ' enabled, only that last label is made.
                    If pM_PointLengths = True OrElse (pM_GesLength = True) Then
                        Dim summe As Double = 0
                        If pM_PntObjects Is Nothing Then pM_PntObjects = New TORTERIOCollections.TORTERIOHashArrayList
                        If pM_PntObjOffsets Is Nothing Then pM_PntObjOffsets = New TORTERIOCollections.TORTERIOHashArrayList

                        ' The upper bound gives n-1 segments when open and n when closed; with 4
                        ' points, i runs 0..2 open or 0..3 closed.
                        For i As Integer = 0 To pPoints.Length - CInt(IIf(pClosed = True, 1, 2))
                            ' The index wraps to 0 for the closing segment from the last vertex
                            ' back to the first.
                            summe += GetDist2d(pPoints(i), pPoints(IIf(i = pPoints.Length - 1, 0, i + 1)))
                            If pM_PointLengths = True OrElse (i = pPoints.Length - CInt(IIf(pClosed = True, 1, 2)) AndAlso pM_GesLength = True) Then
                                ' An existing label is moved to its end vertex plus the stored
                                ' offset, and gets a fresh text and rotation.
                                Dim txt As ISHGText = Me.pDocument.GraphObjects.Item(pName & "_PntLen_" & (i + 1).ToString)
                                If Not txt Is Nothing Then
                                    Dim ord As ISHGPoint = pM_PntObjOffsets.Item(pName & "_PntLen_" & (i + 1).ToString)
                                    If ord Is Nothing Then
                                        ord = New ISHGPoint(txt.Name)
                                        ord.X = 0
                                        ord.Y = 0
                                        ord.Z = 0
                                        Me.pM_PntObjOffsets.Add(ord, ord.Name)
                                    End If

                                    txt.X = pPoints(IIf(i = pPoints.Length - 1, 0, i + 1)).X + ord.X
                                    txt.Y = pPoints(IIf(i = pPoints.Length - 1, 0, i + 1)).Y + ord.Y
                                    txt.Rotation = RadToDegree(-Me.Document.Rotation)

                                    ' Example: open segments of lengths 3, 4 and 5 with factors 1
                                    ' give "3.00", "7.00" and then "12.00" as the total.
                                    If i = pPoints.Length - CInt(IIf(pClosed = True, 1, 2)) Then
                                        txt.Text = Format(((summe * pM_GesLenFaktor)), pM_GesLenFormat)
                                    Else
                                        txt.Text = Format(((summe * pM_PntFaktor)), pM_PntLenFormat)
                                    End If
                                Else
                                    ' A new label is created at the end vertex; an offset record
                                    ' is added if missing before the label is registered in the
                                    ' document and the list.
                                    txt = New ISHGText(pName & "_PntLen_" & (i + 1).ToString, New TORTERIOGeometrics.TORTERIOPoint(pPoints(IIf(i = pPoints.Length - 1, 0, i + 1)).X, pPoints(IIf(i = pPoints.Length - 1, 0, IIf(i = pPoints.Length - 1, 0, i + 1))).Y, 0, 0), Format(summe * pM_PntFaktor, pM_PntLenFormat))
                                    Dim ord As ISHGPoint = pM_PntObjOffsets.Item(pName & "_PntLen_" & (i + 1).ToString)
                                    If ord Is Nothing Then
                                        ord = New ISHGPoint(txt.Name)
                                        ord.X = 0
                                        ord.Y = 0
                                        ord.Z = 0
                                        Me.pM_PntObjOffsets.Add(ord, ord.Name)
                                    End If

                                    txt.Document = Me.pDocument
                                    txt.Parent = Me
                                    txt.LayerName = Me.pLayerName

                                    pDocument.GraphObjects.Add(txt, txt.Name)
                                    pM_PntObjects.Add(txt, txt.Name)
                                End If
                                ' The final label takes the total-length style; the others take
                                ' the point-length style.
                                If i = pPoints.Length - CInt(IIf(pClosed = True, 1, 2)) Then
                                    txt.Color = pM_GesLenColor
                                    txt.Alpha = pM_GesLenAlpha
                                    txt.Font = pM_GesLenFont
                                Else
                                    txt.Color = pM_PntColor
                                    txt.Alpha = pM_PntAlpha
                                    txt.Font = pM_PntFont
                                End If
                            End If
                        Next
                    End If
                    ' Per-segment labels "<Name>_LineLen_<i+1>" sit at each segment's midpoint,
                    ' rotated to the segment's angle, showing its length times the line factor.
                    If pM_SingleLengths = True Then
                        If pM_LineObjects Is Nothing Then pM_LineObjects = New TORTERIOCollections.TORTERIOHashArrayList
                        If pM_LineObjOffsets Is Nothing Then pM_LineObjOffsets = New TORTERIOCollections.TORTERIOHashArrayList

                        For i As Integer = 0 To pPoints.Length - CInt(IIf(pClosed = True, 1, 2))
                            ' Midpoint of segment i, wrapping to vertex 0 for the closing segment.
                            Dim point As TORTERIOGeometrics.TORTERIOPoint = GetMidPoint(pPoints(i), pPoints(IIf(i = pPoints.Length - 1, 0, IIf(i = pPoints.Length - 1, 0, i + 1))))

                            Dim txt As ISHGText
                            ' The segment angle from the X axis, in degrees, is used both for
                            ' creation and for later updates.
                            Dim degree As Double = RadToDegree(AngleFromXAxis(pPoints(i), pPoints(IIf(i = pPoints.Length - 1, 0, i + 1))))
                            txt = Me.pDocument.GraphObjects.Item(pName & "_LineLen_" & (i + 1).ToString)
                            If txt Is Nothing Then
                                txt = New ISHGText(pName & "_LineLen_" & (i + 1).ToString, New TORTERIOGeometrics.TORTERIOPoint(point.X, point.Y, 0, degree), Format(GetDist2d(pPoints(i), pPoints(IIf(i = pPoints.Length - 1, 0, i + 1))) * pM_LineFaktor, pM_LineLenFormat))
                                txt.Document = Me.pDocument
                                txt.LayerName = Me.pLayerName
                                txt.Parent = Me
                                pDocument.GraphObjects.Add(txt, txt.Name)
                                pM_LineObjects.Add(txt, txt.Name)
                            End If

                            ' Offset records are created lazily with zero displacement, so a label
                            ' starts exactly at the midpoint.
                            Dim ord As ISHGPoint = pM_LineObjOffsets(pName & "_LineLen_" & (i + 1).ToString)
                            If ord Is Nothing Then
                                ord = New ISHGPoint(txt.Name)
                                ord.X = 0
                                ord.Y = 0
                                ord.Z = 0
                                Me.pM_LineObjOffsets.Add(ord, ord.Name)
                            End If

                            txt.Text = Format(GetDist2d(pPoints(i), pPoints(IIf(i = pPoints.Length - 1, 0, i + 1))) * pM_LineFaktor, pM_LineLenFormat)
                            txt.Rotation = degree

                            txt.Color = pM_LineColor
                            txt.Alpha = pM_LineAlpha
                            txt.Font = pM_LineFont

                            ' Example: midpoint (10,5) with offset (2,2) places the label at
                            ' (12,7).
                            txt.X = point.X + ord.X
                            txt.Y = point.Y + ord.Y
                        Next
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Me.pDocument.DropNotifySubscribers = temp
    End Sub

    ''' <summary>
    ''' Stores, for each label, its current position minus its anchor, which is what
    ''' GenerateMeasuringObjects adds back. The anchors are the first vertex for area, the end
    ''' vertex of segment i for running lengths and the midpoint of segment i for segment lengths,
    ''' with list position i taken as the segment index. Example: a label at (12,7) with midpoint
    ''' (10,5) gets offset (2,2).
    ''' </summary>
    Private Sub GetOffsetPnts()
        If Not Me.pDocument Is Nothing Then
            Dim txt As ISHGText
            Dim pnt As TORTERIOGeometrics.TORTERIOPoint
            Dim i As Integer = 0
            If Not pM_AreaObjects Is Nothing Then
                For Each txt In pM_AreaObjects
                    ' Only the area labels check that the document still holds the label before
                    ' reading it.
                    If Me.pDocument.GraphObjects.ContainsKey(txt.Name) Then
                        Dim txtx As ISHGText = Me.pDocument.GraphObjects(txt.Name)
                        Dim pnt1 As TORTERIOGeometrics.TORTERIOPoint = pPoints(0)
                        Dim ord As ISHGPoint = pM_AreaObjOffsets(txt.Name)
                        ord.X = txtx.X - pnt1.X
                        ord.Y = txtx.Y - pnt1.Y
                    End If
                Next
            End If
            If Not pM_PntObjects Is Nothing Then
                For i = 0 To Me.pM_PntObjects.Count - 1
                    txt = pM_PntObjects(i)
                    Dim txtx As ISHGText = Me.pDocument.GraphObjects(txt.Name)
                    pnt = pPoints(IIf(i = pPoints.Length - 1, 0, i + 1))
                    Dim ord As ISHGPoint = pM_PntObjOffsets(txt.Name)
                    ord.X = txtx.X - pnt.X
                    ord.Y = txtx.Y - pnt.Y
                Next
            End If

            If Not pM_LineObjects Is Nothing Then
                For i = 0 To pM_LineObjects.Count - 1
                    txt = pM_LineObjects(i)
                    Dim txtx As ISHGText = Me.pDocument.GraphObjects(txt.Name)
                    pnt = GetMidPoint(pPoints(i), pPoints(IIf(i = pPoints.Length - 1, 0, IIf(i = pPoints.Length - 1, 0, i + 1))))
                    Dim ord As ISHGPoint = pM_LineObjOffsets(txt.Name)
                    ord.X = txtx.X - pnt.X
                    ord.Y = txtx.Y - pnt.Y
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes every label kind from the document regardless of the display flags; Dispose relies
    ''' on it.
    ''' </summary>
    Private Sub RemoveMeasuringObjs()
        If Not pM_AreaObjects Is Nothing Then
            For Each pnt As ISHGText In pM_AreaObjects
                pDocument.GraphObjects.Remove(pnt.Name)
            Next
            pM_AreaObjects.Clear()
        End If

        If Not pM_PntObjects Is Nothing Then
            For Each pnt As ISHGText In pM_PntObjects
                pDocument.GraphObjects.Remove(pnt.Name)
            Next
            pM_PntObjects.Clear()
        End If

        If Not pM_LineObjects Is Nothing Then
            For Each pnt As ISHGText In pM_LineObjects
                pDocument.GraphObjects.Remove(pnt.Name)
            Next
            pM_LineObjects.Clear()
        End If
    End Sub

    ''' <summary>
    ''' The query point is in screen coordinates. An open shape with three or more points, or a
    ''' shape with one or two points, is tested through PointOnObject. A closed screen-fixed shape
    ''' is tested against a GraphicsPath region, and a closed CAD shape by converting the point to
    ''' CAD and calling PointInArea.
    ''' </summary>
    Public Overrides Function PointInObject(ByVal Point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
        If pPoints.Length > 2 Then
            Dim ptypes(pPoints.GetUpperBound(0)) As Byte
            If Me.Closed = False Then
                If PointOnObject(Point) >= 0 Then Return True
                Return False
            Else
                If pFixedScreen = True Then
                    Dim pnts() As PointF = pScreenPoints

                    ' A locked layer makes the screen-fixed test report no hit.
                    If Not pLayer Is Nothing AndAlso pLayer.Locked Then Return False

                    For i As Integer = 0 To ptypes.GetUpperBound(0)
                        ' A value of 1 is PathPointType.Line, so every vertex joins the path with
                        ' a straight segment.
                        ptypes(i) = 1 'PathPointType.Line
                    Next
                    Dim path As New Drawing2D.GraphicsPath(pnts, ptypes)
                    Dim Region As New Region(path)
                    If Region.IsVisible(Point.ToPointF) Then
                        Return True
                    End If
                    If PointOnObject(Point) >= 0 Then Return True

                    Return False
                Else
                    ' The point is converted from screen to CAD coordinates; a result of 1 from
                    ' PointInArea counts as inside.
                    Dim pnt As TORTERIOGeometrics.TORTERIOPoint = Me.Document.TransformPointCAD(Point)
                    If Not pnt Is Nothing Then
                        If TORTERIO.BeldeTo.Math.PointInArea(pnt, pPoints) = 1 Then Return True
                    End If


                    Return False
                End If
            End If
        ElseIf pPoints.Length > 0 Then
            PointOnObject(Point)
            Return PointOnObject(Point) >= 0
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Callers treat a result of 0 or more as a hit; in this class it returns -1.
    ''' </summary>
    Public Overrides Function PointOnObject(ByVal Point As TORTERIOGeometrics.TORTERIOPoint) As Integer
        Return -1
    End Function

    ''' <summary>
    ''' Reports an intersection when the helper returns a non-empty list of crossing points.
    ''' </summary>
    Public Overrides Function AreaIntersects(area() As TORTERIOGeometrics.TORTERIOPoint) As Boolean
        Dim ints As List(Of TORTERIOGeometrics.TORTERIOPoint) = IntersectionAreaWithArea(area, Me.Points)
        If Not ints Is Nothing AndAlso ints.Count > 0 Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Starts with two identical points: the fixed first vertex and the moving current point that
    ''' SetCurrentPoint updates.
    ''' </summary>
    Public Function BeginDraw(ByVal Point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
        ReDim pPoints(1)
        pPoints(0) = Point
        pPoints(1) = Point
        pBeginDraw = True
    End Function

    ''' <summary>
    ''' Replaces only the last element, the moving point, and requests a redraw.
    ''' </summary>
    Public Sub SetCurrentPoint(ByVal Point As TORTERIOGeometrics.TORTERIOPoint)
        pPoints(pPoints.GetUpperBound(0)) = Point
        Me.Document.NotifySubscribers(Nothing, New TORTERIODocuments.RequestRedrawEventArgs("Poly Setcurrentpoint"))
    End Sub

    ''' <summary>
    ''' Grows the array by one and writes the clicked point into both the previous last slot and the
    ''' new last slot, so a new moving point starts there. Example: [A, cur] plus B becomes [A, B,
    ''' B].
    ''' </summary>
    Public Sub AddPoint(ByVal Point As TORTERIOGeometrics.TORTERIOPoint)
        ReDim Preserve pPoints(pPoints.GetUpperBound(0) + 1)
        pPoints(pPoints.GetUpperBound(0) - 1) = Point
        pPoints(pPoints.GetUpperBound(0)) = Point
        Me.Document.NotifySubscribers(Nothing, New TORTERIODocuments.RequestRedrawEventArgs("Poly AddPoint"))

        GenerateMeasuringObjects(True, True, True)
    End Sub

    ''' <summary>
    ''' Drops the trailing moving point, then drops the last point again if it equals the first.
    ''' Example: [A, B, C, A, A] becomes [A, B, C, A] and then [A, B, C]. It then regenerates labels
    ''' and updates AE info.
    ''' </summary>
    Public Function EndDraw() As Boolean
        pBeginDraw = False

        If pPoints.GetUpperBound(0) > 0 Then
            ReDim Preserve pPoints(pPoints.GetUpperBound(0) - 1)
        End If

        If Me.Points.Length > 1 Then
            If Me.Points(0) = Me.Points(Me.Points.Length - 1) Then
                ReDim Preserve pPoints(pPoints.Length - 2)
            End If
        End If

        Me.Document.NotifySubscribers(Nothing, New TORTERIODocuments.RequestRedrawEventArgs("Poly Enddraw"))

        GenerateMeasuringObjects(True, True, True)

        SetAEInfo()
    End Function

    ''' <summary>
    ''' Removes grip points keyed "&lt;Name&gt;GPP_&lt;index&gt;", the key format SelectMe uses. AE
    ''' work is suspended around the update, and the deselection only runs when both points and a
    ''' grip list exist.
    ''' </summary>
    Public Overrides Sub DeselectMe()
        Me.Document.SuspendAE()
        If Not pPoints Is Nothing AndAlso Not Me.Document.GripPoints Is Nothing Then
            For i = 0 To pPoints.GetUpperBound(0)
                Me.Document.GripPoints.Remove(Me.Name & "GPP_" & i)
            Next
            pSelected = False
            Me.Document.RemoveSelectedObject(Me, False)
            Me.Document.NotifySelectionChangedSubscribers()
        End If
        Me.Document.ResumeAE()
    End Sub
    ''' <summary>
    ''' Adds a missing grip for each vertex when grips are shown, registers the selection and
    ''' notifies. Screen-fixed shapes get grips built from the screen points with FixedScreen set.
    ''' CAD shapes get grips on the vertex objects themselves, tagged "POLY".
    ''' </summary>
    Public Overrides Sub SelectMe(Optional MultiSelect As Boolean = False)
        Me.Document.SuspendAE()
        If Not pPoints Is Nothing Then
            If CType(Me.ShowGripPoints, Boolean) = True Then
                For i = 0 To pPoints.GetUpperBound(0)
                    If Me.Document.GripPoints.Item(Me.Name & "GPP_" & CType(i, String)) Is Nothing Then
                        If pFixedScreen = True Then
                            Me.Document.GripPoints.Add(New ISHGGripPoint(TORTERIOGeometrics.TORTERIOPoint.FromPointF(pScreenPoints(i)), Me.Document, i, Me, pIsReadonly), Me.Name & "GPP_" & CType(i, String))
                            CType(pDocument.GripPoints.Item(Me.Name & "GPP_" & CType(i, String)), ISHGGripPoint).FixedScreen = pFixedScreen
                        Else
                            pPoints(i).Tag = "POLY"
                            Me.Document.GripPoints.Add(New ISHGGripPoint(pPoints(i), Me.Document, i, Me, pIsReadonly), Me.Name & "GPP_" & CType(i, String))
                        End If
                    End If
                Next
            End If
            Me.Document.Add2SelectedObject(Me, False, MultiSelect)
            pSelected = True
            Me.Document.NotifySelectionChangedSubscribers()
        End If
        Me.Document.ResumeAE()
    End Sub

    ''' <summary>
    ''' Takes the min and max over all vertices; Y is the minimum and the height runs upward, so
    ''' (1,2) and (4,6) give (1, 2, 3, 4). An exception, for example on a null array, yields
    ''' RectangleF.Empty.
    ''' </summary>
    Public Overrides Function GetBounds() As System.Drawing.RectangleF
        Try
            Dim mostRight As Double = Double.MinValue
            Dim mostTop As Double = Double.MinValue
            Dim mostLeft As Double = Double.MaxValue
            Dim mostBottom As Double = Double.MaxValue
            For Each point As TORTERIOGeometrics.TORTERIOPoint In pPoints
                If point.X > mostRight Then mostRight = point.X

                If point.Y > mostTop Then mostTop = point.Y

                If point.X < mostLeft Then mostLeft = point.X

                If point.Y < mostBottom Then mostBottom = point.Y
            Next
            Return New System.Drawing.RectangleF(mostLeft, mostBottom, mostRight - mostLeft, mostTop - mostBottom)
        Catch ex As Exception
            Return System.Drawing.RectangleF.Empty
        End Try
    End Function

    ''' <summary>
    ''' Children are kept by name only, with the name used as both the value and the key.
    ''' </summary>
    Public Overrides Sub AddChild(Child As TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGBase)
        If pChilds Is Nothing Then pChilds = New TORTERIOCollections.TORTERIOHashArrayList()
        pChilds.Add(Child.Name, Child.Name)
        SetAEInfo()
    End Sub

    Public Overrides Sub RemoveChild(Child As TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGBase)
        pChilds.Remove(Child.Name)
        SetAEInfo()
    End Sub

    Public Overrides Sub UpdateChilds()
        SetAEInfo()
    End Sub


    ''' <summary>
    ''' Only stores the preview offset and requests a redraw; Draw applies it.
    ''' </summary>
    Public Overrides Sub MoveDelta(ByVal Point As TORTERIOGeometrics.TORTERIOPoint)
        pMoveDelta = Point
        Me.Document.NotifySubscribers(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Clears the preview offset without requesting a redraw.
    ''' </summary>
    Public Sub MoveCancel()
        pMoveDelta = Nothing
    End Sub
    ''' <summary>
    ''' Bakes the delta into new point objects in a new array, using a zero delta when none is set;
    ''' labels are not regenerated here.
    ''' </summary>
    Public Overrides Sub MoveEnd()
        Dim newPnts(pPoints.Length - 1) As TORTERIOGeometrics.TORTERIOPoint
        If pMoveDelta Is Nothing Then pMoveDelta = New TORTERIOGeometrics.TORTERIOPoint(0, 0)
        For i = 0 To pPoints.Length - 1
            newPnts(i) = New TORTERIOGeometrics.TORTERIOPoint(pPoints(i).X + pMoveDelta.X, pPoints(i).Y + pMoveDelta.Y)
        Next
        pPoints = newPnts
        pMoveDelta = Nothing
    End Sub

    ''' <summary>
    ''' Rotation previews are not handled by this class.
    ''' </summary>
    Public Overrides Sub RotateDelta(ByVal radDegree As Double)
    End Sub

    ''' <summary>
    ''' Ending a rotation does nothing here.
    ''' </summary>
    Public Overrides Sub RotateEnd(ByVal abort As Boolean)
    End Sub

    ''' <summary>
    ''' Removes every label through the document's RemoveGraphObject while leaving the local lists
    ''' filled; errors are swallowed.
    ''' </summary>
    Public Overrides Sub CleanAbort()
        Try
            If Not pM_PntObjects Is Nothing Then
                For Each itm As ISHGBase In pM_PntObjects
                    pDocument.RemoveGraphObject(itm)
                Next
            End If
            If Not pM_LineObjects Is Nothing Then
                For Each itm As ISHGBase In pM_LineObjects
                    pDocument.RemoveGraphObject(itm)
                Next
            End If
            If Not pM_AreaObjects Is Nothing Then
                For Each itm As ISHGBase In pM_AreaObjects
                    pDocument.RemoveGraphObject(itm)
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Labels are removed first, and the base disposal in Finally runs even if that removal throws.
    ''' </summary>
    Public Overrides Sub Dispose()
        Try
            RemoveMeasuringObjs()
            Me.Parent = Nothing
        Finally
            MyBase.Dispose()
            Me.Finalize()
        End Try
    End Sub

    ''' <summary>
    ''' For each edge, including the wrap back to vertex 0, a normal ray through the edge midpoint
    ''' is cast both ways over the extents diagonal. It is clipped to the polygon, and the point
    ''' halfway to the boundary is kept as a candidate. The result is cached in a per-instance
    ''' Static and only recomputed when the object is editable or nothing is cached yet.
    ''' </summary>
    Public Function GetAnnPnt() As TORTERIOGeometrics.TORTERIOPoint
        Static tmp As TORTERIOGeometrics.TORTERIOPoint = Nothing
        If Me.pIsReadonly = False OrElse tmp Is Nothing Then
            If Me.AnnoPoints Is Nothing Then AnnoPoints = New ArrayList
            Dim lst As New List(Of TORTERIOGeometrics.TORTERIOPoint)
            Dim extends() As TORTERIOGeometrics.TORTERIOPoint = Me.Extends
            ' The extents diagonal is long enough for a ray from any edge midpoint to reach the
            ' far side of the polygon.
            Dim extendsRad As Double = GetDist2d(extends(0), extends(1))
            Dim cPos, p1, p2 As TORTERIOGeometrics.TORTERIOPoint
            Dim pnts(1) As TORTERIOGeometrics.TORTERIOPoint
            For i As Integer = 0 To Me.Points.Length - 1
                cPos = GetMidPoint(Me.Points(i), Me.Points((i + 1) Mod Me.Points.Length))

                Dim phi As Double = AngleFromXAxis(Me.Points(i), Me.Points((i + 1) Mod Me.Points.Length))
                p2 = PointNormalDist(cPos, phi, extendsRad)
                p1 = PointNormalDist(cPos, phi + System.Math.PI, extendsRad)

                pnts(0) = cPos
                pnts(1) = p1
                p1 = IntersectionWithArea(pnts, Me.Points)
                pnts(0) = cPos
                pnts(1) = p2
                p2 = IntersectionWithArea(pnts, Me.Points)

                Dim pos As TORTERIOGeometrics.TORTERIOPoint

                If p1 Is Nothing AndAlso Not p2 Is Nothing Then
                    pos = GetMidPoint(cPos, p2)
                ElseIf Not p1 Is Nothing AndAlso p2 Is Nothing Then
                    pos = GetMidPoint(cPos, p1)
                ElseIf p1 Is Nothing AndAlso p2 Is Nothing Then
                    pos = Nothing
                Else
                    ' When both sides hit, candidates outside the polygon (PointInArea 0) are
                    ' discarded and the one nearer the edge midpoint is kept.
                    Dim tp1 As TORTERIOGeometrics.TORTERIOPoint = GetMidPoint(cPos, p2)
                    If Not tp1 Is Nothing Then If PointInArea(tp1, Me.Points) = 0 Then tp1 = Nothing
                    Dim tp2 As TORTERIOGeometrics.TORTERIOPoint = GetMidPoint(cPos, p1)
                    If Not tp2 Is Nothing Then If PointInArea(tp2, Me.Points) = 0 Then tp2 = Nothing
                    If tp1 Is Nothing AndAlso tp2 Is Nothing Then
                        pos = Nothing
                    ElseIf tp1 Is Nothing AndAlso Not tp2 Is Nothing Then
                        pos = tp2
                    ElseIf tp2 Is Nothing AndAlso Not tp1 Is Nothing Then
                        pos = tp1
                    ElseIf GetDist2d(cPos, tp1) < GetDist2d(cPos, tp2) Then
                        pos = tp1
                    Else
                        pos = tp2
                    End If
                End If

                If Not pos Is Nothing Then
                    lst.Add(pos)
                End If
            Next

            Dim rating As Double = 0
            Dim bestPnt As TORTERIOGeometrics.TORTERIOPoint = Nothing
            Dim cRating As Double
            Dim bestPnts As New List(Of TORTERIOGeometrics.TORTERIOPoint)
            Me.AnnoPoints.Clear()
            ' A candidate is kept when it beats 90% of the best rating so far. Ratings 10, 8 and
            ' 12 keep 10, reject 8 (not above 9) and keep 12; points kept earlier are not removed
            ' later.
            For Each pnt As TORTERIOGeometrics.TORTERIOPoint In lst
                cRating = GetPntBewertung(pnt, Me.Points)
                If cRating > 90 / 100 * rating Then
                    bestPnts.Add(pnt)
                    If cRating > rating Then rating = cRating
                End If
            Next

            rating = 0
            ' A single survivor is used directly; otherwise the highest GetPntBewertung3 score,
            ' computed with parameter 40, wins.
            If bestPnts.Count = 1 Then
                tmp = bestPnts(0)
            Else
                For Each pnt As TORTERIOGeometrics.TORTERIOPoint In bestPnts
                    cRating = GetPntBewertung3(pnt, Me.Points, 40)
                    If cRating > rating Then
                        bestPnt = pnt
                        rating = cRating
                    End If
                Next
                tmp = bestPnt
            End If
        End If
        Return tmp
    End Function

    ''' <summary>
    ''' Returns the cached annotation point as a PointF; Nothing converts to the default PointF
    ''' (0,0).
    ''' </summary>
    Public Function GetAnnPntF() As System.Drawing.PointF

        Dim tmp As TORTERIOGeometrics.TORTERIOPoint = GetAnnPnt()

        If Not tmp Is Nothing Then
            Return tmp.ToPointF
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the extents of the vertices from the math helper; GetAnnPnt reads elements 0 and 1
    ''' of the result.
    ''' </summary>
    Public Function Extends() As TORTERIOGeometrics.TORTERIOPoint()
        Return TORTERIO.BeldeTo.Math.Extends(Me.Points)
    End Function
    ''' <summary>
    ''' Registers a new polyline in the document with an empty name, the same points array, and the
    ''' fill, closed and layer values. Attached objects are copied through ICopyAble, while
    ''' measurement settings are not copied.
    ''' </summary>
    Public Overrides Function Copy() As Object
        Dim nPoly As ISHGPolyLine = pDocument.AddPolyLine("", pPoints)
        nPoly.pFilled = pFilled
        nPoly.pClosed = pClosed
        nPoly.LayerName = Me.pLayerName
        If Not pAttachedObjects Is Nothing Then
            nPoly.AttachedObjects = CType(pAttachedObjects, ICopyAble).Copy
        End If
        Return nPoly
    End Function
    ''' <summary>
    ''' The setting is read once per instance through the Static. When enabled, the method returns
    ''' the document's icons inside the polygon; an error returns the icons found so far.
    ''' </summary>
    Public Function GetChilds() As List(Of ISHGBase)
        Static showChilds As Boolean = PropertyService.Get(Of Boolean)("RKVView.Core.EnableGraphicalHierachie", False)

        If showChilds Then
            Dim tmp As New List(Of ISHGBase)
            Try
                If Not Me.Document Is Nothing AndAlso Not Me.Document.GraphObjects Is Nothing Then
                    For Each obj As ISHGBase In Me.Document.GraphObjects
                        If TypeOf obj Is ISHGIcon AndAlso PointInArea(obj, Me.pPoints) = 1 Then
                            tmp.Add(obj)
                        End If
                    Next
                End If
            Catch ex As Exception

            End Try
            Return tmp
        Else
            Return New List(Of ISHGBase)
        End If

    End Function

    ''' <summary>
    ''' Passes the closed flag so the helper includes the closing segment as needed.
    ''' </summary>
    Public Function GetSegments() As List(Of TORTERIOSegment)
        Return Math.GetSegments(Me.Points, Me.Closed)
    End Function

    ''' <summary>
    ''' Get all points of the segments in the poly-line
    ''' </summary>
    ''' <returns></returns>
    Public Function GetSegmentPoints() As List(Of Tuple(Of TORTERIOGeometrics.TORTERIOPoint, TORTERIOGeometrics.TORTERIOPoint))
        ' The closed flag is forwarded so the last-to-first pair is part of the result when
        ' closed.
        Return Math.GetSegmentPoints(Me.Points, Me.Closed)
    End Function
#End Region
#Region "Serialization"
    ''' <summary>
    ''' After restoring fields, an identity matrix is dropped so drawing skips matrix work, and the
    ''' layer name is synced from the restored layer.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        SetObjectDataInternal(info, context)

        If Me.Matrix IsNot Nothing AndAlso Me.Matrix.IsIdentity Then Me.Matrix = Nothing

        If Not pLayer Is Nothing Then Me.LayerName = pLayer.Name
    End Sub

    ''' <summary>
    ''' Field writing is handled by the shared internal helper, so it matches SetObjectDataInternal.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
        GetObjectDataInternal(info, context)
    End Sub


    ''' <summary>
    ''' Syncs the layer name again once the whole object graph is deserialized.
    ''' </summary>
    Public Overridable Sub OnDeserialization(ByVal sender As Object) Implements IDeserializationCallback.OnDeserialization
        'Layer is deserialized
        If Not pLayer Is Nothing Then Me.LayerName = pLayer.Name
    End Sub

    ''' <summary>
    ''' Rebuilds the shared dictionary on each call from the instance fields of the runtime type,
    ''' leaving out those marked NonSerialized.
    ''' </summary>
    Private Shadows Sub GetClassTypeInfos()
        Dim pFields() As FieldInfo
        pFields = Me.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)

        m_TypeFieldInfo = New Dictionary(Of String, FieldInfo)
        For i = 0 To pFields.Length - 1
            If pFields(i).IsNotSerialized = False Then
                m_TypeFieldInfo.Add(pFields(i).Name, pFields(i))
            End If
        Next
    End Sub

#End Region

#Region "Implements"
    ''' <summary>
    ''' Adds a Node snap point at the vertex nearest the query, with its distance; frozen or missing
    ''' layers add nothing. Example: vertices (0,0) and (10,0) with query (8,1) give distances of
    ''' about 8.06 and 2.24, so vertex 1 is chosen.
    ''' </summary>
    Public Sub PopulateSnapPoint(Point As TORTERIOGeometrics.TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint
        Try
            If Not Me.Layer Is Nothing AndAlso Not Me.Layer.Frozen Then
                Dim idx As Integer = -1
                Dim len As Double = Double.MaxValue

                'Find nearest Point
                For i = 0 To pPoints.Length - 1
                    Dim tmp As TORTERIOGeometrics.TORTERIOPoint = pPoints(i)
                    Dim dist As Double = GetDist2d(Point, tmp)
                    If dist < len Then
                        len = dist
                        idx = i
                    End If
                Next

                If idx >= 0 Then
                    Dim dist As Double
                    If idx > 0 Then dist = GetDist2d(pPoints(idx), pPoints(idx - 1))
                    Me.Document.SnapPoints.Add(New ISHGSnapPoint(pPoints(idx), len, TORTERIODocuments.ISHGDocument.SnapModeEnum.Node, Me.Document))
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

End Class
End Namespace
