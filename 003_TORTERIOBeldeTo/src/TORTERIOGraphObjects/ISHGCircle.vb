' Defines a circle drawing object with a center point, a radius and a filled or outlined style. It
' is drawn as a screen ellipse, hit-tested against its radius and offered for snapping near its
' center. Selecting it registers up to five grip points in the document under keys made from its
' name; dragging one of them calls MoveGripPoint, which changes the radius or the center and moves
' the other grips to match. A move first stores an offset through MoveDelta that Draw adds to the
' position, and MoveEnd then applies that offset through the Center property.
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.Math
Imports TORTERIO.TORTERIOGeometrics
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace TORTERIOGraphObjects
<Serializable()> Public Class ISHGCircle
    Inherits ISHGBase
    Implements ISerializable, IDeserializationCallback

    Implements IGripPointMove
    Implements ISnapPointPopulate

#Region "Private Variables"

    ''' <summary>
    ''' Radius in document units; Draw converts it to a whole number of screen pixels through
    ''' TransformDist2d.
    ''' </summary>
    Private pRadius As Double
    Private pFilled As Boolean = False
    ''' <summary>
    ''' The third constructor and the Center setter keep this in step with the inherited X/Y. Draw
    ''' reads it only when a non-identity Matrix applies.
    ''' </summary>
    Private pCenter As TORTERIOPoint

#End Region

#Region "Constructor"

    Public Sub New()
        MyBase.New("", "CIRCLE")
    End Sub


    ''' <summary>
    ''' Only X/Y are set here, so pCenter stays Nothing and pRadius stays 0 until the properties
    ''' assign them.
    ''' </summary>
    Public Sub New(Name As String, Point As TORTERIOPoint)
        MyBase.New(Name, "CIRCLE")
        X = Point.X
        Y = Point.Y
    End Sub

    Public Sub New(Name As String, Point As TORTERIOPoint, Radius As Double)
        MyBase.New(Name, "CIRCLE")
        X = Point.X
        Y = Point.Y
        pCenter = Point
        pRadius = Radius
    End Sub

#End Region


#Region "Public Properties"

    <DisplayName("Radius"), Category("Geometrie")>
    Public Property Radius As Double
        Set(value As Double)
            ' The change is flagged through SetAEInfo before the value is stored; unlike Filled,
            ' no redraw is requested here.
            SetAEInfo()
            pRadius = value
        End Set
        Get
            Return pRadius
        End Get
    End Property

    <DisplayName("Mittelpunkt"), Category("Geometrie")>
    Public Property Center As TORTERIOPoint
        Set(value As TORTERIOPoint)
            ' The center is copied into the inherited X/Y, which GetBounds, PointInObject,
            ' SelectMe and MoveGripPoint all read instead of pCenter.
            SetAEInfo()
            pCenter = value
            X = pCenter.X
            Y = pCenter.Y
        End Set
        Get
            Return pCenter
        End Get
    End Property

    <DisplayName("Gefüllt"), Category("Kreisinfo"), TypeConverter(GetType(TypeConverters.BooleanConverter))>
    Public Property Filled As Boolean
        Get
            Return pFilled
        End Get
        Set(value As Boolean)
            SetAEInfo()
            pFilled = value
            ' Switching between outline and fill changes how Draw paints the circle, so a redraw
            ' is requested at once.
            Document.NotifySubscribers(RequestToRedraw:=New RequestRedrawEventArgs("Circle Prop Filled Set"))
        End Set
    End Property


#End Region

