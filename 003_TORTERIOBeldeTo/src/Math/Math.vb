' Provides 2D geometry helpers for TORTERIOPoint and PointF values: distances, angles, rotations,
' line intersections, point-in-polygon tests, area, extents and segment lists, all computed from X
' and Y. A small core supports most of the polygon tests. AngleFromXAxis feeds PointInArea and
' NormalDist, IntersectionVector feeds IntersectionWithArea and NormalDist, and CmpBE, CmpVal and
' CmpPoint supply the tolerance comparisons behind PointOnLine. Those comparisons read the
' module-wide Tol, which one PointOnLine overload swaps for the length of a single call and then
' restores. Higher-level checks such as AreaOverLapArea, LinesOnPoly, GetPntBewertung and
' GetPntBewertung3 run these helpers over each edge or vertex of the polygons they receive.
' Several routines report failure through their return value instead of an exception: -1 from
' CalcArea and NormalDist, and Nothing from IntersectionVector, LinesOnPoly and PolysIntPoly.
Namespace Math

    ''' <summary> Math functions </summary>
    Public Module Math


#Region "Constants"

        ''' <summary>
        ''' Equals the largest finite Double. It is the "nothing found yet" starting value for the
        ''' minimum searches in IntersectionWithArea and GetPntBewertung, and the initial minimum
        ''' corner in GetAreaExtents and Extends.
        ''' </summary>
        Private Const FarEnd As Double = 1.7976931348623157E+308
        ''' <summary>
        ''' In IntersectionVector, a first line whose X span is no larger than this is treated as
        ''' vertical and solved through its Y components instead, so the code never divides by a
        ''' near-zero X difference.
        ''' </summary>
        Private Const NearEnd As Double = 0.001
        Private Const MaxCenterAngle As Double = 0.8975979010256552

        ''' <summary>
        ''' Multiplying radians by this gives degrees, and InvRadiant below is its reciprocal; for
        ''' example π/2 × 180/π = 90.
        ''' </summary>
        Private Const Radiant As Double = 180.0# / System.Math.PI
        Private Const InvRadiant As Double = System.Math.PI / 180.0#

#End Region

#Region "Variables"

        ''' <summary>
        ''' Module-wide tolerance read by CmpBE, CmpVal and the two-argument CmpPoint, and therefore
        ''' by PointOnLine and everything built on it. The four-argument PointOnLine replaces it for
        ''' the duration of one call.
        ''' </summary>
        Private Tol As Double = 0.001

#End Region

