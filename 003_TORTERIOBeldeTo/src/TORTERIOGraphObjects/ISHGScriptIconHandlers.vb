' Keeps a shared registry of named handlers that draw, measure, hit-test and select script icons.
' Lookups with an empty, Nothing or unknown key fall back to a default handler, which is created
' and registered the first time it is needed. Every handler operation takes the icon it acts on,
' so one handler instance can serve many icons. The default handler draws a bitmap found under an
' application data folder, which comes from a stored setting with %NAME% environment tokens
' expanded. It rotates the bitmap by the icon matrix's angle and keeps one grip point and the
' selection state in the icon's document, wrapping those changes in SuspendAE/ResumeAE.
Imports TORTERIO.BeldeTo.Math
Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects
Public Class ISHGScriptIconManager

#Region "Consts"
    ''' <summary>
    ''' Key under which GetHandler registers and returns the fallback handler.
    ''' </summary>
    Public Const DefaultHandlerKey As String = "DefaultScriptIconHandler"
    Public Const DefaultHandlerDisplayName As String = "Standarddarsteller"
#End Region

#Region "Member"
    ''' <summary>
    ''' Shared by all callers and created lazily, so code should reach it through RegisteredHandler,
    ''' where it is never Nothing.
    ''' </summary>
    Protected Shared m_Handler As Dictionary(Of String, ISHGScriptIconHandlerBase)
#End Region

#Region "Properties"
    Public Shared ReadOnly Property RegisteredHandler() As Dictionary(Of String, ISHGScriptIconHandlerBase)
        Get
            If m_Handler Is Nothing Then
                m_Handler = New Dictionary(Of String, ISHGScriptIconHandlerBase)
            End If
            Return m_Handler
        End Get
    End Property


    ''' <summary>
    ''' In VB a Nothing string compares equal to String.Empty, so GetHandler(Nothing),
    ''' GetHandler("") and an unregistered key such as GetHandler("X") all return the default
    ''' handler, registering it first if it is absent.
    ''' </summary>
    Public Shared Function GetHandler(key As String) As ISHGScriptIconHandlerBase
        If key <> String.Empty AndAlso RegisteredHandler.ContainsKey(key) Then
            Return RegisteredHandler.Item(key)
        Else
            If Not RegisteredHandler.ContainsKey(DefaultHandlerKey) Then
                RegisterHandler(New ISHGScriptIconDefaultHandler(DefaultHandlerKey, DefaultHandlerDisplayName))
            End If
            Return RegisteredHandler.Item(DefaultHandlerKey)
        End If
    End Function
#End Region

#Region "RegisterHandler"
    ''' <summary>
    ''' Handlers are keyed by Name, so registering a second handler with the same name replaces the
    ''' first instead of throwing.
    ''' </summary>
    Public Shared Sub RegisterHandler(ByVal handler As ISHGScriptIconHandlerBase)
        If RegisteredHandler.ContainsKey(handler.Name) Then
            RegisteredHandler.Item(handler.Name) = handler
        Else
            RegisteredHandler.Add(handler.Name, handler)
        End If
    End Sub

    ''' <summary>
    ''' Removes by name only: whichever handler currently holds that name is dropped, even if it is
    ''' a different instance, and unknown names are ignored.
    ''' </summary>
    Public Shared Sub UnRegisterHandler(ByVal handler As ISHGScriptIconHandlerBase)
        If RegisteredHandler.ContainsKey(handler.Name) Then
            RegisteredHandler.Remove(handler.Name)
        End If
    End Sub

#End Region

End Class

