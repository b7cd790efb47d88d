' Displays a metafile image inside a rectangle of a host document, lets the user pan and zoom it,
' and can draw a separate model document into the same rectangle. Three coordinate spaces are kept
' in step: the host document's screen rectangle, the CAD extents the metafile covers, and the
' metafile's pixel grid. TransformMatrix objects built from the CAD extents and the image size
' link them. Mouse down or click records an anchor, left-button moves shift the viewport base
' point relative to it, and each change asks the document to notify subscribers so Draw runs
' again, recomputing the visible CAD rectangle that DrawModelDocument uses.
Imports System.Drawing.Text
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports TORTERIO.TORTERIOGeometrics
Imports System.Runtime.Serialization

Namespace TORTERIOGraphObjects
    Public Class TORTERIOView
        Inherits ISHGBase
        Implements ISerializable, IDeserializationCallback

#Region "Declarations"
#Region "Private Declarations"

        Private pMetaImg As Imaging.Metafile  ' Image of the metafile which will be dislpayed in the view
        Private pScreenView As Rectangle ' Screen rectangle coordinates in Document coordinate system
        ''' <summary>
        ''' CAD extents covered by the whole metafile; every CAD-to-pixel matrix in this class is
        ''' built from its corners and the image size, so it must be set before Draw, VP_PX or
        ''' MouseMove run.
        ''' </summary>
        Private pMetaView As TORTERIORectangle
        ''' <summary>
        ''' CAD rectangle currently visible through the screen rectangle; Draw recomputes it on
        ''' every paint and the MetaView setter resets it to the full extents.
        ''' </summary>
        Private m_cadsvp As TORTERIORectangle
        Private m_vp As New TORTERIOPoint  'ViewPort base point for metaimg
        ''' <summary>
        ''' Holds the value of m_vp captured at MouseDown or MouseClick; MouseMove offsets from this
        ''' snapshot, so it must be set before the first drag move.
        ''' </summary>
        Private m_oldvp As TORTERIOPoint  'ViewPort base point for metaimg
        Private m_mtsvp As Rectangle
        ''' <summary>
        ''' Factor applied to the drawn image's width and height in Draw; 1 draws the metafile at
        ''' its own pixel size.
        ''' </summary>
        Private pZoom As Double = 1
        Private pDWFScale As Double = 1
        Private pModelDoc As TORTERIODocuments.ISHGDocument  'The model document for this viwe
        Private pCenterCad As TORTERIOPoint  'Centerpoint of the view on the CAD model, Its a model points not IMG
        Private pPanPoint As TORTERIOPoint  'Used for pand and zoom
        ''' <summary>
        ''' Drag anchor in the host document's screen coordinates, compared against the current
        ''' pointer in MouseMove.
        ''' </summary>
        Private pPanPointS As PointF  'Used for pand and zoom
        Private pOldCadView As TORTERIORectangle  ' This is the parrents view in cad coordinat system store here for calculation perpose
        Private pOpened As Boolean
#End Region
#End Region

#Region "Construcotrs"

        ''' <summary>
        ''' Leaves the screen rectangle at its empty default, so SelectMe and DeselectMe do nothing
        ''' until ScreenView is assigned.
        ''' </summary>
        Public Sub New()
            MyBase.New("", "VIEW")

        End Sub

        Public Sub New(ScreenView As Rectangle)
            MyBase.New("", "VIEW")
            pScreenView = ScreenView
        End Sub

#End Region

#Region "Properties"
        <ComponentModel.BrowsableAttribute(False)>
        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
            Get
                Return GraphObjectType.View
            End Get
        End Property
        'Meta image of the view
        Public Property MeataImg() As Imaging.Metafile
            Get
                Return pMetaImg
            End Get
            Set(ByVal value As Imaging.Metafile)
                pMetaImg = value
            End Set
        End Property

        'The CAD coordinates of the view
        <ComponentModel.TypeConverterAttribute(GetType(TypeConverters.TORTERIORectangleConverter))>
        Public Property MetaView() As TORTERIORectangle
            Get
                Return pMetaView
            End Get
            Set(value As TORTERIORectangle)
                pMetaView = value
                ' Assigning new extents also makes the whole metafile the visible CAD rectangle
                ' until the next Draw replaces it.
                m_cadsvp = value
            End Set
        End Property

        'The view in image screen coordinates
        Public Property MetaScreenView() As Rectangle
            Get
                Return m_mtsvp
            End Get
            Set(value As Rectangle)
                m_mtsvp = value
            End Set
        End Property

        'View area on screen this is displayed in Document coordinate system
        Public Property ScreenView() As Rectangle
            Get
                Return pScreenView
            End Get
            Set(ByVal value As Rectangle)
                pScreenView = value
            End Set
        End Property

        'CAD rectangle of the view object on the parent view
        Public ReadOnly Property ParentCADRect() As TORTERIORectangle
            Get
                Dim Rect As TORTERIORectangle

                If Document IsNot Nothing Then
                    Dim RectCadPoint As TORTERIOPoint
                    ' Screen Y grows downward, so the bottom-left screen corner gives the lower
                    ' CAD corner and the top-right gives the upper one.
                    RectCadPoint = Document.TransformPointCAD(New PointF(pScreenView.Left, pScreenView.Bottom))
                    Dim RectCadPPoint As TORTERIOPoint = Document.TransformPointCAD(New PointF(pScreenView.Right, pScreenView.Top))
                    Rect = New TORTERIORectangle(RectCadPoint.X, RectCadPoint.Y, RectCadPPoint.X, RectCadPPoint.Y)
                Else
                    ' With no host document there is no screen-to-CAD transform, so a zero
                    ' rectangle is returned.
                    Rect = New TORTERIORectangle(0, 0, 0, 0)
                End If

                Return Rect
            End Get
        End Property

        'ViewPort for display model doc only
        <ComponentModel.TypeConverterAttribute(GetType(TypeConverters.TORTERIOPointConverter))>
        Public Property VP() As TORTERIOPoint
            Get
                Return m_vp
            End Get
            Set(value As TORTERIOPoint)
                m_vp = value
            End Set
        End Property

        'View Pord in IMg coordinates
        Public ReadOnly Property VP_PX() As PointF
            Get
                ' Maps CAD to pixels with Y flipped: the lower CAD corner goes to pixel row
                ' pMetaImg.Height and the upper corner to row 0. Throws if the metafile or its
                ' extents are not set.
                Dim IMGMat As New Math.TransformMatrix(pMetaView.Location, pMetaView.LocationTop, New PointF(0, pMetaImg.Height), New PointF(pMetaImg.Width, 0))
                Return IMGMat.TransformPoint(m_vp)
            End Get
        End Property

        'If there is model doc
        Public Property ModelDoc() As TORTERIODocuments.ISHGDocument
            Get
                Return pModelDoc
            End Get
            Set(ByVal value As TORTERIODocuments.ISHGDocument)
                pModelDoc = value
            End Set
        End Property

        Public Property Opened As Boolean
            Get
                Return pOpened
            End Get
            Set(value As Boolean)
                pOpened = value
            End Set
        End Property

        Public Property ZoomX As Double
            Get
                Return pZoom
            End Get
            Set(value As Double)
                pZoom = value
            End Set
        End Property

        Public Property DWFScale As Double
            Get
                Return pDWFScale
            End Get
            Set(value As Double)
                pDWFScale = value
            End Set
        End Property

#End Region

#Region "Public Methods"

#Region "Drawing methods"

        Public Overrides Sub Draw(g As Graphics)

            ' The existing clip is saved so it can be combined back in after drawing inside the
            ' view rectangle.
            Dim Clip As Region = g.Clip
            If pOpened Then
                ' An opened view gets a 3-pixel border so it stands out from closed views, which
                ' use the 1-pixel stock pen.
                Dim p As New Pen(Color.Black, 3)
                g.DrawRectangle(p, pScreenView)
            Else
                g.DrawRectangle(Pens.Black, pScreenView)
            End If
            g.SetClip(pScreenView)
            Dim IMGMat As New Math.TransformMatrix(pMetaView.Location, pMetaView.LocationTop, New PointF(0, pMetaImg.Height), New PointF(pMetaImg.Width, 0))

            ' Pixel position of the viewport base point; drawing the image at its negation puts
            ' that point at the graphics origin, so moving m_vp scrolls the image.
            Dim vppx As PointF = IMGMat.TransformPoint(m_vp)
            g.DrawImage(pMetaImg, -vppx.X, -vppx.Y, CSng(pMetaImg.Width * pZoom), CSng(pMetaImg.Height * pZoom))
            ' Builds a second matrix whose CAD origin is m_vp and whose pixel rectangle is the
            ' image as it was just drawn, so screen positions can be turned back into CAD
            ' coordinates of the visible content.
            Dim CADMat As New Math.TransformMatrix(m_vp, New TORTERIOPoint(pMetaView.Width + m_vp.X, pMetaView.Heigth + m_vp.Y), New PointF(-vppx.X, -vppx.Y + pMetaImg.Height), New PointF(-vppx.X + pMetaImg.Width, -vppx.Y))
            Dim p1 As TORTERIOPoint = CADMat.TransformPointCAD(New PointF(pScreenView.Left, pScreenView.Top))
            Dim p2 As TORTERIOPoint = CADMat.TransformPointCAD(New PointF(pScreenView.Right, pScreenView.Bottom))
            ' The view's screen corners taken back through that matrix give the CAD rectangle now
            ' visible; DrawModelDocument reads it immediately below.
            m_cadsvp = New TORTERIORectangle(p1.X, p1.Y, p2.X, p2.Y)
            DrawModelDocument(g)
            ' Unions the saved region with the current view clip rather than replacing it.
            g.SetClip(Clip, CombineMode.Union)

        End Sub

        ''' <summary>
        ''' Borrows the model document for one paint: its viewports, buffer flag and graphics object
        ''' are saved, pointed at this view, used for one Draw call, then put back in the same
        ''' order.
        ''' </summary>
        Private Sub DrawModelDocument(g As Graphics)

            If pModelDoc IsNot Nothing Then

                Dim ModelViewPortCad() As TORTERIOPoint = pModelDoc.GetViewPortCad
                Dim ModelViewPortScreen() As PointF = pModelDoc.GetViewPortScreen

                Dim diffg As Boolean = pModelDoc.UseBuffer
                Dim temg As Graphics = pModelDoc.Graph
                ' Screen viewport is given bottom-left then top-right, matching the lower and
                ' upper CAD corners passed to SetViewPortCAD next, so Y stays flipped
                ' consistently.
                pModelDoc.SetViewPortScreen(New PointF(pScreenView.Left, pScreenView.Bottom), New PointF(pScreenView.Right, pScreenView.Top))
                pModelDoc.SetViewPortCAD(m_cadsvp.Location, m_cadsvp.LocationTop)
                ' Buffering is turned off and the graphics swapped so the model draws straight
                ' into this paint's clipped surface instead of its own buffer.
                pModelDoc.UseBuffer = False
                pModelDoc.Graph = g
                pModelDoc.Draw(g, True, False)


                ' Restoring the saved viewports, buffer flag and graphics lets the model document
                ' keep rendering correctly in its own window; skipping this would leave it showing
                ' this view's region.
                pModelDoc.SetViewPortCAD(ModelViewPortCad(0), ModelViewPortCad(1))
                pModelDoc.SetViewPortScreen(ModelViewPortScreen(0), ModelViewPortScreen(1))
                pModelDoc.UseBuffer = diffg
                pModelDoc.Graph = temg
            End If
        End Sub

        Private Sub UpdateViews()

            Dim metmat As New Math.TransformMatrix(pMetaView.Location, pMetaView.LocationTop, New PointF(0, 0), New PointF(pMetaImg.Width, pMetaImg.Height))
            Dim pt1 As PointF = metmat.TransformPoint(New TORTERIOPoint(m_cadsvp.Left, m_cadsvp.Top))
            Dim pt2 As PointF = metmat.TransformPoint(New TORTERIOPoint(m_cadsvp.Right, m_cadsvp.Bottom))
            Dim metrec As New Rectangle(pt1.X, pt1.Y, pt2.X - pt1.X, pt2.Y - pt1.Y)

        End Sub

        ''' <summary>
        ''' Returns both results through ByRef: the image's pixel center and half the CAD extents'
        ''' width and height, measured from zero rather than from the extents' location.
        ''' </summary>
        Private Sub MetaCenterPoint(ByRef CADPoint As TORTERIOPoint, ByRef SPoint As Point)
            SPoint = New Point(pMetaImg.Width / 2, pMetaImg.Height / 2)
            CADPoint = New TORTERIOPoint(pMetaView.Width / 2, pMetaView.Heigth / 2)
        End Sub

