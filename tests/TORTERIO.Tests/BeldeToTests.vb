' Drives the plan-drawing document the way the desktop program does and checks what ends up drawn.
' A private Host binds a document to a 400 x 400 control and a bitmap-backed Graphics, and maps
' CAD 0..100 onto that area. It turns CAD coordinates into the pixel moves and CAD clicks the
' document expects, and Run starts a command by name and feeds it click pairs. The Jobs tests run
' whole commands: draw, copy, move, rotate, delete, grip drag, measure, save and reload, layers
' and metafiles. The Rules tests pin down the transform, snapping, selection and layer order.
' EmfWithFilledSquare and Rec build a small metafile in memory for the metafile test.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports TORTERIO.BeldeTo
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.BeldeTo.TORTERIOLayers
Imports TORTERIO.TORTERIOGeometrics
Imports Cmd = TORTERIO.BeldeTo.TORTERIODocuments.ISHGDocument.DrawCommands

''' <summary>
''' Plan drawing (part 003) as the desktop program drives it: a document bound to a control of
''' 400 x 400 pixels showing CAD (0,0)-(100,100), so 1 CAD unit is 4 pixels; mouse input goes in as
''' the PlanView hands it on (move in screen pixels, click in CAD units).
''' </summary>
Public Class BeldeToTests

    ''' <summary>
    ''' Each test creates its own Host, so no document, control or bitmap is shared between tests.
    ''' </summary>
    Private Class Host
        Public ReadOnly Doc As ISHGDocument
        Public ReadOnly Ctl As New Control With {.Size = New Size(400, 400)}
        ''' <summary>
        ''' Graph draws into this bitmap, so rendering and hit tests run without a visible window.
        ''' The bitmap has the control's size, so bitmap pixels and screen pixels agree.
        ''' </summary>
        Private ReadOnly m_Bmp As New Bitmap(400, 400)

        Public Sub New(Optional doc As ISHGDocument = Nothing)
            Me.Doc = If(doc, New ISHGDocument())
            ' Only a fresh document gets its current layer set. A document passed in, such as a
            ' reloaded drawing, keeps the current layer it was saved with, which the reload test
            ' asserts.
            If doc Is Nothing Then Me.Doc.LayerManager.SetCurrentLayer("TORTERIO")
            Me.Doc.SetBoundControl(Ctl)
            Me.Doc.Graph = Graphics.FromImage(m_Bmp)
            ' 400 screen pixels over 100 CAD units on each axis give 4 px per unit. Pixel below
            ' and the transform test rely on these two calls staying in step.
            Me.Doc.SetViewPortScreen(New PointF(0, 0), New PointF(400, 400))
            Me.Doc.SetViewPortCAD(0, 0, 100, 100)
            Me.Doc.GraphEditmode = True
        End Sub

        ''' <summary>The pixel under the mouse for a CAD point.</summary>
        Public Shared Function Pixel(x As Double, y As Double) As PointF
            ' Scales by 4 and flips Y, because screen rows grow downward while CAD Y grows upward:
            ' CAD (25,10) gives x 100 and y 400 - 40 = 360.
            Return New PointF(CSng(x * 4), CSng(400 - y * 4))
        End Function

        Public Sub Move(x As Double, y As Double)
            Dim p As PointF = Pixel(x, y)
            ' MouseMove takes screen pixels, both as the PointF and inside the event args, and
            ' draws on the document's own Graphics.
            Doc.MouseMove(p, New MouseEventArgs(MouseButtons.None, 0, CInt(p.X), CInt(p.Y), 0), Doc.Graph)
        End Sub

        Public Sub Click(x As Double, y As Double, Optional deselect As Boolean = False)
            ' The pointer moves to the spot first, as a real mouse would, so the document has seen
            ' that position before the click arrives.
            Move(x, y)
            Dim p As PointF = Pixel(x, y)
            ' MouseClick expects CAD units, so the pixel goes back through the document's own
            ' inverse transform rather than passing x and y directly. The deselect flag is handed
            ' through unchanged.
            Doc.MouseClick(Doc.TransformPointCAD(p), New MouseEventArgs(MouseButtons.Left, 1, CInt(p.X), CInt(p.Y), 0), deselect)
            ' Redraws after every click as the control would. Tests that add elements without
            ' clicking call Draw themselves before hitting or reading them.
            Doc.Draw(True, True)
        End Sub

        Public Function Run(command As String, ParamArray clicks() As Double) As ISHGDocument
            ' Runs with no command arguments. Integer literals in the callers widen to Double and
            ' land in the ParamArray.
            Return Run(command, Nothing, clicks)
        End Function

        Public Function Run(command As String, args() As Object, ParamArray clicks() As Double) As ISHGDocument
            Doc.ExcecuteCmd(command, args)
            ' Values are taken as x,y pairs: six values give clicks at (v0,v1), (v2,v3) and
            ' (v4,v5). With an odd count the last value is skipped, because the loop stops at
            ' Length - 2. Where a command needs ending, the tests send Commit themselves.
            For i As Integer = 0 To clicks.Length - 2 Step 2
                Click(clicks(i), clicks(i + 1))
            Next
            Return Doc
        End Function

        Public Function Elements(Of T As ISHGBase)() As List(Of T)
            ' OfType alone would also return subclasses of T. The exact-type check keeps only T
            ' itself, so Single and Count see just the kind asked for.
            Return Doc.GraphObjects.OfType(Of T)().Where(Function(o) o.GetType Is GetType(T)).ToList()
        End Function
    End Class

    ''' <summary>A block "SYM" of 2 x 2 units around its base point, as a symbol palette would supply it.</summary>
    Private Shared Function AddBlock(doc As ISHGDocument) As ISHGGroupDefinition
        ' The definition is stored under the name SYM, which the rotate test passes as the
        ' argument of the SymbolBlock command.
        Dim def As ISHGGroupDefinition = doc.AddGroupDefiniton("SYM")
        Dim square As New ISHGPolyLine("SYM_R", {New TORTERIOPoint(-1, -1), New TORTERIOPoint(1, -1), New TORTERIOPoint(1, 1), New TORTERIOPoint(-1, 1)})
        def.GraphObjects.Add(square, square.Name)
        ' The extents are set by hand to the square's corners (-1,-1) and (1,1). The rotate test
        ' reads the instance extents that follow from them.
        def.Extents = {New TORTERIOPoint(-1, -1), New TORTERIOPoint(1, 1)}
        Return def
    End Function

