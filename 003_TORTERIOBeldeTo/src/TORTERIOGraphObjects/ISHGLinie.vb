' Represents a straight segment between two stored points, drawn with the document's pen for this
' element after the object's matrix is applied. Selecting it adds two grip points keyed by the
' object name plus "_LINE_START" and "_LINE_END". Copying creates a new line through the document
' and then hands it to CopyBase.
Imports System.ComponentModel

Namespace TORTERIOGraphObjects
    ''' <summary>
    ''' Klasse für Linien
    ''' </summary>
    <Serializable()>
    Public Class ISHGLinie
        Inherits ISHGBase


        Private pStartPoint As TORTERIOGeometrics.TORTERIOPoint
        Private pEndPoint As TORTERIOGeometrics.TORTERIOPoint

        Public Property StartPoint As TORTERIOGeometrics.TORTERIOPoint
            Get
                Return pStartPoint
            End Get
            Set(value As TORTERIOGeometrics.TORTERIOPoint)
                pStartPoint = value
            End Set
        End Property

        Public Property EndPoint As TORTERIOGeometrics.TORTERIOPoint
            Get
                Return pEndPoint
            End Get
            Set(value As TORTERIOGeometrics.TORTERIOPoint)
                pEndPoint = value
            End Set
        End Property

        <Browsable(False)>
        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
            Get
                Return TORTERIO.BeldeTo.GraphObjectType.Linie
            End Get
        End Property

        Public Overrides Sub Draw(g As Graphics)
            Try
                ' Draws only when the document has a Graph. A missing layer still draws, unlike a
                ' frozen one, and any exception ends drawing without being reported.
                If Not Document.Graph Is Nothing Then
                    If Layer Is Nothing OrElse Not Layer.Frozen Then
                        Dim apoint(1) As System.Drawing.PointF
                        ' Both endpoints go through ApplyMatrix before the screen conversion; a
                        ' pending move offset is not added here.
                        Dim ps As TORTERIOGeometrics.TORTERIOPoint() = {pStartPoint, pEndPoint}
                        ps = ApplyMatrix(ps)
                        apoint(0) = Document.TransformPoint(ps(0))
                        apoint(1) = Document.TransformPoint(ps(1))
                        g.DrawLine(Document.BrushManager.GetPenForElement(Me), apoint(0), apoint(1))
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub

        Public Overrides Function PointInObject(Point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
        End Function

        Public Overrides Function PointOnObject(Point As TORTERIOGeometrics.TORTERIOPoint) As Integer
            Return -1
        End Function

        Public Overrides Function AreaIntersects(area() As TORTERIOGeometrics.TORTERIOPoint) As Boolean
        End Function

        Public Sub New()
            ' Every constructor passes the type tag "LINE" to the base class.
            MyBase.New("", "LINE")
        End Sub

        Public Sub New(ByVal Name As String)
            MyBase.New(Name, "LINE")
        End Sub
        Public Sub New(ByVal Name As String, ByVal StartPoint As TORTERIOGeometrics.TORTERIOPoint, ByVal EndPoint As TORTERIOGeometrics.TORTERIOPoint)
            MyBase.New(Name, "LINE")
            pStartPoint = StartPoint
            pEndPoint = EndPoint
        End Sub

        Public Overrides Sub DeselectMe()
            pSelected = False
            CType(Document, TORTERIODocuments.ISHGDocument).NotifySelectionChangedSubscribers()
        End Sub

        Public Overrides Sub SelectMe(Optional MultiSelect As Boolean = False)
            ' A name already present among the selected objects makes the call do nothing,
            ' preventing duplicate grips.
            If Not Document.SelectedObjects.ContainsKey(Name) Then
                If ShowGripPoints Then
                    ' Each grip is built on the stored endpoint object itself.
                    Document.GripPoints.Add(New ISHGGripPoint(StartPoint, Document, -1, Me, pIsReadonly), Name + "_LINE_START")
                    Document.GripPoints.Add(New ISHGGripPoint(EndPoint, Document, -1, Me, pIsReadonly), Name + "_LINE_END")
                End If

                Document.Add2SelectedObject(Me, False, MultiSelect)
                pSelected = True
                Document.NotifySelectionChangedSubscribers()
            End If
        End Sub

        Public Overrides Function GetBounds() As RectangleF

        End Function

        Public Overrides Sub AddChild(Child As ISHGBase)
            ' Children are keyed by their own name in pChilds.
            pChilds.Add(Child.Name, Child.Name)
        End Sub

        Public Overrides Sub RemoveChild(Child As ISHGBase)
            pChilds.Remove(Child.Name)
        End Sub

        Public Overrides Sub UpdateChilds()
        End Sub

        Public Overrides Sub MoveDelta(Point As TORTERIOGeometrics.TORTERIOPoint)
            ' Stores the pending offset and asks subscribers to repaint with an empty rectangle.
            pMoveDelta = Point
            Document.NotifySubscribers(RectangleF.Empty, Nothing)
        End Sub

        Public Overrides Sub MoveEnd()
            pMoveDelta = Nothing
        End Sub

        Public Overrides Sub RotateDelta(radDegree As Double)
        End Sub

        Public Overrides Sub RotateEnd(abort As Boolean)
        End Sub

        Public Overrides Function Copy() As Object
            Dim ret As ISHGLinie
            ' The copy gets a name derived by CopyName from this object's name, and keeps the same
            ' endpoint objects.
            ret = Document.AddLine(CopyName(Name, 0), StartPoint, EndPoint)
            Dim bs As ISHGBase = ret
            CopyBase(bs)
            ret = bs

            Return ret
        End Function
    End Class
End Namespace
