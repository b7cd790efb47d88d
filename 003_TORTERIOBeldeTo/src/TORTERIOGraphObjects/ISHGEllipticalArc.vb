' Defines two drawable CAD objects, an elliptical arc and a full ellipse. Each is kept as a center
' plus top-left and bottom-right corner points in model coordinates, together with a rotation in
' degrees. On Draw, each object maps those points through its optional Matrix3 and the document's
' TransformPoint into a screen rectangle. It then rotates a cloned copy of the Graphics transform
' about the screen center, draws, and puts the caller's transform back. The rectangle from the
' latest Draw is cached in pRectangle and reused by GetBounds, PointInObject, some grip points in
' SelectMe, and Copy, so those results follow the last paint. Geometry setters call SetAEInfo, and
' selection adds or removes name-keyed grip points in the document and then notifies selection
' subscribers.
Imports System.Runtime.Serialization
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects
    ''' <summary>
    ''' Elliptical arc on the ellipse spanned by pTopLeft and pBottomRight, drawn from pStartAngle
    ''' over a sweep in degrees. MainAngle and MinorAngle affect drawing only through their
    ''' difference, and Draw always strokes the arc with a pen whatever Filled holds.
    ''' </summary>
    <Serializable()>
    Public Class ISHGEllipticalArc : Inherits ISHGBase : Implements ISerializable, IDeserializationCallback, IGripPointMove, ISnapPointPopulate

#Region "Private Membervariables"
        Private pFilled As Boolean = False
        Private pCenter As TORTERIOPoint
        Private pStartAngle As Double
        Private pEndAngle As Double
        Private pMainAngle As Double
        Private pMinorAngle As Double
        Private pSweepAngle As Double
        Private pRotation As Double = 0 'in degree
        Private pTopLeft As TORTERIOPoint
        Private pBottomRight As TORTERIOPoint
        Private pStartPoint As TORTERIOPoint
        Private pEndPoint As TORTERIOPoint
        ''' <summary>
        ''' Screen-space rectangle written by each Draw after its size has been made positive. It
        ''' starts empty, so GetBounds, PointInObject and grips 2 and 3 see a zero rectangle until
        ''' the first paint.
        ''' </summary>
        Private pRectangle As System.Drawing.RectangleF = New System.Drawing.RectangleF
#End Region

#Region "Ctor"
        ''' <summary>
        ''' All point fields stay Nothing and all angles stay 0 until they are assigned through the
        ''' properties.
        ''' </summary>
        Public Sub New()
            MyBase.New("", "Ellipse")
        End Sub
        ''' <summary>
        ''' EndAngle, MainAngle and MinorAngle are not set here and stay 0. Without a Matrix, Draw
        ''' uses the sweep passed in. With a non-identity Matrix, Draw rebuilds the sweep from
        ''' StartAngle and EndAngle instead.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal Center As TORTERIOPoint, ByVal TopLeft As TORTERIOPoint, ByVal BottomRight As TORTERIOPoint, ByVal StartAngle As Double, ByVal SweepAngle As Double)
            MyBase.New(Name, "Ellipse")
            Me.pCenter = Center
            Me.pTopLeft = TopLeft
            Me.pBottomRight = BottomRight
            Me.pStartAngle = StartAngle
            Me.pSweepAngle = SweepAngle
        End Sub
#End Region

