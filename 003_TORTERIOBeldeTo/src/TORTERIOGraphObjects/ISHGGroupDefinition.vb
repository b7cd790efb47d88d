' Defines three drawing objects: a group definition that collects child objects and sorts them
' into attribute, simple-text and geometry views; a hatch that draws its own geometry definitions
' with its colour, matrix and sub-element flag; and a snap point that marks a location as a small
' screen square and detects mouse hover. Both group types follow the same selection protocol:
' SelectMe adds one grip keyed by the object name plus a suffix and registers the object with the
' document, and DeselectMe removes that key. MoveDelta stores an offset and asks the document to
' repaint; MoveEnd clears it. Serialization goes through the base helpers, and OnDeserialization
' restores LayerName from the layer object.
Imports TORTERIOObjectLibrary
Imports TORTERIOObjectLibrary.TORTERIOStructs
Imports System.Drawing.Drawing2D
Imports TORTERIO.BeldeTo.Math
Imports TORTERIO.BeldeTo.enumConstants
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.BeldeTo.TORTERIODxfConstants
Imports TORTERIO.BeldeTo.TORTERIODocuments
Namespace TORTERIOGraphObjects

#Region "Group Definition"
    ''' <summary>
    ''' A block-style definition identified by the type string GROUP_DEF. It has nothing to draw,
    ''' and its children are sorted into three views that are built on first read.
    ''' </summary>
    <Serializable()>
    Public Class ISHGGroupDefinition : Inherits ISHGBase
        Implements Runtime.Serialization.IDeserializationCallback
        Implements Runtime.Serialization.ISerializable
        Implements IGripPointMove
        Implements ISnapPointPopulate

        Private pFilled As Boolean = False
        ''' <summary>
        ''' AddChild stores each child's name as both the key and the value. RemoveChild removes by
        ''' that same name.
        ''' </summary>
        Private pGraphObjects As New TORTERIOHashArrayList
        Private pUnit As String
        Private pExtents As TORTERIOGeometrics.TORTERIOPoint()

        Public Sub New()
            MyBase.New("", "GROUP_DEF")
        End Sub

        Public Sub New(ByVal Name As String)
            MyBase.New(Name, "GROUP_DEF")
        End Sub

        Public ReadOnly Property GraphObjects As TORTERIOHashArrayList
            Get
                Return pGraphObjects
            End Get
        End Property

        Public Property BlockUnit As String
            Get
                Return pUnit
            End Get
            Set(value As String)
                pUnit = value
            End Set
        End Property

        Public Property Extents As TORTERIOGeometrics.TORTERIOPoint()
            Get
                Return pExtents
            End Get
            Set(value As TORTERIOGeometrics.TORTERIOPoint())
                pExtents = value
            End Set
        End Property

        ''' <summary>
        ''' The cache is excluded from serialization and starts as Nothing, so the first read after
        ''' loading rebuilds it from GraphObjects.
        ''' </summary>
        <NonSerialized()>
        Private pAttributeDefinitions As Generic.Dictionary(Of String, ISHGAttribute)
        Public ReadOnly Property AttributeDefinitions As Generic.Dictionary(Of String, ISHGAttribute)
            Get
                ' The cache is built only once. AddChild and RemoveChild do not clear it, so
                ' children added after the first read are not included.
                If pAttributeDefinitions Is Nothing Then
                    pAttributeDefinitions = New Generic.Dictionary(Of String, ISHGAttribute)
                    For Each obj As ISHGBase In GraphObjects
                        If TypeOf obj Is ISHGAttribute Then
                            Dim a As ISHGAttribute = CType(obj, ISHGAttribute)
                            ' Dictionary.Add throws an ArgumentException when two attributes share
                            ' an AcadTag, so tags must be unique within one definition.
                            pAttributeDefinitions.Add(a.AcadTag, a)
                        End If
                    Next
                End If
                Return pAttributeDefinitions
            End Get
        End Property


        <NonSerialized()>
        Private pTextElementDefinitions As Generic.List(Of ISHGSingleText)
        Public ReadOnly Property TextElementDefinitions As Generic.List(Of ISHGSingleText)
            Get
                If pTextElementDefinitions Is Nothing Then
                    pTextElementDefinitions = New Generic.List(Of ISHGSingleText)
                    For Each obj As ISHGBase In GraphObjects
                        If TypeOf obj Is ISHGSingleText Then
                            Dim a As ISHGSingleText = CType(obj, ISHGSingleText)
                            ' Only simpletext items are listed. Other text kinds are also left out
                            ' of GeometryDefinitions, so they appear in none of the three views.
                            If a.TextType = GraphTextType.simpletext Then
                                pTextElementDefinitions.Add(a)
                            End If
                        End If
                    Next
                End If
                Return pTextElementDefinitions
            End Get
        End Property

        <NonSerialized()>
        Private pGeometryDefinitions As Generic.List(Of ISHGBase)
        Public ReadOnly Property GeometryDefinitions As Generic.List(Of ISHGBase)
            Get
                If pGeometryDefinitions Is Nothing Then
                    pGeometryDefinitions = New Generic.List(Of ISHGBase)
                    For Each obj As ISHGBase In GraphObjects
                        ' Everything that is neither a single text nor an attribute counts as
                        ' geometry, which makes this list the complement of the two views above.
                        If Not TypeOf obj Is ISHGSingleText AndAlso Not TypeOf obj Is ISHGAttribute Then
                            pGeometryDefinitions.Add(obj)
                        End If
                    Next
                End If
                Return pGeometryDefinitions
            End Get
        End Property

        <System.ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property GraphObjectType As BeldeTo.GraphObjectType
            Get
                Return BeldeTo.GraphObjectType.GroupDefinition
            End Get
        End Property
        Public Overrides Sub Draw(g As Graphics)
            '--- nothing to draw here
        End Sub
        Public Overrides Function GetBounds() As RectangleF

        End Function

        Public Overrides Function PointInObject(Point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
            ' Converts the incoming point to CAD coordinates first, so the distance test runs in
            ' the same space as this object's X and Y.
            Dim pt As TORTERIOGeometrics.TORTERIOPoint = pDocument.TransformPointCAD(Point.ToPointF)
            ' A hit is reported only when the 2D distance is zero or less. Any positive gap counts
            ' as a miss.
            If BeldeTo.Math.Math.GetDist2d(Me, pt) > 0 Then Return False
            Return True
        End Function

        Public Overrides Function PointOnObject(Point As TORTERIOGeometrics.TORTERIOPoint) As Integer
            ' Returns -1 for every point, so no grip or segment index is ever reported for this
            ' object.
            Return -1
        End Function

        Public Overrides Function AreaIntersects(area As TORTERIOGeometrics.TORTERIOPoint()) As Boolean

        End Function

        Public Overrides Sub DeselectMe()
            ' The key must match the one built in SelectMe. For a name "G1", both produce
            ' "G1CIRC_0".
            Document.GripPoints.Remove(Name & "CIRC_0")
            Document.SelectedObjects.Remove(Name)
            pSelected = False
            Document.NotifySelectionChangedSubscribers()
        End Sub

        Public Overrides Sub SelectMe(Optional MultiSelect As Boolean = False)
            ' Objects that are already selected are skipped, so a second call neither adds a
            ' duplicate grip nor notifies again.
            If Document.SelectedObjects.ContainsKey(Name) = False Then
                If ShowGripPoints Then
                    ' A fixed-screen object places its grip at the stored screen point with Z set
                    ' to 0 and marks the grip fixed too. Otherwise the grip sits at the world X
                    ' and Y.
                    If pFixedScreen Then
                        ' Grip number -1 identifies the insertion grip. MoveGripPoint treats any
                        ' number of 0 or less as a move of the whole object.
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOGeometrics.TORTERIOPoint(pScreenPoint.X, pScreenPoint.Y, 0), Document, -1, Me, pIsReadonly), Name & "CIRC_" & 0)
                        CType(Document.GripPoints(Name & "CIRC_" & 0), ISHGGripPoint).FixedScreen = pFixedScreen
                    Else
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOGeometrics.TORTERIOPoint(X, Y), Document, -1, Me, pIsReadonly), Name & "CIRC_" & 0)
                    End If
                End If
                ' The object is registered with the document before pSelected is set and
                ' subscribers are told, so listeners see the final selection state.
                Document.Add2SelectedObject(Me, False, MultiSelect)
                pSelected = True
                Document.NotifySelectionChangedSubscribers()
            End If
        End Sub


        Public Overrides Sub AddChild(ByVal Child As ISHGBase)
            ' Takes the child's Name. A child whose name is already a key is handled by whatever
            ' TORTERIOHashArrayList.Add does with duplicates.
            pGraphObjects.Add(Child.Name, Child.Name)
            SetAEInfo()
        End Sub
        Public Overrides Sub RemoveChild(ByVal Child As ISHGBase)
            pGraphObjects.Remove(Child.Name)
            SetAEInfo()
        End Sub
        Public Overrides Sub UpdateChilds()
        End Sub


        ''' <summary>
        ''' Deserialization constructor. It restores all state through the base
        ''' SetObjectDataInternal, so fields not handled there stay at their initial values.
        ''' </summary>
        Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
            SetObjectDataInternal(info, context)
        End Sub

        Public Overridable Overloads Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
            GetObjectDataInternal(info, context)
        End Sub


        Public Overridable Sub OnDeserialization(sender As Object) Implements Runtime.Serialization.IDeserializationCallback.OnDeserialization
            ' The layer name is derived from the deserialized layer object once the whole graph is
            ' available. When pLayer is Nothing, the existing LayerName is kept.
            If Not pLayer Is Nothing Then
                LayerName = pLayer.Name
            End If
        End Sub

        Public Overrides Sub MoveDelta(Point As TORTERIOGeometrics.TORTERIOPoint)
            ' The offset is only stored here and the document is asked to redraw. MoveEnd clears
            ' it without applying it to X or Y.
            pMoveDelta = Point
            Document.NotifySubscribers(Nothing, Nothing)
        End Sub

        Public Overrides Sub MoveEnd()
            pMoveDelta = Nothing
        End Sub

        Public Overrides Sub RotateDelta(radDegree As Double)
        End Sub

        Public Overrides Sub RotateEnd(abort As Boolean)
        End Sub

        Public Sub MoveGripPoint(GripPoint As ISHGGripPoint, Point As TORTERIOGeometrics.TORTERIOPoint) Implements IGripPointMove.MoveGripPoint
            ' Grips numbered above zero stay on the object's Y and must lie strictly to the right
            ' of its X. For example, with X = 10 and a grip dragged to X = 8, the grip is set to
            ' 11.
            If GripPoint.PointNumer > 0 Then
                GripPoint.Y = Y
                If GripPoint.X <= X Then GripPoint.X = X + 1
            Else
                ' The insertion grip (-1) moves the whole object to the dragged point.
                X = Point.X
                Y = Point.Y

            End If

            Try
                ' If a grip keyed Name & "Group_1" exists, it follows the new position. A failing
                ' lookup or cast is caught and ignored, so the move itself is unaffected.
                Dim gp2 As ISHGGripPoint = CType(Document.GripPoints(Name & "Group_1"), ISHGGripPoint)
                If gp2 IsNot Nothing Then
                    gp2.X = X
                    gp2.Y = Y
                End If
            Catch ex As Exception

            End Try

        End Sub
        Public Overrides Function Copy() As Object
            Dim objCopy As ISHGGroupDefinition
            '--- Copy Members
            objCopy = Document.AddGroupDefiniton(CopyName(Name, 0))
            objCopy.BlockName = BlockName
            ' Arrays are reference types, so the copy shares the same Extents array. Changing its
            ' elements affects both objects.
            objCopy.Extents = Extents

            '--- Copy Base Class Members
            CopyBase(objCopy)
            Return objCopy
        End Function

        Public Sub PopulateSnapPoint(Point As TORTERIOGeometrics.TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint
            Dim minDist As Double = 0
            Dim dist As Double
            dist = BeldeTo.Math.Math.GetDist2d(Me, Point)
            ' A snap point is added only when the distance is below minDist, which starts at 0.
            ' The snap point takes its X and Y from this object and records the distance.
            If dist < minDist Then

                Me.Document.SnapPoints.Add(New ISHGSnapPoint(Me, dist, ISHGDocument.SnapModeEnum.INSERTION_POINT, Me.Document))
            End If
        End Sub
    End Class
#End Region

#Region "Hatch"
    ''' <summary>
    ''' A hatch identified by the type string GROUP_INS. Its geometry lives in GeomHatchDefinitions
    ''' and is drawn through this object.
    ''' </summary>
    <Serializable()>
    Public Class ISHGHatch : Inherits ISHGBase
        Implements Runtime.Serialization.IDeserializationCallback
        Implements Runtime.Serialization.ISerializable
        Implements IGripPointMove
        Implements ISnapPointPopulate

        Private pGeomHatchDefinitions As New TORTERIOHashArrayList
        Public Sub New()
            MyBase.New("", "GROUP_INS")
        End Sub

        Public Sub New(ByVal Name As String, ByVal Blockname As String)
            MyBase.New(Name, "GROUP_INS")
            ' Replaces the GUID-based default with the given block name.
            pHatchBlockName = Blockname
        End Sub

        ''' <summary>
        ''' Each hatch starts with a fresh GUID string as its block name, so two hatches never share
        ''' one unless it is set explicitly.
        ''' </summary>
        Dim pHatchBlockName As String = Guid.NewGuid.ToString
        <System.ComponentModel.DisplayName("Blockname"), System.ComponentModel.Category("Geometrie")>
        Public Property HatchBlockName As String
            Get
                Return pHatchBlockName
            End Get
            Set(ByVal value As String)
                pHatchBlockName = value
            End Set
        End Property

        Public ReadOnly Property GeomHatchDefinitions As TORTERIOHashArrayList
            Get
                Return pGeomHatchDefinitions
            End Get
        End Property

        <System.ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property GraphObjectType As BeldeTo.GraphObjectType
            Get
                Return BeldeTo.GraphObjectType.Hatch
            End Get
        End Property

        Public Overrides Sub Draw(g As Graphics)
            '---- Draw all GeometryDefinitons
            Try
                ' Nothing is drawn when the layer is not plotable.
                If LayerPlotable = True Then
                    For Each geo As ISHGBase In pGeomHatchDefinitions
                        ' Each definition takes on the hatch's document, colour, matrix and
                        ' sub-element flag before drawing, so all of them render in the hatch's
                        ' context rather than their own.
                        geo.Document = Document
                        geo.Color = Color
                        geo.Matrix = Matrix
                        geo.IsGeomGroupSubElement = IsGeomGroupSubElement
                        ' The Try wraps the whole loop, so an exception in one definition ends
                        ' drawing of the rest without being reported.
                        geo.Draw(g)
                    Next
                End If
            Catch ex As Exception

            End Try
        End Sub

        Public Function GeomHatchDefinitionsContains(Key As String) As Boolean
            ' Looks up by key in GeomHatchDefinitions only. Children added through AddChild go to
            ' pChilds and are not found here.
            Return GeomHatchDefinitions.ContainsKey(Key)
        End Function

        Public Overrides Function GetBounds() As RectangleF

        End Function

        Public Overrides Function PointInObject(Point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
            Dim pt As TORTERIOGeometrics.TORTERIOPoint = pDocument.TransformPointCAD(Point.ToPointF)
            ' Uses the same rule as the group definition: a hit only when the 2D distance to the
            ' transformed point is zero or less.
            If BeldeTo.Math.Math.GetDist2d(Me, pt) > 0 Then Return False
            Return True
        End Function

        Public Overrides Function PointOnObject(Point As TORTERIOGeometrics.TORTERIOPoint) As Integer
            Return -1
        End Function

        Public Overrides Function AreaIntersects(area As TORTERIOGeometrics.TORTERIOPoint()) As Boolean

        End Function

        Public Overrides Sub DeselectMe()
            ' Matches the key built in SelectMe. For a name "H1", both produce "H1GROUP_INS_0".
            Document.GripPoints.Remove(Name & "GROUP_INS_0")
            Document.SelectedObjects.Remove(Name)
            pSelected = False
            Document.NotifySelectionChangedSubscribers()
        End Sub

        Public Overrides Sub SelectMe(Optional MultiSelect As Boolean = False)
            ' Already selected hatches are skipped, so repeated calls do not add a second grip or
            ' notify again.
            If Document.SelectedObjects.ContainsKey(Name) = False Then
                If ShowGripPoints Then
                    If pFixedScreen Then
                        ' A fixed-screen hatch gets its grip at the stored screen point, flagged
                        ' fixed. Otherwise the grip is placed at world X and Y with number -1.
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOGeometrics.TORTERIOPoint(pScreenPoint.X, pScreenPoint.Y, 0), Document, -1, Me, pIsReadonly), Name & "GROUP_INS_" & 0)
                        CType(Document.GripPoints(Name & "GROUP_INS_" & 0), ISHGGripPoint).FixedScreen = pFixedScreen
                    Else
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOGeometrics.TORTERIOPoint(X, Y), Document, -1, Me, pIsReadonly), Name & "GROUP_INS_" & 0)
                    End If
                End If
                Document.Add2SelectedObject(Me, False, MultiSelect)
                pSelected = True
                Document.NotifySelectionChangedSubscribers()
            End If
        End Sub


        Public Overrides Sub AddChild(ByVal Child As ISHGBase)
            ' The base child list is created on first use, so a hatch without children carries no
            ' list.
            If pChilds Is Nothing Then
                pChilds = New TORTERIOHashArrayList
            End If
            pChilds.Add(Child.Name, Child.Name)
            SetAEInfo()
        End Sub
        Public Overrides Sub RemoveChild(ByVal Child As ISHGBase)
            pChilds.Remove(Child.Name)
            SetAEInfo()
        End Sub
        Public Overrides Sub UpdateChilds()

        End Sub

        Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
            SetObjectDataInternal(info, context)
        End Sub

        Public Overridable Overloads Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
            GetObjectDataInternal(info, context)
        End Sub


        Public Overridable Sub OnDeserialization(sender As Object) Implements Runtime.Serialization.IDeserializationCallback.OnDeserialization
            ' Restores LayerName from the deserialized layer object. When pLayer is Nothing, the
            ' stored LayerName is kept.
            If Not pLayer Is Nothing Then
                LayerName = pLayer.Name
            End If
        End Sub

        Public Overrides Sub MoveDelta(Point As TORTERIOGeometrics.TORTERIOPoint)
            ' Stores the drag offset and triggers a document redraw. MoveEnd discards it.
            pMoveDelta = Point
            Document.NotifySubscribers(Nothing, Nothing)
        End Sub

        Public Overrides Sub MoveEnd()
            pMoveDelta = Nothing
        End Sub

        Public Overrides Sub RotateDelta(radDegree As Double)
        End Sub

        Public Overrides Sub RotateEnd(abort As Boolean)
        End Sub

        Public Sub MoveGripPoint(GripPoint As ISHGGripPoint, Point As TORTERIOGeometrics.TORTERIOPoint) Implements IGripPointMove.MoveGripPoint
            ' Same grip rule as the group definition: grips numbered above zero are held at Y and
            ' pushed to at least X + 1, while the -1 grip moves the hatch.
            If GripPoint.PointNumer > 0 Then
                GripPoint.Y = Y
                If GripPoint.X <= X Then GripPoint.X = X + 1
            Else
                X = Point.X
                Y = Point.Y

            End If

            Try
                ' Keeps an optional grip keyed Name & "Group_1" on the hatch position. Lookup
                ' failures are swallowed.
                Dim gp2 As ISHGGripPoint = CType(Document.GripPoints(Name & "Group_1"), ISHGGripPoint)
                If gp2 IsNot Nothing Then
                    gp2.X = X
                    gp2.Y = Y
                End If
            Catch ex As Exception

            End Try

        End Sub
        Public Overrides Function Copy() As Object
            Dim objCopy As ISHGHatch
            '--- Copy Members
            objCopy = Document.AddHatch(CopyName(Name, 0), BlockName)

            '--- call base class copy function 
            CopyBase(objCopy)
            Return objCopy
        End Function

        Public Sub PopulateSnapPoint(Point As TORTERIOGeometrics.TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint
            Dim minDist As Double = 0
            Dim dist As Double
            dist = BeldeTo.Math.Math.GetDist2d(Me, Point)
            ' Adds an insertion snap point only when the distance is below zero, carrying that
            ' distance.
            If dist < minDist Then
                Me.Document.SnapPoints.Add(New ISHGSnapPoint(Me, dist, ISHGDocument.SnapModeEnum.INSERTION_POINT, Me.Document))

            End If
        End Sub
    End Class
#End Region

#Region "SnapPoint"
    ''' <summary>
    ''' A snap location in world coordinates that remembers the point it came from, the snap mode
    ''' and the distance to the query point. It is drawn as a fixed-size square in screen pixels.
    ''' </summary>
    Public Class ISHGSnapPoint : Inherits TORTERIOGeometrics.TORTERIOPoint
        ''' <summary>
        ''' The marker is 10 by 10 screen pixels. Both drawing and hover detection are centred on
        ''' the transformed point using half this size.
        ''' </summary>
        Private pSize As New Size(10, 10)
        Private pColor As Color
        Private pSelectedColor As Color = Color.Red
        Private pDocument As ISHGDocument
        Private pLineWidth As Integer = 2
        Private pAttachedPoint As TORTERIOGeometrics.TORTERIOPoint
        ''' <summary>
        ''' Holds the hover state from the previous check, so IsMouseNear redraws only when that
        ''' state changes.
        ''' </summary>
        Private pIsMouseNear As Boolean = False
        Private pBaseObject As Object
        Private pPointNumber As Integer = -1
        Private pFixedScreen As Boolean = False
        Private pMoveBasePoint As TORTERIOGeometrics.TORTERIOPoint
        Private pReadonly As Boolean = False
        ''' <summary>
        ''' Starts at the largest Double, so a snap point built without a distance compares as
        ''' farther than any measured one.
        ''' </summary>
        Private pDistance As Double = Double.MaxValue
        Private pSnapType As ISHGDocument.SnapModeEnum = ISHGDocument.SnapModeEnum.NONE

        Public Property Color As Color
            Get
                Return pColor
            End Get
            Set(value As Color)
                pColor = value
            End Set
        End Property

        Public Property SelectedColor As Color
            Get
                Return pSelectedColor
            End Get
            Set(value As Color)
                pSelectedColor = value
            End Set
        End Property

        Public ReadOnly Property Document As ISHGDocument
            Get
                Return pDocument
            End Get
        End Property

        Public Property LineWidth As Integer
            Get
                Return pLineWidth
            End Get
            Set(value As Integer)
                pLineWidth = value
            End Set
        End Property

        Public Property AttachedPoint As TORTERIOGeometrics.TORTERIOPoint
            Get
                Return pAttachedPoint
            End Get
            Set(value As TORTERIOGeometrics.TORTERIOPoint)
                pAttachedPoint = value
            End Set
        End Property

        Public Property FixedScreen As Boolean
            Get
                Return pFixedScreen
            End Get
            Set(value As Boolean)
                pFixedScreen = value
            End Set
        End Property

        Public Property MoveBasePoint As TORTERIOGeometrics.TORTERIOPoint
            Get
                Return pMoveBasePoint
            End Get
            Set(value As TORTERIOGeometrics.TORTERIOPoint)
                pMoveBasePoint = value
            End Set
        End Property

        Public ReadOnly Property BaseObject As Object
            Get
                Return pBaseObject
            End Get
        End Property

        Public ReadOnly Property PointNumer As Integer
            Get
                Return pPointNumber
            End Get
        End Property

        Public ReadOnly Property Distance As Double
            Get
                Return pDistance
            End Get
        End Property
        Public ReadOnly Property SnapType As ISHGDocument.SnapModeEnum
            Get
                Return pSnapType
            End Get
        End Property
        Public Sub New()
            pColor = Color.Blue
        End Sub
        ''' <summary>
        ''' Copies X and Y from the source point and also keeps the source itself as AttachedPoint,
        ''' so the original object can be reached again.
        ''' </summary>
        Public Sub New(ByRef Point As TORTERIOGeometrics.TORTERIOPoint, distance As Double, ByVal snapType As ISHGDocument.SnapModeEnum, ByRef GDoc As ISHGDocument)
            X = Point.X
            Y = Point.Y
            pAttachedPoint = Point
            pDocument = GDoc
            pSnapType = snapType
            pDistance = distance
            pColor = Color.Blue
        End Sub

        Public Sub Draw(ByRef g As Graphics)
            If Not pDocument Is Nothing Then
                ' Maps world coordinates to screen pixels before sizing, so the marker keeps the
                ' same size at every zoom.
                Dim pts As System.Drawing.PointF = pDocument.TransformPoint(Me)
                ' Centres the square on the screen point. For a point at (100, 50), the rectangle
                ' is (95, 45, 10, 10).
                Dim rc As New Rectangle(pts.X - pSize.Width / 2, pts.Y - pSize.Height / 2, pSize.Width, pSize.Height)
                ' Always drawn with an orange pen of width pLineWidth. Color and SelectedColor are
                ' not used here.
                g.DrawRectangle(New Pen(Color.Orange, pLineWidth), rc)
            End If
        End Sub

        Public Function IsMouseNear(Point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
            ' Both the mouse and this point are mapped to screen pixels before the transform below
            ' is set, so the hit box is measured in unrotated screen space.
            Dim MousePts As System.Drawing.PointF = Document.TransformPoint(Point)
            Dim mePts As System.Drawing.PointF = Document.TransformPoint(Me)
            Dim g As Graphics = Document.Graph


            ' Applies only when the view is rotated and a clip rectangle exists. The graphics are
            ' then clipped to that rectangle and rotated around its centre.
            If pDocument.Rotation <> 0 AndAlso Not pDocument.ClipRect Is Nothing Then

                Dim pnts As System.Drawing.PointF() = New System.Drawing.PointF(1) {}
                pnts(0) = New System.Drawing.PointF(Document.ClipRect(0).X, Document.ClipRect(0).Y)
                pnts(1) = New System.Drawing.PointF(Document.ClipRect(1).X, Document.ClipRect(1).Y)
                ' The rectangle starts at corner 0's X and corner 1's Y, so corner 0 is expected
                ' to hold the smaller X and the larger Y.
                Dim rct As New RectangleF(pnts(0).X, pnts(1).Y, pnts(1).X - pnts(0).X, pnts(0).Y - pnts(1).Y)

                Document.Graph.SetClip(rct)
                Dim pif As New System.Drawing.PointF(Document.ClipRect(0).X + (Document.ClipRect(1).X - Document.ClipRect(0).X) / 2, Document.ClipRect(1).Y + (Document.ClipRect(0).Y - Document.ClipRect(1).Y) / 2)
                Dim m As New Matrix
                ' Converts the radian rotation to degrees and negates it. For example, a rotation
                ' of π/2 becomes -90 degrees around the clip centre.
                m.RotateAt(-(pDocument.Rotation / (2 * System.Math.PI)) * 360, pif)

                g.Transform = m
            End If

            IsMouseNear = False

            ' The mouse counts as near only when it is strictly inside the square, meaning less
            ' than 5 pixels from the centre on both axes.
            If MousePts.X > mePts.X - pSize.Width / 2 AndAlso MousePts.X < mePts.X + pSize.Width / 2 AndAlso MousePts.Y > mePts.Y - pSize.Height / 2 AndAlso MousePts.Y < mePts.Y + pSize.Height / 2 Then
                IsMouseNear = True
                ' The marker is drawn when the mouse first enters, not on every call while it
                ' stays inside.
                If pIsMouseNear = False Then
                    pIsMouseNear = True
                    Draw(g)
                End If
            End If
            ' On leaving, the stored state is reset and the marker is drawn once more.
            If pIsMouseNear <> IsMouseNear Then
                If Not IsMouseNear Then
                    pIsMouseNear = False
                    Draw(g)
                End If
            End If


            ' Clears the rotation set above, so later drawing on the shared document graphics is
            ' not rotated.
            g.ResetTransform()
        End Function

        Public Sub Move(ByRef Point As TORTERIOGeometrics.TORTERIOPoint)
        End Sub

    End Class
#End Region
End Namespace
