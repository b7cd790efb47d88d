' Converts between drawing coordinates (TORTERIOPoint) and screen coordinates (PointF) by linear
' interpolation between two corner pairs, one for the drawing window and one for the screen
' viewport. Every constructor and SetViewPort method stores its corners and then calls
' UpdateExtends, whose cached extents feed all conversions. Y is flipped: the drawing lower-left Y
' lands on the screen Y of SUR, and the upper-right Y lands on SLL.Y.
Imports TORTERIO.TORTERIOGeometrics

Namespace Math

Public Class TransformMatrix

    Private pLLCad As TORTERIOPoint
    Private pURCad As TORTERIOPoint


    Private pLLScreen As PointF
    Private pURScreen As PointF

    Private pScreenWidth As Double
    Private pScreenHeight As Double
    Private pCADWidth As Double
    Private pCADHeight As Double

    Public Sub New(CadLL As TORTERIOPoint, CadUR As TORTERIOPoint, SLL As PointF, SUR As PointF)
        pLLCad = CadLL
        pURCad = CadUR

        pLLScreen = SLL
        pURScreen = SUR

        UpdateExtends()

    End Sub

    ''' <summary>
    ''' Point arguments widen to PointF on assignment, so integer screen corners behave exactly like
    ''' the PointF overload.
    ''' </summary>
    Public Sub New(CadLL As TORTERIOPoint, CadUR As TORTERIOPoint, SLL As Point, SUR As Point)
        pLLCad = CadLL
        pURCad = CadUR

        pLLScreen = SLL
        pURScreen = SUR
        UpdateExtends()
    End Sub

    Public Sub SetViewPort(CadLL As TORTERIOPoint, CadUR As TORTERIOPoint, SLL As Point, SUR As Point)
        pLLCad = CadLL
        pURCad = CadUR

        pLLScreen = SLL
        pURScreen = SUR
        UpdateExtends()
    End Sub

    Public Sub SetViewPort(CadLL As TORTERIOPoint, CadUR As TORTERIOPoint, SLL As PointF, SUR As PointF)
        pLLCad = CadLL
        pURCad = CadUR

        pLLScreen = SLL
        pURScreen = SUR
        UpdateExtends()
    End Sub


    Public Sub SetViewPortScreen(SLL As PointF, SUR As PointF)
        pLLScreen = SLL
        pURScreen = SUR
        UpdateExtends()
    End Sub

    Public Sub SetViewPortScreen(SLL As Point, SUR As Point)
        pLLScreen = SLL
        pURScreen = SUR
        UpdateExtends()
    End Sub


    Public Sub SetViewPortCAD(CadLL As TORTERIOPoint, CadUR As TORTERIOPoint)
        pLLCad = CadLL
        pURCad = CadUR
        UpdateExtends()
    End Sub

    ''' <summary>
    ''' The extents are plain differences, so a corner pair given in reverse yields a negative
    ''' extent. A zero extent makes later divisions produce infinity or NaN.
    ''' </summary>
    Private Sub UpdateExtends()
        pScreenWidth = pURScreen.X - pLLScreen.X
        pScreenHeight = pURScreen.Y - pLLScreen.Y

        pCADWidth = pURCad.X - pLLCad.X
        pCADHeight = pURCad.Y - pLLCad.Y

    End Sub

    ''' <summary>
    ''' Scales the offset from the drawing lower-left by the screen/drawing extent ratio on each
    ''' axis, then flips Y by subtracting from the screen height. Example: drawing (0,0)-(100,50)
    ''' and screen (0,0)-(200,100) map point (25,10) to X 200*25/100=50 and Y 100-100*10/50=80,
    ''' giving (50,80). The ByRef point is only read.
    ''' </summary>
    Function TransformPoint(ByRef Point As TORTERIOPoint) As PointF
        Dim tmppoint As New PointF
        tmppoint.X = pScreenWidth * (Point.X - pLLCad.X) / pCADWidth
        tmppoint.Y = pScreenHeight - pScreenHeight * (Point.Y - pLLCad.Y) / pCADHeight
        tmppoint.X = pLLScreen.X + tmppoint.X
        tmppoint.Y = pLLScreen.Y + tmppoint.Y

        Return tmppoint
    End Function

    ''' <summary>
    ''' The result has the input's length. A Nothing element leaves a default PointF (0,0) in its
    ''' slot, and an empty array yields an empty array.
    ''' </summary>
    Function TransformPoints(Points() As TORTERIOPoint) As PointF()
        Dim retpoints(Points.GetUpperBound(0)) As PointF
        For i As Integer = 0 To Points.GetUpperBound(0)
            If Not Points(i) Is Nothing Then
                retpoints(i) = TransformPoint(Points(i))
            End If
        Next
        Return retpoints
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty array, for a Nothing or empty list. An element that is not a
    ''' TORTERIOPoint throws InvalidCastException.
    ''' </summary>
    Function TransformPoints(ByRef Points As ArrayList) As PointF()
        Dim retpoints() As PointF = Nothing
        If Not Points Is Nothing AndAlso Points.Count > 0 Then
            ReDim retpoints(Points.Count - 1)
            Dim ctr As Integer = 0
            For Each tmppoint As TORTERIOPoint In Points
                retpoints(ctr) = TransformPoint(tmppoint)
                ctr += 1
            Next
        End If
        Return retpoints
    End Function

    ''' <summary>
    ''' Uses angle 0, so only the horizontal screen/drawing ratio applies.
    ''' </summary>
    Function TransformDist2d(Dist As Double) As Integer
        Return TransformDist2d(Dist, 0)
    End Function

    ''' <summary>
    ''' Angle is in radians. The distance is split into cos (X) and sin (Y) parts, each is scaled by
    ''' its own axis ratio, and the length is rounded, so with unequal ratios the result depends on
    ''' direction. Example: with ratios 2 and 1, distance 10 gives 20 at angle 0 and 10 at π/2.
    ''' </summary>
    Function TransformDist2d(Dist As Double, Angle As Double) As Integer
        Dim retval As Integer
        Dim pDelta As Double = Dist * System.Math.Sin(Angle)
        Dim pDelta2 As Double = Dist * System.Math.Cos(Angle)
        Dim pFromWidth As Double = pScreenWidth / pCADWidth
        Dim pFromHeight As Double = pScreenHeight / pCADHeight

        retval = CInt(System.Math.Sqrt(pDelta2 * pFromWidth * (pDelta2 * pFromWidth) + pDelta * pFromHeight * (pDelta * pFromHeight)))

        Return retval

    End Function

    ''' <summary>
    ''' Converts a screen displacement into a drawing displacement, not a position. Screen deltas
    ''' are rounded to integers before scaling, and Y keeps its screen sign instead of being flipped
    ''' as in TransformPointCAD. Example: with ratio 0.5 on both axes, delta (50.4,20) becomes
    ''' (25,10).
    ''' </summary>
    Function TransformDist2d(Src As PointF, dest As PointF) As TORTERIOPoint
        Dim px As Integer
        Dim py As Integer
        Dim px2 As Double
        Dim py2 As Double
        Dim pFromWidth As Double = pCADWidth / pScreenWidth
        Dim pFromHeight As Double = pCADHeight / pScreenHeight
        Dim returnval As New TORTERIOPoint
        px = CInt(dest.X - Src.X)
        py = CInt(dest.Y - Src.Y)
        px2 = px * pFromWidth
        py2 = py * pFromHeight
        returnval.X = px2
        returnval.Y = py2

        Return returnval

    End Function

    ''' <summary>
    ''' Inverse of TransformPoint. With the earlier example, (50,80) gives X 0+100*50/200=25 and Y
    ''' 0+50-50*80/100=10. Returns Nothing when either drawing corner is Nothing.
    ''' </summary>
    Function TransformPointCAD(SPoint As PointF) As TORTERIOPoint
        Dim RetPoint As New TORTERIOPoint
        If Not pLLCad Is Nothing AndAlso Not pURCad Is Nothing Then


            RetPoint.X = pLLCad.X + (pCADWidth * (SPoint.X - pLLScreen.X) / pScreenWidth)
            RetPoint.Y = pLLCad.Y + pCADHeight - (pCADHeight * (SPoint.Y - pLLScreen.Y) / pScreenHeight)
            Return RetPoint
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' The result has the input's length; slots are Nothing whenever TransformPointCAD returns
    ''' Nothing.
    ''' </summary>
    Function TransformPointsCAD(ByRef Points() As PointF) As TORTERIOPoint()
        Dim RetPoints(Points.Length - 1) As TORTERIOPoint
        For i = 0 To Points.Length - 1

            RetPoints(i) = TransformPointCAD(Points(i))
        Next
        Return RetPoints
    End Function


End Class

End Namespace
