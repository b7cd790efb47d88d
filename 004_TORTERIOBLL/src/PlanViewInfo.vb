' Wraps a ViewInfo and completes it with drawing data from an XML document. FillAdditionalInfo
' takes the DWG path, derives the DWF name and copies the layout name. When a viewport is
' available, it also copies the model and paper corners, rotation, rotation origin and scaling of
' the viewport at index 1 into a fresh CadViewPort. CadViewPort is a plain holder for those
' numbers.
Imports TORTERIO.XMLStructure

Public Class PlanViewInfo

    Public Property viewInfo As ViewInfo

    Public Sub New()
    End Sub

    Public Sub New(viewInfo As ViewInfo)
        Me.New()

        Me.viewInfo = viewInfo
    End Sub

    Public Sub FillAdditionalInfo(xmlDoc As XMLDocument.XMLDoc)

        ' A missing viewInfo is replaced by the default first, so an instance made with the
        ' parameterless constructor still gets filled.
        If Me.viewInfo Is Nothing Then
            Me.viewInfo = ViewInfo.GetDefaultViewInfo()
        End If

        If xmlDoc IsNot Nothing AndAlso Me.viewInfo IsNot Nothing Then

            ' In VB a string compared with = Nothing is also true for an empty string, so both
            ' cases give "".
            Me.viewInfo.dwgName = If(xmlDoc.DWGPath = Nothing, "", xmlDoc.DWGPath)
            ' String.Replace is case-sensitive: plan.dwg becomes plan.dwf, but PLAN.DWG stays as
            ' it is.
            Me.viewInfo.dwfName = Me.viewInfo.dwgName.Replace(".dwg", ".dwf")
            Me.viewInfo.dwgLayoutName = xmlDoc.LayoutName

            ' A new CadViewPort is set every time, so without a viewport all its values are zero
            ' and any earlier viewport data is dropped.
            Me.viewInfo.cadViewPort = New CadViewPort()

            If xmlDoc.IsViewportAviable Then

                Dim acadViewport As TORTERIOAcadViewport = xmlDoc.ViewPort(1)

                Me.viewInfo.cadViewPort.modelLLx = acadViewport.ModelLL.x
                Me.viewInfo.cadViewPort.modelLLy = acadViewport.ModelLL.y
                Me.viewInfo.cadViewPort.modelURx = acadViewport.ModelUR.x
                Me.viewInfo.cadViewPort.modelURy = acadViewport.ModelUR.y

                Me.viewInfo.cadViewPort.paperLLx = acadViewport.PaperLL.x
                Me.viewInfo.cadViewPort.paperLLy = acadViewport.PaperLL.y
                Me.viewInfo.cadViewPort.paperURx = acadViewport.PaperUR.x
                Me.viewInfo.cadViewPort.paperURy = acadViewport.PaperUR.y

                Me.viewInfo.cadViewPort.rotation = acadViewport.Rotation

                Me.viewInfo.cadViewPort.rotationNullPointX = acadViewport.RotationNullPoint.x
                Me.viewInfo.cadViewPort.rotationNullPointY = acadViewport.RotationNullPoint.y

                Me.viewInfo.cadViewPort.scalingX = acadViewport.ScalingX
                Me.viewInfo.cadViewPort.scalingY = acadViewport.ScalingY

            End If

        End If

    End Sub

    Public Shared Function GetDefaultPlanViewInfo() As PlanViewInfo

        Return New PlanViewInfo(ViewInfo.GetDefaultViewInfo())

    End Function

End Class

Public Class CadViewPort

    Public Property modelLLx As Double
    Public Property modelLLy As Double
    Public Property modelURx As Double
    Public Property modelURy As Double
    Public Property paperLLx As Double
    Public Property paperLLy As Double
    Public Property paperURx As Double
    Public Property paperURy As Double
    Public Property rotation As Double
    Public Property rotationNullPointX As Double
    Public Property rotationNullPointY As Double
    Public Property scalingX As Double
    Public Property scalingY As Double

    Public Sub New()
    End Sub

    ''' <summary>
    ''' rotationNullPointX/Y and scalingX/Y are not parameters here and stay 0.
    ''' </summary>
    Public Sub New(modelLLx As Double, modelLLy As Double,
                   modelURx As Double, modelURy As Double,
                   paperLLx As Double, paperLLy As Double,
                   paperURx As Double, paperURy As Double,
                   rotation As Double)
        Me.New()

        Me.modelLLx = modelLLx
        Me.modelLLy = modelLLy
        Me.modelURx = modelURx
        Me.modelURy = modelURy

        Me.paperLLx = paperLLx
        Me.paperLLy = paperLLy
        Me.paperURx = paperURx
        Me.paperURy = paperURy

        Me.rotation = rotation

    End Sub

End Class