Public MustInherit Class ISHGScriptIconHandlerBase
    ''' <summary>
    ''' Used as the registry key and, in the default handler, as the prefix of grip point keys.
    ''' </summary>
    Public Property Name As String
    Public Property DisplayName As String

    Public Sub New(name As String, displayName As String)
        Me.Name = name
        Me.DisplayName = displayName
    End Sub

    Public MustOverride Sub Draw(ByVal g As System.Drawing.Graphics, ByVal icon As ISHGScriptIcon)
    Public MustOverride Function GetBounds(ByVal icon As ISHGScriptIcon) As System.Drawing.RectangleF
    Public MustOverride Function PointInObject(ByVal Point As TORTERIOGeometrics.TORTERIOPoint, ByVal icon As ISHGScriptIcon) As Boolean
    Public MustOverride Function PointOnObject(ByVal Point As TORTERIOGeometrics.TORTERIOPoint, ByVal icon As ISHGScriptIcon) As Int32
    Public MustOverride Function AreaIntersects(ByVal area() As TORTERIOGeometrics.TORTERIOPoint, icon As ISHGScriptIcon) As Boolean
    Public MustOverride Sub DeselectMe(icon As ISHGScriptIcon)
    Public MustOverride Sub SelectMe(icon As ISHGScriptIcon, Optional MultiSelect As Boolean = False)
    Public MustOverride Sub MoveGripPoint(ByVal GripPoint As ISHGGripPoint, ByVal Point As TORTERIOGeometrics.TORTERIOPoint, icon As ISHGScriptIcon)
    Public MustOverride Sub PopulateSnapPoint(ByVal Point As TORTERIOGeometrics.TORTERIOPoint, ByVal icon As ISHGScriptIcon)

End Class

Public Class ISHGScriptIconDefaultHandler
    Inherits ISHGScriptIconHandlerBase


#Region "Ctors"
    Public Sub New(name As String, displayName As String)
        MyBase.New(name, displayName)
    End Sub
#End Region

#Region "Members"
    ''' <summary>
    ''' Reads the file from disk again on every access, so Draw, GetBounds and PointInObject each
    ''' reload it. The path is uppercased before %APPPATH% is replaced, and doubled backslashes are
    ''' collapsed. Image.FromFile raises an exception for a missing file instead of returning
    ''' Nothing.
    ''' </summary>
    Private ReadOnly Property Image As System.Drawing.Image
        Get
            Return System.Drawing.Image.FromFile("%APPPath%\Graph\Symb.bmp".ToUpper.Replace("%APPPATH%", AppDataPath).Replace("\\", "\"))
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Fills the image area with half-transparent red and frames it with a 2-pixel red pen set 2
    ''' units outside on every side.
    ''' </summary>
    Private Sub DrawSelectionBorder(ByVal g As System.Drawing.Graphics, ByVal basePoint As PointF, ByVal width As Single, ByVal height As Single)
        g.FillRectangle(New SolidBrush(Color.FromArgb(128, 200, 0, 0)), basePoint.X, basePoint.Y, width, height)
        g.DrawRectangle(New Pen(Color.Red, 2.0F), basePoint.X - 2.0F, basePoint.Y - 2.0F, width + 4.0F, height + 4.0F)
    End Sub

    ''' <summary>
    ''' Resolution order: the "RKVView.Core.AppData" setting with tokens expanded; if empty,
    ''' BaseDirectory\AppData; any value without a colon is treated as relative, so "Data" becomes
    ''' BaseDirectory\Data while "C:\X" stays unchanged.
    ''' </summary>
    Private ReadOnly Property AppDataPath() As String
        Get
            Dim Value As String = ReplaceEnvironmentTokens(PropertyService.Get(Of String)("RKVView.Core.AppData", ""))
            If Value = String.Empty Then
                Value = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AppData")
            End If

            If Not Value.Contains(":") Then
                Value = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Value)
            End If
            Return Value
        End Get
    End Property

    Private Function ReplaceEnvironmentTokens(ByVal Path As String) As String
        While (Path.Contains("%"))
            Try
                ' Takes the text from the first % through the next % inclusive, e.g. "%TEMP%" from
                ' "%TEMP%\a", which is then replaced by the variable's value from Environ.
                Dim Env As String = Path.Substring(Path.IndexOf("%"), (Path.IndexOf("%", Path.IndexOf("%") + 1) - Path.IndexOf("%")) + 1)
                Dim EnvVal As String = Environ(Env.Replace("%", ""))
                Path = Path.Replace(Env, EnvVal)
            Catch ex As Exception
            End Try
        End While
        Return Path
    End Function
#End Region