#End Region

#Region "Mouse Events"

        Public Sub ZoomIn()
            ' Each call multiplies the scale, for example 1 becomes 0.9 then 0.81; ZoomOut's 1.1
            ' does not exactly undo it, since 0.9 × 1.1 = 0.99.
            pZoom *= 0.9
            Document.NotifySubscribers(Nothing, Nothing)
        End Sub

        Public Sub ZoomOut()
            pZoom *= 1.1
            Document.NotifySubscribers(Nothing, Nothing)
        End Sub

        'Pan the view
        Public Sub MouseMove(ByVal Point As TORTERIOPoint, ByVal e As System.Windows.Forms.MouseEventArgs)
            ' Only left-button drags pan; other buttons leave the viewport unchanged.
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Dim mp As PointF = Document.TransformPoint(Point)
                Dim metmat As New Math.TransformMatrix(pMetaView.Location, pMetaView.LocationTop, New PointF(0, pMetaImg.Height), New PointF(pMetaImg.Width, 0))
                ' Deltas are measured from the anchor, not from the previous move, so the new base
                ' point is always m_oldvp plus the total drag and rounding does not accumulate.
                Dim dx As Double = pPanPointS.X - mp.X
                Dim dy As Double = pPanPointS.Y - mp.Y
                ' Each screen delta goes through the metafile's CAD/pixel matrix on its own axis
                ' so horizontal and vertical drag become distances in the view's coordinate units.
                dx = metmat.TransformDist2d(New PointF(0, 0), New PointF(CSng(dx), 0)).X
                dy = metmat.TransformDist2d(New PointF(0, 0), New PointF(0, CSng(dy))).Y
                ' Y is subtracted because screen Y grows downward while the CAD Y axis points up.
                m_vp = New TORTERIOPoint(m_oldvp.X + dx, m_oldvp.Y - dy)
                Document.NotifySubscribers(Nothing, Nothing)
            End If
        End Sub

        Public Sub MouseClick(ByVal Point As TORTERIOPoint, ByVal e As System.Windows.Forms.MouseEventArgs)
            ' Records the anchor and current base point; MouseMove depends on both, and m_oldvp
            ' has no value until this or MouseDown runs.
            pPanPointS = Document.TransformPoint(Point)
            m_oldvp = m_vp
        End Sub

        Public Sub MouseDown(ByVal Point As TORTERIOPoint, ByVal e As System.Windows.Forms.MouseEventArgs)
            pPanPointS = Document.TransformPoint(Point)
            m_oldvp = m_vp
        End Sub

