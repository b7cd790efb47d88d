' Implements a draggable handle drawn at a document point and sized in screen pixels, as a
' rectangle, circle or triangle. IsMouseNear hit-tests the pointer in screen coordinates and
' redraws the handle when hovering starts or stops. Move writes the target position, snapped if a
' snap point is nearby, into the attached point and the handle itself. It then passes the raw
' pointer to the base object through IGripPointMove, or sets the base object's X/Y directly, and
' requests a redraw. Serialization reads and writes fields by reflection.
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.Math
Imports TORTERIO.TORTERIOGeometrics
Imports System.Reflection
Imports System.Runtime.Serialization
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects

Namespace TORTERIOGraphObjects
Public Class ISHGGripPoint
    Inherits TORTERIOPoint
    Implements ISerializable, IDeserializationCallback

    ''' <summary>
    ''' Handle size in screen pixels, which Draw and IsMouseNear both center on the transformed
    ''' point.
    ''' </summary>
    Private pSize As New Size(10, 10)
    Private pColor As Color
    Private pSelectedColor As Color = Color.Red
    Private pDocument As ISHGDocument


    Private pLineWidth As Integer = 2
    ''' <summary>
    ''' The constructors store the caller's point object itself, so Move changes that object too.
    ''' </summary>
    Private pAttachedPoint As TORTERIOPoint
    Private pIsMouseNear As Boolean = False
    Private pSelected As Boolean = False
    Private pBaseObject As Object
    ''' <summary>
    ''' -1 marks a handle with no number. Base objects such as the circle use 1 and higher to pick
    ''' which geometry a drag changes.
    ''' </summary>
    Private pPointNumber As Integer = -1
    Private pFixedScreen As Boolean = False
    Private pMoveBasePoint As TORTERIOPoint
    Private pReadonly As Boolean = False


    Public Enum GripPointShapeStyle

        Rectangle

        Round

        Triangle

    End Enum

    Private pShapeStyle As GripPointShapeStyle = GripPointShapeStyle.Rectangle


    Public Property Color As Color
        Get
            Dim c As Color = pColor
            Return c
        End Get
        Set(value As Color)
            pColor = value
        End Set
    End Property

    Public Property SelectedColor As Color
        Get
            Dim c As Color = pSelectedColor
            Return c
        End Get
        Set(value As Color)
            pSelectedColor = value
        End Set
    End Property

    Public ReadOnly Property Document As ISHGDocument
        Get
            Dim ISHGDoc As ISHGDocument = pDocument
            Return ISHGDoc
        End Get
    End Property

    Public Property LineWidth As Integer
        Get
            Dim i As Integer = pLineWidth
            Return i
        End Get
        Set(value As Integer)
            pLineWidth = value
        End Set
    End Property

    Public Property AttachedPoint As TORTERIOPoint
        Get
            Dim TORTERIOPt As TORTERIOPoint = pAttachedPoint
            Return TORTERIOPt
        End Get
        Set(value As TORTERIOPoint)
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

    Public Property MoveBasePoint As TORTERIOPoint
        Get
            Return pMoveBasePoint
        End Get
        Set(value As TORTERIOPoint)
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


    Public Property ShapeStyle As GripPointShapeStyle
        Get
            Return pShapeStyle
        End Get
        Set(value As GripPointShapeStyle)
            pShapeStyle = value
        End Set
    End Property


    ''' <summary>
    ''' When this is set, Move hands the raw point to it and does nothing else: no snapping, no sync
    ''' flag, no base-object update and no redraw request.
    ''' </summary>
    Private pMoveHandler As Action(Of TORTERIOPoint)

    Public Property MoveHandler As Action(Of TORTERIOPoint)
        Get
            Return pMoveHandler
        End Get
        Set(value As Action(Of TORTERIOPoint))
            pMoveHandler = value
        End Set
    End Property

    Public Sub New()
        pColor = Color.Blue
    End Sub

    Public Sub New(ByRef Point As TORTERIOPoint, ByRef GDoc As ISHGDocument, IsReadonly As Boolean)
        X = Point.X
        Y = Point.Y
        pAttachedPoint = Point
        pDocument = GDoc
        pColor = Color.Blue
        pReadonly = IsReadonly
    End Sub

    Public Sub New(ByRef Point As TORTERIOPoint, ByRef GDoc As ISHGDocument, Optional PointNumber As Integer = -1, Optional GObj As Object = Nothing, Optional IsReadonly As Boolean = False)
        X = Point.X
        Y = Point.Y
        pAttachedPoint = Point
        pDocument = GDoc
        pBaseObject = GObj
        pPointNumber = PointNumber
        pColor = Color.Blue
        pReadonly = IsReadonly
    End Sub

    Public Sub Draw(ByRef g As Graphics)

        If pDocument IsNot Nothing Then
            Dim ptHelp As PointF
            If pFixedScreen Then
                ' Fixed-screen handles use their own X/Y as pixel coordinates without a document
                ' transform.
                ptHelp = ToPointF()
            Else
                ptHelp = pDocument.TransformPoint(Me)
            End If


            Dim cHelp As Color
            ' A handle that is selected or under the pointer is drawn in the highlight color.
            If pSelected OrElse pIsMouseNear Then
                cHelp = pSelectedColor
            Else
                cHelp = pColor
            End If


            '' rechteck erzeugen
            Dim r As New Rectangle(CInt(ptHelp.X - pSize.Width / 2), CInt(ptHelp.Y - pSize.Height / 2), pSize.Width, pSize.Height)
            Dim mh As System.Drawing.Drawing2D.Matrix = Nothing

            If Document.Rotation <> 0.0 Then
                ' The current transform is saved so it can be restored after drawing under
                ' document rotation.
                mh = g.Transform.Clone()
                g.Transform.RotateAt(CSng(Math.Math.RadToDegree(Document.Rotation)), pDocument.TransformPoint(pDocument.RotationNullPoint))
            End If

            If pShapeStyle = GripPointShapeStyle.Rectangle Then
                g.DrawRectangle(New Pen(cHelp, pLineWidth), r)
            ElseIf pShapeStyle = GripPointShapeStyle.Round Then
                g.DrawEllipse(New Pen(cHelp, pLineWidth), r)
            ElseIf pShapeStyle = GripPointShapeStyle.Triangle Then
                Dim HalfWdith As Double = pSize.Width / 2
                Dim HalfHeight As Double = pSize.Height / 2
                ' Triangle outline with the apex above the center; the fourth point repeats the
                ' first to close the outline.
                g.DrawLines(New Pen(cHelp, pLineWidth), New PointF() {New PointF(ptHelp.X - HalfWdith, ptHelp.Y + HalfHeight), New PointF(ptHelp.X + HalfWdith, ptHelp.Y + HalfHeight), New PointF(ptHelp.X, ptHelp.Y - HalfWdith), New PointF(ptHelp.X - HalfWdith, ptHelp.Y + HalfHeight)})

            End If

            If Document.Rotation <> 0.0 Then
                g.Transform = mh
            End If
        End If

    End Sub


    Public Function IsMouseNear(Point As TORTERIOPoint) As Boolean

        ' Both the pointer and the handle are converted to screen coordinates, so the pixel size
        ' can be used directly.
        Dim MPoint = pDocument.TransformPoint(Point)
        Dim ptHelp2 As PointF = pDocument.TransformPoint(CType(Me, TORTERIOPoint))
        Dim g = pDocument.Graph

        '' Rotieren der Grippoints 
        If pDocument.Rotation <> 0.0 AndAlso pDocument.ClipRect IsNot Nothing Then
            ' ClipRect(0) and ClipRect(1) are opposite corners, with (1) having the larger X and
            ' the smaller Y, as the width and height formulas require.
            Dim clipPoints2() As PointF = New PointF(1) {}
            clipPoints2(0) = New PointF(CSng(pDocument.ClipRect(0).X), CSng(pDocument.ClipRect(0).Y))
            clipPoints2(1) = New PointF(CSng(pDocument.ClipRect(1).X), CSng(pDocument.ClipRect(1).Y))

            Dim r1 As New RectangleF(clipPoints2(0).X, clipPoints2(1).Y, clipPoints2(1).X - clipPoints2(0).X, clipPoints2(0).Y - clipPoints2(1).Y)

            pDocument.Graph.SetClip(r1)

            Dim np6 As New PointF(CSng(pDocument.ClipRect(0).X + (pDocument.ClipRect(1).X - pDocument.ClipRect(0).X) / 2), CSng(pDocument.ClipRect(1).Y + (pDocument.ClipRect(0).Y - pDocument.ClipRect(1).Y) / 2))

            Dim matrix As New System.Drawing.Drawing2D.Matrix()

            ' The document rotation in radians is turned into negated degrees, e.g. π/2 gives -90,
            ' and applied about the clip rectangle's center (np6).
            matrix.RotateAt(CSng((-((pDocument.Rotation / (2 * System.Math.PI)) * 360))), np6)

            '' Matrix zuweisen!
            g.Transform = matrix
        End If


        IsMouseNear = False
        ' A strict inside test on a box of pSize around the handle, e.g. handle at (100,100) with
        ' size 10 needs 95 < X < 105 and 95 < Y < 105.
        If MPoint.X > ptHelp2.X - (pSize.Width / 2) AndAlso MPoint.X < ptHelp2.X + (pSize.Width / 2) AndAlso MPoint.Y > ptHelp2.Y - (pSize.Height / 2) AndAlso MPoint.Y < ptHelp2.Y + (pSize.Height / 2) Then
            IsMouseNear = True
            ' The handle is redrawn only when the hover state changes, not on every pointer move.
            If pIsMouseNear = False Then
                pIsMouseNear = True
                Draw(g)
            End If
        End If
        If pIsMouseNear AndAlso Not IsMouseNear Then
            pIsMouseNear = False
            Draw(g)
        End If


        '' Matrix wieder zurücksetzten!
        g.ResetTransform()

    End Function


    Public Sub Move(ByRef Point As TORTERIOPoint)

        ' Nothing happens without a point or a document, or when the handle is read-only.
        If Point IsNot Nothing AndAlso Document IsNot Nothing AndAlso pReadonly = False Then
            If pMoveHandler IsNot Nothing Then
                pMoveHandler.Invoke(Point)
                Return
            End If

            Dim tempNewPoint As TORTERIOPoint = Point

            ' A nearby snap point wins over the raw pointer position for the handle and the
            ' attached point.
            Dim tempSp As ISHGSnapPoint = Document.GetNearestSnapPoint()
            If tempSp IsNot Nothing Then
                tempNewPoint = tempSp
            End If

            pAttachedPoint.X = tempNewPoint.X
            pAttachedPoint.Y = tempNewPoint.Y

            X = tempNewPoint.X
            Y = tempNewPoint.Y

            If pBaseObject IsNot Nothing Then
                ' The base object is flagged as changed before it is updated; this cast expects it
                ' to implement IObjectSyncInfo.
                CType(pBaseObject, IObjectSyncInfo).SetAEInfo()
            End If

            ' Grips tagged with a TORTERIOView only move themselves and their attached point, and
            ' leave the base object alone.
            If Tag Is Nothing OrElse Tag.GetType IsNot GetType(TORTERIOView) Then
                If pPointNumber <> -1 Then
                    If TypeOf pBaseObject Is IGripPointMove Then
                        ' The base object gets the unsnapped Point, not tempNewPoint, so its own
                        ' geometry follows the raw pointer.
                        CType(pBaseObject, IGripPointMove).MoveGripPoint(Me, Point)
                    End If
                Else
                    If TypeOf pBaseObject Is IGripPointMove Then
                        CType(pBaseObject, IGripPointMove).MoveGripPoint(Me, Point)
                    ElseIf pBaseObject IsNot Nothing Then
                        ' Late-bound fallback for base objects without IGripPointMove: their X/Y
                        ' simply follow the pointer.
                        pBaseObject.X = Point.X
                        pBaseObject.Y = Point.Y
                    End If
                End If

            End If

            If Document IsNot Nothing Then
                Document.NotifySubscribers(RequestToRedraw:=New RequestRedrawEventArgs("Grippoint Move"))
            End If

        End If
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Every field that these flags return for the runtime type is read back by name, except
        ' fields marked NonSerialized. A missing or mismatched entry is caught and leaves that
        ' field at its default.
        Dim myFields() As FieldInfo = Me.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        For i As Integer = 0 To myFields.Length - 1

            If myFields(i).IsNotSerialized = False Then

                Try
                    Dim o As Object = info.GetValue(myFields(i).Name, myFields(i).FieldType)
                    myFields(i).SetValue(Me, o)

                Catch ex As Exception

                End Try


            End If
        Next

    End Sub

    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData

        ' Field names are the keys, so the reading constructor and this method must see the same
        ' set of fields.
        Dim myFields() As FieldInfo = Me.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        For i As Integer = 0 To myFields.Length - 1


            If myFields(i).IsNotSerialized = False Then
                Dim o As Object = myFields(i).GetValue(Me)
                info.AddValue(myFields(i).Name, o)
            End If

        Next
    End Sub

    Public Sub OnDeserialization(ByVal sender As Object) Implements IDeserializationCallback.OnDeserialization
    End Sub

End Class
End Namespace
