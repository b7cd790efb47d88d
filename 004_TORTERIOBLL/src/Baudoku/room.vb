' Models a room outline as a BaseElement with a point list, which is copied from a polyline graph
' object when one is given. GetSegments, GetSegmentPoints and GetAnnPnt delegate to the polyline
' in GBase when it is an ISHGPolyLine, and otherwise compute from Points with the shared math
' helpers. The private GetAnnPnt overload picks a label position: for each edge it probes inward
' from the edge midpoint, collects candidate points inside the outline, and keeps the best-scored
' one.
Imports System
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.XMLStructure


Namespace Baudoku
Public Class Room
    Inherits BaseElement

    Public Sub New()
        MyBase.New()
        ' Points starts as an empty list, so the fallback paths get an array and not Nothing.
        _Points = New List(Of TORTERIOPoint)
    End Sub
    Public Sub New(row As System.Data.DataRow)
        MyBase.New(row) 'as PlanObjekt
        _Points = New List(Of TORTERIOPoint)
    End Sub
    Public Sub New(base As ISHGPolyLine)
        MyBase.New(base) 'as ISHGObject
        _Points = New List(Of TORTERIOPoint)
        If base IsNot Nothing Then
            ' ToList builds a new list, so adding or removing points here leaves the polyline's
            ' own collection unchanged.
            _Points = base.Points.ToList
        End If
    End Sub

    Public Property Points As List(Of TORTERIOPoint) 'als Nachbau für TORTERIOGpolyLine

    Public Function GetSegments() As List(Of ISHGPolyLine.TORTERIOSegment)
        Dim segments As New List(Of ISHGPolyLine.TORTERIOSegment)
        ' A row-built room has no GBase, so it always takes the point-list path.
        If GBase IsNot Nothing AndAlso TypeOf GBase Is ISHGPolyLine Then
            segments = CType(GBase, ISHGPolyLine).GetSegments
        Else
            segments = TORTERIO.BeldeTo.Math.Math.GetSegments(Me.Points.ToArray, True)
        End If
        Return segments
    End Function
    Public Function GetSegmentPoints() As List(Of Tuple(Of TORTERIOPoint, TORTERIOPoint))
        Dim segmentPoints As New List(Of Tuple(Of TORTERIOPoint, TORTERIOPoint))
        If GBase IsNot Nothing AndAlso TypeOf GBase Is ISHGPolyLine Then
            segmentPoints = CType(GBase, ISHGPolyLine).GetSegmentPoints
        Else
            segmentPoints = TORTERIO.BeldeTo.Math.Math.GetSegmentPoints(Me.Points.ToArray, True)
        End If
        Return segmentPoints
    End Function
    Public Function GetAnnPnt() As TORTERIOPoint
        'Returns a points for place label
        Dim annPnt As New TORTERIOPoint
        If GBase IsNot Nothing AndAlso TypeOf GBase Is ISHGPolyLine Then
            annPnt = CType(GBase, ISHGPolyLine).GetAnnPnt
        Else
            ' Passing False means the cached point is never returned from here, so the label point
            ' is recomputed on every call.
            annPnt = GetAnnPnt(Me.Points.ToArray, False)
        End If
        Return annPnt
    End Function
    Private Function GetAnnPnt(points() As TORTERIOPoint, isReadonly As Boolean) As TORTERIOPoint
        ' A Static local in an instance method keeps its value across calls for each Room
        ' instance.
        Static annPnt As TORTERIOPoint
        If isReadonly AndAlso annPnt IsNot Nothing Then Return annPnt
        'Returns a points for place label
        ' mögliche Punkte für die Annotation
        Dim annPoints As New List(Of TORTERIOPoint)
        'länge der schmalsten Kante
        Dim extends() As TORTERIOPoint = TORTERIO.BeldeTo.Math.Math.Extends(points)
        ' One probe length, the 2D distance between the first two points from Extends, is used for
        ' every edge.
        Dim segLenMin As Double = TORTERIO.BeldeTo.Math.Math.GetDist2d(extends(0), extends(1))
        Dim segments(1) As TORTERIOPoint
        ' Edge i runs from points(i) to points((i + 1) Mod n), so the last edge closes the
        ' outline; with 4 points, i = 3 pairs points(3) with points(0).
        For i1 As Integer = 0 To points.Length - 1
            Dim segMid = TORTERIO.BeldeTo.Math.Math.GetMidPoint(points(i1), points((i1 + 1) Mod (points.Length)))
            ' Normalabstand der Segmentmitte zur Raumgrenze
            Dim normDist As Double = TORTERIO.BeldeTo.Math.Math.AngleFromXAxis(points(i1), points((i1 + 1) Mod (points.Length)))
            ' Punkt mit positivem Normalabstand zur Segmentmitte
            Dim serachPntP As TORTERIOPoint = TORTERIO.BeldeTo.Math.Math.PointNormalDist(segMid, normDist, segLenMin)
            ' Adding Math.PI to the angle places the second probe on the opposite side of the edge
            ' midpoint.
            Dim serachPntN As TORTERIOPoint = TORTERIO.BeldeTo.Math.Math.PointNormalDist(segMid, normDist + Math.PI, segLenMin)
            Dim midInPoly As TORTERIOPoint
            ' The two-point array is reused for both probes, and each probe is replaced by its
            ' intersection with the outline, or by Nothing.
            segments(0) = segMid
            segments(1) = serachPntN
            serachPntN = TORTERIO.BeldeTo.Math.Math.IntersectionWithArea(segments, points)
            segments(0) = segMid
            segments(1) = serachPntP
            serachPntP = TORTERIO.BeldeTo.Math.Math.IntersectionWithArea(segments, points)
            ' When exactly one side meets the outline, the candidate lies halfway to that hit; for
            ' example, midpoint (0,0) and hit (0,4) give (0,2).
            If serachPntN Is Nothing AndAlso serachPntP IsNot Nothing Then
                'Segment kommt aus dem Polygon
                midInPoly = TORTERIO.BeldeTo.Math.Math.GetMidPoint(segMid, serachPntP)
            ElseIf serachPntN IsNot Nothing AndAlso serachPntP Is Nothing Then
                midInPoly = TORTERIO.BeldeTo.Math.Math.GetMidPoint(segMid, serachPntN)
            ElseIf serachPntN Is Nothing AndAlso serachPntP Is Nothing Then
                midInPoly = Nothing
            Else
                ' When both sides hit, each halfway point is dropped if PointInArea reports False,
                ' and the nearer one survives; on equal distance the N side wins because the test
                ' is strict.
                Dim midInPolyP As TORTERIOPoint = TORTERIO.BeldeTo.Math.Math.GetMidPoint(segMid, serachPntP)
                If midInPolyP IsNot Nothing Then
                    If TORTERIO.BeldeTo.Math.Math.PointInArea(midInPolyP, points) = eDefaultBool.[False] Then midInPolyP = Nothing
                End If
                Dim midInPolyN As TORTERIOPoint = TORTERIO.BeldeTo.Math.Math.GetMidPoint(segMid, serachPntN)
                If midInPolyN IsNot Nothing Then
                    If TORTERIO.BeldeTo.Math.Math.PointInArea(midInPolyN, points) = eDefaultBool.[False] Then midInPolyN = Nothing
                End If
                If midInPolyP Is Nothing AndAlso midInPolyN Is Nothing Then
                    midInPoly = Nothing
                ElseIf midInPolyP Is Nothing AndAlso midInPolyN IsNot Nothing Then
                    midInPoly = midInPolyN
                ElseIf midInPolyN Is Nothing AndAlso midInPolyP IsNot Nothing Then
                    midInPoly = midInPolyP
                ElseIf TORTERIO.BeldeTo.Math.Math.GetDist2d(segMid, midInPolyP) < TORTERIO.BeldeTo.Math.Math.GetDist2d(segMid, midInPolyN) Then
                    midInPoly = midInPolyP
                Else
                    midInPoly = midInPolyN
                End If
            End If
            ' Edges that yield no candidate add nothing.
            If midInPoly IsNot Nothing Then annPoints.Add(midInPoly)
        Next
        Dim bewertung As Double = 0
        Dim pnt As TORTERIOPoint = Nothing
        Dim midPoints As New List(Of TORTERIOPoint)
        'Prüfe die Abstände der Mittelpunkte der Kanten zur Raumkontur 
        For Each pnt1 As TORTERIOPoint In annPoints
            ' Uses a running threshold: a point is kept when its score beats 90% of the best so
            ' far, and earlier points are never removed. For scores 5, 4 and 6, the 5 and 6 points
            ' are kept, since 4 is not above 4.5.
            Dim b1 = TORTERIO.BeldeTo.Math.Math.GetPntBewertung(pnt1, points)
            If b1 > 0.9 * bewertung Then
                midPoints.Add(pnt1)
                If b1 > bewertung Then bewertung = b1
            End If
        Next
        bewertung = 0
        'Bei mehreren Punkten die weiter draussen liegen prüfe, welche mehr Abstand zur Raummitte haben
        If midPoints.Count = 1 Then
            annPnt = midPoints(0)
        Else
            For Each pnt1 In midPoints
                Dim b1 = TORTERIO.BeldeTo.Math.Math.GetPntBewertung3(pnt1, points, 40)
                If b1 > bewertung Then
                    pnt = pnt1
                    bewertung = b1
                End If
            Next
            ' The result is also stored in the Static variable for later calls that pass True.
            annPnt = pnt
        End If
        Return annPnt
    End Function
End Class
End Namespace
