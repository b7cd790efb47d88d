' Holds a CAD point as X, Y and Z plus a rotation, with conversion to and from
' System.Drawing.PointF and equality by coordinates. Tag and TempDbl are scratch values marked
' NonSerialized, so serialization keeps only the coordinates and the rotation.
Namespace TORTERIO.TORTERIOGeometrics

    ''' <summary>
    ''' Punkt in CAD-Koordinaten (X, Y, Z) mit Drehwinkel. Basisklasse der Grafikobjekte (ISHGBase),
    ''' deshalb sind die Felder Protected und die Eigenschaften Overridable.
    ''' </summary>
    <Serializable()>
    Public Class TORTERIOPoint

        Protected pX As Double
        Protected pY As Double
        Protected pZ As Double
        Protected pRot As Double
        <NonSerialized()> Private pTag As Object
        <NonSerialized()> Private pTempDbl As Double

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Y, Z and the rotation default to 0, so New TORTERIOPoint(5) is (5, 0, 0) with no
        ''' rotation.
        ''' </summary>
        Public Sub New(ByVal x As Double, Optional ByVal y As Double = 0, Optional ByVal z As Double = 0, Optional ByVal rot As Double = 0)
            pX = x
            pY = y
            pZ = z
            pRot = rot
        End Sub

        Public Overridable Property X As Double
            Get
                Return pX
            End Get
            Set(value As Double)
                pX = value
            End Set
        End Property

        Public Overridable Property Y As Double
            Get
                Return pY
            End Get
            Set(value As Double)
                pY = value
            End Set
        End Property

        Public Overridable Property Z As Double
            Get
                Return pZ
            End Get
            Set(value As Double)
                pZ = value
            End Set
        End Property

        ''' <summary>Drehwinkel des Punktes (Einheit wie vom Aufrufer verwendet).</summary>
        Public Overridable Property Rotation As Double
            Get
                Return pRot
            End Get
            Set(value As Double)
                pRot = value
            End Set
        End Property

        ''' <summary>Beliebiges Zusatzobjekt, wird nicht gespeichert.</summary>
        <System.ComponentModel.Browsable(False)>
        Public Property Tag As Object
            Get
                Return pTag
            End Get
            Set(value As Object)
                pTag = value
            End Set
        End Property

        ''' <summary>Zwischenwert für Berechnungen (z.B. Winkel im Punkt-in-Polygon-Test), wird nicht gespeichert.</summary>
        <System.ComponentModel.Browsable(False)>
        Public Property TempDbl As Double
            Get
                Return pTempDbl
            End Get
            Set(value As Double)
                pTempDbl = value
            End Set
        End Property

        Public Shared Function FromPointF(ByVal pt As System.Drawing.PointF) As TORTERIOPoint
            ' The new point gets Z and rotation 0.
            Return New TORTERIOPoint(pt.X, pt.Y)
        End Function

        Public Function ToPointF() As System.Drawing.PointF
            ' Narrowing to Single loses precision for large or very fine coordinates.
            Return New System.Drawing.PointF(CSng(X), CSng(Y))
        End Function

        ''' <summary>Gleich, wenn X, Y und Z übereinstimmen.</summary>
        Public Shared Operator =(ByVal p1 As TORTERIOPoint, ByVal p2 As TORTERIOPoint) As Boolean
            ' Two Nothing values are equal, and one Nothing against a point is not; Rotation and
            ' Tag play no part, and coordinates must match exactly as doubles.
            If p1 Is Nothing OrElse p2 Is Nothing Then Return p1 Is p2
            Return p1.X = p2.X AndAlso p1.Y = p2.Y AndAlso p1.Z = p2.Z
        End Operator

        Public Shared Operator <>(ByVal p1 As TORTERIOPoint, ByVal p2 As TORTERIOPoint) As Boolean
            Return Not (p1 = p2)
        End Operator

    End Class

End Namespace
