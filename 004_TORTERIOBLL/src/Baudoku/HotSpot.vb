' Describes a marked point of interest in a 360-degree camera view. It holds the viewing direction
' (angle, pitch), display options, a link target and an optional jump base. Each constructor
' overload calls the next-shorter one and then sets one more field. StandpunktRkvID prefers the ID
' carried by the attached camera point over any stored value.
Namespace Baudoku
Public Class HotSpot
  Public Property key As String
  Public Property point As Cam360
  Public Property title As String
  Public Property angle As Double
  Public Property pitch As Double
  Public Property type As HotSpotType
  Public Property description As String
  ''' <summary>
  ''' Kept out of Newtonsoft JSON output, so a serialized hotspot carries no DataRow.
  ''' </summary>
  <Newtonsoft.Json.JsonIgnore()>
  Public Property dataRow As DataRow
  Public Property doxElement As Object
  Public Property mangelType As FMBauDoku.MangelPosRefType = FMBauDoku.MangelPosRefType.NONE
  Public Property URL As String
  Public Property Scale As Double = 1
  Public Property Fade As Boolean = False
  Public Property BaseJumpPoint As Cam360

  Private m_StandpunktRkvID As String = String.Empty
  ''' <summary>
  ''' The getter returns point.RKVID whenever a point is set and that ID is non-empty. A Nothing
  ''' RKVID counts as empty in the VB string comparison. Only otherwise is the last value passed to
  ''' the setter returned, so a set value stays hidden while the point has its own ID.
  ''' </summary>
  Public Property StandpunktRkvID As String
    Get
      Dim lID As String = GetStandpunktRkvID()
      If lID = String.Empty Then lID = m_StandpunktRkvID
      Return lID
    End Get
    Set(value As String)
      m_StandpunktRkvID = value
    End Set
  End Property

  Public Sub New()
  End Sub
  Public Sub New(point As Cam360)
    Me.New()
    Me.point = point
  End Sub
  Public Sub New(point As Cam360, title As String)
    Me.New(point)
    Me.title = title
  End Sub
  Public Sub New(point As Cam360, title As String, angle As Double)
    Me.New(point, title)
    Me.angle = angle
  End Sub
  Public Sub New(point As Cam360, title As String, angle As Double, pitch As Double)
    Me.New(point, title, angle)
    Me.pitch = pitch
  End Sub
  Public Sub New(point As Cam360, title As String, angle As Double, pitch As Double, type As HotSpotType)
    Me.New(point, title, angle, pitch)
    Me.type = type
  End Sub
  Public Sub New(point As Cam360, title As String, angle As Double, pitch As Double, type As HotSpotType, description As String)
    Me.New(point, title, angle, pitch, type)
    Me.description = description
  End Sub

  Private Function GetStandpunktRkvID() As String
    Dim lID As String = String.Empty
    If Not point Is Nothing Then
      lID = point.RKVID
    End If
    Return lID
  End Function

End Class
End Namespace
