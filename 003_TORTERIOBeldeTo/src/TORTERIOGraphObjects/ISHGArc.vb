Imports System.Drawing
Imports System.Runtime.Serialization
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.BeldeTo.Math.Math


Namespace TORTERIOGraphObjects
    ''' <summary>
    ''' TORTERIOArc is an object derived from ISHGBase to render Arcs
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    <Serializable()>
    Public Class ISHGArc
        Inherits ISHGBase
        Implements ISerializable
        Implements IDeserializationCallback
        Implements IGripPointMove
        Implements ISnapPointPopulate

#Region "Properties"
        ''' <summary>
        ''' pRadius is the Radius of the Arc
        ''' </summary>
        ''' <remarks></remarks>
        <ComponentModel.DisplayName("Radius"),
         ComponentModel.Category("Geometrie")>
        Public Property Radius As Double
            Get
                Return pRadius
            End Get
            Set(value As Double)
                ' SetAEInfo is called while pRadius still holds the old value. The same order is
                ' used by the other geometry setters.
                SetAEInfo()
                pRadius = value
            End Set
        End Property
        Private pRadius As Double

        ''' <summary>
        ''' pFilled defines if the circle is painted filled
        ''' </summary>
        ''' <remarks></remarks>
        <ComponentModel.DisplayName("Gefüllt"),
         ComponentModel.Category("Bogeninfo"),
         ComponentModel.TypeConverter(GetType(TypeConverters.BooleanConverter))>
        Public Property Filled As Boolean
            Get
                Return pFilled
            End Get
            Set(value As Boolean)
                pFilled = value
                ' Unlike the geometry setters, the value is stored first and the redraw is
                ' requested before SetAEInfo.
                Document.NotifySubscribers(Nothing, New RequestRedrawEventArgs("Circle Prop Filled Set"))
                SetAEInfo()
            End Set
        End Property
        Private pFilled As Boolean = False

        ''' <summary>
        ''' pStartAngle is the StartAngle of the Arc
        ''' </summary>
        ''' <remarks></remarks>
        <ComponentModel.DisplayName("Startwinkel"),
         ComponentModel.Category("Geometrie")>
        Public Property StartAngle As Single
            Get
                ' The field is Double but the property is Single. Every read through the property,
                ' including Copy, is rounded to Single precision.
                Return pStartAngle
            End Get
            Set(value As Single)
                SetAEInfo()
                pStartAngle = value
            End Set
        End Property
        Private pStartAngle As Double

        ''' <summary>
        ''' pSweepAngle is the SweepAngle of the Arc
        ''' </summary>
        ''' <remarks></remarks>
        <ComponentModel.DisplayName("Winkel länge"),
         ComponentModel.Category("Geometrie")>
        Public Property SweepAngle As Single
            Get
                Return pSweepAngle
            End Get
            Set(value As Single)
                SetAEInfo()
                pSweepAngle = value
            End Set
        End Property
        Private pSweepAngle As Double

        ''' <summary>
        ''' pCenter is the Center of the Arc
        ''' </summary>
        ''' <remarks></remarks>
        <ComponentModel.DisplayName("MittelPunkt"),
         ComponentModel.Category("Geometrie")>
        Public Property Center As TORTERIOPoint
            Get
                Return pCenter
            End Get
            Set(value As TORTERIOPoint)
                SetAEInfo()
                pCenter = value
            End Set
        End Property
        Private pCenter As TORTERIOPoint

        ''' <summary>
        ''' pStartPoint is the StartPoint of the Arc
        ''' </summary>
        ''' <remarks></remarks>
        <ComponentModel.DisplayName("StartPunkt"),
         ComponentModel.Category("Geometrie")>
        Public Property StartPoint As TORTERIOPoint
            Get
                Return pStartPoint
            End Get
            Set(value As TORTERIOPoint)
                SetAEInfo()
                pStartPoint = value
            End Set
        End Property
        Private pStartPoint As TORTERIOPoint

        ''' <summary>
        ''' pEndPoint is the EndPoint of the Arc
        ''' </summary>
        ''' <remarks></remarks>
        <ComponentModel.DisplayName("EndPunkt"),
         ComponentModel.Category("Geometrie")>
        Public Property EndPoint As TORTERIOPoint
            Get
                Return pEndPoint
            End Get
            Set(value As TORTERIOPoint)
                SetAEInfo()
                pEndPoint = value
            End Set
        End Property
        Private pEndPoint As TORTERIOPoint

        ''' <summary>
        ''' pRectangle is the clip Rectangle of the arc
        ''' </summary>
        ''' <remarks></remarks>
        Private pRectangle As RectangleF

        ''' <summary>
        ''' pRotation is the RotationAngle of the Arc
        ''' </summary>
        ''' <remarks></remarks>
        Private pRotation As Double = 0

        ''' <summary>
        ''' GraphObjectType returns the type of the object
        ''' </summary>
        ''' <remarks></remarks>
        <ComponentModel.Browsable(False)> Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
            Get
                Return GraphObjectType.Arc
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Default constructor for TORTERIOArc
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            MyBase.New("", "ARC")
        End Sub

        ''' <summary>
        ''' public constructor for TORTERIOArc with full initializing
        ''' </summary>
        ''' <param name="Name">String: Name of the Object</param>
        ''' <param name="Center">TORTERIOPoint: Center of Arc</param>
        ''' <param name="StartAngle">Double: StartAngle of the Arc</param>
        ''' <param name="SweepAngle">Double: SweepAngle of the Arc</param>
        ''' <param name="Radius">Double: Radius of the Arc</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal Name As String, ByVal Center As TORTERIOPoint, ByVal StartAngle As Double, ByVal SweepAngle As Double, ByVal Radius As Double)
            MyBase.New(Name, "ARC")
            pCenter = Center
            pStartAngle = StartAngle
            pSweepAngle = SweepAngle
            pRadius = Radius
        End Sub

        ''' <summary>
        ''' The Draw Method of the Arc to draw the Arc
        ''' </summary>
        ''' <param name="g">Graphics</param>
        ''' <remarks></remarks>
        Public Overrides Sub Draw(ByVal g As System.Drawing.Graphics)

            Dim pscr As PointF
            Dim r As Integer
            Dim KOS As TORTERIOPoint
            Dim sp, ep As TORTERIOPoint
            Dim StartAngle, SweepAngle As Single
            Dim rec As RectangleF
            Dim rot As Double

            ' Any exception, for example a missing centre or an overflowing radius conversion, is
            ' swallowed, and the arc is simply not drawn.
            Try

                If Not LayerPlotable Then Exit Sub

                KOS = pCenter
                sp = pStartPoint
                ep = pEndPoint
                StartAngle = pStartAngle
                SweepAngle = pSweepAngle
                rot = pRot

                Dim tlp As New TORTERIOPoint(KOS.X - pRadius, KOS.Y + pRadius)
                Dim brp As New TORTERIOPoint(KOS.X + pRadius, KOS.Y - pRadius)

                If sp Is Nothing OrElse ep Is Nothing Then
                    ' Graphics.DrawArc measures degrees clockwise, so both angles are negated here
                    ' to draw them counter-clockwise. The other branch negates only at the DrawArc
                    ' call, so its angle arithmetic stays counter-clockwise.
                    StartAngle *= -1
                    SweepAngle *= -1
                    r = CType(pDocument.TransformDist2d(pRadius), Integer)
                    If Not Matrix Is Nothing AndAlso Not Matrix.IsIdentity Then
                        KOS = Matrix.ConvertPoint(pCenter)
                        ' Only ScaleX scales the radius; ScaleY is ignored. A negative ScaleX in
                        ' this branch makes the width negative, and then nothing is drawn.
                        r = CType(r * Matrix.ScaleX, Integer)
                        ' The rotation is applied after negation, so it is subtracted in the
                        ' clockwise frame. The sweep keeps its length.
                        StartAngle += -Matrix.RotateAngle
                    End If
                    ' With a fixed screen position the centre is pScreenPoint in pixels. The
                    ' document transform is not applied to it, but the radius still follows the
                    ' zoom.
                    If pFixedScreen Then
                        pscr = pScreenPoint.ToPointF
                    Else
                        pscr = pDocument.TransformPoint(KOS)
                    End If
                    ' The radius is rounded to whole pixels. When zoomed far out, r becomes 0 and
                    ' the zero-sized rectangle is skipped.
                    rec = New RectangleF(pscr.X - CInt(r), pscr.Y - CInt(r), CInt(r) * 2, CInt(r) * 2)
                    'must Check because if occur auszoom overflow

                    If rec.Width > 0 AndAlso rec.Height > 0 Then g.DrawArc(Document.BrushManager.GetPenForElement(Me), rec, StartAngle, SweepAngle)
                Else
                    r = CType(pDocument.TransformDist2d(pRadius), Integer)
                    If Not Matrix Is Nothing AndAlso Not Matrix.IsIdentity Then
                        rot += Matrix.RotateAngle
                        KOS = Matrix.ConvertPoint(pCenter)
                        sp = Matrix.ConvertPoint(sp)
                        ep = Matrix.ConvertPoint(ep)
                        ' With both points present, the start angle is recomputed from the
                        ' converted centre and start point in degrees, including the document
                        ' rotation. The stored StartAngle is not used here.
                        StartAngle = CSng(RadToDegree(AngleFromXAxis(KOS, sp) + Document.Rotation))
                        Dim EndAngle As Single = StartAngle + SweepAngle

                        ' Exactly one negative scale factor mirrors the view and reverses the
                        ' turning direction, so the span is moved back by the sweep. With start
                        ' 60, sweep 30 and ScaleX -1, the arc then runs from 30 to 60.
                        If Matrix.ScaleX < 0 AndAlso Matrix.ScaleY >= 0 OrElse Matrix.ScaleX >= 0 AndAlso Matrix.ScaleY < 0 Then
                            StartAngle -= SweepAngle
                            EndAngle -= SweepAngle
                        End If
                        ' A start above the end only arises from a negative sweep, which is turned
                        ' into a positive one. Start 30 with sweep -45 gives end -15 and sweep 45.
                        ' Start 90 with sweep -90 gives end 0, which is read as 360, so the sweep
                        ' becomes 270.
                        If StartAngle > EndAngle Then
                            If EndAngle = 0 Then : EndAngle = 360 : SweepAngle = EndAngle - StartAngle
                            Else : SweepAngle = StartAngle - EndAngle
                            End If
                        Else
                            SweepAngle = EndAngle - StartAngle
                        End If

                        r = CType(r * Matrix.ScaleX, Integer)
                    End If

                    If pFixedScreen Then
                        pscr = pScreenPoint.ToPointF
                    Else
                        pscr = pDocument.TransformPoint(KOS)
                    End If
                    ' A negative ScaleX gives a negative r and so a negative rectangle width. Abs
                    ' keeps the size and lets the arc be drawn.
                    r = System.Math.Abs(r) ' because this destroys the arc...so fix temporally
                    rec = New RectangleF(pscr.X - CInt(r), pscr.Y - CInt(r), CInt(r) * 2, CInt(r) * 2)
                    'must Check because if occur auszoom overflow
                    If rec.Width > 0 AndAlso rec.Height > 0 Then g.DrawArc(Document.BrushManager.GetPenForElement(Me), rec, -StartAngle, -SweepAngle)
                End If

            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Get the bounds of the TORTERIO2DObject
        ''' </summary>
        ''' <returns>RectangleF</returns>
        ''' <remarks></remarks>
        Public Overrides Function GetBounds() As RectangleF

            ' The box spans the full circle, not only the swept part. It uses model coordinates
            ' and ignores Matrix and any pending move delta.
            Return New RectangleF(CSng(pCenter.X - Radius), CSng(pCenter.Y - Radius), CSng(Radius * 2), CSng(Radius * 2))
        End Function

        ''' <summary>
        ''' PointInObject returns TRUE if the point lies inside the object
        ''' </summary>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Public Overrides Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean

            ' The incoming point is converted with TransformPointCAD before the distance is
            ' measured against pRadius.
            Dim pp As TORTERIOPoint = pDocument.TransformPointCAD(Point.ToPointF)

            ' The test covers the whole disc and ignores StartAngle and SweepAngle. A point at
            ' exactly pRadius counts as inside.
            If GetDist2d(Me, pp) > pRadius Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Returns 1 if the point is on the object inside the epsilon area
        ''' -1 if not
        ''' </summary>
        ''' <returns>Integer</returns>
        ''' <remarks></remarks>
        Public Overrides Function PointOnObject(ByVal Point As TORTERIOPoint) As Integer

            Return -1
        End Function

        ''' <summary>
        ''' returns true if the arc intersects the selection area
        ''' </summary>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Public Overrides Function AreaIntersects(ByVal area() As TORTERIOPoint) As Boolean

        End Function

        ''' <summary>
        ''' DeselectMe removes the Grippoints of the object from the GripPoint collection
        ''' and remove the object from the Selection
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub DeselectMe()

            ' Grip keys are built from Name. They must match the keys SelectMe and MoveGripPoint
            ' use, so renaming while selected breaks the match.
            Document.GripPoints.Remove(Name & "CIRC_0")
            Document.GripPoints.Remove(Name & "CIRC_1")
            Document.GripPoints.Remove(Name & "CIRC_2")
            Document.SelectedObjects.Remove(Name)
            pSelected = False
            Document.NotifySelectionChangedSubscribers()
        End Sub

        ''' <summary>
        ''' SelectMe adds the Grippoints of the object to the GripPoint collection
        ''' and add the object to the Selection Collection
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub SelectMe(Optional ByVal MultiSelect As Boolean = False)

            ' The ContainsKey guard stops a second select from adding the same grip key and
            ' selection twice.
            If Not Document.SelectedObjects.ContainsKey(Name) Then
                If ShowGripPoints Then
                    If pFixedScreen Then
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(pScreenPoint.X, pScreenPoint.Y, 0), Document, -1, Me,
                                                             pIsReadonly), Name & "CIRC_" & CStr(0))
                        ' FixedScreen is set on the grip after it is added, by looking it up again
                        ' under the same key.
                        DirectCast(Document.GripPoints.Item(Name & "CIRC_" & CStr(0)), ISHGGripPoint).FixedScreen = pFixedScreen
                    Else
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(pCenter.X, pCenter.Y), Document, -1, Me,
                                                        pIsReadonly), Name & "CIRC_" & CStr(0))
                    End If
                End If
                Document.Add2SelectedObject(Me, False, MultiSelect)
                pSelected = True
                Document.NotifySelectionChangedSubscribers()
            End If
        End Sub

        ''' <summary>
        ''' AddChild 
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub AddChild(ByVal Child As ISHGBase)

            ' The child is kept only by name, as both key and value.
            pChilds.Add(Child.Name, Child.Name)
            SetAEInfo()
        End Sub

        ''' <summary>
        ''' RemoveChild 
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub RemoveChild(ByVal Child As ISHGBase)

            pChilds.Remove(Child.Name)
            SetAEInfo()
        End Sub

        ''' <summary>
        ''' UpdateChilds 
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub UpdateChilds()

        End Sub


