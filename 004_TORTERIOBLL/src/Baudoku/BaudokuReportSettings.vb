' Holds default sizes for report plan images, as CAD extents and pixel sizes for a plan snippet
' and a plan overview, plus an overview depth and an icon-marker switch.
Namespace Baudoku
Public Class BaudokuReportSettings
    Public Property DrawIconMarker As Boolean = False
    Public Property ImageAspect As Double = 0.6956521739130435
    Public Property PlanSnipCadWidth As Double = 8
    Public Property PlanSnipCadHeight As Double = PlanSnipCadWidth * ImageAspect
    Public Property PlanSnipImgWidth As Double = 1400
    ''' <summary>
    ''' Initializers run once at construction and in order, so derived sizes use the defaults: 1400
    ''' * ((8 * ImageAspect) / 8) is about 973.9 pixels, and setting a width later does not update
    ''' its height.
    ''' </summary>
    Public Property PlanSnipImgHeight As Double = PlanSnipImgWidth * (PlanSnipCadHeight / PlanSnipCadWidth)
    Public Property PlanOverviewCadWidth As Double = 8
    Public Property PlanOverviewCadHeight As Double = PlanOverviewCadWidth * ImageAspect
    Public Property PlanOverviewImgWidth As Double = 1400
    Public Property PlanOverviewImgHeight As Double = PlanOverviewImgWidth * (PlanOverviewCadHeight / PlanOverviewCadWidth)
    Public Property PlanOverviewDepth As Double = 2
End Class
End Namespace
