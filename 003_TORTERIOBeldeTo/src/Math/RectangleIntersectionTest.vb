Option Explicit On
Option Strict On

Imports System.Drawing
Namespace Math
Namespace RectangleIntersectionTest
''' <summary>
''' Corners must run A, B, C, D in order around the outline. The separation test takes A-B, A-D, D-C
''' and C-B as edges, with a third corner lying off each one.
''' </summary>
Public Structure Quadrilateral
    Private m_A As Point
    Private m_B As Point
    Private m_C As Point
    Private m_D As Point

    Public Property A() As Point
        Get
            Return m_A
        End Get
        Set(value As Point)
            m_A = value
        End Set
    End Property

    Public Property B() As Point
        Get
            Return m_B
        End Get
        Set(value As Point)
            m_B = value
        End Set
    End Property

    Public Property C() As Point
        Get
            Return m_C
        End Get
        Set(value As Point)
            m_C = value
        End Set
    End Property

    Public Property D() As Point
        Get
            Return m_D
        End Get
        Set(value As Point)
            m_D = value
        End Set
    End Property

    Public Sub New(rect As Rectangle)
        Me.New()
        Me.A = rect.Location
        Me.B = New Point(rect.X + rect.Width, rect.Y)
        Me.C = New Point(rect.X + rect.Width, rect.Y + rect.Height)
        Me.D = New Point(rect.X, rect.Y + rect.Height)
    End Sub

    Public Sub New(aPoint As Point, bPoint As Point, cPoint As Point, dPoint As Point)
        Me.New()
        Me.A = aPoint
        Me.B = bPoint
        Me.C = cPoint
        Me.D = dPoint
    End Sub

    ''' <summary>
    ''' CInt rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4.
    ''' </summary>
    Public Sub New(aPoint As PointF, bPoint As PointF, cPoint As PointF, dPoint As PointF)
        Me.New()
        Me.A = New Point(CInt(aPoint.X), CInt(aPoint.Y))
        Me.B = New Point(CInt(bPoint.X), CInt(bPoint.Y))
        Me.C = New Point(CInt(cPoint.X), CInt(cPoint.Y))
        Me.D = New Point(CInt(dPoint.X), CInt(dPoint.Y))
    End Sub

    ''' <summary>
    ''' Angle is in degrees. The results are rounded back to whole pixels, so repeated rotations
    ''' accumulate error.
    ''' </summary>
    Public Sub Rotate(degrees As Double, center As Point)
        Dim m As New Drawing2D.Matrix()
        m.RotateAt(CSng(degrees), center)
        Dim pts() As Point = {A, B, C, D}
        m.TransformPoints(pts)
        Me.A = pts(0)
        Me.B = pts(1)
        Me.C = pts(2)
        Me.D = pts(3)
    End Sub
End Structure

Public NotInheritable Class IntersectionTest

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Separating-axis test for convex quadrilaterals. The shapes overlap only if none of the eight
    ''' edges separates them.
    ''' </summary>
    Public Shared Function CheckRectRectIntersection(quad1 As Quadrilateral, quad2 As Quadrilateral) As [Boolean]
        Dim quad1Points() As Point = {quad1.A, quad1.B, quad1.C, quad1.D}
        Dim quad2Points() As Point = {quad2.A, quad2.B, quad2.C, quad2.D}

        ' Test each line from quad1 as a separating axis
        If DoAxisSeparationTest(quad1.A, quad1.B, quad1.C, quad2Points) Then
            Return False
        End If
        If DoAxisSeparationTest(quad1.A, quad1.D, quad1.C, quad2Points) Then
            Return False
        End If
        If DoAxisSeparationTest(quad1.D, quad1.C, quad1.A, quad2Points) Then
            Return False
        End If
        If DoAxisSeparationTest(quad1.C, quad1.B, quad1.A, quad2Points) Then
            Return False
        End If

        ' Test each line from quad2 as a separating axis
        If DoAxisSeparationTest(quad2.A, quad2.B, quad2.C, quad1Points) Then
            Return False
        End If
        If DoAxisSeparationTest(quad2.A, quad2.D, quad2.C, quad1Points) Then
            Return False
        End If
        If DoAxisSeparationTest(quad2.D, quad2.C, quad2.A, quad1Points) Then
            Return False
        End If
        If DoAxisSeparationTest(quad2.C, quad2.B, quad2.A, quad1Points) Then
            Return False
        End If

        ' If we can't find a separating axis then the quadrilaterals must be intersecting
        Return True
    End Function

    Public Shared Function CheckRectRectIntersection(quad1 As Quadrilateral, quad2 As Rectangle) As [Boolean]
        Return CheckRectRectIntersection(quad1, New Quadrilateral(quad2))
    End Function

    Public Shared Function CheckRectRectIntersection(quad1 As Rectangle, quad2 As Rectangle) As [Boolean]
        Return CheckRectRectIntersection(New Quadrilateral(quad1), New Quadrilateral(quad2))
    End Function

    ''' <summary>
    ''' Returns True only when every point of the other shape falls on the opposite side of [x1,x2]
    ''' from x3. Points exactly on the line count as the non-negative side, so whether edge contact
    ''' counts as overlap depends on corner orientation.
    ''' </summary>
    Private Shared Function DoAxisSeparationTest(x1 As Point, x2 As Point, x3 As Point, otherQuadPoints() As Point) As [Boolean]
        ' v1 is the test axis
        Dim v1 As Point = x2 - CType(x1, Size)
        ' normal1 is normal to the test axis
        Dim normal1 As New Point(-v1.Y, v1.X)
        ' These are Integer products. Under VB's default overflow checking, coordinate differences
        ' beyond about 32,000 throw OverflowException.
        Dim origin1 As Boolean = (normal1.X * (x3.X - x1.X) + normal1.Y * (x3.Y - x1.Y)) >= 0

        For Each v As Point In otherQuadPoints
            Dim origin2 As Boolean = (normal1.X * (v.X - x1.X) + normal1.Y * (v.Y - x1.Y)) >= 0
            ' If the origin phase of (x3 - x1) is the same as (v - x1) relative to the plane
            ' through [x1,x2] with a normal perpendicular to (x2-x1) then this does not separate
            If origin1 = origin2 Then
                Return False
            End If
        Next

        ' All points lie on the other side of the line [x1,x2] than x3, thus the
        ' line [x1,x2] is a separating axis
        Return True
    End Function

    ''' <summary>
    ''' Rectangle.Contains excludes the right and bottom edges. An endpoint lying exactly on them is
    ''' not caught by this test.
    ''' </summary>
    Public Shared Function CheckLineRectIntersection(pt1 As Point, pt2 As Point, rect As Rectangle) As [Boolean]
        ' If an end of the line is inside the rectangle then count it as intersecting
        If rect.Contains(pt1) OrElse rect.Contains(pt2) Then
            Return True
        End If

        ' If the line is up and down check if it is between the left and right
        ' and if so then count it as intersecting
        If pt1.X = pt2.X AndAlso pt1.X >= rect.Left AndAlso pt1.X <= rect.Right Then
            Return True
        End If

        ' If the line is side to side check if it is between the top and bottom
        ' and if so then count it as intersecting
        If pt1.Y = pt2.Y AndAlso pt1.Y >= rect.Top AndAlso pt1.Y <= rect.Bottom Then
            Return True
        End If

        ' Get the other corners
        Dim pt3 As New Point(rect.X, rect.Y + rect.Height)
        Dim pt4 As New Point(rect.X + rect.Width, rect.Y + rect.Height)
        Dim pt5 As New Point(rect.X + rect.Width, rect.Y)

        ' Check the sides of the rectangle
        Return CheckLineLineIntersection(rect.Location, pt3, pt1, pt2) OrElse CheckLineLineIntersection(rect.Location, pt5, pt1, pt2) OrElse CheckLineLineIntersection(pt5, pt4, pt1, pt2)
    End Function

    ''' <summary>
    ''' Parametric segment test. x and y are the fractions along each segment where the lines meet,
    ''' and the endpoints at 0 and 1 count as crossing.
    ''' </summary>
    Public Shared Function CheckLineLineIntersection(line1Pt1 As Point, line1Pt2 As Point, line2Pt1 As Point, line2Pt2 As Point) As [Boolean]
        Dim v1 As Point = line1Pt2 - CType(line1Pt1, Size)
        Dim v2 As Point = line2Pt2 - CType(line2Pt1, Size)
        ' d is the cross product of the directions. Parallel or collinear segments give 0 and
        ' report no intersection, even when they overlap.
        Dim d As Double = (v1.X * v2.Y) - (v1.Y * v2.X)

        ' If d is 0 there is no intersection
        If d = 0 Then
            Return False
        End If

        ' Get the x and y
        Dim v3 As Point = line2Pt1 - CType(line1Pt1, Size)
        Dim x As Double = (v3.X * v2.Y - v3.Y * v2.X) / d
        Dim y As Double = (v3.X * v1.Y - v3.Y * v1.X) / d

        If x < 0.0 OrElse x > 1.0 Then
            Return False
        Else
            If y < 0.0 OrElse y > 1.0 Then
                Return False
            End If
        End If

        ' If the code gets to here the two lines do cross
        Return True
    End Function
End Class
End Namespace
End Namespace