#Region "Jobs"

    <Fact>
    Public Sub PolyLine_DrawnByCommand_HasLengthAndArea()
        Dim h As New Host()
        ' Open polyline (10,10)-(40,10)-(40,30): its perimeter is 30 + 20 = 50 with no closing
        ' edge, and its area is 0 because it is not closed.
        h.Run(Cmd.PolyLine, 10, 10, 40, 10, 40, 30)
        h.Doc.ExcecuteCmd(Cmd.Commit)
        ' The Area command produces a closed outline: this 10 x 20 rectangle has area 200 and
        ' perimeter 60, the closing edge included.
        h.Run(Cmd.Area, 50, 50, 60, 50, 60, 70, 50, 70)
        h.Doc.ExcecuteCmd(Cmd.Commit)

        Dim lines = h.Elements(Of ISHGPolyLine)()
        ' Both commands produce ISHGPolyLine objects, listed in the order they were drawn.
        Assert.Equal(2, lines.Count)
        Assert.Equal(3, lines(0).Points.Length)
        Assert.Equal(50.0, lines(0).Perimeter, 6)
        Assert.Equal(0.0, lines(0).Area, 6)
        Assert.True(lines(1).Closed)
        Assert.Equal(200.0, lines(1).Area, 6)
        Assert.Equal(60.0, lines(1).Perimeter, 6)
        Assert.False(h.Doc.CMDActive)
    End Sub

    <Fact>
    Public Sub Circle_CentreThenRadiusClick()
        Dim h As New Host()
        ' A centre click at (20,20), then a point at (23,24), gives radius sqrt(3² + 4²) = 5. The
        ' command ends by itself after the second click.
        h.Run(Cmd.Circle, 20, 20, 23, 24)
        Dim c As ISHGCircle = h.Elements(Of ISHGCircle)().Single()
        Assert.Equal(20.0, c.X, 6)
        Assert.Equal(5.0, c.Radius, 6)
        Assert.False(h.Doc.CMDActive)
    End Sub

    <Fact>
    Public Sub Text_PlacedByClick_OnCurrentLayer()
        Dim h As New Host()
        h.Doc.LayerManager.AddLayer("Beschriftung", "TORTERIO")
        h.Doc.LayerManager.SetCurrentLayer("Beschriftung")
        ' A single click places the default text on the layer that is current at that moment.
        h.Run(Cmd.Text, 30, 40)
        Dim t As ISHGText = h.Elements(Of ISHGText)().Single()
        Assert.Equal("Text123", t.Text)
        Assert.Equal(30.0, t.X, 6)
        Assert.Equal("Beschriftung", t.LayerName)
        Assert.True(t.Scaled)
    End Sub

    <Fact>
    Public Sub Copy_TextToTarget()
        Dim h As New Host()
        h.Run(Cmd.Text, 30, 40)
        h.Click(30.5, 39.5)                  ' select the text
        h.Doc.ExcecuteCmd(Cmd.Copy)
        h.Doc.ExcecuteCmd(Cmd.Commit)        ' selection taken: next click is the base point
        ' The base point is the text's insertion point. The target (50,20) moves the copy by
        ' (+20,-20) and leaves the original at x 30.
        h.Click(30, 40)
        h.Move(50, 20)
        h.Click(50, 20)

        ' The texts are read as ISHGSingleText and ordered by X, so the original comes first.
        Dim texts = h.Doc.GraphObjects.OfType(Of ISHGSingleText)().OrderBy(Function(t) t.X).ToList()
        Assert.Equal(2, texts.Count)
        Assert.Equal(30.0, texts(0).X, 6)
        Assert.Equal(50.0, texts(1).X, 6)
        Assert.Equal(20.0, texts(1).Y, 6)
        Assert.Equal("Text123", texts(1).Text)
        Assert.False(h.Doc.CMDActive)
    End Sub

    <Fact>
    Public Sub Move_SelectedCircle()
        Dim h As New Host()
        h.Run(Cmd.Circle, 20, 20, 25, 20)
        Dim c As ISHGCircle = h.Elements(Of ISHGCircle)().Single()
        ' (22,22) lies inside the circle of radius 5 around (20,20), so this click selects the
        ' circle before Move starts.
        h.Click(22, 22)
        h.Doc.ExcecuteCmd(Cmd.Move)
        h.Doc.ExcecuteCmd(Cmd.Commit)
        h.Click(20, 20)                      ' base point (snaps to the centre)
        h.Move(35, 30)
        h.Click(35, 30)

        Assert.Single(h.Elements(Of ISHGCircle)())
        ' c still refers to the same object, because Move shifts the existing circle rather than
        ' adding a new one, as Assert.Single confirms.
        Assert.Equal(35.0, c.X, 6)
        Assert.Equal(30.0, c.Center.Y, 6)
        Assert.False(h.Doc.CMDActive)
    End Sub

    <Fact>
    Public Sub Rotate_GroupInstanceThroughDialog()
        Dim h As New Host()
        AddBlock(h.Doc)
        h.Run(Cmd.SymbolBlock, {"SYM"}, 50, 50)
        Dim sym As ISHGGroupInstance = h.Elements(Of ISHGGroupInstance)().Single()
        ' Ends the placing command, so the following click is an ordinary selection click, which
        ' the Selected assertion checks.
        h.Doc.ExcecuteCmd(Cmd.Abort)
        h.Click(50.5, 50.5)
        Assert.True(sym.Selected)

        ' The dialog is modal: answer it from its own message loop with 90 degrees and OK.
        Answer(DialogResult.OK, Sub() h.Doc.ExcecuteCmd(Cmd.Rotate, {Nothing}),
               Sub(f)
                   Ctl(Of NumericUpDown)(f, "numRot").Value = 90
                   Ctl(Of Button)(f, "cmdOk").PerformClick()
               End Sub)

        ' The square's corner (-1,-1) turned by 90 degrees becomes (1,-1), so around the base
        ' point (50,50) the first extent point lands at (51,49).
        Assert.Equal(90.0, sym.Rotation, 6)
        Dim ext = sym.Extends()
        Assert.Equal(51.0, ext(0).X, 6)
        Assert.Equal(49.0, ext(0).Y, 6)
        Assert.False(h.Doc.CMDActive)
    End Sub

    <Fact>
    Public Sub Delete_SelectedElements()
        Dim h As New Host()
        h.Run(Cmd.Circle, 20, 20, 25, 20)
        h.Run(Cmd.Circle, 60, 60, 65, 60)
        ' Delete starts before anything is selected. The click then picks the circle around
        ' (20,20), and Commit removes it and clears the selection.
        h.Doc.ExcecuteCmd(Cmd.Delete)
        h.Click(21, 21)
        h.Doc.ExcecuteCmd(Cmd.Commit)

        Dim left = h.Elements(Of ISHGCircle)()
        Assert.Single(left)
        Assert.Equal(60.0, left(0).X, 6)
        Assert.Empty(h.Doc.SelectedObjects)
    End Sub

    <Fact>
    Public Sub GripPoint_DragsPolyLineVertex()
        Dim h As New Host()
        ' A closed 20 x 10 rectangle of area 200, added directly rather than by a command.
        Dim area = h.Doc.AddPolyLine("A", {New TORTERIOPoint(10, 10), New TORTERIOPoint(30, 10), New TORTERIOPoint(30, 20), New TORTERIOPoint(10, 20)})
        area.Closed = True
        h.Click(20, 15)                      ' select: grips at the vertices
        Assert.Equal(4, h.Doc.GripPoints.Count)
        h.Click(30, 20)                      ' on the grip: the drag starts
        Assert.Equal(Cmd.GripPointMove, h.Doc.ActiveText)
        ' While GripPointMove is active, this move drags vertex 2 from (30,20) to (40,30).
        h.Move(40, 30)
        h.Click(40, 30)                      ' second click ends it

        Assert.False(h.Doc.CMDActive)
        Assert.Equal(40.0, area.Points(2).X, 6)
        Assert.Equal(30.0, area.Points(2).Y, 6)
        ' Shoelace over (10,10), (30,10), (40,30), (10,20): (100-300) + (900-400) + (800-300) +
        ' (100-200) = 700, halved to 350.
        Assert.Equal(350.0, area.Area, 6)
    End Sub

    <Fact>
    Public Sub Measuring_AreaGetsLabels()
        Dim h As New Host()
        ' Right triangle (0,0), (4,0), (4,3): area 6, closing edge 5, and total length 3 + 4 + 5 =
        ' 12.
        h.Run(Cmd.Mea_Area, 0, 0, 4, 0, 4, 3)
        h.Doc.ExcecuteCmd(Cmd.Commit)
        Dim pl As ISHGPolyLine = h.Elements(Of ISHGPolyLine)().Single()
        ' The measurement labels are read only after this Draw.
        h.Doc.Draw(True, True)

        ' Label names begin with the polyline's name, and stripping it leaves suffixes such as
        ' _Area. ToDictionary throws if two labels share a suffix. The values 5 and 12 match the
        ' third edge and the total length up to it.
        Dim labels = h.Elements(Of ISHGText)().ToDictionary(Function(t) t.Name.Substring(pl.Name.Length), Function(t) t.Text)
        Assert.Equal(6.0, pl.Area, 6)
        ' Format is applied to the expected values as well, so the culture's decimal separator
        ' matches on both sides.
        Assert.Equal(Format(6.0, "#0.00 m²"), labels("_Area"))
        Assert.Equal(Format(5.0, "#0.00"), labels("_LineLen_3"))
        Assert.Equal(Format(12.0, "#0.00"), labels("_PntLen_3"))
    End Sub

    <Fact>
    Public Sub SavedDrawing_ReopensWithLayersAndElements()
        Dim h As New Host()
        h.Doc.LayerManager.AddLayer("Räume", "TORTERIO")
        h.Doc.LayerManager.SetCurrentLayer("Räume")
        h.Run(Cmd.Area, 10, 10, 20, 10, 20, 20)
        h.Doc.ExcecuteCmd(Cmd.Commit)
        h.Run(Cmd.Circle, 50, 50, 53, 54)

        Dim bf As New BinaryFormatter()
        Dim ms As New MemoryStream()
        ' The whole document is serialized with BinaryFormatter and read back from the same
        ' stream, so every object it holds must be serializable.
        bf.Serialize(ms, h.Doc)
        ms.Position = 0
        Dim loaded As ISHGDocument = CType(bf.Deserialize(ms), ISHGDocument)
        ' InitAfterDeserialize runs before the loaded document goes into a new Host, which then
        ' attaches a control, a Graphics and the viewport again.
        loaded.InitAfterDeserialize()
        Dim h2 As New Host(loaded)
        h2.Doc.Draw(True, True)

        Assert.Equal("Räume", loaded.LayerManager.CurrentLayer.Name)
        ' The layer tree rebuilt after loading still shows the saved layer.
        Assert.Equal("Räume", loaded.LayerManager.GetLayersAsTree().Nodes(0).Text)
        Dim area As ISHGPolyLine = h2.Elements(Of ISHGPolyLine)().Single()
        ' The triangle (10,10), (20,10), (20,20) has area 10 x 10 / 2 = 50.
        Assert.Equal(50.0, area.Area, 6)
        Assert.Equal("Räume", area.Layer.Name)
        Assert.Equal(5.0, h2.Elements(Of ISHGCircle)().Single().Radius, 6)
        ' (15,12) lies inside that triangle, so the reloaded document still hit-tests the
        ' polyline.
        h2.Click(15, 12)
        Assert.True(area.Selected)
    End Sub

    <Fact>
    Public Sub LayerTree_NestsLayersUnderTheirParents()
        ' A document is created only for its layer manager; nothing is bound or drawn.
        Dim lm = New ISHGDocument().LayerManager
        lm.AddLayer("EG", "TORTERIO")
        lm.AddLayer("EG Räume", "EG")
        lm.AddLayer("OG", "TORTERIO")
        lm.AddLayer("Lose")                  ' without parent: not in the tree

        Dim top As TreeNode = lm.GetLayersAsTree()
        ' Top-level children follow insertion order, EG before OG, and each node's Tag holds the
        ' layer object itself.
        Assert.Equal({"EG", "OG"}, top.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray())
        Assert.Equal("EG Räume", top.Nodes(0).Nodes(0).Text)
        Assert.Same(lm.GetLayer("EG Räume"), top.Nodes(0).Nodes(0).Tag)
        Assert.True(lm.SetCurrentLayer("OG"))
        ' An unknown name returns False and leaves the current layer at OG.
        Assert.False(lm.SetCurrentLayer("Keller"))
        Assert.Equal("OG", lm.CurrentLayer.Name)
    End Sub

    <Fact>
    Public Sub MetaFile_PlanDrawsItsPolygons()
        ' A fixed file name in the temp folder, overwritten on each run.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "beldeto_plan_test.emf")
        File.WriteAllBytes(path, EmfWithFilledSquare())
        Using bmp As New Bitmap(100, 100), g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            ' The metafile is drawn over the whole 100 x 100 bitmap. The square from 20 to 80
            ' covers the centre pixel, while pixel (90,90) stays white.
            Call New MetaFileDrawing().DrawMetafile2(g, New RectangleF(0, 0, 100, 100), New SizeF(100 * 100 / g.DpiX, 100 * 100 / g.DpiY), path, False)
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), bmp.GetPixel(50, 50).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(90, 90).ToArgb())
        End Using
    End Sub