#Region "Properties"

        <System.ComponentModel.Category("Geometrie"), System.ComponentModel.DisplayName("Drehung der Ellipse")>
        Public Property EllipticalArcRotation As Double
            Get
                Return pRotation
            End Get
            Set(value As Double)
                pRotation = value
                ' Here the value is stored before SetAEInfo runs. The other geometry setters call
                ' SetAEInfo first and assign afterwards, so SetAEInfo sees the old value there.
                SetAEInfo()
            End Set
        End Property

        <System.ComponentModel.Category("Geometrie"), System.ComponentModel.DisplayName("Mittelpunkt")>
        Public Property Center As TORTERIOPoint
            Get
                Return pCenter
            End Get
            Set(ByVal value As TORTERIOPoint)
                Me.SetAEInfo()
                pCenter = value
            End Set
        End Property

        <System.ComponentModel.Category("Geometrie"), System.ComponentModel.DisplayName("Startwinkel")>
        Public Property StartAngle As Double
            Get
                Return pStartAngle
            End Get
            Set(ByVal value As Double)
                Me.SetAEInfo()
                pStartAngle = value
            End Set
        End Property

        <System.ComponentModel.Category("Geometrie"), System.ComponentModel.DisplayName("Endwinkel")>
        Public Property EndAngle As Double
            Get
                Return pEndAngle
            End Get
            Set(ByVal value As Double)
                Me.SetAEInfo()
                pEndAngle = value
            End Set
        End Property

        <System.ComponentModel.Category("Geometrie"), System.ComponentModel.DisplayName("Winkel länge")>
        Public Property SweepAngle As Double
            Get
                Return pSweepAngle
            End Get
            Set(ByVal value As Double)
                Me.SetAEInfo()
                pSweepAngle = value
            End Set
        End Property

        <System.ComponentModel.Category("Geometrie"), System.ComponentModel.DisplayName("Hauptwinkel")>
        Public Property MainAngle As Double
            Get
                Return pMainAngle
            End Get
            Set(ByVal value As Double)
                Me.SetAEInfo()
                pMainAngle = value
            End Set
        End Property

        <System.ComponentModel.Category("Geometrie"), System.ComponentModel.DisplayName("Nebenwinkel")>
        Public Property MinorAngle As Double
            Get
                Return pMinorAngle
            End Get
            Set(ByVal value As Double)
                Me.SetAEInfo()
                pMinorAngle = value
            End Set
        End Property

        <System.ComponentModel.Category("Kreisinfo"), System.ComponentModel.DisplayName("Gefüllt"), System.ComponentModel.TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))>
        Public Property Filled As Boolean
            Get
                Return pFilled
            End Get
            Set(value As Boolean)
                ' Besides SetAEInfo, the setter asks the document to redraw through a
                ' RequestRedrawEventArgs. Copy goes through this setter, so copying an arc also
                ' sends a redraw request.
                Me.SetAEInfo()
                Me.pFilled = value
                Me.Document.NotifySubscribers(Nothing, New RequestRedrawEventArgs("Circle Prop Filled Set"))
            End Set
        End Property


        <System.ComponentModel.Category("Geometrie"), System.ComponentModel.DisplayName("StartPunkt")>
        Public Property StartPoint As TORTERIOPoint
            Get
                Return pStartPoint
            End Get
            Set(ByVal value As TORTERIOPoint)
                Me.SetAEInfo()
                pStartPoint = value
            End Set
        End Property

        <System.ComponentModel.Category("Geometrie"), System.ComponentModel.DisplayName("EndPunkt")>
        Public Property EndPoint As TORTERIOPoint
            Get
                Return pEndPoint
            End Get
            Set(ByVal value As TORTERIOPoint)
                Me.SetAEInfo()
                pEndPoint = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
            Get
                Return BeldeTo.GraphObjectType.EllipticalArc
            End Get
        End Property

#End Region

