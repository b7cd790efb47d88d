' Draws a placed icon, bitmap or metafile as a graph object on a document. It also handles hit
' testing, selection grip points, moving, copying and custom serialization. Draw, PointInObject
' and GetBounds share one sizing rule: the native pixel size is used, unless Scaled is set, in
' which case the document-transformed Width and Height times the absolute Scale replace it. Draw
' and PointInObject then pass that size through CorrectBasePointAlign to get the top-left corner.
' A set icon always takes precedence over an image. Moving is two-step: MoveDelta stores a pending
' offset that Draw adds, and MoveEnd commits it to X and Y, so MoveEnd needs a preceding
' MoveDelta.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.Serialization
Imports TORTERIO.BeldeTo.DXF
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIOGraphObjects
    ''' <summary>
    ''' Klasse für Bitmaps
    ''' </summary>
    <Serializable()>
    Public Class ISHGIcon
        Inherits ISHGBase
        Implements ISerializable
        Implements IDeserializationCallback
        ''' <summary>
        ''' When not Nothing, this icon is used instead of any image in Draw, PointInObject,
        ''' GetBounds and Copy.
        ''' </summary>
        Private pIcon As Icon
        Private pImage As Image
        ''' <summary>
        ''' When non-empty and a layer is assigned, the Image getter fetches the picture from the
        ''' layer by this name, and pImage is ignored.
        ''' </summary>
        Private pImageName As String
        ''' <summary>
        ''' Width and height in CAD units; they only affect drawing and hit testing while pScaled is
        ''' True, multiplied by the absolute value of pScale.
        ''' </summary>
        Private pWidth As Double
        Private pHeight As Double
        Private pScale As Double = 1
        ''' <summary>
        ''' False draws at native pixel size and adds the offsets as raw screen units; True takes
        ''' the size and offsets from CAD values converted through the document.
        ''' </summary>
        Private pScaled As Boolean = False
        Private pBasePointAlign As ContentAlignment
        ''' <summary>
        ''' Stored as an ARGB integer; Draw skips colour keying while it equals fully transparent or
        ''' black.
        ''' </summary>
        Private pTransparentColor As Integer = Color.Transparent.ToArgb()
        ''' <summary>
        ''' Set by the Image setter for metafiles and cleared by the Icon setter; when True, the
        ''' pixel size is divided by the image resolution.
        ''' </summary>
        Private pIsMetaFile As Boolean = False
        Private pOffsetX As Double = 0
        Private pOffsetY As Double = 0
        ''' <summary>
        ''' Only used by Draw when a non-identity Matrix is present; the point is then mapped
        ''' through the matrix instead of using the object's own X/Y.
        ''' </summary>
        Private pBasePoint As TORTERIOPoint
        ''' <summary>
        ''' Set when Draw has produced a colour-keyed copy, and cleared when TransparentColor
        ''' changes; excluded from serialization.
        ''' </summary>
        <NonSerialized> Private pMadeTransparent As Boolean = False
        <NonSerialized> Private Shared m_TypeFieldInfo As Dictionary(Of String, FieldInfo)
        ''' <summary>
        ''' Draw compares pTransparentColor against these two values to decide whether to key out a
        ''' colour.
        ''' </summary>
        Private Shared ReadOnly COLOR_TRANS As Integer = Color.Transparent.ToArgb()
        Private Shared ReadOnly COLOR_BLACK As Integer = Color.Black.ToArgb()


        <DisplayName("Icon")>
        <Category("Symbolinfo")>
        Public Shadows Property Icon As Icon
            Get
                Return pIcon
            End Get
            Set(value As Icon)
                SetAEInfo()
                pIcon = value
                ' An icon is drawn with DrawIcon, so the metafile resolution scaling must not
                ' apply to it.
                pIsMetaFile = False
            End Set
        End Property

        <DisplayName("Bild")>
        <Category("Symbolinfo")>
        Public Shadows Property Image As Image
            Get
                ' The layer's named image wins over the stored one, so assigning Image has no
                ' visible effect while ImageName is set and a layer exists.
                If pImageName <> String.Empty AndAlso Layer IsNot Nothing Then
                    Return Layer.GetImage(pImageName)
                Else
                    Return pImage
                End If
            End Get
            Set(value As Image)
                SetAEInfo()
                pImage = value
                ' Flags metafiles so their pixel size is later divided by the resolution; for
                ' example, 960 pixels at 96 dpi becomes 10.
                pIsMetaFile = TypeOf value Is Imaging.Metafile
            End Set
        End Property

        <DisplayName("Referenzbildname")>
        <Category("Symbolinfo")>
        Public Property ImageName As String
            Get
                Return pImageName
            End Get
            Set(value As String)
                pImageName = value
            End Set
        End Property

        <DisplayName("Breite (CAD Koordinaten)")>
        <Category("Geometrie")>
        Public Shadows Property Width As Double
            Get
                Return pWidth
            End Get
            Set(value As Double)
                pWidth = value
            End Set
        End Property

        <DisplayName("Höhe (CAD Koordinaten)")>
        <Category("Geometrie")>
        Public Shadows Property Height As Double
            Get
                Return pHeight
            End Get
            Set(value As Double)
                pHeight = value
            End Set
        End Property

        <DisplayName("Skalierfaktor")>
        <Category("Geometrie")>
        Public Shadows Property Scale As Double
            Get
                Return pScale
            End Get
            Set(value As Double)
                pScale = value
            End Set
        End Property

        <DisplayName("Skalieren")>
        <Category("Geometrie")>
        Public Shadows Property Scaled As Boolean
            Get
                Return pScaled
            End Get
            Set(value As Boolean)
                pScaled = value
            End Set
        End Property

        <DisplayName("Ausrichtung")>
        <Category("Geometrie")>
        Public Shadows Property BasePointAlign As ContentAlignment
            Get
                Return pBasePointAlign
            End Get
            Set(value As ContentAlignment)
                pBasePointAlign = value
            End Set
        End Property

        <DisplayName("Transparenzfarbe")>
        <Category("Geometrie")>
        Public Shadows Property TransparentColor As Color
            Get
                Return Color.FromArgb(pTransparentColor)
            End Get
            Set(value As Color)
                ' Stored as ARGB so the colour round-trips through serialization as a plain
                ' integer.
                pTransparentColor = value.ToArgb()
                pMadeTransparent = False
            End Set
        End Property

        <DisplayName("Offset X")>
        <Category("Geometrie")>
        Public Shadows Property OffsetX As Double
            Get
                Return pOffsetX
            End Get
            Set(value As Double)
                pOffsetX = value
            End Set
        End Property

        <DisplayName("Offset Y")>
        <Category("Geometrie")>
        Public Shadows Property OffsetY As Double
            Get
                Return pOffsetY
            End Get
            Set(value As Double)
                pOffsetY = value
            End Set
        End Property

        <DisplayName("Basispunkt")>
        <Category("Geometrie")>
        Public Shadows Property BasePoint As TORTERIOPoint
            Get
                Return pBasePoint
            End Get
            Set(value As TORTERIOPoint)
                pBasePoint = value
                ' Setting the base point also moves the object's X/Y onto it, keeping both
                ' positions equal until one of them is changed separately.
                X = pBasePoint.X
                Y = pBasePoint.Y
            End Set
        End Property

        <Browsable(False)>
        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
            Get
                Return TORTERIO.BeldeTo.GraphObjectType.Icon
            End Get
        End Property

        Public Overrides Sub Draw(g As Graphics)
            Try
                ' A frozen or non-plotable layer suppresses drawing entirely; any exception below
                ' ends this object's drawing without being reported.
                If Not Layer.Frozen And LayerPlotable Then
                    Dim Point As PointF
                    ' Drawing starts from the object's own coordinates, because the object itself
                    ' is usable as a TORTERIOPoint.
                    Dim BP As TORTERIOPoint = Me
                    Dim rot As Double = pRot
                    ' Under a non-identity matrix, the stored base point is mapped and the matrix
                    ' rotation is added to pRot; without a base point, both stay unchanged.
                    If Not Matrix Is Nothing AndAlso Not Matrix.IsIdentity Then
                        If Not pBasePoint Is Nothing Then
                            BP = Matrix.ConvertPoint(pBasePoint)
                            rot = pRot + Math.Math.DegreeToRad(Matrix.RotateAngle)
                        End If
                    End If
                    ' A pending move offset is added in world coordinates before the conversion to
                    ' screen, so the preview follows the drag.
                    If pMoveDelta Is Nothing Then
                        Point = Document.TransformPoint(BP)
                    Else
                        Point = Document.TransformPoint(New TORTERIOPoint(BP.X + pMoveDelta.X, BP.Y + pMoveDelta.Y))
                    End If
                    ' Fixed-screen objects ignore the world position and use the stored screen
                    ' point, when one exists.
                    If pFixedScreen Then
                        If Not pScreenPoint Is Nothing Then
                            Point = pScreenPoint.ToPointF()
                        End If
                    End If

                    ' The untouched clone restores the caller's transform at the end; the second
                    ' clone receives the rotation for this object only.
                    Dim KTransMatrix As Drawing2D.Matrix = g.Transform.Clone()
                    Dim transMatrix As Drawing2D.Matrix = g.Transform.Clone()
                    ' Converts radians to degrees and negates them, rotating about the screen
                    ' anchor; for example, rot = π/2 gives -90 degrees.
                    transMatrix.RotateAt(-360 * (rot / (System.Math.PI * 2)), New PointF(Point.X, Point.Y))
                    g.Transform = transMatrix

                    Dim iwidth As Single
                    Dim iheight As Single

                    Dim dispImage As Object = Nothing
                    Dim drawAsImage As Boolean = True
                    ' An icon is preferred and drawn with DrawIcon; otherwise the image path is
                    ' used, with optional colour keying.
                    If Not pIcon Is Nothing Then
                        iwidth = pIcon.Width
                        iheight = pIcon.Height
                        drawAsImage = False
                        dispImage = pIcon
                    ElseIf Not Image Is Nothing Then
                        iwidth = Image.Width
                        iheight = Image.Height
                        If pIsMetaFile Then
                            iwidth = iwidth / Image.HorizontalResolution
                            iheight = iheight / Image.VerticalResolution
                        End If
                        ' If building the keyed copy fails, dispImage stays Nothing, and the size
                        ' check below then skips drawing.
                        Try
                            Dim CurImg = Image
                            ' Keys out a colour only for plain Bitmap instances (compared by type
                            ' name) when the colour is neither transparent nor black. It works on
                            ' a new Bitmap copy, so the shared image is left unchanged.
                            If pTransparentColor <> COLOR_TRANS AndAlso pTransparentColor <> COLOR_BLACK AndAlso Image.GetType().Name = GetType(Bitmap).Name Then
                                pMadeTransparent = True
                                Dim img As Image = New Bitmap(Image)
                                Dim transcolor As Color = Color.FromArgb(pTransparentColor)
                                If transcolor.A = 255 Then
                                    ' nur Farbe übergeben, Alpha ist immer 255!
                                    transcolor = Color.FromArgb(0, transcolor.R, transcolor.G, transcolor.B)
                                End If
                                CType(img, Bitmap).MakeTransparent(transcolor)
                                dispImage = img
                            Else
                                dispImage = Image
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                    ' In scaled mode, the CAD size becomes screen pixels. If one dimension comes
                    ' out 0, it follows the image aspect ratio: a 200×100 image with a scaled
                    ' height of 50 gets a width of 100.
                    If pScaled Then
                        iwidth = pDocument.TransformDist2d((pWidth * System.Math.Abs(pScale)))
                        iheight = pDocument.TransformDist2d((pHeight * System.Math.Abs(pScale)))
                        If Not Image Is Nothing Then
                            If iwidth = 0 Then
                                iwidth = iheight * (Image.Width / Image.Height)
                            ElseIf iheight = 0 Then
                                iheight = iwidth * (Image.Height / Image.Width)
                            End If
                        End If
                    End If

                    ' Anything smaller than 2 pixels in either direction, or with nothing to draw,
                    ' is skipped; alignment and offsets apply only to drawn objects.
                    If iwidth >= 2 AndAlso iheight >= 2 AndAlso Not dispImage Is Nothing Then
                        Point = Me.CorrectBasePointAlign(Point, iwidth, iheight)

                        ' The selection box is painted before the picture, so the picture lies
                        ' over the translucent fill.
                        If pSelected Then
                            DrawSelectionBorder(g, Point, iwidth, iheight)
                        End If

                        If drawAsImage Then
                            ' Matrix scaling affects only the image path; icons keep the rectangle
                            ' computed above.
                            If Not Matrix Is Nothing AndAlso Not Matrix.IsIdentity Then
                                iheight = CSng(iheight * Matrix.ScaleX)
                                iwidth = CSng(iwidth * Matrix.ScaleY)
                            End If
                            g.DrawImage(CType(dispImage, Image), Point.X, Point.Y, iwidth, iheight)
                        Else
                            ' The icon rectangle is built from values rounded by CInt, so
                            ' fractional screen positions snap to whole pixels.
                            g.DrawIcon(Icon, New Rectangle(CInt(Point.X), CInt(Point.Y), CInt(iwidth), CInt(iheight)))
                        End If
                    End If
                    ' Restores the transform saved before the rotation, so later objects are not
                    ' drawn rotated.
                    g.ResetTransform()
                    g.Transform = KTransMatrix

                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Turns the anchor point into the top-left corner of a width×height box so that the anchor
        ''' lands at the aligned spot. The offsets are added afterwards. For example, MiddleCenter
        ''' with a 40×20 box at (100,100) gives (80,90) before offsets. PointF is a structure passed
        ''' ByVal, so the caller's value changes only through the return value.
        ''' </summary>
        Private Function CorrectBasePointAlign(ByVal Point As PointF, ByVal Width As Single, ByVal Height As Single) As PointF
            Select Case pBasePointAlign
                ' TopLeft already has the anchor at the corner, so no shift is needed.
                Case ContentAlignment.TopLeft
                Case ContentAlignment.TopCenter
                    Point.X = Point.X - (Width / 2)
                Case ContentAlignment.TopRight
                    Point.X = Point.X - Width
                Case ContentAlignment.MiddleLeft
                    Point.X = Point.X
                    Point.Y = Point.Y - (Height / 2)
                Case ContentAlignment.MiddleCenter
                    Point.X = Point.X - (Width / 2)
                    Point.Y = Point.Y - (Height / 2)
                Case ContentAlignment.MiddleRight
                    Point.X = Point.X - Width
                    Point.Y = Point.Y - (Height / 2)
                Case ContentAlignment.BottomLeft
                    Point.Y = Point.Y - Height
                Case ContentAlignment.BottomCenter
                    Point.X = Point.X - (Width / 2)
                    Point.Y = Point.Y - Height
                Case ContentAlignment.BottomRight
                    Point.X = Point.X - Width
                    Point.Y = Point.Y - Height
            End Select
            ' Scaled offsets are CAD distances converted through the document, and the sign of the
            ' raw offset is multiplied onto the converted distance. Unscaled offsets are added
            ' directly as screen units.
            If pScaled Then
                Point.X += If(pOffsetX < 0, -1, 1) * pDocument.TransformDist2d(pOffsetX)
                Point.Y += If(pOffsetY < 0, -1, 1) * pDocument.TransformDist2d(pOffsetY)
            Else
                Point.X += pOffsetX
                Point.Y += pOffsetY
            End If
            Return Point
        End Function

        ''' <summary>
        ''' Paints a half-transparent red fill (alpha 128) over the picture area and a 2-pixel red
        ''' frame drawn 2 pixels outside it.
        ''' </summary>
        Private Sub DrawSelectionBorder(ByVal g As Graphics, ByVal basePoint As PointF, ByVal width As Single, ByVal height As Single)
            g.FillRectangle(New SolidBrush(Color.FromArgb(128, 200, 0, 0)), basePoint.X, basePoint.Y, width, height)
            g.DrawRectangle(New Pen(Color.Red, 2), basePoint.X - 2, basePoint.Y - 2, width + 4, height + 4)
        End Sub

        ''' <summary>
        ''' Returns False when there is neither an icon nor an image. Otherwise the click is rotated
        ''' back by pRot around the screen anchor and tested against the aligned, axis-parallel box,
        ''' with edges counted as inside. Unlike Draw, it ignores the matrix, the base point and any
        ''' pending move.
        ''' </summary>
        Public Overrides Function PointInObject(ClickPoint As TORTERIOPoint) As Boolean
            If Icon Is Nothing AndAlso Image Is Nothing Then
                Return False
            Else
                Dim MiddlePoint As PointF
                MiddlePoint = Document.TransformPoint(Me)
                If pFixedScreen Then
                    If Not pScreenPoint Is Nothing Then
                        MiddlePoint = pScreenPoint.ToPointF()
                    End If
                End If
                Dim ret As Boolean = False
                Dim iconsize As Size
                Dim iconwidth As Single
                Dim iconheight As Single
                If Not pIcon Is Nothing Then
                    iconsize = New Size(pIcon.Width, pIcon.Height)
                    ret = True
                    iconwidth = pIcon.Width
                    iconheight = pIcon.Height
                ElseIf Not Image Is Nothing Then
                    iconsize = New Size(Image.Width, Image.Height)
                    ret = True
                    iconwidth = Image.Width
                    iconheight = Image.Height
                    If pIsMetaFile Then
                        iconwidth = iconwidth / pImage.HorizontalResolution
                        iconheight = iconheight / pImage.VerticalResolution
                    End If
                End If
                ' In scaled mode, the test box takes the converted CAD size, rounded to whole
                ' pixels by CInt.
                If pScaled Then
                    iconsize.Width = CInt(pDocument.TransformDist2d((pWidth * System.Math.Abs(pScale))))
                    iconsize.Height = CInt(pDocument.TransformDist2d((pHeight * System.Math.Abs(pScale))))

                    If iconwidth = 0 Then
                        iconwidth = iconheight * (pImage.Width / pImage.Height)
                    ElseIf iconheight = 0 Then
                        iconheight = iconwidth * (pImage.Height / pImage.Width)
                    End If

                End If
                ' Rotating the click rather than the box lets the containment test below stay a
                ' simple rectangle comparison.
                If pRot <> 0 Then
                    ClickPoint = Math.Math.RotateVector(TORTERIOPoint.FromPointF(MiddlePoint), ClickPoint, pRot)
                End If
                ' The same alignment and offsets as in Draw are applied, so the hit box matches
                ' the drawn picture.
                MiddlePoint = Me.CorrectBasePointAlign(MiddlePoint, iconsize.Width, iconsize.Height)
                If ret Then
                    If ClickPoint.X >= MiddlePoint.X AndAlso ClickPoint.X <= MiddlePoint.X + iconsize.Width AndAlso ClickPoint.Y >= MiddlePoint.Y AndAlso ClickPoint.Y <= MiddlePoint.Y + iconsize.Height Then
                        ret = True
                    Else
                        ret = False
                    End If
                End If
                Return ret
            End If
        End Function

        Public Overrides Function PointOnObject(Point As TORTERIOPoint) As Integer
            Return -1
        End Function

        ''' <summary>
        ''' Builds a world rectangle of the GetBounds size centred on X/Y, whatever the alignment,
        ''' and reports True if the area polygon yields any intersection point with it. With empty
        ''' bounds, the rectangle shrinks to the point X/Y.
        ''' </summary>
        Public Overrides Function AreaIntersects(area() As TORTERIOPoint) As Boolean
            Dim rectbound As RectangleF = GetBounds()
            Dim myRect As TORTERIORectangle = New TORTERIORectangle(X, Y, 0, 0)
            If rectbound <> RectangleF.Empty Then
                myRect.Left -= rectbound.Width / 2
                myRect.Bottom -= rectbound.Height / 2
                myRect.Right = myRect.Left + rectbound.Width
                myRect.Top = myRect.Bottom + rectbound.Height
            End If
            Dim result As List(Of TORTERIOPoint) = Math.Math.IntersectionAreaWithArea(area, myRect.ToPointArray())
            Return result IsNot Nothing AndAlso result.Count > 0
        End Function

        Public Sub New()
            ' Every constructor passes the type tag "ICON" to the base class.
            MyBase.New("", "ICON")
        End Sub
        Public Sub New(ByVal Name As String)
            MyBase.New(Name, "ICON")
        End Sub
        ''' <summary>
        ''' Position and base point come from the same Point, so X/Y and pBasePoint start equal.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal GIcon As Icon)
            MyBase.New(Name, "ICON")
            pIcon = GIcon
            Me.X = Point.X
            Me.Y = Point.Y
            pBasePoint = Point
        End Sub
        Public Sub New(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal GImage As Image)
            MyBase.New(Name, "ICON")
            pImage = GImage
            Me.X = Point.X
            Me.Y = Point.Y
            pBasePoint = Point
        End Sub

        Public Overrides Sub DeselectMe()
            ' The suspend/resume pair brackets the selection changes; the grip key must match the
            ' one built in SelectMe.
            Document.SuspendAE()
            pSelected = False
            Document.GripPoints.Remove(Name & "ICO_0")
            Document.RemoveSelectedObject(Me, False)
            Document.ResumeAE()
        End Sub

        Public Overrides Sub SelectMe(Optional ByVal MultiSelect As Boolean = False)
            Document.SuspendAE()
            ' The presence of the grip key serves as the already-selected test, so a second call
            ' on a selected object does nothing.
            If Document.GripPoints(Name & "ICO_0") Is Nothing Then
                If ShowGripPoints Then
                    If pFixedScreen Then
                        ' A fixed-screen object gets its grip at the stored screen point, and the
                        ' grip is flagged as fixed-screen too.
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(pScreenPoint.X, pScreenPoint.Y, 0), Document, -1, Me, pIsReadonly), Name & "ICO_" & 0)
                        CType(Document.GripPoints(Name & "ICO_" & 0), ISHGGripPoint).FixedScreen = pFixedScreen
                    Else
                        Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(X, Y, 0), Document, -1, Me, pIsReadonly), Name & "ICO_" & 0)
                    End If
                End If
                Document.Add2SelectedObject(Me, False, MultiSelect)
                pSelected = True
                Document.NotifySelectionChangedSubscribers()
            End If
            Document.ResumeAE()
        End Sub

        ''' <summary>
        ''' Returns the world position X/Y with a width and height converted from pixel sizes.
        ''' Scaled images convert the CAD size first. Without a document, the result is
        ''' RectangleF.Empty.
        ''' </summary>
        Public Overrides Function GetBounds() As RectangleF
            Dim ret As New RectangleF
            If Not Document Is Nothing Then
                ret.X = X
                ret.Y = Y
                If Not pIcon Is Nothing Then
                    ret.Width = Document.TransformDist2d(New Point(0, 0), New Point(Icon.Width, 0)).X
                    ret.Height = Document.TransformDist2d(New Point(0, 0), New Point(0, Icon.Height)).Y
                ElseIf Not Image Is Nothing Then
                    Dim iwidth As Single = Image.Width
                    Dim iheight As Single = Image.Height
                    If pScaled Then
                        iwidth = pDocument.TransformDist2d((pWidth * System.Math.Abs(pScale)))
                        iheight = pDocument.TransformDist2d((pHeight * System.Math.Abs(pScale)))
                    End If
                    ret.Width = Document.TransformDist2d(New Point(0, 0), New Point(iwidth, 0)).X
                    ret.Height = Document.TransformDist2d(New Point(0, 0), New Point(0, iheight)).Y
                End If
                Return ret
            Else
                Return RectangleF.Empty
            End If
        End Function


        Public Overrides Sub AddChild(Child As ISHGBase)
            ' Children are keyed by their name in pChilds.
            pChilds.Add(Child.Name, Child.Name)
            SetAEInfo()
        End Sub

        Public Overrides Sub RemoveChild(Child As ISHGBase)
            pChilds.Remove(Child.Name)
        End Sub

        Public Overrides Sub UpdateChilds()
        End Sub

        Public Overrides Sub MoveDelta(Point As TORTERIOPoint)
            ' Only stores the pending offset and requests a repaint; Draw adds it until MoveEnd
            ' commits it.
            pMoveDelta = Point
            Document.NotifySubscribers(RectangleF.Empty, Nothing)
        End Sub

        Public Overrides Sub MoveEnd()
            ' Needs a preceding MoveDelta, because pMoveDelta is dereferenced and then cleared.
            X = X + pMoveDelta.X
            Y = Y + pMoveDelta.Y
            pMoveDelta = Nothing
        End Sub

        Public Overrides Sub RotateDelta(radDegree As Double)
        End Sub

        Public Overrides Sub RotateEnd(abort As Boolean)
        End Sub

        Public Overrides Function Copy() As Object
            Dim ret As ISHGIcon
            If Not pIcon Is Nothing Then
                ' The copy is created through the document at this object's position, with an
                ' empty name; an icon is preferred over an image.
                ret = pDocument.AddIcon("", Me, pIcon)
            Else
                ret = pDocument.AddIcon("", Me, Image)
            End If
            If Not pAttachedObjects Is Nothing Then
                ' Attached objects are copied through their ICopyAble implementation rather than
                ' shared.
                ret.pAttachedObjects = DirectCast(pAttachedObjects, ICopyAble).Copy()
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Konstruktor für Deserialisierung (Laden einer Datei)
        ''' </summary>
        Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' Fields are restored by reflection, with CustomSetObjectDataInternalFunc converting
            ' each entry. An identity matrix is then dropped to Nothing, so Draw's matrix checks
            ' skip it.
            MyBase.New()
            SetObjectDataInternal(info, context, New CustomSetObjectDataInternal(AddressOf CustomSetObjectDataInternalFunc))
            If Not Matrix Is Nothing AndAlso Matrix.IsIdentity Then
                Matrix = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Assigns one stored entry to its field. ContentAlignment is written as an Integer and
        ''' cast back here. Other entries whose stored type name differs from the field type are
        ''' converted via SerializationInfo.GetValue.
        ''' </summary>
        Private Sub CustomSetObjectDataInternalFunc(ByVal fieldinfo As FieldInfo, ByVal info As SerializationInfo, ByVal entry As SerializationEntry, ByVal context As StreamingContext)
            If entry.ObjectType.Name = fieldinfo.FieldType.Name Then
                If fieldinfo.FieldType.FullName = GetType(ContentAlignment).FullName Then
                    fieldinfo.SetValue(Me, CType(entry.Value, ContentAlignment))
                Else
                    fieldinfo.SetValue(Me, entry.Value)
                End If
            Else
                If fieldinfo.FieldType.FullName = GetType(ContentAlignment).FullName Then
                    fieldinfo.SetValue(Me, CType(entry.Value, ContentAlignment))
                Else
                    Dim obj As Object = info.GetValue(entry.Name, fieldinfo.FieldType)
                    fieldinfo.SetValue(Me, obj)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Objekt für Serialisierung vorbereiten. Es werden alle Objektattribute in die SerializationInfo eingetragen.
        ''' </summary>
        Public Overridable Shadows Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
            ' Every field is written by GetObjectDataInternalCustomFunc; this type shadows rather
            ' than overrides the base implementation.
            GetObjectDataInternal(info, context, New CustomGetObjectDataInternal(AddressOf GetObjectDataInternalCustomFunc))
        End Sub

        Private Sub GetObjectDataInternalCustomFunc(ByVal fieldinfo As FieldInfo, ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' The alignment is stored as a plain Integer, matching the cast in
            ' CustomSetObjectDataInternalFunc.
            If fieldinfo.Name = "pBasePointAlign" Then
                info.AddValue(fieldinfo.Name, CInt(fieldinfo.GetValue(Me)))
            Else
                info.AddValue(fieldinfo.Name, fieldinfo.GetValue(Me))
            End If
        End Sub

        Public Overridable Shadows Sub OnDeserialization(ByVal sender As Object) Implements IDeserializationCallback.OnDeserialization
            ' Restores LayerName from the deserialized layer object, once the whole object graph
            ' is available.
            If Not pLayer Is Nothing Then
                Me.LayerName = pLayer.Name
            End If
        End Sub
    End Class

End Namespace