#End Region

#Region "Rules"

    <Fact>
    Public Sub Transform_CadAndScreenAreInverse_YUp()
        Dim h As New Host()
        ' Switches the document's correction off so the transform gives the plain scale of 4 and
        ' the flipped Y.
        h.Doc.DisableCorrection = True
        Dim s As PointF = h.Doc.TransformPoint(New TORTERIOPoint(25, 10))
        ' (25,10) maps to (100, 400 - 40) and back again, and a distance of 5 units maps to 20
        ' pixels.
        Assert.Equal(New PointF(100, 360), s)
        Dim c As TORTERIOPoint = h.Doc.TransformPointCAD(s)
        Assert.Equal(25.0, c.X, 6)
        Assert.Equal(10.0, c.Y, 6)
        Assert.Equal(20.0, h.Doc.TransformDist2d(5.0), 6)
    End Sub

    <Fact>
    Public Sub Snap_ClickNearCircleCentreLandsOnIt()
        Dim h As New Host()
        ' A circle of radius 20 around (50,50).
        h.Run(Cmd.Circle, 50, 50, 70, 50)
        ' The first polyline click at (51,50.5) lies near the centre and snaps onto it. (80,80)
        ' has nothing nearby and stays as clicked.
        h.Run(Cmd.PolyLine, 51, 50.5, 80, 80)
        h.Doc.ExcecuteCmd(Cmd.Commit)
        Dim pl As ISHGPolyLine = h.Elements(Of ISHGPolyLine)().Single()
        Assert.Equal(50.0, pl.Points(0).X, 6)
        Assert.Equal(50.0, pl.Points(0).Y, 6)
        Assert.Equal(80.0, pl.Points(1).X, 6)
    End Sub

    <Fact>
    Public Sub Selection_ByPointReplaces_ShiftDeselects()
        Dim h As New Host()
        h.Run(Cmd.Circle, 20, 20, 25, 20)
        h.Run(Cmd.Circle, 60, 60, 65, 60)
        Dim c = h.Elements(Of ISHGCircle)()
        ' A click at the first centre selects that circle. The click at (62,62) then replaces the
        ' selection instead of adding to it.
        h.Click(20, 20)
        h.Click(62, 62)
        Assert.False(c(0).Selected)
        Assert.True(c(1).Selected)
        ' A deselect click on the selected circle empties the selection, and a later click on
        ' empty space at (90,90) selects nothing.
        h.Click(62, 58, deselect:=True)
        Assert.Empty(h.Doc.SelectedObjects)
        h.Click(90, 90)
        Assert.Empty(h.Doc.SelectedObjects)
    End Sub

    <Fact>
    Public Sub Selection_ByRectangle_TakesPolyLinesInsideOrCrossing()
        Dim h As New Host()
        Dim inside = h.Doc.AddPolyLine("in", {New TORTERIOPoint(10, 10), New TORTERIOPoint(20, 10)})
        Dim crossing = h.Doc.AddPolyLine("cross", {New TORTERIOPoint(25, 15), New TORTERIOPoint(50, 15)})
        Dim outside = h.Doc.AddPolyLine("out", {New TORTERIOPoint(60, 60), New TORTERIOPoint(70, 60)})
        ' Drawn before the rectangle selection runs.
        h.Doc.Draw(True, True)
        ' The rectangle (5,5)-(30,30) holds "in" entirely and cuts "cross" at x 30, while "out"
        ' lies outside it. Two selected polylines of two vertices each give four grip points.
        h.Doc.MouseSelectRectangle({New TORTERIOPoint(5, 5), New TORTERIOPoint(30, 5), New TORTERIOPoint(30, 30), New TORTERIOPoint(5, 30)}, False)

        Assert.True(inside.Selected)
        Assert.True(crossing.Selected)
        Assert.False(outside.Selected)
        Assert.Equal(4, h.Doc.GripPoints.Count)
    End Sub

    <Fact>
    Public Sub LayerOrder_LowerDrawOrderIsHitAndDrawnOnTop()
        Dim h As New Host()
        Dim lm = h.Doc.LayerManager
        ' Unten gets DrawOrder 200 and Oben gets 10, both under TORTERIO.
        lm.AddLayer("Unten", "TORTERIO").DrawOrder = 200
        lm.AddLayer("Oben", "TORTERIO").DrawOrder = 10
        lm.SetCurrentLayer("Oben")
        h.Run(Cmd.Circle, 50, 50, 55, 50)
        lm.SetCurrentLayer("Unten")
        h.Run(Cmd.Circle, 50, 50, 60, 50)
        h.Doc.Draw(True, True)

        Dim c = h.Doc.GraphObjects.OfType(Of ISHGCircle)().ToList()
        ' The circle on Oben was created first, yet after Draw the list holds Unten before Oben.
        ' The higher DrawOrder comes earlier, so Oben is drawn last and lies on top.
        Assert.Equal({"Unten", "Oben"}, c.Select(Function(o) o.LayerName).ToArray())
        ' (52,52) lies inside both circles, and the hit goes to the circle on Oben.
        h.Click(52, 52)
        Assert.Equal("Oben", CType(h.Doc.SelectedObjects(0), ISHGBase).LayerName)
        ' Freezing Oben takes it out of hit testing, so the same click now picks the circle on
        ' Unten.
        lm.GetLayer("Oben").Frozen = True
        h.Click(52, 52)
        Assert.Equal("Unten", CType(h.Doc.SelectedObjects(0), ISHGBase).LayerName)
    End Sub