#Region "Geometrical-Functions "

        ''' <summary> Bestimmung des Mittelpunktes zweier Punkte </summary>
        ''' <returns>Liefert den Mittelpunkt</returns>
        Public Function GetMidPoint(ByRef Pnt1 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, ByRef Pnt2 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint) As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
            ' Z is set to 0 rather than averaged, so the midpoint always lies in the X/Y plane;
            ' for example (0,0) and (4,2) give (2,1,0).
            Return New TORTERIO.TORTERIOGeometrics.TORTERIOPoint((Pnt1.X + Pnt2.X) / 2.0#, (Pnt1.Y + Pnt2.Y) / 2.0#, 0.0#)
        End Function

        ''' <summary> Berechnet einen Punkt der im angegebenen Winkel und Distanz orthogonal vom angegebenen Punkt ist </summary>
        ''' <param name="P1">Ankerpunkt</param>
        ''' <param name="PointRotation">Rotation der Distanz (Winkel); Senkrecht zur X-Achse = 0.5 * PI</param>
        ''' <param name="dist">Distanz von P1</param>
        ''' <returns>Punkt</returns>
        Public Function PointNormalDist(P1 As System.Drawing.PointF, PointRotation As Double, dist As Double) As System.Drawing.PointF
            ' Adding π/2 turns the direction PointRotation into its left-hand normal, so the
            ' result lies dist away from P1 at right angles to that direction; for example P1
            ' (0,0), rotation 0 and dist 2 give (0,2).
            Return New System.Drawing.PointF(P1.X + dist * System.Math.Cos(PointRotation + 0.5# * System.Math.PI), P1.Y + dist * System.Math.Sin(PointRotation + 0.5# * System.Math.PI))
        End Function

        ''' <summary> Berechnet einen Punkt der im angegebenen Winkel und Distanz orthogonal vom angegebenen Punkt ist </summary>
        ''' <param name="P1">Ankerpunkt</param>
        ''' <param name="PointRotation">Rotation der Distanz (Winkel); Senkrecht zur X-Achse = 0.5 * PI</param>
        ''' <param name="dist">Distanz von P1</param>
        ''' <returns>Punkt</returns>
        Public Function PointNormalDist(P1 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, PointRotation As Double, dist As Double) As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
            ' Same computation as the PointF overload, but each coordinate is narrowed to Single
            ' before the point is built, so the result carries only single precision.
            Return New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(CSng(P1.X + dist * System.Math.Cos(PointRotation + 0.5# * System.Math.PI)), CSng(P1.Y + dist * System.Math.Sin(PointRotation + 0.5# * System.Math.PI)))
        End Function

        ''' <summary> Bestimmt den Abstand zweier Punkte </summary>
        ''' <param name="P1">Punkt 1</param>
        ''' <param name="P2">Punkt 2</param>
        ''' <returns>Abstand</returns>
        Public Function GetDist2d(ByRef P1 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, ByRef P2 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint) As Double
            ' With Resume Next, any failure in the computation is skipped and the initial 0 stays
            ' as the result instead of an exception being raised.
            On Error Resume Next
            GetDist2d = 0.0#
            ' A Nothing point gives a distance of 0, which a caller cannot tell apart from two
            ' coinciding points.
            If P1 Is Nothing = False AndAlso P2 Is Nothing = False Then
                GetDist2d = System.Math.Sqrt((System.Math.Pow(P2.X - P1.X, 2.0#) + System.Math.Pow(P2.Y - P1.Y, 2.0#)))
            End If
            On Error GoTo 0
        End Function

        ''' <param name="P1">First point of the line</param>
        ''' <param name="P2">Second point of the line</param>
        ''' <returns>Length of the line</returns>
        Public Function GetDist2d_sincos(ByRef P1 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, ByRef P2 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint) As Double
            ' Under Resume Next a failing line is skipped; a Nothing point leaves tdx and tdy at
            ' 0, so the result is 0.
            On Error Resume Next
            GetDist2d_sincos = 0.0#
            Dim tdx As Double = P2.X - P1.X
            Dim tdy As Double = P2.Y - P1.Y
            ' Axis-parallel cases are handled directly because the general formula below would
            ' divide by zero when tdx is 0, or divide by sin(atan(0)) = 0 when tdy is 0.
            If tdx = 0.0# Then
                GetDist2d_sincos = System.Math.Abs(tdy)
            ElseIf tdy = 0.0# Then
                GetDist2d_sincos = System.Math.Abs(tdx)
            Else
                ' In a right triangle with legs tdx and tdy, sin(atan(tdy/tdx)) is tdy divided by
                ' the hypotenuse, so dividing tdy by it gives the length; for example tdx 3 and
                ' tdy 4 give sin(atan(4/3)) = 0.8 and 4 / 0.8 = 5.
                GetDist2d_sincos = System.Math.Abs(tdy / System.Math.Sin(System.Math.Atan((tdy / tdx))))
            End If
            On Error GoTo 0
        End Function

        ''' <param name="tVertizes">Vertices of a shape</param>
        ''' <returns>Area</returns>
        ''' <remarks>Returns a negative number declares an error</remarks>
        Public Function CalcArea(tVertizes As Collections.ArrayList) As Double
            Dim i As Integer
            ' An empty list gives 0. A single vertex also ends at 0, because the loop below does
            ' not run.
            If tVertizes.Count > 0 Then
                Dim Area1 As Double = 0.0#
                Dim tdx As Double
                Dim tdy As Double
                Dim tdy2 As Double
                ' Clearing first keeps an error left over from earlier code from turning a good
                ' result into -1 at the label below.
                Err.Clear()
                On Error GoTo Err_CalcArea
                ' Coordinates are taken relative to the first vertex (tx, ty). The Y offset
                ' cancels in each difference, and vertex 0 contributes nothing because its
                ' relative X is 0, so the loop can start at 1.
                Dim tx As Double = CType(tVertizes.Item(0), TORTERIO.TORTERIOGeometrics.TORTERIOPoint).X
                ' i is still 0 here, so this reads the Y of the first vertex.
                Dim ty As Double = CType(tVertizes.Item(i), TORTERIO.TORTERIOGeometrics.TORTERIOPoint).Y
                ' Shoelace sum: each vertex i from 1 on adds its relative X times (previous Y
                ' minus next Y), and the last vertex wraps to vertex 0 as its next. For the unit
                ' square (0,0),(1,0),(1,1),(0,1), i=1 adds 1×(0−1), i=2 adds 1×(0−1) and i=3 adds
                ' 0, for a total of −2.
                For i = 1 To tVertizes.Count - 1
                    If i = tVertizes.Count - 1 Then
                        tdx = CType(tVertizes.Item(i), TORTERIO.TORTERIOGeometrics.TORTERIOPoint).X - tx
                        tdy = CType(tVertizes.Item(i - 1), TORTERIO.TORTERIOGeometrics.TORTERIOPoint).Y - ty
                        tdy2 = CType(tVertizes.Item(0), TORTERIO.TORTERIOGeometrics.TORTERIOPoint).Y - ty
                    Else
                        tdx = CType(tVertizes.Item(i), TORTERIO.TORTERIOGeometrics.TORTERIOPoint).X - tx
                        tdy = CType(tVertizes.Item(i - 1), TORTERIO.TORTERIOGeometrics.TORTERIOPoint).Y - ty
                        tdy2 = CType(tVertizes.Item(i + 1), TORTERIO.TORTERIOGeometrics.TORTERIOPoint).Y - ty
                    End If
                    Area1 += tdx * (tdy - tdy2)
                Next i
                ' The sum is twice the signed area, with its sign set by the winding direction;
                ' Abs and the halving give 1 for the square above whichever way its vertices run.
                CalcArea = System.Math.Abs(Area1 / 2.0#)
' Normal flow also passes this label. Err.Number is then 0, so the computed area stands.
Err_CalcArea:
                If Err.Number <> 0 Then
                    Err.Clear()
                    ' Any failure inside, such as an element that is not a TORTERIOPoint, yields
                    ' -1 instead of an exception.
                    CalcArea = -1.0#
                End If
                On Error GoTo 0
            Else
                Return 0.0#
            End If
        End Function

        ''' <summary>Checks whether a point lies inside a polygon.</summary>
        ''' <param name="tPoint">Point</param>
        ''' <param name="tVertizes">Polygon</param>
        ''' <returns>1 if the point is inside the polygon, otherwise 0.</returns>
        Public Function PointInArea(ByVal tPoint As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, ByVal tVertizes() As TORTERIO.TORTERIOGeometrics.TORTERIOPoint) As Integer
            ' Sized again by the ReDim below. It holds the turn angle between consecutive vertices
            ' as seen from tPoint.
            Dim tWinkel() As Double = New Double(1) {}
            Dim Winkel1 As Double = 0.0#
            Dim i As Integer
            ReDim tWinkel(tVertizes.Length - 1)
            ' The direction of each vertex from tPoint is cached in that vertex's TempDbl, so this
            ' call overwrites the field on the caller's vertices. A vertex equal to tPoint gets 0.
            For i = 0 To tVertizes.Length - 1
                tVertizes(i).TempDbl = AngleFromXAxis(tPoint, tVertizes(i))
            Next i
            Dim tdw As Double
            For i = 0 To tVertizes.Length - 1
                ' The last vertex pairs with vertex 0, which closes the polygon without the array
                ' repeating its first point.
                If i = tVertizes.Length - 1 Then
                    tdw = tVertizes(0).TempDbl - tVertizes(i).TempDbl
                    tWinkel(i) = tdw
                Else
                    tWinkel(i) = tVertizes(i + 1).TempDbl - tVertizes(i).TempDbl
                End If
                ' Wrapping each difference into (−π, π] makes it the smaller turn from one vertex
                ' direction to the next, so a step across the 0/2π seam counts as a small step
                ' rather than nearly a full turn.
                If tWinkel(i) <= -System.Math.PI Then
                    tWinkel(i) += 2 * System.Math.PI
                End If
                If tWinkel(i) > System.Math.PI Then
                    tWinkel(i) -= 2 * System.Math.PI
                End If
                Winkel1 += tWinkel(i)
            Next i
            ' Dividing by π turns the total turn into a count of half turns. A point inside a
            ' simple polygon sees a full turn (±2); a point outside sees 0. For example, tPoint
            ' (0,0) with the square (1,1),(−1,1),(−1,−1),(1,−1) gives a step of π/2 at each
            ' vertex, a total of 2π and a ratio of 2.
            Winkel1 /= System.Math.PI
            ' A total near zero means outside. Any other total that is an even number of half
            ' turns (within 0.01, after rounding to 6 places) counts as inside, so a polygon wound
            ' twice around the point also gives 1.
            If System.Math.Abs(Winkel1) < 0.01 Then
                PointInArea = 0
            ElseIf (System.Math.Abs(System.Math.Round(Winkel1, 6))) Mod 2.0# < 0.01 Then
                PointInArea = 1
            Else
                PointInArea = 0
            End If
        End Function

        ''' <summary> Berechnet den Winkel 0...2pi einer Strecke von P1 zu P2 zur X-Achse </summary>
        Public Function AngleFromXAxis(p1 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, p2 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint) As Double
            ' Atan alone covers only (−π/2, π/2); the quadrant branches below shift it so the
            ' result lies in [0, 2π).
            Dim w3 As Double
            Dim w4 As Double
            Dim deltax As Double = p2.X - p1.X
            Dim deltay As Double = p2.Y - p1.Y
            If deltax <> 0.0# Then
                w4 = System.Math.Atan(deltay / deltax)
            End If
            ' Vertical and leftward horizontal directions are set directly. deltax > 0 with deltay
            ' = 0, and two coinciding points, match no branch and keep w3 at 0.
            If deltax = 0.0# And deltay > 0.0# Then
                w3 = 0.5 * System.Math.PI
            ElseIf deltax = 0.0# And deltay < 0.0# Then
                w3 = 1.5 * System.Math.PI
            ElseIf deltay = 0.0# And deltax < 0.0# Then
                w3 = System.Math.PI
            ElseIf deltax > 0.0# And deltay > 0.0# Then
                w3 = w4
            ElseIf deltax < 0.0# And deltay > 0.0# Then
                ' The second and third quadrants add π; for example a delta of (−1,−1) gives
                ' atan(1) = π/4 and a result of 5π/4.
                w3 = w4 + System.Math.PI
            ElseIf deltax < 0.0# And deltay < 0.0# Then
                w3 = w4 + System.Math.PI
            ElseIf deltax > 0.0# And deltay < 0.0# Then
                ' The fourth quadrant adds 2π to the negative atan; for example a delta of (1,−1)
                ' gives −π/4 + 2π = 7π/4.
                w3 = w4 + 2.0# * System.Math.PI
            End If
            Return w3
        End Function

        ''' <summary>
        ''' Same branch logic as AngleFromXAxis, for PointF input; the Single coordinates are
        ''' widened to Double when the deltas are formed.
        ''' </summary>
        Public Function AngleFromXAxisPointF(p1 As System.Drawing.PointF, p2 As System.Drawing.PointF) As Double
            Dim w3 As Double
            Dim w4 As Double
            Dim deltax As Double = p2.X - p1.X
            Dim deltay As Double = p2.Y - p1.Y
            If deltax <> 0.0# Then
                w4 = System.Math.Atan(deltay / deltax)
            End If
            If deltax = 0.0# And deltay > 0.0# Then
                w3 = 0.5 * System.Math.PI
            ElseIf deltax = 0.0# And deltay < 0.0# Then
                w3 = 1.5 * System.Math.PI
            ElseIf deltay = 0.0# And deltax < 0.0# Then
                w3 = System.Math.PI
            ElseIf deltax > 0.0# And deltay > 0.0# Then
                w3 = w4
            ElseIf deltax < 0.0# And deltay > 0.0# Then
                w3 = w4 + System.Math.PI
            ElseIf deltax < 0.0# And deltay < 0.0# Then
                w3 = w4 + System.Math.PI
            ElseIf deltax > 0.0# And deltay < 0.0# Then
                w3 = w4 + 2.0# * System.Math.PI
            End If
            Return w3
        End Function

        ''' <summary>Calculates the intersection point between two lines.</summary>
        ''' <param name="g11">First point of the first line.</param>
        ''' <param name="g12">Second point of the first line.</param>
        ''' <param name="g21">First point of the second line.</param>
        ''' <param name="g22">Second point of the second line.</param>
        ''' <param name="Ext1">Only the real line-ends will be evaluated entered Ext1 = False.</param>
        ''' <param name="Ext2">Only the real line-ends will be evaluated entered Ext2 = False.</param>
        ''' <returns>Intersection point of the two lines.</returns>
        Public Function IntersectionVector(g11 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, g12 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, g21 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, g22 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, _
                                           Optional ByVal Ext1 As Boolean = True, Optional ByVal Ext2 As Boolean = False, Optional GetEndpoints As Boolean = True) As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
            ' Solves g11 + y·(g12−g11) = g21 + x·(g22−g21). Here y is the position along the first
            ' line and x the position along the second, each 0 at that line's first point and 1 at
            ' its second.
            Dim S As TORTERIO.TORTERIOGeometrics.TORTERIOPoint = Nothing
            Dim x, y, v, w As Double
            Dim sp1, sp2 As Boolean
            ' The main case uses the first line's X span as divisor. For example, g11 (0,0), g12
            ' (2,0), g21 (1,−1) and g22 (1,1) give v = 2, x = (0+1+0)/2 = 0.5 and y = 1/2 + 0 =
            ' 0.5, so the point is (1,0).
            If System.Math.Abs(g12.X - g11.X) > NearEnd Then
                v = (g22.Y - g21.Y) - (g12.Y - g11.Y) * ((g22.X - g21.X) / (g12.X - g11.X))
                ' v = 0 means the lines are parallel in this form, so the Y-based solution below
                ' is tried instead.
                If v <> 0.0# Then
                    x = (g11.Y - g21.Y + (g12.Y - g11.Y) * ((g21.X - g11.X) / (g12.X - g11.X))) / v
                    y = (g21.X - g11.X) / (g12.X - g11.X) + (g22.X - g21.X) * x / (g12.X - g11.X)
                Else
                    sp1 = True
                End If
            Else
                sp1 = True
            End If
            ' sp1 marks a first line that is near vertical or parallel, and the same equations are
            ' then solved with its Y span as divisor. sp2 marks that neither form gave a solution,
            ' and the function then returns Nothing.
            If sp1 AndAlso g12.Y - g11.Y <> 0.0# Then
                v = g22.X - g21.X - (g12.X - g11.X) * ((g22.Y - g21.Y) / (g12.Y - g11.Y))
                If v <> 0.0# Then
                    x = (g11.X - g21.X + (g12.X - g11.X) * ((g21.Y - g11.Y) / (g12.Y - g11.Y))) / v
                    y = (g21.Y - g11.Y) / (g12.Y - g11.Y) + (g22.Y - g21.Y) * x / (g12.Y - g11.Y)
                Else
                    sp2 = True
                End If
            ElseIf sp1 AndAlso g12.Y - g11.Y = 0.0# Then
                sp2 = True
            End If
            ' Ext1 = False limits the result to the first segment and Ext2 = False to the second,
            ' each with a margin of 0.0001 on the parameter; True lets that line extend without
            ' limit.
            If y >= -0.0001 AndAlso y <= 1.0001 OrElse Ext1 Then
                If x >= -0.0001 AndAlso x <= 1.0001 OrElse Ext2 Then
                    If sp2 = False Then
                        ' The point is built from the first line using its parameter y.
                        w = g11.X + (g12.X - g11.X) * y
                        v = g11.Y + (g12.Y - g11.Y) * y
                        S = New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(w, v, 0.0#)
                    End If
                End If
            End If
            If S Is Nothing = False Then S = New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(S.X, S.Y, S.Z, S.Rotation)
            Return S
        End Function

        ''' <summary>Calculates the intersections of a line with a surrounding area.</summary>
        ''' <param name="tLine">Start and end point of the line.</param>
        ''' <param name="Area">Vertices of the area.</param>
        ''' <returns>Intersection point, if the line intersects with the area otherwise nothing (null).</returns>
        Public Function IntersectionWithArea(ByVal tLine() As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, ByVal Area() As TORTERIO.TORTERIOGeometrics.TORTERIOPoint) As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
            Dim Abst As Double = FarEnd
            Dim Ret As TORTERIO.TORTERIOGeometrics.TORTERIOPoint = Nothing
            Dim i As Integer
            Dim tPnt As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
            Dim tDist As Double
            For i = 0 To Area.Length - 1
                ' Each edge of Area, with the last vertex joined back to the first, is intersected
                ' with the segment tLine(0)–tLine(1), and neither line is extended.
                tPnt = IntersectionVector(tLine(0), tLine(1), Area(i), Area(((i + 1) Mod Area.Length)), False, False, False)
                ' Hits within Tol of either end of tLine are ignored, so a segment that starts or
                ' ends on the outline does not report that touching point.
                If tPnt Is Nothing = False AndAlso CmpPoint(tPnt, tLine(0)) = False AndAlso CmpPoint(tPnt, tLine(1)) = False Then
                    tDist = GetDist2d(tLine(0), tPnt)
                    ' Only the hit nearest tLine(0) is kept; when no hit qualifies, the result
                    ' stays Nothing.
                    If tDist < Abst Then
                        Abst = tDist
                        Ret = tPnt
                    End If
                End If
            Next i
            Return Ret
        End Function

        ''' <summary> Returns the intersection of an area with an area </summary>
        Function IntersectionAreaWithArea(areaOne As TORTERIO.TORTERIOGeometrics.TORTERIOPoint(), areaTwo As TORTERIO.TORTERIOGeometrics.TORTERIOPoint()) As List(Of TORTERIO.TORTERIOGeometrics.TORTERIOPoint)
            Dim temp As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
            Dim res As New List(Of TORTERIO.TORTERIOGeometrics.TORTERIOPoint)
            For i As Integer = 0 To areaOne.Length - 1
                ' Each edge of areaOne, closed back to its first vertex, adds at most one point:
                ' its crossing with areaTwo's outline nearest the edge's start. An edge that
                ' crosses areaTwo twice therefore contributes only one point.
                Dim s As TORTERIO.TORTERIOGeometrics.TORTERIOPoint() = New TORTERIOGeometrics.TORTERIOPoint(1) {}
                s(0) = areaOne(i)
                If i = areaOne.Length - 1 Then
                    s(1) = areaOne(0)
                Else
                    s(1) = areaOne(i + 1)
                End If
                temp = IntersectionWithArea(s, areaTwo)
                If temp Is Nothing = False Then res.Add(temp)
            Next
            Return res
        End Function

#Region "Georeferencing"

        ''' <summary> Returns an point evaluate number </summary>
        ''' <param name="tVerts">Vertices of a shape</param>
        ''' <param name="tPnt">Point</param>
        Public Function GetPntBewertung(tPnt As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, tVerts() As TORTERIO.TORTERIOGeometrics.TORTERIOPoint) As Double
            ' The result is the shortest distance from tPnt to the outline. For each vertex it
            ' takes the smaller of the distance to that vertex and the perpendicular distance to
            ' the edge starting there, when the foot of that perpendicular lies on the edge. An
            ' empty vertex array returns FarEnd.
            Dim tDist As Double = FarEnd
            For i As Int32 = 0 To tVerts.Length - 1
                Dim dist1 As Double = GetDist2d(tPnt, tVerts(i))
                Dim ResPnt As New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(0.0#, 0.0#, 0.0#)
                ' NormalDist replaces ResPnt through ByRef. When the foot is off the segment it
                ' sets ResPnt to Nothing and returns −1, so the check below keeps −1 out of the
                ' minimum. For example, the square (0,0),(4,0),(4,4),(0,4) with point (1,1) gives
                ' 1.
                Dim tDist2 As Double = NormalDist(tVerts(i), tVerts((i + 1) Mod tVerts.Length), tPnt, ResPnt)
                If ResPnt Is Nothing = False AndAlso PointOnLine(tVerts(i), tVerts((i + 1) Mod tVerts.Length), ResPnt) = True Then
                    If tDist2 < dist1 Then dist1 = tDist2
                End If
                If dist1 < tDist Then tDist = dist1
            Next
            Return tDist
        End Function

        ''' <summary> Returns an index to show if a pt is the center of the shape </summary>
        ''' <param name="tVerts">Vertices of a shape</param>
        ''' <param name="tPnt">Point</param>
        Public Function GetPntBewertung3(tPnt As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, tVerts() As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, tAngCount As Int32) As Int32
            Dim i, l As Int32
            Dim tDist, tWink, ss As Double
            ' The ray half-length is three times the diagonal of the vertex bounding box. Any
            ' point inside that box is at most one diagonal from each vertex, so its rays reach
            ' past the whole outline.
            Dim arr() As Double = GetAreaExtents(tVerts)
            Dim pnt1 As New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(arr(0), arr(1), 0.0#)
            Dim pnt2 As New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(arr(2), arr(3), 0.0#)
            tDist = GetDist2d(pnt1, pnt2) * 3.0#
            ' An odd count is rounded up to an even one so the angles split the full circle
            ' evenly; for example 3 becomes 4, giving steps of π/2.
            If tAngCount Mod 2 <> 0 Then tAngCount += 1
            tWink = 2 * System.Math.PI / tAngCount
            Dim sp1(2), sp2(2) As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
            ' p1 and p2 lie opposite each other on a horizontal line through tPnt and are computed
            ' only once, so reusing tDist below as a chord length does not change the rays.
            Dim p1 As New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(tPnt.X + tDist, tPnt.Y, tPnt.Z)
            Dim p2 As New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(tPnt.X - tDist, tPnt.Y, tPnt.Z)
            l = 0
            Dim n1, n2 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
            ' i runs from 0 to tAngCount/2 inclusive, so with 4 the lines at 0, π/2 and π are
            ' tested; 0 and π give the same line with its ends swapped.
            For i = 0 To CType(tAngCount / 2.0#, Int32)
                n1 = RotateVector(tPnt, p1, i * tWink)
                n2 = RotateVector(tPnt, p2, i * tWink)
                sp1(0) = tPnt
                sp1(1) = n1
                sp2(0) = tPnt
                sp2(1) = n2
                ' Each half-ray finds its nearest outline crossing from tPnt, and both crossings
                ' must exist for the line to count.
                n1 = IntersectionWithArea(sp1, tVerts)
                n2 = IntersectionWithArea(sp2, tVerts)
                If n1 Is Nothing = False AndAlso n2 Is Nothing = False Then
                    tDist = GetDist2d(n2, n1)
                    ss = GetDist2d(tPnt, n2)
                    ' The line counts when tPnt lies between 40% and 60% of the way along the
                    ' chord between the two crossings, that is, near the chord's middle. The
                    ' result is the number of tested lines that pass, from 0 to tAngCount/2 + 1.
                    If ss > tDist * 0.4 AndAlso ss < tDist * 0.6 Then
                        l += 1
                    End If
                End If
            Next
            Return l
        End Function

        ''' <summary> Berechnet den Normalabstand eines Punktes zu einer Strecke </summary>
        ''' <param name="gp1">Erster Streckenpunkt</param>
        ''' <param name="gp2">Zweiter Streckenpunkt</param>
        ''' <param name="Pnt">Liegender Punkt</param>
        ''' <param name="vPoint">Auf der Strecke liegender Normalpunkt</param>
        Public Function NormalDist(ByRef gp1 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, ByRef gp2 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, ByRef Pnt As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, ByRef vPoint As TORTERIO.TORTERIOGeometrics.TORTERIOPoint) As Double
            Dim s As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
            ' s lies one unit from Pnt at right angles to the segment direction, so Pnt–s is the
            ' perpendicular through Pnt.
            Dim a As Double = AngleFromXAxis(gp1, gp2)
            s = PointNormalDist(Pnt, a, 1.0#)
            ' The perpendicular is extended (Ext1) but the segment is not (Ext2), so a foot beyond
            ' either end gives Nothing. For example, gp1 (0,0), gp2 (4,0) and Pnt (1,3) give a =
            ' 0, s ≈ (1,4), a foot at (1,0) and a distance of 3.
            vPoint = IntersectionVector(Pnt, s, gp1, gp2, True, False, False)
            If vPoint Is Nothing = False Then
                ' A second check against the segment using Tol. When the foot is rejected, vPoint
                ' is cleared and −1 returned, so callers may test either one.
                If PointOnLine(gp1, gp2, vPoint) = True Then
                    NormalDist = GetDist2d(Pnt, vPoint)
                Else
                    vPoint = Nothing
                    NormalDist = -1.0#
                End If
            Else
                NormalDist = -1.0#
            End If
        End Function

        ''' <summary> Überprüft, ob ein Punkt auf einer vorgegeben Strecke liegt </summary>
        ''' <param name="g1">Erster Streckenpunkt</param>
        ''' <param name="g2">Zweiter Streckenpunkt</param>
        ''' <param name="Pnt">Zu testender Punkt</param>
        ''' <param name="Tolerance">Toleranzbereich</param>
        Public Function PointOnLine(g1 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, g2 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, Pnt As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, Tolerance As Double) As Boolean
            ' Tol is module state, so the given tolerance is swapped in for the nested call and
            ' restored afterwards even when that call throws. An exception leaves the result at
            ' its default, False.
            Dim t As Double = Tol
            Tol = Tolerance
            Try
                PointOnLine = PointOnLine(g1, g2, Pnt)
            Catch ex As Exception

            End Try
            Tol = t
        End Function

        ''' <summary> Überprüft, ob ein Punkt auf einer vorgegeben Strecke liegt </summary>
        ''' <param name="g1">Erster Streckenpunkt</param>
        ''' <param name="g2">Zweiter Streckenpunkt</param>
        ''' <param name="Pnt">Zu testender Punkt</param>
        Public Function PointOnLine(g1 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, g2 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, Pnt As TORTERIO.TORTERIOGeometrics.TORTERIOPoint) As Boolean
            ' First a bounding-box test using Tol: the point must lie between the segment ends in
            ' both X and Y.
            If CmpBE(g1.X, g2.X, Pnt.X) AndAlso CmpBE(g1.Y, g2.Y, Pnt.Y) Then
                ' These are the slopes from g1 to g2 and from g1 to Pnt. A vertical segment gives
                ' an infinite slope, and Pnt equal to g1 gives 0/0 = NaN, which matches no
                ' comparison. For example, g1 (0,0), g2 (2,2) and Pnt (1,1) give two slopes of 1,
                ' so the result is True.
                Dim a As Double = ((g2.Y - g1.Y) / (g2.X - g1.X))
                Dim b As Double = ((Pnt.Y - g1.Y) / (Pnt.X - g1.X))
                ' Two infinite slopes count as equal whatever their signs, which accepts points on
                ' a vertical segment.
                If CmpVal(a, b) = True OrElse (Double.IsInfinity(a) AndAlso Double.IsInfinity(b)) Then
                    PointOnLine = True
                ElseIf CmpVal(g1.X, g2.X) AndAlso CmpVal(Pnt.X, g2.X) AndAlso CmpBE(g1.Y, g2.Y, Pnt.Y) Then
                    Return True
                ElseIf CmpVal(g1.Y, g2.Y) AndAlso CmpVal(Pnt.Y, g2.Y) AndAlso CmpBE(g1.X, g2.X, Pnt.X) Then
                    Return True
                Else
                    Return CmpPoint(g1, Pnt) OrElse CmpPoint(g2, Pnt)
                End If
            Else
                Return False
            End If
        End Function

        ''' <summary> Vergleicht einen Zwischenwert </summary>
        ''' <param name="Val1">Vergleichswert 1 </param>
        ''' <param name="Val2">Vergleichswert 2 </param>
        ''' <param name="CheckVal">Zwischenwert </param>
        Public Function CmpBE(Val1 As Double, Val2 As Double, CheckVal As Double) As Boolean
            ' An inclusive between-test, widened by Tol at both ends, that does not depend on
            ' which bound is larger. For example, with bounds 0 and 2 and Tol 0.001, 2.0005 passes
            ' and 2.001 fails.
            If Val1 < Val2 Then
                If CheckVal > Val1 - Tol AndAlso CheckVal < Val2 + Tol Then
                    Return True
                Else
                    Return False
                End If
            Else
                If CheckVal < Val1 + Tol AndAlso CheckVal > Val2 - Tol Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Function

        ''' <summary> Überprüft, ob eine Zahl im Toleranzbereich eine andere beinhaltet </summary>
        ''' <param name="Val1">Erster zu vergleichender Wert</param>
        ''' <param name="Val2">Zweiter zu vergleichender Wert</param>
        Public Function CmpVal(Val1 As Double, Val2 As Double) As Boolean
            ' True when the values differ by less than Tol; a difference of exactly Tol fails.
            If Val1 > Val2 - Tol AndAlso Val1 < Val2 + Tol Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary> Überprüft, ob zwei Punkte innerhalb der Toleranz gleich sind </summary>
        ''' <param name="Pnt1">Erster Punkt</param>
        ''' <param name="Pnt2">Zweiter Punkt</param>
        Public Function CmpPoint(Pnt1 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, Pnt2 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint) As Boolean
            ' Uses the module Tol, so it follows any temporary change made by the four-argument
            ' PointOnLine.
            CmpPoint = CmpPoint(Pnt1, Pnt2, Tol)
        End Function

        ''' <summary> Überprüft, ob zwei Punkte innerhalb der Toleranz gleich sind </summary>
        ''' <param name="Pnt1">Erster Punkt</param>
        ''' <param name="Pnt2">Zweiter Punkt</param>
        ''' <param name="tol">Toleranzbereich</param>
        Public Function CmpPoint(Pnt1 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, Pnt2 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, tol As Double) As Boolean
            ' A square tolerance box with its edges included. Each axis is compared on its own, so
            ' points that differ by tol in both X and Y still match, although they are about
            ' 1.41·tol apart.
            If Pnt1.X - tol <= Pnt2.X AndAlso Pnt1.X + tol >= Pnt2.X AndAlso _
                Pnt1.Y - tol <= Pnt2.Y AndAlso Pnt1.Y + tol >= Pnt2.Y Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns a five-element array with minimum X, minimum Y, maximum X and maximum Y in slots
        ''' 0–3; slot 4 always stays 0. Nothing or fewer than two vertices leave every slot at 0.
        ''' </summary>
        Public Function GetAreaExtents(ByRef Vertizes() As TORTERIO.TORTERIOGeometrics.TORTERIOPoint) As Double()
            Dim MinPt As New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(FarEnd, FarEnd, 0.0#)
            Dim MaxPt As New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(Double.MinValue, Double.MinValue, 0.0#)
            Dim Ext(4) As Double

            If Vertizes Is Nothing = False AndAlso Vertizes.Length > 1 Then
                For Each iv As TORTERIO.TORTERIOGeometrics.TORTERIOPoint In Vertizes
                    If iv.X < MinPt.X Then MinPt.X = iv.X
                    If iv.Y < MinPt.Y Then MinPt.Y = iv.Y
                    If iv.X > MaxPt.X Then MaxPt.X = iv.X
                    If iv.Y > MaxPt.Y Then MaxPt.Y = iv.Y
                Next
                Ext.SetValue(MinPt.X, 0)
                Ext.SetValue(MinPt.Y, 1)
                Ext.SetValue(MaxPt.X, 2)
                Ext.SetValue(MaxPt.Y, 3)
            End If

            Return Ext
        End Function

        ''' <summary>Rotates an 2D vector</summary>
        ''' <param name="FixPoint">Rotation center point</param>
        ''' <param name="Varpoint">Point to rotate</param>
        ''' <param name="Angle">Angle in radiant</param>
        ''' <returns>A rotated point</returns>
        Public Function RotateVector(FixPoint As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, Varpoint As TORTERIO.TORTERIOGeometrics.TORTERIOPoint, Angle As Double) As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
            ' Works on the offset from FixPoint: it rotates that offset counter-clockwise (with Y
            ' up) by Angle and then adds FixPoint back. For example, (2,1) rotated about (1,1) by
            ' π/2 has offset (1,0), which becomes (0,1), giving (1,2). The result's Z is 0.
            Dim NewPoint As New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(Varpoint.X - FixPoint.X, Varpoint.Y - FixPoint.Y, 0.0#)
            Dim PntX As Double
            Dim PntY As Double
            Try
                PntX = NewPoint.X
                PntY = NewPoint.Y
                NewPoint.X = PntX * System.Math.Cos(Angle) - PntY * System.Math.Sin(Angle)
                NewPoint.Y = PntX * System.Math.Sin(Angle) + PntY * System.Math.Cos(Angle)
                NewPoint.X += FixPoint.X
                NewPoint.Y += FixPoint.Y
            Catch ex As Exception

            End Try
            Return NewPoint
        End Function

        ''' <summary>Rotates an 2D vector</summary>
        ''' <param name="FixPoint">Rotation center point</param>
        ''' <param name="Varpoint">Point to rotate</param>
        ''' <param name="Angle">Angle in radiant</param>
        ''' <returns>A rotated point</returns>
        Public Function RotateVector(FixPoint As System.Drawing.PointF, Varpoint As System.Drawing.PointF, Angle As Double) As System.Drawing.PointF
            ' Same rotation as the TORTERIOPoint overload, with each coordinate narrowed to Single
            ' after the Double computation.
            Dim NewPoint As New System.Drawing.PointF(Varpoint.X - FixPoint.X, Varpoint.Y - FixPoint.Y)
            Dim PntX As Double
            Dim PntY As Double
            Try
                PntX = NewPoint.X
                PntY = NewPoint.Y
                NewPoint.X = CSng(PntX * System.Math.Cos(Angle) - PntY * System.Math.Sin(Angle))
                NewPoint.Y = CSng(PntX * System.Math.Sin(Angle) + PntY * System.Math.Cos(Angle))
                NewPoint.X += FixPoint.X
                NewPoint.Y += FixPoint.Y
            Catch ex As Exception

            End Try
            Return NewPoint
        End Function

        ''' <summary>
        ''' Rotates in place: the caller's array elements are replaced, and the same array is
        ''' returned.
        ''' </summary>
        Public Function RotatePoints(fixPoint As System.Drawing.PointF, points As System.Drawing.PointF(), angleRad As Double) As System.Drawing.PointF()
            For i As Integer = 0 To points.Length - 1
                points(i) = RotateVector(fixPoint, points(i), angleRad)
            Next
            Return points
        End Function


        ''' <summary> Checks if a point lies on the outline of an area </summary>
        Public Function PointOnArea(Area As TORTERIO.TORTERIOGeometrics.TORTERIOPoint(), pnt As TORTERIO.TORTERIOGeometrics.TORTERIOPoint) As Boolean
            Dim res As Boolean = False
            ' Only consecutive vertex pairs are tested, so the edge from the last vertex back to
            ' the first counts only when the array repeats its first vertex at the end.
            For i As Integer = 0 To Area.Length - 2
                If Math.PointOnLine(Area(i), Area(i + 1), pnt) = True Then
                    Return True
                End If
            Next
            Return res
        End Function


        ''' <summary> Checks if a line of a polygon is on another polygon </summary>
        ''' <param name="Area">The polygin tobe checked</param>
        ''' <param name="p1">The 1. (begin)point of the line</param>
        ''' <param name="p2">The 2. (end)point of the line</param>
        Public Function LineOnArea(Area As TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGPolyLine, p1 As TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGPoint, p2 As TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGPoint) As Boolean
            Dim RetVal As Boolean = False
            ' The segment matches when p1 equals a vertex within Tol and p2 equals one of that
            ' vertex's neighbours. AndAlso binds tighter than OrElse, so the test reads (i > 0 and
            ' previous) or next. p1 is never compared with the last vertex, and there is no wrap
            ' from the last vertex to the first.
            For i As Integer = 0 To Area.Points.Length - 2
                If CmpPoint(p1, Area.Points(i)) = True Then
                    If i > 0 AndAlso CmpPoint(p2, Area.Points(i - 1)) = True OrElse CmpPoint(p2, Area.Points(i + 1)) = True Then
                        Return True
                    End If
                End If
            Next
            Return RetVal
        End Function

        ''' <summary> Checks if an area overlaps another area </summary>
        ''' <param name="Area1">The area to be checked</param>
        ''' <param name="Area2">The clipped area</param>
        Public Function AreaOverLapArea(Area1 As TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGPolyLine, Area2 As TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGPolyLine) As Boolean
            Return AreaOverLapArea(Area1.Points, Area2.Points)
        End Function

        ''' <summary> Checks if an area overlaps another area </summary>
        ''' <param name="Area1">The area to be checked</param>
        ''' <param name="Area2">The clipped area</param>
        Public Function AreaOverLapArea(Area1 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint(), Area2 As TORTERIO.TORTERIOGeometrics.TORTERIOPoint()) As Boolean
            Dim RetVal As Boolean = False
            ' The polygons overlap when a vertex or an edge midpoint of either one lies inside the
            ' other; midpoints help when edges cross with no vertex inside. PointInArea writes
            ' TempDbl on the vertices it is given.
            For i As Integer = 0 To Area1.Length - 2
                If PointInArea(Area1(i), Area2) <> 0 OrElse PointInArea(GetMidPoint(Area1(i), Area1(i + 1)), Area2) <> 0 Then
                    Return True
                End If
            Next
            ' The loop stops one vertex short for the midpoints, so the final vertex is tested on
            ' its own here; an empty array fails on this index.
            If PointInArea(Area1(Area1.Length - 1), Area2) <> 0 Then
                Return True
            End If
            For i As Integer = 0 To Area2.Length - 2
                If PointInArea(Area2(i), Area1) <> 0 OrElse PointInArea(GetMidPoint(Area2(i), Area2(i + 1)), Area1) <> 0 Then
                    Return True
                End If
            Next
            If PointInArea(Area2(Area2.Length - 1), Area1) <> 0 Then
                Return True
            Else
                ' Finally, touching counts as overlap: a vertex of Area1 lying on Area2's outline
                ' also returns True.
                For Each pnt As TORTERIO.TORTERIOGeometrics.TORTERIOPoint In Area1
                    If Math.PointOnArea(Area2, pnt) = True Then
                        Return True
                    End If
                Next
            End If
            Return RetVal
        End Function

        ''' <summary> Checks which lines of a list are confined or partiating to a polygon </summary>
        ''' <param name="tPoly">The area to be checked</param>
        ''' <param name="tLines">The lines</param>
        Public Function LinesOnPoly(tPoly As TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGPolyLine, tLines As List(Of TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGPolyLine)) As List(Of TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGPolyLine)
            Dim res As List(Of TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGPolyLine)
            Try
                res = New List(Of TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGPolyLine)()
                For Each line In tLines
                    For i As Integer = 0 To line.Points.Length - 2
                        ' Each segment of each line that runs along an edge of tPoly, with both
                        ' ends matched within Tol in either direction, becomes a new polyline
                        ' whose first constructor argument is a fresh GUID string.
                        If Math.LineOnArea(tPoly, line.Points(i), line.Points(i + 1)) = True Then
                            Dim pnts(2) As TORTERIO.TORTERIOGeometrics.TORTERIOPoint
                            pnts(0) = line.Points(i)
                            pnts(1) = line.Points(i + 1)
                            res.Add(New TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGPolyLine(Guid.NewGuid.ToString, pnts, False))
                        End If
                    Next
                Next
            Catch ex As Exception
                ' Any exception discards the partial list and returns Nothing instead.
                res = Nothing
            End Try

            Return res

        End Function

        ''' <summary> Checks which of the polygons overlap a polygon </summary>
        ''' <param name="tPoly">The area to be checked</param>
        ''' <param name="tPolys">List of polygones</param>
        ''' <returns>Liste der überlappeneden Polygone</returns>
        Public Function PolysIntPoly(tPoly As TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGPolyLine, tPolys As List(Of TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGPolyLine)) As List(Of TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGPolyLine)
            Dim res As List(Of TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGPolyLine)
            Try
                res = New List(Of TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGPolyLine)()
                For Each line In tPolys
                    ' Each candidate is passed as Area1 and tPoly as Area2, so a candidate vertex
                    ' touching tPoly's outline also counts as overlap.
                    If Math.AreaOverLapArea(line, tPoly) = True Then
                        res.Add(line)
                    End If
                Next
            Catch ex As Exception
                ' Any exception discards the partial list and returns Nothing instead.
                res = Nothing
            End Try

            Return res
        End Function

#End Region

#End Region

#Region "Proportion-Functions "

        ''' <summary> Converts radiants to degree </summary>
        ''' <param name="rad">Radiants</param>
        ''' <returns>Degree</returns>
        Public Function RadToDegree(rad As Double) As Double
            Return rad * Radiant
        End Function

        ''' <summary> Converts degree to radiants </summary>
        ''' <param name="degree">Degree</param>
        ''' <returns>Radiants</returns>
        Public Function DegreeToRad(degree As Double) As Double
            ' For example, 180 × π/180 = π.
            Return degree * InvRadiant
        End Function

#End Region

#Region "Line-Segment-Funktions "

        ''' <summary> Sorts the points of a rectangle: the left points first, each pair with the greater Y value first </summary>
        Public Function SortRectanglePoints(Points As TORTERIO.TORTERIOGeometrics.TORTERIOPoint()) As List(Of TORTERIO.TORTERIOGeometrics.TORTERIOPoint)
            Dim res As List(Of TORTERIO.TORTERIOGeometrics.TORTERIOPoint)
            res = New List(Of TORTERIO.TORTERIOGeometrics.TORTERIOPoint)
            ' Coordinates are rounded to 4 places on the caller's own points, so nearly equal X
            ' values compare as equal when the points are placed below.
            For Each pnt In Points
                pnt.X = System.Math.Round(pnt.X, 4)
                pnt.Y = System.Math.Round(pnt.Y, 4)
            Next

            ' A point whose X is not greater than that of the current first point goes to the
            ' front; all others go to the back. For the four corners of an axis-aligned rectangle,
            ' this always leaves the two left corners in slots 0 and 1.
            For Each pnt In Points
                If res.Count = 0 Then
                    res.Add(pnt)
                ElseIf pnt.X <= res(0).X Then
                    res.Insert(0, pnt)
                Else
                    res.Add(pnt)
                End If
            Next

            ' Each pair is then ordered by descending Y, giving left-top, left-bottom, right-top
            ' and right-bottom. For example, the input (1,0),(0,0),(0,1),(1,1) becomes
            ' (0,1),(0,0),(1,1),(1,0). Fewer than four points make these index reads fail.
            If res(0).Y < res(1).Y Then
                Dim n As TORTERIO.TORTERIOGeometrics.TORTERIOPoint = res(1)
                res(1) = res(0)
                res(0) = n
            End If

            If res(2).Y < res(3).Y Then
                Dim n As TORTERIO.TORTERIOGeometrics.TORTERIOPoint = res(2)
                res(2) = res(3)
                res(3) = n
            End If
            Return res
        End Function

        Public Function GetSegmentPoints(points As TORTERIO.TORTERIOGeometrics.TORTERIOPoint(), isClosed As Boolean) As List(Of Tuple(Of TORTERIO.TORTERIOGeometrics.TORTERIOPoint, TORTERIO.TORTERIOGeometrics.TORTERIOPoint))
            Dim res As New List(Of Tuple(Of TORTERIOGeometrics.TORTERIOPoint, TORTERIOGeometrics.TORTERIOPoint))

            ' Pairs each point with the next one, and pairs the last point with the first only
            ' when isClosed. Three points give two pairs when open and three when closed. A single
            ' point with isClosed gives one pair of that point with itself, and Nothing or an
            ' empty array gives an empty list.
            If points Is Nothing = False AndAlso points.Length > 0 Then
                For i As Integer = 0 To points.Length - 1
                    Dim p1 As TORTERIOGeometrics.TORTERIOPoint = points(i)
                    Dim p2 As TORTERIOGeometrics.TORTERIOPoint = Nothing
                    If i = points.Length - 1 AndAlso isClosed = True Then
                        p2 = points(0)
                    ElseIf i < points.Length - 1 Then
                        p2 = points(i + 1)
                    End If
                    If p2 Is Nothing = False Then
                        res.Add(New Tuple(Of TORTERIOGeometrics.TORTERIOPoint, TORTERIOGeometrics.TORTERIOPoint)(p1, p2))
                    End If
                Next
            End If

            Return res
        End Function


        ''' <summary>
        ''' Follows the same pairing rules as GetSegmentPoints but produces TORTERIOSegment objects
        ''' instead of tuples.
        ''' </summary>
        Public Function GetSegments(points As TORTERIO.TORTERIOGeometrics.TORTERIOPoint(), isClosed As Boolean) As List(Of TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGPolyLine.TORTERIOSegment)
            Dim res As New List(Of TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGPolyLine.TORTERIOSegment)

            If points Is Nothing = False AndAlso points.Length > 0 Then
                For i As Integer = 0 To points.Length - 1
                    Dim p1 As TORTERIOGeometrics.TORTERIOPoint = points(i)
                    Dim p2 As TORTERIOGeometrics.TORTERIOPoint = Nothing
                    If i = points.Length - 1 AndAlso isClosed = True Then
                        p2 = points(0)
                    ElseIf i < points.Length - 1 Then
                        p2 = points(i + 1)
                    End If
                    If p2 Is Nothing = False Then
                        res.Add(New TORTERIO.BeldeTo.TORTERIOGraphObjects.ISHGPolyLine.TORTERIOSegment(p1, p2))
                    End If
                Next
            End If

            Return res
        End Function

        ''' <summary>
        ''' Returns the bounding box as two points, the minimum corner first and the maximum second.
        ''' An empty array returns FarEnd and Double.MinValue unchanged, and unlike GetAreaExtents a
        ''' single point is accepted.
        ''' </summary>
        Public Function Extends(points As TORTERIO.TORTERIOGeometrics.TORTERIOPoint()) As TORTERIO.TORTERIOGeometrics.TORTERIOPoint()
            Dim min As New TORTERIOGeometrics.TORTERIOPoint(FarEnd, FarEnd)
            Dim max As New TORTERIOGeometrics.TORTERIOPoint(Double.MinValue, Double.MinValue)

            For Each pnt In points
                If pnt.X < min.X Then
                    min.X = pnt.X
                End If
                If pnt.Y < min.Y Then
                    min.Y = pnt.Y
                End If
                If pnt.X > max.X Then
                    max.X = pnt.X
                End If
                If pnt.Y > max.Y Then
                    max.Y = pnt.Y
                End If
            Next

            Return New TORTERIOGeometrics.TORTERIOPoint() {min, max}
        End Function

#End Region

    End Module

End Namespace