#Region "Public Functions"


    <Browsable(False)>
    Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
        Get
            Return BeldeTo.GraphObjectType.Circle
        End Get
    End Property


    Public Overrides Sub Draw(g As System.Drawing.Graphics)
        Try
            If LayerPlotable = True Then
                ' Screen radius in pixels, truncated to Integer; width and height start as twice
                ' this value.
                Dim radHelp As Integer = pDocument.TransformDist2d(pRadius)
                Dim ptHelp As PointF
                ' pt starts as the circle's own X/Y, shifted by a pending move offset. It is replaced
                ' by the converted pCenter only when a non-identity Matrix applies.
                Dim pt As TORTERIOPoint = Me
                If pMoveDelta IsNot Nothing Then pt = New TORTERIOPoint(X + pMoveDelta.X, Y + pMoveDelta.Y)
                Dim w As Double = radHelp * 2
                Dim h As Double = radHelp * 2
                Dim rot As Double = pRot

                ' A non-identity Matrix moves the center and scales the two axes separately, so
                ' the ellipse can be drawn wider than it is tall.
                If Matrix IsNot Nothing Then
                    If Matrix.IsIdentity = False Then
                        pt = Matrix.ConvertPoint(pCenter)
                        w *= Matrix.ScaleX
                        h *= Matrix.ScaleY
                        rot += Matrix.RotateAngle
                    End If
                End If

                ' Fixed-screen circles are placed at pScreenPoint in pixels and ignore the
                ' document's pan and zoom.
                If pFixedScreen Then
                    ptHelp = pScreenPoint.ToPointF
                Else
                    ptHelp = pDocument.TransformPoint(pt)
                End If


                ' The caller's transform is saved so it can be put back after the rotated ellipse
                ' is drawn.
                Dim mh As System.Drawing.Drawing2D.Matrix = g.Transform.Clone

                Dim rotMatrix As System.Drawing.Drawing2D.Matrix = g.Transform.Clone

                ' Rotation is about the circle's screen center and uses the negated angle; it is
                ' only visible when a Matrix has made w and h differ.
                rotMatrix.RotateAt(-rot, New Point(ptHelp.X, ptHelp.Y))

                '' Matrix zuweisen!
                g.Transform = rotMatrix

                ' The bounding box is centered on ptHelp, e.g. ptHelp (200,150) with w = h = 40
                ' gives the box (180,130,40,40).
                Dim rectangleHelp As New Rectangle(ptHelp.X - w / 2, ptHelp.Y - h / 2, w, h)
                If pFilled = True Then
                    g.FillEllipse(pDocument.BrushManager.GetBrushForElement(Me), rectangleHelp)
                Else
                    g.DrawEllipse(pDocument.BrushManager.GetPenForElement(Me), rectangleHelp)
                End If

                '' Matrix wieder zurücksetzten!
                g.ResetTransform()

                '' Saubermachen
                g.Transform = mh

            End If
        Catch ex As Exception

        End Try


    End Sub

    Public Overrides Function GetBounds() As System.Drawing.RectangleF
        ' The box is in document units around X/Y, e.g. X=10, Y=5, Radius=3 gives (7,2,6,6).
        Return New System.Drawing.RectangleF(CSng(X - Radius), CSng(Y - Radius), CSng(Radius * 2), CSng(Radius * 2))
    End Function

    Public Overrides Function PointInObject(Point As TORTERIOPoint) As Boolean
        ' The incoming point is taken as screen coordinates and converted back to document units
        ' before it is compared with the radius. A point exactly on the rim counts as inside.
        Dim tPoint As TORTERIOPoint = pDocument.TransformPointCAD(Point.ToPointF)
        If GetDist2d(CType(Me, TORTERIOPoint), tPoint) > pRadius Then
            Return False
        End If
        Return True
    End Function


    Public Overrides Function PointOnObject(Point As TORTERIOPoint) As Integer
        ' The circle reports no numbered edge position and always returns -1.
        Return -1
    End Function

    Public Overrides Function AreaIntersects(area As TORTERIOPoint()) As Boolean

    End Function

    Public Overrides Sub DeselectMe()
        ' The keys must match those that SelectMe builds (Name & "CIRC_" & n for 0 to 4). Removing
        ' all five also covers a fixed-screen selection, which adds only key 0.
        Document.GripPoints.Remove(Name & "CIRC_" & 0)
        Document.GripPoints.Remove(Name & "CIRC_" & 1)
        Document.GripPoints.Remove(Name & "CIRC_" & 2)
        Document.GripPoints.Remove(Name & "CIRC_" & 3)
        Document.GripPoints.Remove(Name & "CIRC_" & 4)
        Document.SelectedObjects.Remove(Name)
        pSelected = False
        Document.NotifySelectionChangedSubscribers()
    End Sub

    Public Overrides Sub SelectMe(Optional MultiSelect As Boolean = False)
        ' Selecting an object that is already selected does nothing, so grips are never added
        ' twice under the same key.
        If Document.SelectedObjects.ContainsKey(Name) = False Then
            If ShowGripPoints Then
                ' In fixed-screen mode only the center grip is created, at the screen point, and
                ' it is marked fixed-screen so it is drawn in pixels.
                If pFixedScreen Then
                    Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(pScreenPoint.X, pScreenPoint.Y), Document, -1, Me, pIsReadonly), Name & "CIRC_" & 0)
                    CType(Document.GripPoints.Item(Name & "CIRC_" & 0), ISHGGripPoint).FixedScreen = pFixedScreen
                Else
                    ' Grip numbers drive MoveGripPoint: -1 is the center, 1 is at +X, 2 at +Y, 3
                    ' at -X and 4 at -Y, each one radius out.
                    Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(X, Y), Document, -1, Me, pIsReadonly), Name & "CIRC_" & 0)
                    Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(X + Radius, Y), Document, 1, Me, pIsReadonly), Name & "CIRC_" & 1)
                    Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(X, Y + Radius), Document, 2, Me, pIsReadonly), Name & "CIRC_" & 2)
                    Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(X - Radius, Y), Document, 3, Me, pIsReadonly), Name & "CIRC_" & 3)
                    Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(X, Y - Radius), Document, 4, Me, pIsReadonly), Name & "CIRC_" & 4)
                End If
            End If
            Document.Add2SelectedObject(CObj(Me), MultiSelect:=MultiSelect)
            pSelected = True
            Document.NotifySelectionChangedSubscribers()
        End If
    End Sub