#End Region

    ''' <summary>
    ''' An enhanced metafile of 100 x 100 logical units: header, a red brush, and a filled square
    ''' from (20,20) to (80,80) as EMR_POLYGON16, then EMR_EOF.
    ''' </summary>
    Private Shared Function EmfWithFilledSquare() As Byte()
        ' Rec builds each record as bytes, and the records are concatenated below.
        Dim records As New List(Of Byte())
        ' EMR_HEADER: bounds, frame (0.01 mm), signature " EMF", version, size, records, handles, reserved, desc, palette, device, mm
        records.Add(Rec(1, 0, 0, 99, 99, 0, 0, 2645, 2645, &H464D4520, &H10000, 0, 0, 3, 0, 0, 0, 96, 96, 25, 25))
        records.Add(Rec(39, 1, 0, &HFF, 0))                       ' EMR_CREATEBRUSHINDIRECT #1 solid red
        records.Add(Rec(37, 1))                                   ' EMR_SELECTOBJECT #1
        records.Add(Rec(86, 20, 20, 80, 80, 4, 20 + (20 << 16), 80 + (20 << 16), 80 + (80 << 16), 20 + (80 << 16)))  ' EMR_POLYGON16
        records.Add(Rec(14, 0, 16, 20))                           ' EMR_EOF
        ' The header went in with zero in its total-size and record-count fields, and those two
        ' values are patched after concatenation.
        Dim all = records.SelectMany(Function(r) r).ToArray()
        ' Offset 8 + 4 * 10 skips the header's type and size, then ten ints (bounds, frame,
        ' signature, version) to reach the total-size field. The next int receives the record
        ' count, here 5.
        Array.Copy(BitConverter.GetBytes(all.Length), 0, all, 8 + 4 * 10, 4)
        Array.Copy(BitConverter.GetBytes(records.Count), 0, all, 8 + 4 * 11, 4)
        Return all
    End Function

    ''' <summary>
    ''' Writes the type, then the record's byte size 8 + 4 per int, then each int as four bytes from
    ''' BitConverter: Rec(37, 1) gives 12 bytes with size field 12.
    ''' </summary>
    Private Shared Function Rec(type As Integer, ParamArray ints() As Integer) As Byte()
        Dim data As New List(Of Byte)(BitConverter.GetBytes(type))
        data.AddRange(BitConverter.GetBytes(8 + ints.Length * 4))
        For Each i In ints : data.AddRange(BitConverter.GetBytes(i)) : Next
        Return data.ToArray()
    End Function

End Class