#End Region

#Region "Methods for the Object to interact with other objects"
        Public Overrides Function PointInObject(Point As TORTERIOPoint) As Boolean
            Dim PointP As PointF = Point.ToPointF
            ' Strict comparisons make points lying exactly on the border count as outside; the
            ' point is tested directly against the screen rectangle.
            If PointP.X > pScreenView.Left AndAlso PointP.X < pScreenView.Right AndAlso PointP.Y > pScreenView.Top AndAlso PointP.Y < pScreenView.Bottom Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function PointOnObject(Point As TORTERIOPoint) As Integer
            Return -1
        End Function

        Public Overrides Function AreaIntersects(area() As TORTERIOPoint) As Boolean

        End Function

        Public Overrides Function GetBounds() As RectangleF

        End Function

        Public Overrides Sub RemoveChild(Child As ISHGBase)

        End Sub

        Public Overrides Sub AddChild(Child As ISHGBase)

        End Sub

        Public Overrides Sub UpdateChilds()

        End Sub
#End Region

#Region "Methods for selection"

        Public Overrides Sub DeselectMe()
            ' Comparing a Rectangle to Nothing compares with the all-zero rectangle, so an empty
            ' view is skipped.
            If pScreenView <> Nothing AndAlso Document.GripPoints IsNot Nothing Then
                ' Removes the four grip keys SelectMe creates, built as Name & "GPP_" & index for
                ' indexes 0 to 3.
                Document.GripPoints.Remove(Name & "GPP_" & 0)
                Document.GripPoints.Remove(Name & "GPP_" & 1)
                Document.GripPoints.Remove(Name & "GPP_" & 2)
                Document.GripPoints.Remove(Name & "GPP_" & 3)

                Document.SelectedObjects.Remove(Name)
                pSelected = False
                ' Deselecting also closes the view, which returns Draw to the thin border.
                pOpened = False
                Document.NotifySelectionChangedSubscribers()
            End If
        End Sub

        Public Overrides Sub SelectMe(Optional MultiSelect As Boolean = False)
            If pScreenView <> Nothing Then
                For pi As Integer = 0 To 3
                    ' A grip is created only if its key is absent, so selecting an already
                    ' selected view adds no duplicate keys to the collection.
                    If Document.GripPoints(Name & "GPP_" & pi) Is Nothing Then
                        Dim P1 As New TORTERIOPoint, P2 As New TORTERIOPoint
                        Dim RectCadPoint As TORTERIOPoint
                        ' The view rectangle converted to CAD for the grips that follow the model
                        ' rather than the screen; it is recomputed on each pass of the loop.
                        RectCadPoint = Document.TransformPointCAD(New PointF(pScreenView.X, pScreenView.Y + pScreenView.Height))
                        Dim RectCadPPoint As TORTERIOPoint = Document.TransformPointCAD(New PointF(pScreenView.X + pScreenView.Width, pScreenView.Y))
                        Dim srec As New TORTERIORectangle(RectCadPoint.X, RectCadPoint.Y, RectCadPPoint.X, RectCadPPoint.Y)
                        Select Case pi
                            Case 0
                                P1 = TORTERIOPoint.FromPointF(pScreenView.Location)
                                P2 = srec.Location
                            Case 1
                                P1 = New TORTERIOPoint(pScreenView.Right, pScreenView.Bottom)
                                P2 = New TORTERIOPoint(srec.Right, srec.Bottom)
                            Case 2
                                P1 = New TORTERIOPoint(pScreenView.Right, pScreenView.Top)
                                P2 = srec.LocationTop
                            Case 3
                                P1 = New TORTERIOPoint(pScreenView.Left, pScreenView.Top)
                                P2 = New TORTERIOPoint(srec.Left, srec.Top)
                        End Select
                        Dim GP As ISHGGripPoint
                        ' Fixed-screen objects anchor grips at screen corners P1 and mark them
                        ' fixed; otherwise grips sit at the CAD corners P2. The loop index doubles
                        ' as the grip's own index and key suffix.
                        If pFixedScreen Then
                            GP = New ISHGGripPoint(P1, Document, pi, Me, pIsReadonly)
                            GP.Tag = Me
                            Document.GripPoints.Add(GP, Name & "GPP_" & pi)
                            CType(pDocument.GripPoints(Name & "GPP_" & pi), ISHGGripPoint).FixedScreen = pFixedScreen
                        Else
                            GP = New ISHGGripPoint(P2, Document, pi, Me, pIsReadonly)
                            GP.Tag = Me
                            Document.GripPoints.Add(GP, Name & "GPP_" & pi)
                        End If
                    End If
                Next
                pSelected = True
                Document.NotifySelectionChangedSubscribers()
            End If
        End Sub

        Public Overrides Sub MoveDelta(ByVal Point As TORTERIOPoint)
            ' Stores the pending offset and asks for a redraw; MoveEnd clears it.
            pMoveDelta = Point
            Document.NotifySubscribers(Nothing, Nothing)
        End Sub

        Public Overrides Sub MoveEnd()
            pMoveDelta = Nothing
        End Sub

        Public Overrides Sub RotateDelta(ByVal radDegree As Double)
        End Sub

        Public Overrides Sub RotateEnd(ByVal abort As Boolean)
        End Sub

