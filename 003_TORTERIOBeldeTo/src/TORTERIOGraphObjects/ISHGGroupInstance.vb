' Places one instance of a shared group definition, looked up by BlockName in
' Document.GeomGroupDefinitions, at a position with its own scale, rotation and per-instance
' attribute texts. X, Y, Z, ScaleX, ScaleY and Rotation feed a Matrix3 cached in Matrix, and each
' setter clears that cache so Draw rebuilds it. Draw culls by screen extents, then lends its
' matrix, color and document to every definition element and text before drawing them. Selection
' registers grip points under name-built keys in Document.GripPoints, which DeselectMe and
' DrawGripPoints must rebuild identically. Drags keep transient offsets in pMoveDelta and
' pRotateDelta until MoveEnd or RotateEnd folds them into the stored position and rotation.
Imports System.Collections.Generic
Imports TORTERIO.BeldeTo.Math
Imports TORTERIO.BeldeTo.Math.RectangleIntersectionTest
Imports TORTERIO.BeldeTo.RtfEditor
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.TORTERIOCollections

Namespace TORTERIOGraphObjects

  <Serializable()>
  Public Class ISHGGroupInstance
    Inherits ISHGBase
    Implements System.Runtime.Serialization.ISerializable, Runtime.Serialization.IDeserializationCallback
    Implements ISnapPointPopulate
    Implements IGripPointMove

    Private pFilled As Boolean = False
    ''' <summary>
    ''' Insertion point; the constructor and the BasePoint setter copy it into X/Y/Z, but setting X
    ''' or Y alone does not update it.
    ''' </summary>
    Private pBasePoint As TORTERIOPoint
    ''' <summary>
    ''' Scale factors passed straight into Matrix3; the default of 1 leaves the definition unscaled.
    ''' </summary>
    Private pScaleX As Double = 1
    Private pScaleY As Double = 1

    ''' <summary>
    ''' True from the first RotateDelta until RotateEnd, so text start positions are captured only
    ''' once per rotation.
    ''' </summary>
    <NonSerialized()> Private pInRotate As Boolean = False
    ''' <summary>
    ''' Preview angle in degrees for the current rotation drag; it is absolute for the drag, not an
    ''' increment, and is 0 outside a drag.
    ''' </summary>
    <NonSerialized()> Private pRotateDelta As Double = 0
    Private pAttributes As ArrayList
    <NonSerialized()> Private pAttributesSynced As Boolean = False

    ''' <summary>
    ''' this checks if the attributes have the same parents as this group instance
    ''' </summary>
    Private Sub UpdateAttributeParents()
      If ((Me.Attributes IsNot Nothing) AndAlso (Me.Attributes.Count > 0)) Then
        For Each att As ISHGAttribute In Me.Attributes
          ' Re-links each attribute to this instance and its name; OnDeserialization calls this
          ' after loading.
          att.Parent = Me
          att.ParentElementName = Me.Name
        Next
      End If
    End Sub

    ''' <summary>
    ''' Lazily built cache, not serialized, of the definition's texts plus this instance's
    ''' attributes.
    ''' </summary>
    <NonSerialized()> Private pTextElements As List(Of ISHGSingleText)
    Private ReadOnly Property TextElements() As List(Of ISHGSingleText)
      Get
        ' Rebuilds when there is no cache or there are more attributes than cached entries, e.g.
        ' after an attribute is added; a count that does not grow keeps the old list.
        If pTextElements Is Nothing OrElse (Me.Attributes IsNot Nothing AndAlso pTextElements.Count < Me.Attributes.Count) Then
          ' Item is called without a ContainsKey check, so a definition must exist for BlockName.
          Dim tempgd As ISHGGroupDefinition = Me.Document.GeomGroupDefinitions.Item(Me.BlockName)
          ' Union drops duplicates by default equality, so an attribute object that is also a
          ' definition text appears once.
          pTextElements = New List(Of ISHGSingleText)(tempgd.TextElementDefinitions.Union(Me.Attributes.Cast(Of Object)().Select(Function(elemAtt) DirectCast(elemAtt, ISHGSingleText))))
        End If
        Return pTextElements
      End Get
    End Property

    Public Sub New()
      ' "GROUP_INS" is also the fixed part of the main grip point key used in SelectMe and
      ' DeselectMe.
      MyBase.New("", "GROUP_INS")
      Me.pBlockName = ""
    End Sub


    Public Sub New(ByVal Name As String, ByVal BlockName As String, ByVal Point As TORTERIOPoint)
      MyBase.New(Name, "GROUP_INS")
      ' Each X/Y/Z assignment also clears Matrix through the overriding setters.
      Me.X = Point.X
      Me.Y = Point.Y
      Me.Z = Point.Z
      Me.pBasePoint = Point
      Me.pBlockName = BlockName
    End Sub

    <System.ComponentModel.DisplayName("X"), _
     System.ComponentModel.Category("Geometrie")> _
    Public Overrides Property X As Double
      Get
        Return MyBase.X
      End Get
      Set(value As Double)
        MyBase.X = value
        ' Clearing the cached matrix forces Draw to rebuild it from the new position.
        MyBase.Matrix = Nothing
      End Set
    End Property

    <System.ComponentModel.DisplayName("Y"), _
     System.ComponentModel.Category("Geometrie")> _
    Public Overrides Property Y As Double
      Get
        Return MyBase.Y
      End Get
      Set(value As Double)
        MyBase.Y = value
        MyBase.Matrix = Nothing
      End Set
    End Property

    <System.ComponentModel.DisplayName("Z"), _
     System.ComponentModel.Category("Geometrie")> _
    Public Overrides Property Z As Double
      Get
        Return MyBase.Z
      End Get
      Set(value As Double)
        MyBase.Z = value
        MyBase.Matrix = Nothing
      End Set
    End Property

    <System.ComponentModel.DisplayName("Rotation"), _
     System.ComponentModel.Category("Geometrie")> _
    Public Overrides Property Rotation As Double
      Get
        ' Adding the drag delta makes Draw, Extends and Copy see the preview angle while a
        ' rotation is in progress.
        Return (MyBase.Rotation + Me.pRotateDelta)
      End Get
      Set(value As Double)
        ' Writes only the base rotation; an active pRotateDelta still applies on top.
        MyBase.Rotation = value
        MyBase.Matrix = Nothing
      End Set
    End Property


    <System.ComponentModel.DisplayName("BasisPunkt"), _
       System.ComponentModel.Category("Geometrie")> _
    Public Property BasePoint() As TORTERIOPoint
      Get
        Return Me.pBasePoint
      End Get
      Set(ByVal value As TORTERIOPoint)
        Me.pBasePoint = value
        ' Goes through the X/Y/Z setters so the cached matrix is cleared as well.
        Me.X = pBasePoint.X
        Me.Y = pBasePoint.Y
        Me.Z = pBasePoint.Z

        Me.SetAEInfo()
      End Set
    End Property

    <System.ComponentModel.DisplayName("Skalierung X"), _
       System.ComponentModel.Category("Geometrie")> _
    Public Property ScaleX() As Double
      Get
        Return Me.pScaleX
      End Get
      Set(ByVal value As Double)
        Me.pScaleX = value
        Me.Matrix = Nothing
      End Set
    End Property

    <System.ComponentModel.DisplayName("Skalierung Y"), _
       System.ComponentModel.Category("Geometrie")> _
    Public Property ScaleY() As Double
      Get
        Return Me.pScaleY
      End Get
      Set(ByVal value As Double)
        Me.pScaleY = value
        Me.Matrix = Nothing
      End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Property Attributes() As ArrayList
      Get
        ' The getter never returns Nothing; storing Nothing through the setter just makes the next
        ' read create an empty list.
        If Me.pAttributes Is Nothing Then Me.pAttributes = New ArrayList
        Return Me.pAttributes
      End Get
      Set(ByVal value As ArrayList)
        Me.pAttributes = value
      End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Overrides ReadOnly Property GraphObjectType() As GraphObjectType
      Get
        Return BeldeTo.GraphObjectType.GroupInstance
      End Get
    End Property

    ''' <summary>
    ''' Each attribute's AcadTag is the key into the attached objects' value collection; text is
    ''' assigned only when it differs, and a failing lookup skips just that attribute.
    ''' </summary>
    Public Sub RefreshAttributeValues()
      If (Me.AttachedObjects IsNot Nothing) Then
        For Each att As ISHGAttribute In Me.Attributes
          Try
            Dim datasource As String = att.AcadTag
            Dim data As TORTERIOCollections.TORTERIOStringDictonary = AttachedObjects.ThemeFieldValColl

            If data IsNot Nothing AndAlso (att.Text <> data.Item(datasource)) Then att.Text = data.Item(datasource)
          Catch ex As Exception
          End Try
        Next
      End If
    End Sub

    Public Overrides Sub Draw(ByVal g As System.Drawing.Graphics)
      ' Nothing is drawn when the definition is missing or ExtendError flags its extents.
      If Document.GeomGroupDefinitions.ContainsKey(Me.BlockName) AndAlso Not ExtendError() Then


        ' Culling is skipped while printing, so a printout includes every instance.
        If Not Me.Document.IsPrinting Then
          'decide whether to draw or not
          Dim ext As PointF() = ExtendsScreen()

          'ignore smaller than 5x5 pix
          If (System.Math.Abs(ext(0).X - ext(2).X) < 5 AndAlso System.Math.Abs(ext(0).Y - ext(2).Y) < 5) Then
            Return
          End If

          If Me.Document.Rotation <> 0 Then
            ' Undoes the document rotation about RotationNullPoint so the extents and the viewport
            ' are compared in the same frame.
            ext = Math.Math.RotatePoints(Me.Document.RotationNullPoint.ToPointF, ext, -Me.Document.Rotation)
          End If

          Dim viewport As TORTERIOPoint() = Me.Document.ViewPortScreen.ToPointArray

          'viewport zu rechteck umbauen
          Dim r1 As New Quadrilateral(ext(0), ext(1), ext(2), ext(3))
          Dim r2 As New Quadrilateral(viewport(0).ToPointF, viewport(1).ToPointF, viewport(2).ToPointF, viewport(3).ToPointF)
          ' Instances whose extents do not intersect the viewport are not drawn.
          If Not (RectangleIntersectionTest.IntersectionTest.CheckRectRectIntersection(r1, r2)) Then Return
        End If

        Dim def As ISHGGroupDefinition = Me.Document.GeomGroupDefinitions.Item(Me.BlockName)


        ' With no move in progress the cached matrix is reused; during a move it is rebuilt every
        ' frame with the offset, e.g. X=10 and offset 5 give translation 15.
        If ((Me.pMoveDelta Is Nothing) AndAlso (Matrix Is Nothing)) Then
          Matrix = New Matrix3(X, Y, ScaleX, ScaleY, Me.Rotation)
        ElseIf Me.pMoveDelta IsNot Nothing Then
          Matrix = New Matrix3(X + pMoveDelta.X, Y + pMoveDelta.Y, ScaleX, ScaleY, Me.Rotation)
        End If

        If Me.pSelected Then
          Me.DrawSelectionBorder(g)
        End If

        ' Definition elements are shared by all instances, so color, document and matrix are
        ' overwritten on them right before each draw and remain as the last drawn instance left
        ' them.
        For Each elem As ISHGBase In def.GeometryDefinitions
          If elem.UseAcadInstColor Then elem.ColorInt = Me.ColorInt
          elem.IsGeomGroupSubElement = True
          elem.Document = Me.Document
          elem.Matrix = Matrix
          elem.Draw(g)
        Next
        ' One renderer serves all texts; texts with empty Text are skipped.
        Using tr As New NativeTextRenderer(g, Me.Document.IsPrinting)
          For Each telem As ISHGSingleText In Me.TextElements
            telem.BlockName = Me.BlockName
            If telem.UseAcadInstColor Then telem.ColorInt = Me.ColorInt

            telem.IsGeomGroupSubElement = True
            telem.Document = Me.Document
            telem.Matrix = Me.Matrix
            If telem.Text <> String.Empty Then telem.Draw(tr)
          Next
        End Using


      End If

    End Sub

    ''' <summary>
    ''' Zeichnet die selection border.
    ''' </summary>
    Public Sub DrawSelectionBorder(ByVal g As Graphics)
      Try
        ' Swallowing exceptions below keeps a failed border from stopping the rest of Draw.
        If Me.ExtendError Then Return

        Dim border As PointF() = ExtendsScreen()

        If border Is Nothing Then Return

        ' Screen position of the instance, used as the pivot for turning the border.
        Dim basePt As TORTERIOPoint = TORTERIOPoint.FromPointF(Me.Document.TransformPoint(Me))


        ' Turns the corners into an axis-aligned frame around the pivot, so the 2-unit padding
        ' below can be applied along plain X and Y before turning back.
        For i As Integer = 0 To border.Length - 1
          border(i) = Math.Math.RotateVector(basePt, TORTERIOPoint.FromPointF(border(i)), Math.Math.DegreeToRad(Me.Rotation)).ToPointF
        Next

        Dim handlesize As Single = 2
        Dim newBorder(3) As PointF
        ' Each corner moves 2 units along both axes, with signs chosen per corner so the four
        ' points keep their order.
        newBorder(0) = New PointF(border(0).X - handlesize, border(0).Y + handlesize)
        newBorder(1) = New PointF(border(1).X + handlesize, border(1).Y + handlesize)
        newBorder(2) = New PointF(border(2).X + handlesize, border(2).Y - handlesize)
        newBorder(3) = New PointF(border(3).X - handlesize, border(3).Y - handlesize)

        For i As Integer = 0 To border.Length - 1
          newBorder(i) = Math.Math.RotateVector(basePt, TORTERIOPoint.FromPointF(newBorder(i)), Math.Math.DegreeToRad(-Me.Rotation)).ToPointF
        Next

        ' Translucent red fill (alpha 128) under a 2-pixel red outline.
        g.FillPolygon(New SolidBrush(Color.FromArgb(128, 200, 0, 0)), newBorder)
        g.DrawPolygon(New Pen(System.Drawing.Color.Red, 2), newBorder)
      Catch ex As Exception
      End Try
    End Sub

    Public Overrides Function GetBounds() As System.Drawing.RectangleF
      Dim result As Drawing.RectangleF

      Dim ext As TORTERIOPoint() = Me.Extends

      If ext IsNot Nothing AndAlso ext.Length > 1 Then
        ' Width and height are edge lengths from corner 0, so for a rotated instance the rectangle
        ' has the right size but is not an axis-aligned box around it.
        Dim widht As Double = (Math.Math.GetDist2d(ext(1), ext(0)))
        Dim height As Double = (Math.Math.GetDist2d(ext(3), ext(0)))
        result = New Drawing.RectangleF(ext(0).X, ext(0).Y, widht, height)
      Else
        ' Fallback when extents are missing: placed at the base point, using the base point's X
        ' and Y as width and height too.
        result = New Drawing.RectangleF(Me.pBasePoint.X, Me.pBasePoint.Y, Me.pBasePoint.X, Me.pBasePoint.Y)
      End If

      Return result
    End Function

    Public Overrides Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean
      If Not Me.ExtendError Then
        ' Converts the point into drawing coordinates before testing it against the transformed
        ' extents.
        Dim tempPt As TORTERIOPoint = Me.Document.TransformPointCAD(Point)

        If tempPt IsNot Nothing AndAlso Me.Document.GeomGroupDefinitions.ContainsKey(Me.BlockName) Then
          Dim ext As TORTERIOPoint() = Me.Extends

          If ext IsNot Nothing AndAlso ext.Length > 1 Then
            ' A PointInArea result of 1 counts as a hit; any other result is a miss.
            Return (Math.Math.PointInArea(tempPt, ext) = 1)
          End If
        End If
      End If

      Return False
    End Function

    Public Overrides Function PointOnObject(ByVal Point As TORTERIOPoint) As Integer
      ' Returns -1 for every point.
      Return -1
    End Function

    Public Overrides Function AreaIntersects(ByVal area() As TORTERIOPoint) As Boolean

    End Function

    Public Function Extends() As TORTERIOPoint()
      ' Returns Nothing when the definition is missing or has no extents; callers check for that
      ' before using corners.
      If Me.Document.GeomGroupDefinitions.ContainsKey(Me.BlockName) Then
        Dim gd As ISHGGroupDefinition = Me.Document.GeomGroupDefinitions.Item(Me.BlockName)

        If gd.Extents IsNot Nothing Then
          Dim orgExt As New List(Of TORTERIOPoint)

          ' Builds the four corners in order min, (maxX, minY), max, (minX, maxY), which makes 0/2
          ' and 1/3 diagonals.
          orgExt.Add(gd.Extents(0))
          orgExt.Add(New TORTERIOPoint(gd.Extents(1).X, gd.Extents(0).Y))
          orgExt.Add(gd.Extents(1))
          orgExt.Add(New TORTERIOPoint(gd.Extents(0).X, gd.Extents(1).Y))

          Dim tempMatrix As Matrix3

          ' Builds its own matrix instead of using the cached one, so extents are current even
          ' before the next Draw.
          If Me.pMoveDelta Is Nothing Then
            tempMatrix = New Matrix3(X, Y, ScaleX, ScaleY, Me.Rotation)
          Else
            tempMatrix = New Matrix3(X + pMoveDelta.X, Y + pMoveDelta.Y, ScaleX, ScaleY, Me.Rotation)
          End If

          Return tempMatrix.ConvertPoints(orgExt.ToArray)
        End If
      End If

      Return Nothing
    End Function

    Public Function ExtendsScreen() As PointF()
      Dim ext As TORTERIOPoint() = Me.Extends
      ' Screen-space version of Extends for culling and the selection border.
      Return Me.Document.TransformPoints(ext)
    End Function

    Public Shared Function ExtendsScreen(ByVal tbase As ISHGGroupInstance) As PointF()
      Dim ext As TORTERIOPoint() = tbase.Extends
      Return tbase.Document.TransformPoints(ext)
    End Function

    Public Overrides Sub DeselectMe()
      ' Keys must match those built in SelectMe and DrawGripPoints; invisible attributes never got
      ' grips, so they are skipped.
      Me.Document.GripPoints.Remove(Me.Name & "GROUP_INS" & "_" & 0)
      For Each att As ISHGAttribute In Me.Attributes
        If Not att.Invisible Then
          Me.Document.GripPoints.Remove(Me.Name & "__" & att.Name & "_ATT_GROUP_INS_" & 0)
        End If
      Next
      Me.Document.SelectedObjects.Remove(Me.Name)

      pSelected = False

      Document.NotifySelectionChangedSubscribers()
    End Sub

    Public Overrides Sub SelectMe(Optional MultiSelect As Boolean = False)
      ' Already selected objects and ones whose extents are flagged by ExtendError are left as
      ' they are.
      If Not Me.Document.SelectedObjects.ContainsKey(Me.Name) Then
        If Not ExtendError() Then
          Dim tgp As ISHGGripPoint
          If ShowGripPoints Then
            ' Grips are optional, but the object is selected even when ShowGripPoints is False.
            tgp = New ISHGGripPoint(New TORTERIOPoint(X, Y), Document, , Me, pIsReadonly)
            tgp.ShapeStyle = ISHGGripPoint.GripPointShapeStyle.Round
            Me.Document.GripPoints.Add(tgp, Me.Name & "GROUP_INS" & "_" & 0)
            For Each att As ISHGAttribute In Me.Attributes
              If Not att.Invisible Then
                ' Attribute X/Y are offsets from the instance position, so the grip sits at their
                ' sum; Tag lets MoveGripPoint tell attribute grips from the main grip.
                tgp = New ISHGGripPoint(New TORTERIOPoint(att.X + Me.X, att.Y + Me.Y), Me.Document, , Me, pIsReadonly)
                tgp.Tag = att
                tgp.ShapeStyle = ISHGGripPoint.GripPointShapeStyle.Triangle
                Me.Document.GripPoints.Add(tgp, Me.Name & "__" & att.Name & "_ATT_GROUP_INS_" & 0)
              End If
            Next
          End If
          Me.Document.Add2SelectedObject(Me, , MultiSelect)

          pSelected = True

          Document.NotifySelectionChangedSubscribers()
        End If
      End If
    End Sub

    Public Sub DrawGripPoints()
      If Me.ShowGripPoints Then
        ' Adds grips only when the main grip is absent and removes them all when grips are hidden,
        ' so repeated calls do not add duplicates.
        If Not Me.Document.GripPoints.ContainsKey(Me.Name & "GROUP_INS" & "_" & 0) Then
          Dim tgp As ISHGGripPoint
          tgp = New ISHGGripPoint(New TORTERIOPoint(X, Y), Document, , Me, pIsReadonly)
          tgp.ShapeStyle = ISHGGripPoint.GripPointShapeStyle.Round
          Me.Document.GripPoints.Add(tgp, Me.Name & "GROUP_INS" & "_" & 0)
          For Each att As ISHGAttribute In Me.Attributes
            If Not att.Invisible Then
              If Not Me.Document.GripPoints.ContainsKey(Me.Name & "__" & att.Name & "_ATT_GROUP_INS_" & 0) Then
                tgp = New ISHGGripPoint(New TORTERIOPoint(att.X + Me.X, att.Y + Me.Y), Me.Document, , Me, pIsReadonly)
                tgp.Tag = att
                tgp.ShapeStyle = ISHGGripPoint.GripPointShapeStyle.Triangle
                Me.Document.GripPoints.Add(tgp, Me.Name & "__" & att.Name & "_ATT_GROUP_INS_" & 0)
              End If
            End If
          Next
        End If
      Else
        If Me.Document.GripPoints.ContainsKey(Me.Name & "GROUP_INS" & "_" & 0) Then
          Me.Document.GripPoints.Remove(Me.Name & "GROUP_INS" & "_" & 0)
          For Each att As ISHGAttribute In Me.Attributes
            If Not att.Invisible Then
              If Me.Document.GripPoints.ContainsKey(Me.Name & "__" & att.Name & "_ATT_GROUP_INS_" & 0) Then
                Me.Document.GripPoints.Remove(Me.Name & "__" & att.Name & "_ATT_GROUP_INS_" & 0)
              End If
            End If
          Next
        End If
      End If
    End Sub

#Region "Childs"
    Public Overrides Sub AddChild(ByVal Child As ISHGBase)
      If Me.pChilds Is Nothing Then
        Me.pChilds = New TORTERIOHashArrayList
      End If
      ' The child's name serves as both key and value.
      Me.pChilds.Add(Child.Name, Child.Name)
      Me.SetAEInfo()
    End Sub

    Public Overrides Sub RemoveChild(ByVal Child As ISHGBase)
      ' Assumes AddChild has created the child list first.
      Me.pChilds.Remove(Child.Name)
      Me.SetAEInfo()
    End Sub

    Public Overrides Sub UpdateChilds()

    End Sub
#End Region

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
      ' Base fields come from the parameterless base constructor; SetObjectDataInternal then fills
      ' the serialized state.
      MyBase.New()
      Me.SetObjectDataInternal(info, context)
    End Sub

    Public Overridable Overloads Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
      Me.GetObjectDataInternal(info, context)
    End Sub


    Public Overridable Sub OnDeserialization(ByVal sender As Object) Implements Runtime.Serialization.IDeserializationCallback.OnDeserialization
      ' Restores the layer name from the layer object, refreshes attribute texts from attached
      ' data, then re-links attributes to this instance.
      If Not (Me.pLayer Is Nothing) Then Me.LayerName = Me.pLayer.Name
      Me.RefreshAttributeValues()
      Me.UpdateAttributeParents()
    End Sub

    Public Sub PopulateSnapPoint(ByVal Point As TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint

      ' The Point argument is ignored; one snap point is added at the base point.
      Me.Document.SnapPoints.Add(New ISHGSnapPoint(Me.BasePoint, 0, ISHGDocument.SnapModeEnum.GroupInstance, Me.Document))
    End Sub


    Public Overrides Sub MoveDelta(ByVal Point As TORTERIOPoint)
      ' Only the offset is stored; Draw and Extends apply it until MoveEnd.
      MyBase.pMoveDelta = Point
      MyBase.Document.NotifySubscribers()
    End Sub

    Public Overrides Sub MoveEnd()
      ' Requires MoveDelta to have run first; X=10 with offset (3, -2) ends at X=13 and Y two
      ' lower, and the base point keeps its Z and rotation.
      Me.X = Me.X + pMoveDelta.X
      Me.Y = Me.Y + pMoveDelta.Y
      Me.BasePoint = New TORTERIOPoint(Me.X, Me.Y, Me.BasePoint.Z, Me.BasePoint.Rotation)
      MyBase.pMoveDelta = Nothing
    End Sub

    Public Sub MoveGripPoint(ByVal GripPoint As ISHGGripPoint, ByVal Point As TORTERIOPoint) Implements IGripPointMove.MoveGripPoint
      ' A grip with no Tag is the main grip and moves the whole instance.
      If GripPoint.Tag Is Nothing Then
        'Position of groupinsend
        Dim dx As Double = (Point.X - Me.X)
        Dim dy As Double = (Point.Y - Me.Y)
        Me.X = Point.X
        Me.Y = Point.Y
        Me.BasePoint = New TORTERIOPoint(Me.X, Me.Y, Me.BasePoint.Z, Me.BasePoint.Rotation)
        ' Attribute offsets stay unchanged, so their grips are shifted by the same dx/dy; moving X
        ' from 10 to 14 shifts each by 4.
        For Each att As ISHGAttribute In Me.Attributes
          If Not att.Invisible Then
            Dim tkey As String = Me.Name & "__" & att.Name & "_ATT_GROUP_INS_" & 0
            If Me.Document.GripPoints.ContainsKey(tkey) Then
              Dim hgp As ISHGGripPoint = Me.Document.GripPoints.Item(tkey)
              hgp.X += dx
              hgp.Y += dy
            End If
          End If
        Next
      ElseIf TypeOf GripPoint.Tag Is ISHGAttribute Then
        Dim att As ISHGAttribute = GripPoint.Tag
        ' Stores the attribute as an offset; grip (15,7) on an instance at (10,5) gives (5,2).
        att.X = (Point.X - Me.X)
        att.Y = (Point.Y - Me.Y)
      End If
    End Sub

    Public Overrides Sub RotateDelta(radDegree As Double)
      If Not pInRotate Then
        pInRotate = True

        ' Start positions are saved once so each call rotates from the original, not from the
        ' previous preview.
        For Each t As ISHGSingleText In TextElements
          t.OrgBasePoint = New TORTERIOPoint(t.X, t.Y)
        Next
      End If

      pRotateDelta = radDegree

      For Each t As ISHGSingleText In TextElements
        ' Texts are rotated about the origin by the absolute delta, then each receives the
        ' opposite delta through its own RotateDelta.
        Dim newPos As TORTERIOPoint = Math.Math.RotateVector(New TORTERIOPoint(0, 0), t.OrgBasePoint, Math.Math.DegreeToRad(radDegree))
        t.X = newPos.X
        t.Y = newPos.Y

        t.RotateDelta(-pRotateDelta)
      Next
    End Sub

    Public Overrides Sub RotateEnd(abort As Boolean)
      If Not abort Then
        ' Committing adds the delta to the stored base rotation; aborting drops it and puts text
        ' positions back.
        pRot += pRotateDelta
      End If

      For Each t As ISHGSingleText In TextElements
        If abort Then
          t.X = t.OrgBasePoint.X
          t.Y = t.OrgBasePoint.Y
        End If

        t.RotateEnd(abort)
      Next

      pRotateDelta = 0.0
      ' Clears the matrix and the guard so the next Draw and the next rotation start from the
      ' committed state.
      MyBase.Matrix = Nothing
      pInRotate = False
    End Sub

    Public Overrides Function Copy() As Object
      Dim result As ISHGGroupInstance = Me.Document.AddGroupInstance("", Me.BlockName, Me.BasePoint)
      result.ScaleX = Me.ScaleX
      result.ScaleY = Me.ScaleY
      ' Rotation includes any active drag delta, so a copy made mid-rotation gets the preview
      ' angle.
      result.Rotation = Me.Rotation

      result.BasePoint = Me.BasePoint
      For Each att As ISHGAttribute In Me.Attributes
        ' Each attribute is copied with its own Copy, so the new instance does not share attribute
        ' objects with this one.
        result.Attributes.Add(att.Copy)
      Next

      CopyBase(result)

      Return result
    End Function

    Private Function ExtendError() As Boolean
      Dim result As Boolean = False
      Try

        If Me.Document.GeomGroupDefinitions.ContainsKey(Me.BlockName) Then
          Dim gd As ISHGGroupDefinition = Me.Document.GeomGroupDefinitions.Item(Me.BlockName)
          ' True only when the definition has at least two extents and both first Z values equal
          ' 10; any exception leaves the result False.
          If gd.Extents IsNot Nothing AndAlso gd.Extents.Length > 1 AndAlso gd.Extents(0).Z = 10 AndAlso gd.Extents(1).Z = 10 Then result = True
        End If
      Catch ex As Exception

      End Try
      Return result
    End Function

  End Class

End Namespace