#Region "Methods"
        ''' <summary>
        ''' Paints the arc outline with the element's pen. Model points pass through an optional
        ''' rotation-free Matrix3 and then Document.TransformPoint. The matrix rotation and
        ''' EllipticalArcRotation are both applied as rotations of a cloned Graphics transform. The
        ''' outer Catch keeps any failure, such as missing points, from leaving this method.
        ''' </summary>
        Public Overrides Sub Draw(ByVal g As System.Drawing.Graphics)
            ' These are only assigned in the non-fixed-screen branch, so for a fixed-screen arc
            ' they stay at (0,0) and the rectangle collapses to the origin.
            Dim pttl As System.Drawing.PointF
            Dim pttr As System.Drawing.PointF
            Try
                If Me.LayerPlotable Then
                    Dim llpoint1 As System.Drawing.PointF

                    Dim ltl As TORTERIOPoint = pTopLeft
                    Dim lbr As TORTERIOPoint = pBottomRight
                    Dim lctr As TORTERIOPoint = pCenter
                    Dim lrotation As Double = EllipticalArcRotation

                    Dim ls As Double = pStartAngle
                    Dim lStartAngle As Double = ls
                    Dim lEndAngle As Double = pEndAngle

                    Dim lsweepangle As Double = pSweepAngle
                    ' Only the difference of minor and main angle matters, rounded to whole
                    ' degrees by CInt. For example, main 0 and minor 270 give 270, which later
                    ' shifts the start angle by 270 when a matrix applies.
                    Dim lMinorAngle As Integer = CInt(pMinorAngle - pMainAngle)

                    Dim lResAngle As Integer = 0


                    ' Without a matrix, or with an identity one, the stored angles, sweep and
                    ' rotation are drawn unchanged and no mirroring logic runs.
                    Dim lMatrix3 As Matrix3 = Me.Matrix
                    If Not lMatrix3 Is Nothing AndAlso Not lMatrix3.IsIdentity Then
                        ' The matrix rotation is taken out and rounded to whole degrees, so 12.6
                        ' becomes 13. It is reapplied below as a screen rotation about the matrix
                        ' offset, which means ConvertPoint only has to offset and scale.
                        lResAngle = CInt(lMatrix3.RotateAngle)
                        ' Rebuilt into a local variable from offsets and scales with 0 as the
                        ' final argument, leaving Me.Matrix untouched. The scale signs tested
                        ' below still come from the original matrix.
                        lMatrix3 = New Matrix3(lMatrix3.OffsetX, lMatrix3.OffsetY, lMatrix3.ScaleX, lMatrix3.ScaleY, 0)
                        ltl = lMatrix3.ConvertPoint(pTopLeft)
                        lbr = lMatrix3.ConvertPoint(pBottomRight)
                        lctr = lMatrix3.ConvertPoint(pCenter)

                        ' The sweep becomes the absolute difference, so a start of 300 and an end
                        ' of 30 give 270. It is always positive before the mirror checks, and
                        ' pSweepAngle is ignored on this path.
                        If lStartAngle > lEndAngle Then
                            lsweepangle = lStartAngle - lEndAngle
                        Else
                            lsweepangle = lEndAngle - lStartAngle
                        End If

                        ' Or evaluates both sides. The shift fires only for a difference of
                        ' exactly -90 or 270 whole degrees.
                        If lMinorAngle = -90 Or lMinorAngle = 270 Then
                            lStartAngle = lStartAngle + 270
                        End If

                        ' Mirroring in X reflects the arc about the vertical axis: rotation and
                        ' sweep flip sign, and the start becomes 180 minus it, so 30 becomes 150.
                        If lMatrix3.ScaleX < 0 Then
                            lrotation = lrotation * -1
                            lStartAngle = 90 - lStartAngle + 90
                            lsweepangle = lsweepangle * -1
                        End If

                        ' Mirroring in Y reflects about the horizontal axis: the start becomes 360
                        ' minus it, so 30 becomes 330. When both scales are negative the two steps
                        ' chain, rotation and sweep regain their sign, and 30 ends at 210, a
                        ' half-turn.
                        If lMatrix3.ScaleY < 0 Then
                            lrotation = lrotation * -1
                            lStartAngle = 90 - lStartAngle + 270
                            lsweepangle = lsweepangle * -1
                        End If

                    End If

                    ' Screen position of the center, converted when a matrix applies. It is used
                    ' below as the pivot for EllipticalArcRotation.
                    llpoint1 = Me.Document.TransformPoint(lctr)

                    If Not Me.pFixedScreen Then
                        pttl = Me.pDocument.TransformPoint(ltl)
                        pttr = Me.pDocument.TransformPoint(lbr)
                    End If

                    ' FromLTRB yields a negative width or height whenever the converted top-left
                    ' lies right of or below the bottom-right, for example after a negative scale.
                    ' The block below turns that into a positive size.
                    pRectangle = System.Drawing.RectangleF.FromLTRB(pttl.X, pttl.Y, pttr.X, pttr.Y)

                    ' Save the previous settings
                    Dim tmpGraphicsState As System.Drawing.Drawing2D.Matrix = g.Transform.Clone
                    ' The rotations are applied to this clone, while tmpGraphicsState keeps the
                    ' untouched original so Finally can put it back.
                    Dim tmpNewMat As System.Drawing.Drawing2D.Matrix = g.Transform.Clone

                    'Rotate around llpoint1.X, llpoint1.Y
                    Try
                        ' A negative size is made positive and the origin moved back by it. For
                        ' example, Y 100 with height -60 becomes height 60 at Y 40, which covers
                        ' the same screen area.
                        If pRectangle.Height < 0 Then
                            pRectangle.Height = System.Math.Abs(pRectangle.Height)
                            pRectangle.Y -= pRectangle.Height
                        End If
                        If pRectangle.Width < 0 Then
                            pRectangle.Width = System.Math.Abs(pRectangle.Width)
                            pRectangle.X -= pRectangle.Width
                        End If

                        If lResAngle <> 0 Then
                            ' The whole-degree matrix rotation pivots on the screen position of
                            ' the matrix offset. It is negated like the arc's own rotation below,
                            ' to match the negated angles passed to DrawArc.
                            tmpNewMat.RotateAt(lResAngle * -1, pDocument.TransformPoint(New TORTERIOPoint(lMatrix3.OffsetX, lMatrix3.OffsetY)))
                        End If

                        tmpNewMat.RotateAt(CSng(lrotation * -1), New System.Drawing.PointF(llpoint1.X, llpoint1.Y))
                        g.Transform = tmpNewMat

                        ' Start and sweep are negated because GDI+ measures DrawArc angles
                        ' clockwise on a screen whose y axis points down, so positive stored
                        ' angles run the other way on screen.
                        g.DrawArc(Me.Document.BrushManager.GetPenForElement(Me), pRectangle, CSng(lStartAngle * -1), CSng(lsweepangle * -1))
                    Catch ex As Exception
                        'Wenn winzig >> allg exc (-1150 System.ArgexcExc) Arbeitsbereich
                    Finally
                        ' ResetTransform followed by reassigning the saved clone restores exactly
                        ' the transform the caller passed in, even when DrawArc threw.
                        g.ResetTransform()
                        g.Transform = tmpGraphicsState
                    End Try
                End If
            Catch ex As Exception
                ' Errors in draw method must not freeze the UI
            End Try

        End Sub

        ''' <summary>
        ''' Returns the screen rectangle cached by the last Draw, not a value computed from the
        ''' model points.
        ''' </summary>
        Public Overrides Function GetBounds() As System.Drawing.RectangleF
            Return pRectangle
        End Function

        ''' <summary>
        ''' Hit test: the point is mapped with TransformPointCAD, and the GetDist2d distance for
        ''' this object is compared with the cached rectangle width. A distance equal to the width
        ''' still counts as a hit, and before any Draw only a distance of 0 does.
        ''' </summary>
        Public Overrides Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean
            Dim lPoint As TORTERIOPoint = Me.pDocument.TransformPointCAD(Point.ToPointF)
            If BeldeTo.Math.Math.GetDist2d(Me, lPoint) > pRectangle.Width Then
                Return False
            Else
                Return True
            End If

        End Function

        Public Overrides Function PointOnObject(ByVal Point As TORTERIOPoint) As Integer
            'Only for Laser
            Return -1
        End Function

        Public Overrides Function AreaIntersects(ByVal area() As TORTERIOPoint) As Boolean
            Return Nothing
        End Function

        ''' <summary>
        ''' Removes the grip keys 0 through 4, built from the name plus ELLARC_ and an index exactly
        ''' as in SelectMe. Then it clears the selection entry and flag before notifying
        ''' subscribers.
        ''' </summary>
        Public Overrides Sub DeselectMe()
            Me.Document.GripPoints.Remove(Me.Name & "ELLARC_" & 0)
            Me.Document.GripPoints.Remove(Me.Name & "ELLARC_" & 1)
            Me.Document.GripPoints.Remove(Me.Name & "ELLARC_" & 2)
            Me.Document.GripPoints.Remove(Me.Name & "ELLARC_" & 3)
            Me.Document.GripPoints.Remove(Me.Name & "ELLARC_" & 4)
            Me.Document.SelectedObjects.Remove(Me.Name)
            MyBase.pSelected = False
            Me.Document.NotifySelectionChangedSubscribers()
        End Sub

        ''' <summary>
        ''' Guarded by SelectedObjects, so a repeated call adds no duplicate grip keys. A
        ''' fixed-screen arc gets one grip at its screen point. Otherwise it gets five: center with
        ''' index -1, then top-left 1, the cached rectangle's top-right 2 and bottom-left 3, and
        ''' bottom-right 4.
        ''' </summary>
        Public Overrides Sub SelectMe(Optional ByVal MultiSelect As Boolean = False)
            If Not Me.Document.SelectedObjects.ContainsKey(Me.Name) Then
                If CBool(Me.ShowGripPoints) Then
                    Dim lGripPoint As ISHGGripPoint
                    Dim lPoint As TORTERIOPoint
                    Dim ldoc As ISHGDocument
                    If Me.pFixedScreen Then
                        lPoint = New TORTERIOPoint(Me.pScreenPoint.X, Me.pScreenPoint.Y, 0)
                        ldoc = Me.Document
                        lGripPoint = New ISHGGripPoint(lPoint, ldoc, -1, Me, Me.pIsReadonly)
                        Me.Document = ldoc
                        Me.Document.GripPoints.Add(lGripPoint, Me.Name & "ELLARC_" & 0)
                        ' The grip is read back from the collection to set FixedScreen, since the
                        ' constructor call above does not take that flag.
                        CType(Me.Document.GripPoints.Item(Me.Name & "ELLARC_" & 0), ISHGGripPoint).FixedScreen = Me.pFixedScreen
                    Else
                        lPoint = New TORTERIOPoint(Me.pCenter.X, Me.pCenter.Y, 0)
                        ldoc = Me.Document
                        lGripPoint = New ISHGGripPoint(lPoint, ldoc, -1, Me, Me.pIsReadonly)
                        Me.Document = ldoc
                        Me.Document.GripPoints.Add(lGripPoint, Me.Name & "ELLARC_" & 0)

                        lPoint = New TORTERIOPoint(Me.pTopLeft.X, Me.pTopLeft.Y)
                        ldoc = Me.Document
                        lGripPoint = New ISHGGripPoint(lPoint, ldoc, 1, Me, Me.pIsReadonly)
                        Me.Document = ldoc
                        Me.Document.GripPoints.Add(lGripPoint, Me.Name & "ELLARC_" & 1)

                        ' Grips 2 and 3 come from the cached screen rectangle, while grips 0, 1
                        ' and 4 come from model points. These two therefore use screen coordinates
                        ' and sit at (0,0) before any paint.
                        lPoint = New TORTERIOPoint(Me.pRectangle.Right, Me.pRectangle.Top)
                        ldoc = Me.Document
                        lGripPoint = New ISHGGripPoint(lPoint, ldoc, 2, Me, Me.pIsReadonly)
                        Me.Document = ldoc
                        Me.Document.GripPoints.Add(lGripPoint, Me.Name & "ELLARC_" & 2)

                        lPoint = New TORTERIOPoint(Me.pRectangle.Left, Me.pRectangle.Bottom)
                        ldoc = Me.Document
                        lGripPoint = New ISHGGripPoint(lPoint, ldoc, 3, Me, Me.pIsReadonly)
                        Me.Document = ldoc
                        Me.Document.GripPoints.Add(lGripPoint, Me.Name & "ELLARC_" & 3)

                        lPoint = New TORTERIOPoint(Me.pBottomRight.X, Me.pBottomRight.Y)
                        ldoc = Me.Document
                        lGripPoint = New ISHGGripPoint(lPoint, ldoc, 4, Me, Me.pIsReadonly)
                        Me.Document = ldoc
                        Me.Document.GripPoints.Add(lGripPoint, Me.Name & "ELLARC_" & 4)
                    End If
                End If
                ' Registration and the selected flag are set even when grips are hidden, and
                ' subscribers are only notified after both are in place.
                Me.Document.Add2SelectedObject(Me, False, MultiSelect)
                MyBase.pSelected = True
                Me.Document.NotifySelectionChangedSubscribers()
            End If
        End Sub

        ''' <summary>
        ''' Children are stored by name, with the name also used as the key. SetAEInfo runs after
        ''' the change, and RemoveChild below does the same.
        ''' </summary>
        Public Overrides Sub AddChild(Child As ISHGBase)
            MyBase.pChilds.Add(Child.Name, Child.Name)
            SetAEInfo()
        End Sub

        Public Overrides Sub RemoveChild(Child As ISHGBase)
            MyBase.pChilds.Remove(Child.Name)
            SetAEInfo()
        End Sub

        Public Overrides Sub UpdateChilds()
        End Sub