#Region "ISHGScriptIconHandlerBase"
    ''' <summary>
    ''' Builds a box centred on the icon position from the bounds' size, e.g. icon at (10,10) with
    ''' bounds 4×2 gives Left 8, Right 12, Bottom 9, Top 11. Empty bounds leave a zero-size box at
    ''' the position. Any non-empty intersection with the area counts as a hit.
    ''' </summary>
    Public Overrides Function AreaIntersects(area() As TORTERIOPoint, icon As ISHGScriptIcon) As Boolean
        Dim Bounds = icon.GetBounds
        Dim BoundingBox As New TORTERIORectangle(icon.X, icon.Y, 0, 0)
        If Bounds <> System.Drawing.RectangleF.Empty Then
            BoundingBox.Left -= Bounds.Width / 2
            BoundingBox.Bottom -= Bounds.Height / 2
            BoundingBox.Right = BoundingBox.Left + Bounds.Width
            BoundingBox.Top = BoundingBox.Bottom + Bounds.Height
        End If
        Dim l = TORTERIO.BeldeTo.Math.Math.IntersectionAreaWithArea(area, BoundingBox.ToPointArray)
        Return (l IsNot Nothing AndAlso l.Count > 0)
    End Function

    ''' <summary>
    ''' Undoes SelectMe: clears the flag, removes the grip point stored under Name &amp; "ICO_0" and
    ''' drops the icon from the document selection.
    ''' </summary>
    Public Overrides Sub DeselectMe(icon As ISHGScriptIcon)
        icon.Document.SuspendAE()
        icon.SetSelection(False)
        icon.Document.GripPoints.Remove(Me.Name & "ICO_0")
        icon.Document.RemoveSelectedObject(icon)
        icon.Document.ResumeAE()
    End Sub

    Public Overrides Sub Draw(g As Graphics, icon As ISHGScriptIcon)
        ' Icons on a frozen layer are not drawn at all.
        If Not icon.Layer.Frozen Then
            Dim Base As TORTERIOPoint = icon
            Dim Rotate As Double = 0.0
            ' A non-identity matrix both moves the base point and supplies a rotation in degrees,
            ' converted here to radians.
            If icon.Matrix IsNot Nothing AndAlso Not icon.Matrix.IsIdentity Then
                If Base IsNot Nothing Then
                    Base = icon.Matrix.ConvertPoint(Base)
                    Rotate += BeldeTo.Math.Math.DegreeToRad(icon.Matrix.RotateAngle)
                End If
            End If

            Dim _basePoint As System.Drawing.PointF = icon.Document.TransformPoint(Base)
            ' A fixed-screen icon with a ScreenPoint is placed there, ignoring the transformed
            ' world position.
            If icon.FixedScreen AndAlso icon.ScreenPoint IsNot Nothing Then
                _basePoint = icon.ScreenPoint.ToPointF
            End If

            Dim OTransform As Drawing2D.Matrix
            Dim nTransform As Drawing2D.Matrix

            ' The untouched clone is restored at the end so the rotation does not carry over into
            ' later drawing.
            OTransform = g.Transform.Clone
            nTransform = g.Transform.Clone
            ' Converts radians back to degrees and negates them, turning around the base point,
            ' which is the image's top-left corner; e.g. RotateAngle 90 gives Rotate π/2 and
            ' RotateAt(-90).
            nTransform.RotateAt(-360 * (Rotate / (2 * System.Math.PI)), New System.Drawing.PointF(_basePoint.X, _basePoint.Y))
            g.Transform = nTransform


            Dim img As Object = Me.Image
            Dim w As Single
            Dim h As Single
            If Me.Image IsNot Nothing Then
                w = Me.Image.Width
                h = Me.Image.Height
            End If
            ' Images under 2 pixels in either dimension draw nothing, not even the selection
            ' border.
            If w >= 2.0F AndAlso h >= 2.0F AndAlso img IsNot Nothing Then
                If icon.Selected Then
                    ' The border is drawn before matrix scaling, so it always matches the unscaled
                    ' image size.
                    DrawSelectionBorder(g, _basePoint, w, h)
                End If

                If icon.Matrix IsNot Nothing AndAlso Not icon.Matrix.IsIdentity Then
                    ' Height is multiplied by ScaleX and width by ScaleY.
                    h = h * icon.Matrix.ScaleX
                    w = w * icon.Matrix.ScaleY
                End If
                g.DrawImage(CType(img, System.Drawing.Image), _basePoint.X, _basePoint.Y, w, h)
            End If
            g.ResetTransform()
            g.Transform = OTransform
        End If
    End Sub

    ''' <summary>
    ''' Uses the icon's world X/Y as position and the image's pixel size passed through
    ''' TransformDist2d as size. With no image the size stays zero. With no document the result is
    ''' Empty, which AreaIntersects treats as a point.
    ''' </summary>
    Public Overrides Function GetBounds(icon As ISHGScriptIcon) As System.Drawing.RectangleF
        Dim _bound As New System.Drawing.RectangleF

        If icon.Document IsNot Nothing Then
            _bound.X = icon.X
            _bound.Y = icon.Y
            If Me.Image IsNot Nothing Then
                Dim width As Single
                Dim height As Single

                width = Me.Image.Width
                height = Me.Image.Height


                _bound.Width = icon.Document.TransformDist2d(New System.Drawing.Point(0, 0), New System.Drawing.Point(width, 0)).X
                _bound.Height = icon.Document.TransformDist2d(New System.Drawing.Point(0, 0), New System.Drawing.Point(0, height)).Y
            End If
            Return _bound
        Else
            Return System.Drawing.RectangleF.Empty
        End If
    End Function

    Public Overrides Sub MoveGripPoint(GripPoint As ISHGGripPoint, Point As TORTERIOPoint, icon As ISHGScriptIcon)
        'Derzeit nicht möglich!
    End Sub

    ''' <summary>
    ''' Compares Point with the unrotated, unscaled image rectangle at the icon's screen position,
    ''' edges included; e.g. base (100,50) and a 32×16 image hit for X 100..132 and Y 50..66.
    ''' </summary>
    Public Overrides Function PointInObject(Point As TORTERIOPoint, icon As ISHGScriptIcon) As Boolean
        If Image Is Nothing Then
            Return False
        End If

        Dim _basePoint As System.Drawing.PointF
        Dim _size As System.Drawing.Size

        _basePoint = icon.Document.TransformPoint(icon)
        If icon.FixedScreen AndAlso icon.ScreenPoint IsNot Nothing Then
            _basePoint = icon.ScreenPoint.ToPointF
        End If
        Dim width As Single = 0
        Dim height As Single = 0

        Dim Result = False
        If Image IsNot Nothing Then
            _size = New System.Drawing.Size(Image.Width, Image.Height)
            Result = True
            width = Image.Width
            height = Image.Height
        End If

        If Result Then
            If (Point.X >= _basePoint.X AndAlso Point.X <= (_basePoint.X + _size.Width)) AndAlso (Point.Y >= _basePoint.Y AndAlso Point.Y <= (_basePoint.Y + _size.Height)) Then
                Return True
            End If
            Return False
        End If
        Return Result
    End Function

    Public Overrides Function PointOnObject(Point As TORTERIOPoint, icon As ISHGScriptIcon) As Integer
        ' Every point gives -1, so no grip is ever reported under it.
        Return -1
    End Function

    ''' <summary>
    ''' Adds no snap points for icons.
    ''' </summary>
    Public Overrides Sub PopulateSnapPoint(Point As TORTERIOPoint, icon As ISHGScriptIcon)

    End Sub

    Public Overrides Sub SelectMe(icon As ISHGScriptIcon, Optional MultiSelect As Boolean = False)
        icon.Document.SuspendAE()
        ' Acts only when GripPoints.Item gives Nothing for this key, so a repeat call on an icon
        ' that already has its grip changes nothing.
        If icon.Document.GripPoints.Item(Me.Name & "ICO_0") Is Nothing Then
            If CBool(icon.ShowGripPoints) Then
                If icon.FixedScreen Then
                    ' A fixed-screen grip takes the screen point and this handler as owner;
                    ' otherwise the grip sits at the world X/Y with the icon as owner.
                    icon.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(icon.ScreenPoint.X, icon.ScreenPoint.Y), icon.Document, -1, Me, icon.IsReadonly), Me.Name & "ICO_" & 0)
                    DirectCast(icon.Document.GripPoints.Item(Me.Name & "ICO_" & 0), ISHGGripPoint).FixedScreen = icon.FixedScreen
                Else
                    icon.Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(icon.X, icon.Y), icon.Document, -1, icon, icon.IsReadonly), Me.Name & "ICO_" & 0)
                End If
            End If
            ' Selection and notification happen even when ShowGripPoints is false and no grip was
            ' added.
            icon.Document.Add2SelectedObject(icon, , MultiSelect)
            icon.SetSelection(True)
            icon.Document.NotifySelectionChangedSubscribers()
        End If
        icon.Document.ResumeAE()
    End Sub

#End Region


End Class
End Namespace