#End Region

#Region "Serialization"

        Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' Restores each instance field by its name; a field missing from the stream or of a
            ' different type throws, is caught, and keeps its default, so renaming a field
            ' silently drops its saved value.
            Dim Fields As Reflection.FieldInfo() = Me.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
            For i As Integer = 0 To Fields.Length - 1
                Try
                    Dim oval As Object = info.GetValue(Fields(i).Name, Fields(i).FieldType)
                    Fields(i).SetValue(Me, oval)
                Catch ex As Exception
                End Try
            Next

        End Sub

        Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData

            ' Writes every instance field under its own name, which must match the reflection
            ' lookup in the deserializing constructor.
            Dim Fields As Reflection.FieldInfo() = Me.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
            For i As Integer = 0 To Fields.Length - 1
                Dim oval As Object = Fields(i).GetValue(Me)
                info.AddValue(Fields(i).Name, oval)
            Next

        End Sub

        Overridable Sub OnDeserialization(ByVal sender As Object) Implements IDeserializationCallback.OnDeserialization
        End Sub

#End Region

        Public Overrides Function Copy() As Object
            ' The copy is created and registered through the document with a derived name, the
            ' same screen rectangle and the same parent CAD rectangle before the view state is
            ' applied.
            Dim GR As TORTERIOView = Document.AddView(CopyName(Name, 0), ScreenView, ParentCADRect)

            GR.MeataImg = MeataImg
            ' Setting MetaView on the copy also resets its visible CAD rectangle to the full
            ' extents until its first Draw.
            GR.MetaView = MetaView
            GR.MetaScreenView = MetaScreenView
            GR.VP = VP
            GR.ModelDoc = ModelDoc
            GR.Opened = Opened
            GR.ZoomX = ZoomX
            GR.DWFScale = DWFScale
            ' Base-class state is copied last, after all view-specific properties.
            CopyBase(GR)
            Return GR
        End Function
#End Region

    End Class

End Namespace