#End Region

#Region "Serialization"
        ''' <summary>
        ''' Deserialization constructor: all state comes from SetObjectDataInternal, the counterpart
        ''' of GetObjectDataInternal used in GetObjectData below. Shadows hides any base member with
        ''' the same name, while Implements still binds these methods to the interfaces.
        ''' </summary>
        Public Sub New(info As SerializationInfo, context As StreamingContext)
            SetObjectDataInternal(info, context)
        End Sub

        Public Overridable Shadows Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            GetObjectDataInternal(info, context)
        End Sub

        ''' <summary>
        ''' Runs after the whole object graph has been restored, so pLayer is available here.
        ''' LayerName is refreshed from it and left unchanged when no layer came back.
        ''' </summary>
        Public Overridable Shadows Sub OnDeserialization(sender As Object) Implements IDeserializationCallback.OnDeserialization
            If Not Me.pLayer Is Nothing Then
                LayerName = Me.pLayer.Name
            End If
        End Sub
#End Region

#Region "Interfaces"
        ''' <summary>
        ''' Stores the pending move offset and raises a notification with an empty rectangle and no
        ''' event args. MoveEnd clears the offset by setting it to Nothing.
        ''' </summary>
        Public Overrides Sub MoveDelta(ByVal Point As TORTERIOPoint)
            Me.pMoveDelta = Point
            Me.Document.NotifySubscribers(New System.Drawing.RectangleF, Nothing)
        End Sub

        Public Overrides Sub MoveEnd()
            Me.pMoveDelta = Nothing
        End Sub

        Public Overrides Sub RotateDelta(ByVal radDegree As Double)
            Throw New NotImplementedException()
        End Sub

        Public Overrides Sub RotateEnd(ByVal abort As Boolean)
            Throw New NotImplementedException()
        End Sub

#End Region

#Region "IGripPointMove"
        Public Sub MoveGripPoint(ByVal GripPoint As ISHGGripPoint, ByVal Point As TORTERIOPoint) Implements IGripPointMove.MoveGripPoint
        End Sub
#End Region

#Region "Copy concrete"
        ''' <summary>
        ''' Creates the copy through Document.AddEllipticalArc with a name derived by CopyName, so
        ''' the new arc is registered in the document. It then copies fill, rotation and the cached
        ''' rectangle before CopyBase transfers the shared base state.
        ''' </summary>
        Public Overrides Function Copy() As Object
            Dim lobj As ISHGEllipticalArc = Me.Document.AddEllipticalArc(Me.CopyName(Me.Name, 0), Me.Center, Me.pTopLeft, Me.pBottomRight, Me.StartAngle, Me.SweepAngle)

            lobj.Filled = Me.Filled
            lobj.EllipticalArcRotation = Me.EllipticalArcRotation
            lobj.pRectangle = pRectangle

            CopyBase(lobj)

            Return lobj
        End Function