#Region "Serialization Methods"

        ''' <summary>
        ''' Deserializing Konstructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

            MyBase.New()

            ' All state is restored by the base helper; this class reads no fields of its own
            ' here.
            SetObjectDataInternal(info, context)

        End Sub

        ''' <summary>
        ''' GetObjectData: Serialisierung
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData

            GetObjectDataInternal(info, context)

        End Sub

        Public Overridable Sub OnDeserialization(sender As Object) Implements IDeserializationCallback.OnDeserialization

            ' The callback runs after the whole object graph is deserialized, so the layer is
            ' complete when its name is copied to LayerName.
            If Not pLayer Is Nothing Then
                Me.LayerName = Me.pLayer.Name
            End If

        End Sub

#End Region

        ''' <summary>
        ''' Move the selected Object to a new location
        ''' Move is set internally in a move delta object.
        ''' </summary>
        ''' <param name="Point">TORTERIOPoint</param>
        ''' <remarks></remarks>
        Public Overrides Sub MoveDelta(ByVal Point As TORTERIOPoint)

            ' Only the delta is stored and a redraw is requested. pCenter is not changed here.
            pMoveDelta = Point
            Document.NotifySubscribers(Nothing, Nothing)

        End Sub

        ''' <summary>
        ''' MoveEnd stops the move Operation on a selected object
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub MoveEnd()

            ' Clearing the delta ends the move. Nothing in this class adds the delta to the
            ' geometry.
            pMoveDelta = Nothing

        End Sub

        ''' <summary>
        ''' Rotate the selected Object
        ''' </summary>
        ''' <param name="radDegree">Double</param>
        ''' <remarks></remarks>
        Public Overrides Sub RotateDelta(radDegree As Double)

        End Sub

        ''' <summary>
        ''' RotateEnd stops the rotate Operation on a selected object
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub RotateEnd(abort As Boolean)

        End Sub

        ''' <summary>
        ''' Moves the grip point to the new location
        ''' </summary>
        ''' <param name="GripPoint">TORTERIOGripPoint that will be moved</param>
        ''' <param name="Point">TORTERIOPoint relative to origin</param>
        ''' <remarks></remarks>
        Public Sub MoveGripPoint(ByVal GripPoint As ISHGGripPoint, ByVal Point As TORTERIOPoint) Implements IGripPointMove.MoveGripPoint

            ' SelectMe creates its grip with number -1, so that grip takes the else branch and
            ' moves the whole arc to Point.
            If GripPoint.PointNumer > 0 Then
                Select Case GripPoint.PointNumer
                    Case 1
                        ' Grip 1 is held on the horizontal line through the object and kept right
                        ' of the centre. The radius comes from Point.X, not the clamped grip X:
                        ' centre X 10 and Point.X 25 give radius 15.
                        GripPoint.Y = Y
                        If GripPoint.X <= pCenter.X Then
                            GripPoint.X = pCenter.X + 1
                        End If
                        Radius = GetDist2d(New TORTERIOPoint(pCenter.X, 0.0), New TORTERIOPoint(Point.X, 0))
                End Select
            Else
                X = Point.X
                Y = Point.Y
            End If

            ' The four axis grips are repositioned at the radius. Missing keys or other failures
            ' are swallowed, and grips already moved stay moved.
            Try
                Dim GrP As ISHGGripPoint
                GrP = DirectCast(Document.GripPoints(Name & "CIRC_1"), ISHGGripPoint)
                If Not GrP Is Nothing Then
                    GrP.X = X + Radius
                    GrP.Y = Y
                End If
                GrP = DirectCast(Document.GripPoints(Name & "CIRC_2"), ISHGGripPoint)
                If Not GrP Is Nothing Then
                    GrP.X = X
                    GrP.Y = Y + Radius
                End If

                GrP = DirectCast(Document.GripPoints(Name & "CIRC_3"), ISHGGripPoint)
                If Not GrP Is Nothing Then
                    GrP.X = X - Radius
                    GrP.Y = Y
                End If
                GrP = DirectCast(Document.GripPoints(Name & "CIRC_4"), ISHGGripPoint)
                If Not GrP Is Nothing Then
                    GrP.X = X
                    GrP.Y = Y - Radius
                End If
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Create a new Copy of the TORTERIO2DObect
        ''' </summary>
        ''' <returns>Object</returns>
        ''' <remarks></remarks>
        Public Overrides Function Copy() As Object

            ' The copy is created through the document under a derived name. Angles pass through
            ' the Single getters.
            Dim ar As ISHGArc = Document.AddArc(CopyName(Name, 0), Center, StartAngle, SweepAngle, Radius)
            CopyBase(ar)
            Return ar

        End Function


        Public Sub PopulateSnapPoint(Point As TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint

            ' Snapping reaches 10 percent of the radius: radius 50 snaps within 5 units. A zero
            ' radius never snaps, because the distance cannot be below 0.
            Dim _TestDistance As Double = Radius * 0.1
            Dim p2d As Double = GetDist2d(Me, Point)
            If p2d < _TestDistance Then
                Document.SnapPoints.Add(
                    New ISHGSnapPoint(Me, p2d, TORTERIODocuments.ISHGDocument.SnapModeEnum.NearestPoint, Document))
            End If
        End Sub

    End Class
End Namespace
