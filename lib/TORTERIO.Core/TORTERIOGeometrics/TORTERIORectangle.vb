' Keeps an axis-aligned rectangle as four edges, derives Width and Heigth from them, and builds
' corner points on demand. The constructors put the corners in order, but the edge setters do not,
' so code that sets edges must keep Left ≤ Right and Bottom ≤ Top itself.
Namespace TORTERIO.TORTERIOGeometrics

    ''' <summary>
    ''' Achsparalleles Rechteck in CAD-Koordinaten (Y nach oben): Bottom ist der kleinere, Top der
    ''' größere Y-Wert. Die beiden Eckpunkte werden beim Anlegen geordnet.
    ''' </summary>
    <Serializable()>
    Public Class TORTERIORectangle

        Private pLeft As Double
        Private pBottom As Double
        Private pRight As Double
        Private pTop As Double

        Public Sub New(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
            ' Any corner order works: (5, 8, 1, 2) gives Left 1, Right 5, Bottom 2, Top 8.
            pLeft = System.Math.Min(x1, x2)
            pRight = System.Math.Max(x1, x2)
            pBottom = System.Math.Min(y1, y2)
            pTop = System.Math.Max(y1, y2)
        End Sub

        Public Sub New(ByVal p1 As TORTERIOPoint, ByVal p2 As TORTERIOPoint)
            ' Only X and Y of the two points are used; Z and rotation are ignored.
            Me.New(p1.X, p1.Y, p2.X, p2.Y)
        End Sub

        Public Property Left As Double
            Get
                Return pLeft
            End Get
            Set(value As Double)
                ' Setting an edge does not reorder the edges; moving Left past Right makes Width
                ' negative.
                pLeft = value
            End Set
        End Property

        Public Property Right As Double
            Get
                Return pRight
            End Get
            Set(value As Double)
                pRight = value
            End Set
        End Property

        Public Property Top As Double
            Get
                Return pTop
            End Get
            Set(value As Double)
                pTop = value
            End Set
        End Property

        Public Property Bottom As Double
            Get
                Return pBottom
            End Get
            Set(value As Double)
                pBottom = value
            End Set
        End Property

        Public ReadOnly Property Width As Double
            Get
                ' Computed on each read, so it follows any edge change.
                Return pRight - pLeft
            End Get
        End Property

        Public ReadOnly Property Heigth As Double
            Get
                Return pTop - pBottom
            End Get
        End Property

        ''' <summary>Linke untere Ecke.</summary>
        Public ReadOnly Property Location As TORTERIOPoint
            Get
                ' Each call returns a new point, so changing it leaves the rectangle as it was.
                Return New TORTERIOPoint(pLeft, pBottom)
            End Get
        End Property

        ''' <summary>Rechte obere Ecke.</summary>
        Public ReadOnly Property LocationTop As TORTERIOPoint
            Get
                Return New TORTERIOPoint(pRight, pTop)
            End Get
        End Property

        ''' <summary>Die vier Ecken gegen den Uhrzeigersinn, beginnend links unten.</summary>
        Public Function ToPointArray() As TORTERIOPoint()
            ' Each call builds four new points from the current edges.
            Return New TORTERIOPoint() {New TORTERIOPoint(pLeft, pBottom), New TORTERIOPoint(pRight, pBottom),
                                        New TORTERIOPoint(pRight, pTop), New TORTERIOPoint(pLeft, pTop)}
        End Function

    End Class

End Namespace