#End Region

#Region "ISnapPointPopulate"
        Public Sub PopulateSnapPoint(Point As TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint
            BeldeTo.Math.Math.GetDist2d(Me, Point)
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Full ellipse kept as center, corner points and a rotation in degrees. Width and Heigth are
    ''' stored and copied, but Draw sizes the ellipse from the corner points only, and pFilled
    ''' chooses between filling and outlining.
    ''' </summary>
    <Serializable()>
    Public Class ISHGEllipse : Inherits ISHGBase : Implements ISerializable, IDeserializationCallback, IGripPointMove, ISnapPointPopulate

#Region "Private Membervariables"
        Private pFilled As Boolean = False
        Private pCenter As TORTERIOPoint
        Private pWidth As Double
        Private pHeight As Double
        Private pRotation As Double = 0 'in degree
        Private pTopLeft As TORTERIOPoint
        Private pBottomRight As TORTERIOPoint

#End Region

#Region "Ctor"
        Public Sub New()
            MyBase.New("", "Ellipse")
        End Sub
        ''' <summary>
        ''' Width and Heigth are not derived from the corners and stay 0 until they are set.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal Center As TORTERIOPoint, ByVal TopLeft As TORTERIOPoint, ByVal BottomRight As TORTERIOPoint)
            MyBase.New(Name, "Ellipse")
            Me.pCenter = Center
            Me.pTopLeft = TopLeft
            Me.pBottomRight = BottomRight
        End Sub
#End Region

#Region "Properties"

        <System.ComponentModel.Category("Geometrie"), System.ComponentModel.DisplayName("Drehung der Ellipse")>
        Public Property EllipsRotation As Double
            Get
                Return pRotation
            End Get
            Set(value As Double)
                pRotation = value
                ' Like the arc's rotation, the value is stored before SetAEInfo. The other setters
                ' call SetAEInfo first and assign afterwards.
                SetAEInfo()
            End Set
        End Property

        <System.ComponentModel.Category("Geometrie"), System.ComponentModel.DisplayName("Mittelpunkt")>
        Public Property Center As TORTERIOPoint
            Get
                Return pCenter
            End Get
            Set(ByVal value As TORTERIOPoint)
                Me.SetAEInfo()
                pCenter = value
            End Set
        End Property

        <System.ComponentModel.Category("Geometrie"), System.ComponentModel.DisplayName("Höhe")>
        Public Property Heigth As Double
            Get
                Return pHeight
            End Get
            Set(ByVal value As Double)
                Me.SetAEInfo()
                pHeight = value
            End Set
        End Property

        <System.ComponentModel.Category("Geometrie"), System.ComponentModel.DisplayName("Breite")>
        Public Property Width As Double
            Get
                Return pWidth
            End Get
            Set(ByVal value As Double)
                Me.SetAEInfo()
                pWidth = value
            End Set
        End Property

        <System.ComponentModel.Category("Kreisinfo"), System.ComponentModel.DisplayName("Gefüllt"), System.ComponentModel.TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))>
        Public Property Filled As Boolean
            Get
                Return pFilled
            End Get
            Set(value As Boolean)
                Me.SetAEInfo()
                Me.pFilled = value
                Me.Document.NotifySubscribers(Nothing, New RequestRedrawEventArgs("Circle Prop Filled Set"))
            End Set
        End Property

        <System.ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
            Get
                Return BeldeTo.GraphObjectType.Ellipse
            End Get
        End Property

#End Region

#Region "Methods"
        ''' <summary>
        ''' Draws a filled or outlined ellipse. Any matrix rotation is added to EllipsRotation and
        ''' applied as a single rotation about the screen center. Unlike the arc, there is no
        ''' separate pivot at the matrix offset and no step that makes the rectangle size positive.
        ''' </summary>
        Public Overrides Sub Draw(ByVal g As System.Drawing.Graphics)
            Try
                If Me.LayerPlotable Then

                    Dim tl As TORTERIOPoint = pTopLeft
                    Dim br As TORTERIOPoint = pBottomRight
                    Dim ctr As TORTERIOPoint = pCenter
                    Dim lrotation As Double = EllipsRotation

                    Dim llpoint1 As System.Drawing.PointF
                    Dim pttl As System.Drawing.PointF
                    Dim pttr As System.Drawing.PointF

                    If Not Me.Matrix Is Nothing AndAlso Not Me.Matrix.IsIdentity Then
                        ' The matrix rotation joins the ellipse rotation without rounding, so 30
                        ' plus a matrix angle of 15.5 rotates by 45.5 degrees about the center.
                        lrotation += Me.Matrix.RotateAngle
                        ' Me.Matrix itself is replaced with a matrix built from its offsets, its
                        ' scales passed in ScaleY, ScaleX order, and 0 as the final argument.
                        ' Later reads of Matrix, including the next Draw, see the rebuilt one.
                        Me.Matrix = New Matrix3(Me.Matrix.OffsetX, Me.Matrix.OffsetY, Me.Matrix.ScaleY, Me.Matrix.ScaleX, 0)
                        tl = Me.Matrix.ConvertPoint(pTopLeft)
                        br = Me.Matrix.ConvertPoint(pBottomRight)
                        ctr = Me.Matrix.ConvertPoint(pCenter)
                    End If

                    llpoint1 = Me.Document.TransformPoint(ctr)

                    ' In fixed-screen mode both corners take the same screen point, so the
                    ' rectangle has zero size at that point.
                    If Me.pFixedScreen Then
                        pttl = Me.pScreenPoint.ToPointF
                        pttr = Me.pScreenPoint.ToPointF
                        pttr = Me.pScreenPoint.ToPointF
                        pttr = Me.pScreenPoint.ToPointF
                    Else
                        pttl = Me.pDocument.TransformPoint(tl)
                        pttr = Me.pDocument.TransformPoint(br)
                    End If

                    ' Save the previous settings
                    Dim tmpGraphicsState As System.Drawing.Drawing2D.Matrix = g.Transform.Clone
                    ' The rotation is applied to this clone so the caller's transform, kept in
                    ' tmpGraphicsState, can be assigned back afterwards.
                    Dim tmpNewMat As System.Drawing.Drawing2D.Matrix = g.Transform.Clone

                    'Rotate around llpoint1.X, llpoint1.Y
                    tmpNewMat.RotateAt(CSng(lrotation * -1), New System.Drawing.PointF(llpoint1.X, llpoint1.Y))
                    g.Transform = tmpNewMat

                    ' The rectangle is cached before drawing, so GetBounds and the grips reflect
                    ' it even if the fill or outline call throws. A negative width or height from
                    ' swapped corners is kept as it is.
                    pRectangle = System.Drawing.RectangleF.FromLTRB(pttl.X, pttl.Y, pttr.X, pttr.Y)

                    ' A filled ellipse uses the element's brush from BrushManager, and an unfilled
                    ' one uses its pen.
                    If Me.pFilled Then
                        g.FillEllipse(Me.Document.BrushManager.GetBrushForElement(Me), pRectangle)
                    Else
                        g.DrawEllipse(Me.Document.BrushManager.GetPenForElement(Me), pRectangle)
                    End If

                    ' After the shape has been drawn, the saved transform is assigned back.
                    g.ResetTransform()
                    g.Transform = tmpGraphicsState
                End If
            Catch ex As Exception

            End Try

        End Sub
        ''' <summary>
        ''' A class-level Dim makes this a private field with the same role as in the arc. It holds
        ''' the screen rectangle from the last Draw and is read by GetBounds, PointInObject,
        ''' SelectMe and Copy.
        ''' </summary>
        Dim pRectangle As System.Drawing.RectangleF = New System.Drawing.RectangleF
        Public Overrides Function GetBounds() As System.Drawing.RectangleF
            Return pRectangle
        End Function

        ''' <summary>
        ''' Same hit test as the arc: the GetDist2d distance is compared with the cached rectangle
        ''' width, and the boundary counts as inside.
        ''' </summary>
        Public Overrides Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean
            Dim lPoint As TORTERIOPoint = Me.pDocument.TransformPointCAD(Point.ToPointF)
            If BeldeTo.Math.Math.GetDist2d(Me, lPoint) > pRectangle.Width Then
                Return False
            Else
                Return True
            End If
        End Function

        Public Overrides Function PointOnObject(ByVal Point As TORTERIOPoint) As Integer
            Return -1 'Only for Laser
        End Function

        Public Overrides Function AreaIntersects(ByVal area() As TORTERIOPoint) As Boolean
            Return Nothing
        End Function

        ''' <summary>
        ''' Uses ELLIP_ keys, distinct from the arc's ELLARC_ keys, so an ellipse and an arc with
        ''' the same name do not collide in GripPoints.
        ''' </summary>
        Public Overrides Sub DeselectMe()
            Me.Document.GripPoints.Remove(Me.Name & "ELLIP_" & 0)
            Me.Document.GripPoints.Remove(Me.Name & "ELLIP_" & 1)
            Me.Document.GripPoints.Remove(Me.Name & "ELLIP_" & 2)
            Me.Document.GripPoints.Remove(Me.Name & "ELLIP_" & 3)
            Me.Document.GripPoints.Remove(Me.Name & "ELLIP_" & 4)
            Me.Document.SelectedObjects.Remove(Me.Name)
            MyBase.pSelected = False
            Me.Document.NotifySelectionChangedSubscribers()
        End Sub

        ''' <summary>
        ''' Same grip layout as the arc but with ELLIP_ keys. Grips 2 and 3 again come from the
        ''' cached screen rectangle rather than from model points.
        ''' </summary>
        Public Overrides Sub SelectMe(Optional ByVal MultiSelect As Boolean = False)
            If Not Me.Document.SelectedObjects.ContainsKey(Me.Name) Then
                If CBool(Me.ShowGripPoints) Then
                    Dim lGripPoint As ISHGGripPoint
                    Dim lPoint As TORTERIOPoint
                    Dim ldoc As ISHGDocument
                    If Me.pFixedScreen Then
                        lPoint = New TORTERIOPoint(Me.pScreenPoint.X, Me.pScreenPoint.Y, 0)
                        ldoc = Me.Document
                        lGripPoint = New ISHGGripPoint(lPoint, ldoc, -1, Me, Me.pIsReadonly)
                        Me.Document = ldoc
                        Me.Document.GripPoints.Add(lGripPoint, Me.Name & "ELLIP_" & 0)
                        CType(Me.Document.GripPoints.Item(Me.Name & "ELLIP_" & 0), ISHGGripPoint).FixedScreen = Me.pFixedScreen
                    Else
                        lPoint = New TORTERIOPoint(Me.pCenter.X, Me.pCenter.Y, 0)
                        ldoc = Me.Document
                        lGripPoint = New ISHGGripPoint(lPoint, ldoc, -1, Me, Me.pIsReadonly)
                        Me.Document = ldoc
                        Me.Document.GripPoints.Add(lGripPoint, Me.Name & "ELLIP_" & 0)

                        lPoint = New TORTERIOPoint(Me.pTopLeft.X, Me.pTopLeft.Y)
                        ldoc = Me.Document
                        lGripPoint = New ISHGGripPoint(lPoint, ldoc, 1, Me, Me.pIsReadonly)
                        Me.Document = ldoc
                        Me.Document.GripPoints.Add(lGripPoint, Me.Name & "ELLIP_" & 1)

                        lPoint = New TORTERIOPoint(Me.pRectangle.Right, Me.pRectangle.Top)
                        ldoc = Me.Document
                        lGripPoint = New ISHGGripPoint(lPoint, ldoc, 2, Me, Me.pIsReadonly)
                        Me.Document = ldoc
                        Me.Document.GripPoints.Add(lGripPoint, Me.Name & "ELLIP_" & 2)

                        lPoint = New TORTERIOPoint(Me.pRectangle.Left, Me.pRectangle.Bottom)
                        ldoc = Me.Document
                        lGripPoint = New ISHGGripPoint(lPoint, ldoc, 3, Me, Me.pIsReadonly)
                        Me.Document = ldoc
                        Me.Document.GripPoints.Add(lGripPoint, Me.Name & "ELLIP_" & 3)

                        lPoint = New TORTERIOPoint(Me.pBottomRight.X, Me.pBottomRight.Y)
                        ldoc = Me.Document
                        lGripPoint = New ISHGGripPoint(lPoint, ldoc, 4, Me, Me.pIsReadonly)
                        Me.Document = ldoc
                        Me.Document.GripPoints.Add(lGripPoint, Me.Name & "ELLIP_" & 4)
                    End If
                End If
                Me.Document.Add2SelectedObject(Me, False, MultiSelect)
                MyBase.pSelected = True
                Me.Document.NotifySelectionChangedSubscribers()
            End If
        End Sub

        ''' <summary>
        ''' Children are keyed and stored by name, and SetAEInfo runs after each add or remove.
        ''' </summary>
        Public Overrides Sub AddChild(Child As ISHGBase)
            MyBase.pChilds.Add(Child.Name, Child.Name)
            SetAEInfo()
        End Sub

        Public Overrides Sub RemoveChild(Child As ISHGBase)
            MyBase.pChilds.Remove(Child.Name)
            SetAEInfo()
        End Sub

        Public Overrides Sub UpdateChilds()
        End Sub

#End Region

#Region "Serialization"
        ''' <summary>
        ''' Deserialization constructor: all state comes from SetObjectDataInternal, the counterpart
        ''' of GetObjectDataInternal in GetObjectData.
        ''' </summary>
        Public Sub New(info As SerializationInfo, context As StreamingContext)
            SetObjectDataInternal(info, context)
        End Sub

        Public Overridable Shadows Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            GetObjectDataInternal(info, context)
        End Sub

        ''' <summary>
        ''' Runs after the object graph has been restored and refreshes LayerName from pLayer when a
        ''' layer is present.
        ''' </summary>
        Public Overridable Shadows Sub OnDeserialization(sender As Object) Implements IDeserializationCallback.OnDeserialization
            If Not Me.pLayer Is Nothing Then
                LayerName = Me.pLayer.Name
            End If
        End Sub
#End Region

#Region "Interfaces"
        ''' <summary>
        ''' Stores the pending move offset and sends an empty-rectangle notification. MoveEnd clears
        ''' the offset again.
        ''' </summary>
        Public Overrides Sub MoveDelta(ByVal Point As TORTERIOPoint)
            Me.pMoveDelta = Point
            Me.Document.NotifySubscribers(New System.Drawing.RectangleF, Nothing)
        End Sub

        Public Overrides Sub MoveEnd()
            Me.pMoveDelta = Nothing
        End Sub

        Public Overrides Sub RotateDelta(ByVal radDegree As Double)
            Throw New NotImplementedException()
        End Sub

        Public Overrides Sub RotateEnd(ByVal abort As Boolean)
            Throw New NotImplementedException()
        End Sub

#End Region

#Region "IGripPointMove"
        Public Sub MoveGripPoint(ByVal GripPoint As ISHGGripPoint, ByVal Point As TORTERIOPoint) Implements IGripPointMove.MoveGripPoint
        End Sub
#End Region

#Region "Copy concrete"
        ''' <summary>
        ''' Registers the copy through Document.AddEllipse, then copies fill, size, rotation and the
        ''' cached rectangle. Rotation here is the base-class property, not EllipsRotation, which
        ''' this class keeps in pRotation.
        ''' </summary>
        Public Overrides Function Copy() As Object
            Dim lobj As ISHGEllipse = Me.Document.AddEllipse(Me.CopyName(Me.Name, 0), Me.Center, Me.pTopLeft, Me.pBottomRight)
            lobj.Filled = Me.Filled
            lobj.Width = Me.Width
            lobj.Heigth = Me.Heigth
            lobj.Rotation = Me.Rotation
            lobj.pRectangle = pRectangle
            CopyBase(lobj)
            Return lobj
        End Function
#End Region

#Region "ISnapPointPopulate"
        Public Sub PopulateSnapPoint(Point As TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint
        End Sub
#End Region

    End Class

End Namespace
