''' <summary>
''' Maps points between CAD plan coordinates and a square pixel image, in both directions.
''' GetPlanPoint rotates a point about the viewport's rotation null point and moves it from model to
''' paper space. It then scales the view rectangle's longer side onto pixelWidth and centres the
''' shorter side with padding. GetReversePlanPoint runs the same steps backwards with the negated
''' angle. Both read the view, pixel and cadViewPort properties, so these must be set before either
''' is called. The shared GetPlanPoint overload repeats the math using a PlanViewInfo and an XML
''' document's viewport.
''' </summary>
Public Class ViewInfo

    ''' <summary>
    ''' Lower-left corner of the visible area in paper units; it is subtracted before scaling, so
    ''' this corner lands at the padding offset rather than at pixel 0.
    ''' </summary>
    Public Property viewLeft As Double
    Public Property viewBottom As Double

    Public Property viewRight As Double
    Public Property viewTop As Double

    ''' <summary>
    ''' The larger of the two sets the scale; on a tie the Else branch runs and the horizontal
    ''' padding comes out as 0.
    ''' </summary>
    Public Property viewWidth As Double
    Public Property viewHeight As Double

    Public Property pixelWidth As Double 'In Pixeln
    Public Property pixelHeight As Double 'In Pixeln
    Public Property depth As Double 'aktuelle Zoomstufe
    Public Property tileSize As Double '2^depth x 2^depth

    Public Property dwfName As String
    Public Property dwgName As String
    Public Property dwgLayoutName As String
    Public Property cadViewPort As CadViewPort

    Public Property RKVID As String

    Public Property additionalZoom As Integer
    Public Property maxZoom As Integer

    ''' <summary>
    ''' tileSize starts at 1, which is 2^depth for the default depth of 0.
    ''' </summary>
    Public Sub New()
        tileSize = 1
    End Sub

    Public Sub New(pixelWidth As Double, viewWidth As Double, viewHeight As Double)
        Me.New()
        Me.pixelWidth = pixelWidth
        Me.viewWidth = viewWidth
        Me.viewHeight = viewHeight
    End Sub

    ''' <summary>
    ''' Converts a model point to image pixels, returning Nothing if there is no point or viewport;
    ''' the second coordinate pair is 100 units at the current scale plus padding.
    ''' </summary>
    Public Function GetPlanPoint(pos As TORTERIOGeometrics.TORTERIOPoint) As TORTERIOGeometrics.TORTERIOPoint
        If pos Is Nothing OrElse cadViewPort Is Nothing Then Return Nothing
        Dim x_img1 As Double = 0
        Dim y_img1 As Double = 0
        Dim x_img2 As Double = 0
        Dim y_img2 As Double = 0

        'PixelWidth und PixelHeight immer quadratisch
        Dim pixelContent As Double = pixelWidth

        'Problem Plan ist nicht quadratisch
        Dim pixelAddX As Double = 0
        Dim pixelAddY As Double = 0

        Dim viewContent As Double = 0

        Dim planWidth As Double = viewWidth
        Dim planHeight As Double = viewHeight

        Dim pixelViewContentX As Double = 0
        Dim pixelViewContentY As Double = 0

        Dim scaling As Double = 0

        ' Example: pixelWidth 1000 with a 200 by 100 view gives scaling 5 and pixelAddY (1000 -
        ' 500) / 2 = 250, centring the 500-pixel-high plan; a 100 by 200 view gives pixelAddX 250
        ' instead.
        If planWidth > planHeight Then
            viewContent = planWidth
            pixelAddY = (pixelContent - (pixelContent * planHeight / planWidth)) / 2
            scaling = pixelContent / viewContent
        Else
            viewContent = planHeight
            pixelAddX = (pixelContent - (pixelContent * planWidth / planHeight)) / 2
            scaling = pixelContent / viewContent
        End If


        Dim transformPos As TORTERIOGeometrics.TORTERIOPoint = pos
        Dim planNullPoint As New TORTERIOGeometrics.TORTERIOPoint(cadViewPort.rotationNullPointX, cadViewPort.rotationNullPointY)
        ' Rotation happens first, in model space; if RotatePoint fails it returns Nothing, and
        ' TransformModelPaper then yields (0, 0).
        Dim rotatePos As TORTERIOGeometrics.TORTERIOPoint = RotatePoint(planNullPoint, transformPos, cadViewPort.rotation)
        Dim pos1 As TORTERIOGeometrics.TORTERIOPoint = TransformModelPaper(rotatePos)
        transformPos = pos1

        ' Example: scaling 5, viewLeft 10 and pixelAddX 0 map paper X 30 to 5 * 20 = 100 pixels.
        x_img1 = scaling * (transformPos.X - viewLeft) + pixelAddX
        y_img1 = scaling * (transformPos.Y - viewBottom) + pixelAddY
        x_img2 = scaling * 100 + pixelAddX
        y_img2 = scaling * 100 + pixelAddY

        Return New TORTERIOGeometrics.TORTERIOPoint(x_img1, y_img1, x_img2, y_img2)
    End Function

    ''' <summary>
    ''' Inverse of GetPlanPoint: rebuilds the same scaling and padding, removes them, adds the view
    ''' origin, converts paper to model and rotates back; pos and cadViewPort must be set.
    ''' </summary>
    Public Function GetReversePlanPoint(pos As TORTERIOGeometrics.TORTERIOPoint) As TORTERIOGeometrics.TORTERIOPoint
        'PixelWidth und PixelHeight immer quadratisch
        Dim pixelContent As Double = pixelWidth

        'Problem Plan ist nicht quadratisch
        Dim pixelAddX As Double = 0
        Dim pixelAddY As Double = 0

        Dim viewContent As Double = 0

        Dim planWidth As Double = viewWidth
        Dim planHeight As Double = viewHeight

        Dim pixelViewContentX As Double = 0
        Dim pixelViewContentY As Double = 0

        Dim scaling As Double = 0

        If planWidth > planHeight Then
            viewContent = planWidth
            pixelAddY = (pixelContent - (pixelContent * planHeight / planWidth)) / 2
            scaling = pixelContent / viewContent
        Else
            viewContent = planHeight
            pixelAddX = (pixelContent - (pixelContent * planWidth / planHeight)) / 2
            scaling = pixelContent / viewContent
        End If

        ' Example: pixel X 100 with pixelAddX 0, scaling 5 and viewLeft 10 gives 100 / 5 + 10 =
        ' 30, undoing the forward example.
        Dim x As Double = ((pos.X - pixelAddX) / scaling) + viewLeft
        Dim y As Double = ((pos.Y - pixelAddY) / scaling) + viewBottom
        Dim planNullPint As New TORTERIOGeometrics.TORTERIOPoint(cadViewPort.rotationNullPointX, cadViewPort.rotationNullPointY)
        Dim pos1 As TORTERIOGeometrics.TORTERIOPoint = TransformPaperModel(New TORTERIOGeometrics.TORTERIOPoint(x, y))
        ' The steps run in reverse order and the angle is negated, so a round trip returns the
        ' original point up to rounding.
        Dim returnPos As TORTERIOGeometrics.TORTERIOPoint = RotatePoint(planNullPint, pos1, -cadViewPort.rotation)
        Return returnPos
    End Function

    'Nach Oben Positive Winkel, nach unten Negative
    Private Function TransformModelPaper(pnt As TORTERIOGeometrics.TORTERIOPoint) As TORTERIOGeometrics.TORTERIOPoint
        ' Shifts from the model lower-left corner, scales each axis separately and adds the paper
        ' lower-left; e.g. modelLLx 10, scalingX 0.5 and paperLLx 2 turn X 30 into 12. Missing
        ' input gives the origin, not Nothing.
        Dim X As Double = 0.0R
        Dim Y As Double = 0.0R
        If Not pnt Is Nothing AndAlso Not cadViewPort Is Nothing Then
            X = (pnt.X - cadViewPort.modelLLx) * cadViewPort.scalingX + cadViewPort.paperLLx
            Y = (pnt.Y - cadViewPort.modelLLy) * cadViewPort.scalingY + cadViewPort.paperLLy
        End If
        Return New TORTERIOGeometrics.TORTERIOPoint(X, Y, 0)
    End Function

    ''' <summary>
    ''' Exact inverse of TransformModelPaper: with the same numbers, X 12 gives (12 - 2) / 0.5 + 10
    ''' = 30.
    ''' </summary>
    Public Function TransformPaperModel(pnt As TORTERIOGeometrics.TORTERIOPoint) As TORTERIOGeometrics.TORTERIOPoint
        Dim X As Double = 0.0R
        Dim Y As Double = 0.0R
        If Not pnt Is Nothing AndAlso Not cadViewPort Is Nothing Then
            X = (pnt.X - cadViewPort.paperLLx) / cadViewPort.scalingX + cadViewPort.modelLLx
            Y = (pnt.Y - cadViewPort.paperLLy) / cadViewPort.scalingY + cadViewPort.modelLLy
        End If
        Return New TORTERIOGeometrics.TORTERIOPoint(X, Y, 0)
    End Function

    ''' <summary>
    ''' Translates to FixPoint, rotates by angle in radians as Math.Sin and Math.Cos expect, and
    ''' translates back; e.g. (1, 0) about (0, 0) by pi / 2 gives about (0, 1). Any exception yields
    ''' Nothing.
    ''' </summary>
    Public Function RotatePoint(FixPoint As TORTERIOGeometrics.TORTERIOPoint, VarPoint As TORTERIOGeometrics.TORTERIOPoint, angle As Double) As TORTERIOGeometrics.TORTERIOPoint
        Try
            'Drehung entgegen den Uhrzeigersinn um Fixpunkt
            Dim rotVarPunkt As New TORTERIOGeometrics.TORTERIOPoint(VarPoint.X - FixPoint.X, VarPoint.Y - FixPoint.Y)
            Dim tempx As Double = rotVarPunkt.X
            Dim tempy As Double = rotVarPunkt.Y
            rotVarPunkt.X = tempx * Math.Cos(angle) - tempy * Math.Sin(angle)
            rotVarPunkt.Y = tempx * Math.Sin(angle) + tempy * Math.Cos(angle)
            rotVarPunkt.X += FixPoint.X
            rotVarPunkt.Y += FixPoint.Y

            Return rotVarPunkt
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same forward mapping for a Cam360 position, with size and origin taken from
    ''' planViewInfo.viewInfo; when IsViewportAviable is false, the position is scaled without the
    ''' rotation or model-to-paper step.
    ''' </summary>
    Public Shared Function GetPlanPoint(cam360 As Baudoku.Cam360, xmlDoc As XMLStructure.XMLDocument.XMLDoc, planViewInfo As PlanViewInfo) As TORTERIOGeometrics.TORTERIOPoint
        Try
            'Berechnung der aktuellen Position
            Dim x_img1 As Double = 0
            Dim y_img1 As Double = 0
            Dim x_img2 As Double = 0
            Dim y_img2 As Double = 0

            'PixelWidth und PixelHeight immer quadratisch
            Dim pixelContent As Double = planViewInfo.viewInfo.pixelWidth

            Dim actualViewPort As XMLStructure.TORTERIOAcadViewport = xmlDoc.ViewPort(1)

            'Problem Plan ist nicht quadratisch
            Dim pixelAddX As Double = 0
            Dim pixelAddY As Double = 0

            Dim viewContent As Double = 0

            Dim planWidth As Double = planViewInfo.viewInfo.viewWidth
            Dim planHeight As Double = planViewInfo.viewInfo.viewHeight

            Dim pixelViewContentX As Double = 0
            Dim pixelViewContentY As Double = 0

            Dim scaling As Double = 0

            If planWidth > planHeight Then
                viewContent = planWidth
                pixelAddY = (pixelContent - (pixelContent * planHeight / planWidth)) / 2
                scaling = pixelContent / viewContent
            Else
                viewContent = planHeight
                pixelAddX = (pixelContent - (pixelContent * planWidth / planHeight)) / 2
                scaling = pixelContent / viewContent
            End If


            Dim transformPos As TORTERIOGeometrics.TORTERIOPoint = cam360.Position
            If xmlDoc.IsViewportAviable Then
                'Dreht Planpunkt um Plandrehung
                Dim planNullPoint As New TORTERIOGeometrics.TORTERIOPoint(actualViewPort.RotationNullPoint.x, actualViewPort.RotationNullPoint.y)
                Dim rotatePos As TORTERIOGeometrics.TORTERIOPoint = xmlDoc.GraphDoc.RotatePoint(planNullPoint, transformPos, actualViewPort.Rotation)
                Dim pos1 As TORTERIOGeometrics.TORTERIOPoint = actualViewPort.TransformModelPaper(rotatePos)
                transformPos = pos1
            End If
            x_img1 = scaling * (transformPos.X - planViewInfo.viewInfo.viewLeft) + pixelAddX
            y_img1 = scaling * (transformPos.Y - planViewInfo.viewInfo.viewBottom) + pixelAddY
            x_img2 = scaling * 100 + pixelAddX
            y_img2 = scaling * 100 + pixelAddY

            Return New TORTERIOGeometrics.TORTERIOPoint(x_img1, y_img1, x_img2, y_img2)
        Catch ex As Exception
            LogHandler.LogError(GetType(ViewInfo), "Fehler beim Auslesen des Planpuntes!", ex)
            MsgBox(ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A 16384-pixel image of a 16384 by 16384 view gives scaling 1 and no padding, so paper units
    ''' map one to one onto pixels.
    ''' </summary>
    Public Shared Function GetDefaultViewInfo() As ViewInfo
        Return New ViewInfo(16384, 16384, 16384)
    End Function
End Class