#End Region


#Region "Childs"

    Public Overrides Sub AddChild(Child As ISHGBase)
        ' Children are stored by name, with the name as both key and value, so removal is by name
        ' alone.
        pChilds.Add(Child.Name, Child.Name)
        SetAEInfo()
    End Sub

    Public Overrides Sub RemoveChild(Child As ISHGBase)
        pChilds.Remove(Child.Name)
        SetAEInfo()
    End Sub

    Public Overrides Sub UpdateChilds()

    End Sub

#End Region

#Region "Serialization"


    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' All restoring of fields is left to SetObjectDataInternal.
        SetObjectDataInternal(info, context)
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        GetObjectDataInternal(info, context)
    End Sub

    Public Overridable Sub OnDeserialization(ByVal sender As Object) Implements IDeserializationCallback.OnDeserialization
        ' Once the object graph is complete, LayerName is restored from the deserialized layer
        ' object.
        If pLayer IsNot Nothing Then
            LayerName = pLayer.Name
        End If
    End Sub

#End Region


    Public Overrides Sub MoveDelta(Point As TORTERIOPoint)
        ' The offset is only recorded for drawing, and X/Y stay unchanged. MoveEnd applies it.
        pMoveDelta = Point
        Document.NotifySubscribers()
    End Sub


    Public Overrides Sub MoveEnd()
        ' The offset is committed through Center, which also updates pCenter and calls SetAEInfo,
        ' and it is then cleared so Draw stops adding it.
        Center = New TORTERIOPoint(X + pMoveDelta.X, Y + pMoveDelta.Y)
        pMoveDelta = Nothing
    End Sub


    Public Overrides Sub RotateDelta(radDegree As Double)
    End Sub


    Public Overrides Sub RotateEnd(abort As Boolean)
    End Sub

    Public Sub MoveGripPoint(GripPoint As ISHGGripPoint, Point As TORTERIOPoint) Implements IGripPointMove.MoveGripPoint

        ' Rim grips (1–4) change only the radius and center grips change only the center.
        If GripPoint.PointNumer > 0 Then
            Select Case GripPoint.PointNumer
                Case 1
                    ' The grip is held on its own axis through the center. If it is dragged onto
                    ' or past the center it is put back one unit out, e.g. center X=10 with the
                    ' grip at X=8 gives grip X=11.
                    GripPoint.Y = Y
                    If GripPoint.X <= X Then
                        GripPoint.X = X + 1
                    End If
                    ' The radius comes from the center's X and the pointer's X alone. It uses the
                    ' raw pointer rather than the clamped grip, so the pointer's Y has no effect
                    ' for grips 1 and 3.
                    Radius = GetDist2d(New TORTERIOPoint(X), New TORTERIOPoint(Point.X))
                Case 2
                    GripPoint.X = X
                    If GripPoint.Y <= Y Then
                        GripPoint.Y = Y + 1
                    End If
                    Radius = GetDist2d(New TORTERIOPoint(Y), New TORTERIOPoint(Point.Y))
                Case 3
                    GripPoint.Y = Y
                    If GripPoint.X >= X Then
                        GripPoint.X = X - 1
                    End If
                    Radius = GetDist2d(New TORTERIOPoint(X), New TORTERIOPoint(Point.X))
                Case 4
                    GripPoint.X = X
                    If GripPoint.Y >= Y Then
                        GripPoint.Y = Y - 1
                    End If
                    Radius = GetDist2d(New TORTERIOPoint(Y), New TORTERIOPoint(Point.Y))
            End Select

        Else
            ' A center drag sets X/Y directly, and the rim grips below then follow the new center
            ' at the same radius.
            X = Point.X
            Y = Point.Y
        End If

        ' All four rim grips are moved back to one radius from the center, including the one just
        ' dragged. Any exception from these lookups ends the updates without being reported.
        Try
            Dim FrontGP As ISHGGripPoint = Document.GripPoints.Item(Name & "CIRC_" & 1)
            If FrontGP IsNot Nothing Then
                FrontGP.X = X + Radius
                FrontGP.Y = Y
            End If

            FrontGP = Document.GripPoints.Item(Name & "CIRC_" & 2)
            If FrontGP IsNot Nothing Then
                FrontGP.X = X
                FrontGP.Y = Y + Radius
            End If

            FrontGP = Document.GripPoints.Item(Name & "CIRC_" & 3)
            If FrontGP IsNot Nothing Then
                FrontGP.X = X - Radius
                FrontGP.Y = Y
            End If

            FrontGP = Document.GripPoints.Item(Name & "CIRC_" & 4)
            If FrontGP IsNot Nothing Then
                FrontGP.X = X
                FrontGP.Y = Y - Radius
            End If
        Catch ex As Exception

        End Try

    End Sub

    Public Overrides Function Copy() As Object
        ' The copy is created through the document under a name from CopyName, so it is registered
        ' like any new circle. CopyBase then carries over the shared base settings.
        Dim Circ As ISHGCircle = Document.AddCircle(CopyName(Name, 0), Center, Radius)
        Circ.Filled = Filled

        CopyBase(Circ)
        Return Circ
    End Function

    Public Sub PopulateSnapPoint(Point As TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint
        ' Snapping only happens near the center, within 10% of the radius, e.g. radius 50 gives 5
        ' units. With a radius of 0 no snap point is ever added, because dist < 0 is never true.
        Dim SnapDist As Double = Radius * 0.1
        Dim dist As Double = GetDist2d(Me, Point)

        If dist < SnapDist Then
            Document.SnapPoints.Add(New ISHGSnapPoint(Me, dist, ISHGDocument.SnapModeEnum.EndOrMid, Document))
        End If
    End Sub

End Class
End Namespace
