' Shows an ISHGDocument on a double-buffered canvas, with a layer tree, a command toolbar and a
' status bar, and passes mouse and key input to the document. Attach binds a document: it
' registers the redraw, selection and commit/abort handlers and the plan-drawing delegate.
' FitScreen then sizes the off-screen bitmap that the document's Graph draws into, and
' Canvas_Paint copies that bitmap to the screen. ShowCad, FitScreen and the wheel zoom keep the
' CAD and screen viewports in step, and ToCad converts screen points through the document. Toolbar
' buttons, keys and right-clicks all lead to RunCommand, and ShowState refreshes the status text
' after commands, clicks and layer changes.
Imports System.IO
Imports TORTERIO.BeldeTo
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.BeldeTo.TORTERIOLayers
Imports TORTERIO.TORTERIOGeometrics
Imports Cmd = TORTERIO.BeldeTo.TORTERIODocuments.ISHGDocument.DrawCommands

''' <summary>
''' Plandarstellung: zeigt ein ISHGDocument (Teil 003) auf einer Zeichenfläche, mit Ebenenbaum,
''' Befehlsleiste und Statuszeile. Maus und Tasten gehen an das Dokument, wie es sein Host bedienen
''' soll: Bewegung in Bildschirmpunkten, Klick/Down/Doppelklick in CAD-Koordinaten, Fenster als
''' CAD-Rechteck; Rechtsklick oder Enter schließt den Befehl ab, Esc bricht ab, Entf löscht, das
''' Mausrad zoomt. Gespeichert und geladen wird über PlanFile.
''' </summary>
Public Class PlanView
    Inherits UserControl

    ''' <summary>Zeichenfläche mit eigenem Doppelpuffer; sie nimmt Tasten an.</summary>
    Private Class Canvas
        Inherits Control
        Public Sub New()
            ' Selectable lets the canvas take focus, so keys and the mouse wheel reach it; the
            ' paint styles leave all drawing to the Paint handler.
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.Selectable, True)
            BackColor = Color.White
        End Sub
        ''' <summary>
        ''' Returning True for every key lets Enter, Escape, Tab and the arrow keys reach KeyDown
        ''' instead of being used for dialog navigation.
        ''' </summary>
        Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
            Return True
        End Function
    End Class

    Private ReadOnly m_Canvas As New Canvas With {.Dock = DockStyle.Fill}
    Private ReadOnly m_Layers As New TreeView With {.Dock = DockStyle.Left, .Width = 170, .CheckBoxes = True, .HideSelection = False}
    Private ReadOnly m_Tools As New ToolStrip() With {.LayoutStyle = ToolStripLayoutStyle.Flow}
    Private ReadOnly m_Status As New StatusStrip()
    Private ReadOnly m_StatusCmd As New ToolStripStatusLabel()
    Private ReadOnly m_StatusSel As New ToolStripStatusLabel()
    Private ReadOnly m_StatusInfo As New ToolStripStatusLabel() With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly m_StatusPos As New ToolStripStatusLabel()

    Private m_Doc As ISHGDocument
    ''' <summary>
    ''' Off-screen bitmap the size of the canvas; m_Doc.Graph draws into it and Canvas_Paint copies
    ''' it to the screen.
    ''' </summary>
    Private m_Buffer As Bitmap
    ''' <summary>Hinterlegter EMF-Plan: Datei, Größe in logischen Einheiten und in der Zeichnung (m).</summary>
    Private m_PlanFile As String
    Private m_PlanLogical As SizeF
    Private m_PlanCad As SizeF
    ''' <summary>
    ''' Screen point of the last mouse-down; MouseMove measures the drag from it and MouseUp uses it
    ''' as the first frame corner.
    ''' </summary>
    Private m_DownAt As Point
    ''' <summary>
    ''' True from the moment a left drag moves more than 3 pixels until the left button is released.
    ''' </summary>
    Private m_Framing As Boolean
    ''' <summary>
    ''' Counter for new layer names; Attach does not reset it, so numbering continues across
    ''' documents.
    ''' </summary>
    Private m_LayerCount As Integer

    ''' <summary>Menü "Plan" für das Hauptfenster: Zeichnung neu, öffnen, speichern, EMF-Plan.</summary>
    Public ReadOnly Property PlanMenu As New ToolStripMenuItem("Plan")

    Public Sub New()
        PlanMenu.DropDownItems.Add("Neue Zeichnung", Nothing, Sub() NewDrawing())
        PlanMenu.DropDownItems.Add("Zeichnung öffnen...", Nothing, Sub() OpenDrawing())
        PlanMenu.DropDownItems.Add("Zeichnung speichern unter...", Nothing, Sub() SaveDrawing())
        PlanMenu.DropDownItems.Add("EMF-Plan hinterlegen...", Nothing, Sub() OpenPlan())

        ' Each pair is a button caption and the document command it starts; every button goes
        ' through RunCommand.
        For Each c In {({"Polylinie", Cmd.PolyLine}), ({"Fläche", Cmd.Area}), ({"Fläche gefüllt", Cmd.FilledArea}),
                       ({"Kreis", Cmd.Circle}), ({"Kreis gefüllt", Cmd.FilledCircle}), ({"Text", Cmd.Text}),
                       ({"Symbol", Cmd.Symbol}), ({"Symbolblock", Cmd.SymbolBlock}), ({"Messen", Cmd.Mea_PolyLine}),
                       ({"Messen Fläche", Cmd.Mea_Area}), ({"Kopieren", Cmd.Copy}), ({"Verschieben", Cmd.Move}),
                       ({"Drehen", Cmd.Rotate}), ({"Löschen", Cmd.Delete}), ({"Übernehmen", Cmd.Commit}), ({"Abbrechen", Cmd.Abort})}
            ' Copying into a local gives each button's lambda its own command string.
            Dim command As String = c(1)
            m_Tools.Items.Add(c(0), Nothing, Sub() RunCommand(command))
        Next
        m_Tools.Items.Add(New ToolStripSeparator())
        m_Tools.Items.Add("Neue Ebene", Nothing, Sub() AddLayer())
        m_Status.Items.AddRange({m_StatusCmd, m_StatusSel, m_StatusInfo, m_StatusPos})

        Controls.Add(m_Canvas)
        Controls.Add(m_Layers)
        Controls.Add(m_Tools)
        Controls.Add(m_Status)

        AddHandler m_Canvas.Paint, AddressOf Canvas_Paint
        ' Each resize refits the screen viewport and rebuilds the buffer; while no document is
        ' attached FitScreen returns at once.
        AddHandler m_Canvas.Resize, Sub() FitScreen()
        AddHandler m_Canvas.MouseMove, AddressOf Canvas_MouseMove
        AddHandler m_Canvas.MouseDown, AddressOf Canvas_MouseDown
        AddHandler m_Canvas.MouseUp, AddressOf Canvas_MouseUp
        AddHandler m_Canvas.MouseDoubleClick, Sub(s, e) m_Doc.MouseDblClick(ToCad(e.Location))
        AddHandler m_Canvas.MouseWheel, AddressOf Canvas_MouseWheel
        ' Taking focus on enter sends wheel and key input to the canvas without a click first.
        AddHandler m_Canvas.MouseEnter, Sub() m_Canvas.Focus()
        AddHandler m_Canvas.KeyDown, AddressOf Canvas_KeyDown
        ' Both statements after Then run only for nodes that carry a layer; selecting a node makes
        ' its layer current.
        AddHandler m_Layers.AfterSelect, Sub(s, e) If e.Node.Tag IsNot Nothing Then m_Doc.LayerManager.SetCurrentLayer(CType(e.Node.Tag, TORTERIOLayer).Name) : ShowState()
        ' A checked node means an unfrozen layer; unchecking freezes it and repaints.
        AddHandler m_Layers.AfterCheck, Sub(s, e) If e.Node.Tag IsNot Nothing Then CType(e.Node.Tag, TORTERIOLayer).Frozen = Not e.Node.Checked : m_Canvas.Invalidate()

        ' The constructor ends with an empty drawing attached, so m_Doc is set once it returns.
        NewDrawing()
    End Sub

#Region "Dokument"

    Private Sub NewDrawing()
        Dim doc As New ISHGDocument()
        doc.LayerManager.SetCurrentLayer(TORTERIOLayerManager.RootLayer)
        ' The starting view spans 40 by 30 CAD units from the origin; FitScreen widens one side to
        ' match the canvas.
        doc.SetViewPortCAD(0, 0, 40, 30)
        Attach(doc)
    End Sub

    ''' <summary>Bindet das Dokument an die Zeichenfläche und meldet die Ereignisse an.</summary>
    Private Sub Attach(doc As ISHGDocument)
        m_Doc = doc
        m_Doc.SetBoundControl(m_Canvas)
        m_Doc.GraphEditmode = True
        m_Doc.AddEventHandler("PlanView.Redraw", New ISHGDocument.RequestRedraw(Sub(s, e) m_Canvas.Invalidate()))
        m_Doc.AddEventHandler("PlanView.Selection", New ISHGDocument.SelectionChanged(Sub(s, e) ShowState()))
        m_Doc.AddEventHandler("PlanView.Command", New ISHGDocument.CommandCommitAbort(AddressOf Doc_CommandCommitAbort))
        m_Doc.SetExternalDrawObjectsDelegate("DRAW_UNDER_Plan", AddressOf DrawPlan)
        ' Clearing the buffer makes FitScreen build a new bitmap and Graph for this document
        ' without disposing anything through it first.
        m_Buffer = Nothing
        m_StatusInfo.Text = ""
        FitScreen()
        ' Der erste Draw gibt geladenen Grafikobjekten ihr Dokument (vor jeder Mausabfrage).
        m_Doc.Draw(True, True)
        ' The tree is rebuilt from this document's layers after the first draw.
        FillLayerTree()
    End Sub

    Private Sub OpenDrawing()
        Using dlg As New OpenFileDialog With {.Filter = "Zeichnung (*.plan)|*.plan|Alle Dateien|*.*"}
            ' A cancelled dialog keeps the current document; otherwise the opened one replaces it.
            If dlg.ShowDialog(Me) = DialogResult.OK Then Attach(PlanFile.Open(dlg.FileName))
        End Using
    End Sub

    Private Sub SaveDrawing()
        Using dlg As New SaveFileDialog With {.Filter = "Zeichnung (*.plan)|*.plan", .DefaultExt = "plan"}
            If dlg.ShowDialog(Me) = DialogResult.OK Then PlanFile.Save(m_Doc, dlg.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Hinterlegt einen EMF-Plan unter der Zeichnung. Er liegt im Maßstab 1:100 ab (0,0): der
    ''' Rahmen der Datei (1/100 mm) gibt seine Größe in Metern, die Grenzen seine logischen Einheiten.
    ''' </summary>
    Private Sub OpenPlan()
        Using dlg As New OpenFileDialog With {.Filter = "Plan (*.emf)|*.emf"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Using fs As New FileStream(dlg.FileName, FileMode.Open, FileAccess.Read)
                ' Header integers at offsets 16 and 20 give the logical size; those at 32 and 36
                ' are divided by 1000 for the size in the drawing, so 42000 becomes 42 m.
                m_PlanLogical = New SizeF(EmfRecord.GetInt32(fs, 16), EmfRecord.GetInt32(fs, 20))
                m_PlanCad = New SizeF(EmfRecord.GetInt32(fs, 32) / 1000.0F, EmfRecord.GetInt32(fs, 36) / 1000.0F)
            End Using
            ' The file name is stored only after both sizes are read; the view then frames the
            ' whole plan from the origin.
            m_PlanFile = dlg.FileName
            ShowCad(New RectangleF(0, 0, m_PlanCad.Width, m_PlanCad.Height))
        End Using
    End Sub

    Private Sub DrawPlan(sender As Object, e As ExternalDrawObjectsEventArgs)
        ' Without a plan file nothing is drawn; Attach does not clear the plan, so it stays under
        ' a newly attached drawing.
        If m_PlanFile Is Nothing Then Return
        ' CAD Y points up, so the plan's top-left is (0, height) and its bottom-right is (width,
        ' 0); their screen points span the target rectangle.
        Dim lo As PointF = m_Doc.TransformPoint(New TORTERIOPoint(0, m_PlanCad.Height))
        Dim ru As PointF = m_Doc.TransformPoint(New TORTERIOPoint(m_PlanCad.Width, 0))
        ' The paper size passed on is the logical size times 100, divided by the output's DPI on
        ' each axis.
        Dim paper As New SizeF(m_PlanLogical.Width * 100 / e.Graphics.DpiX, m_PlanLogical.Height * 100 / e.Graphics.DpiY)
        Call New MetaFileDrawing().DrawMetafile2(e.Graphics, New RectangleF(lo.X, lo.Y, ru.X - lo.X, ru.Y - lo.Y), paper, m_PlanFile, False)
    End Sub

#End Region

#Region "Ansicht"

    Private Function ToCad(p As Point) As TORTERIOPoint
        ' The result depends on the current viewports, so the same screen point maps elsewhere
        ' after a zoom or resize.
        Return m_Doc.TransformPointCAD(New PointF(p.X, p.Y))
    End Function

    ''' <summary>Zeigt den CAD-Bereich r (unten links, Breite, Höhe) ganz, im Seitenverhältnis der Fläche.</summary>
    Private Sub ShowCad(r As RectangleF)
        ' Sizes are raised to at least 1 so the scale stays finite before the canvas is laid out.
        Dim w As Integer = System.Math.Max(m_Canvas.Width, 1), h As Integer = System.Math.Max(m_Canvas.Height, 1)
        ' The larger units-per-pixel ratio wins, so all of r fits: on an 800×600 canvas, r = 40×10
        ' gives scale 0.05, a visible height of 30 and Y from −10 to 20 around the centre 5.
        Dim scale As Double = System.Math.Max(r.Width / w, r.Height / h)
        Dim cx As Double = r.X + r.Width / 2, cy As Double = r.Y + r.Height / 2
        m_Doc.SetViewPortCAD(cx - w * scale / 2, cy - h * scale / 2, cx + w * scale / 2, cy + h * scale / 2)
        m_Canvas.Invalidate()
    End Sub

    ''' <summary>Bildschirmbereich = Zeichenfläche, der bisher gezeigte CAD-Bereich bleibt ganz sichtbar.</summary>
    Private Sub FitScreen()
        If m_Doc Is Nothing OrElse m_Canvas.Width < 1 OrElse m_Canvas.Height < 1 Then Return
        m_Doc.SetViewPortScreen(New PointF(0, 0), New PointF(m_Canvas.Width, m_Canvas.Height))
        ' The old Graph and bitmap are disposed before a canvas-sized pair replaces them, because
        ' the document draws into whatever Graph holds.
        If m_Buffer IsNot Nothing Then m_Doc.Graph.Dispose() : m_Buffer.Dispose()
        m_Buffer = New Bitmap(m_Canvas.Width, m_Canvas.Height)
        m_Doc.Graph = Graphics.FromImage(m_Buffer)
        Dim v As TORTERIORectangle = m_Doc.ViewPortCAD
        ' Showing the previous CAD area again adapts it to the new aspect ratio while keeping it
        ' fully visible.
        If v IsNot Nothing Then ShowCad(New RectangleF(CSng(v.Left), CSng(v.Bottom), CSng(v.Width), CSng(v.Heigth)))
    End Sub

    Private Sub Canvas_Paint(sender As Object, e As PaintEventArgs)
        ' Nothing is painted until FitScreen has made a buffer and a CAD viewport exists.
        If m_Buffer Is Nothing OrElse m_Doc.ViewPortCAD Is Nothing Then Return
        ' The buffer is cleared and fully redrawn on every paint, then copied unscaled at the
        ' canvas origin.
        m_Doc.Graph.Clear(Color.White)
        m_Doc.Draw(True, True)
        e.Graphics.DrawImageUnscaled(m_Buffer, 0, 0)
    End Sub

    Private Sub Canvas_MouseWheel(sender As Object, e As MouseEventArgs)
        ' Wheel up zooms in by 0.8 and wheel down zooms out by 1.25; since 0.8 × 1.25 = 1, one
        ' step each way restores the view.
        Dim f As Double = If(e.Delta > 0, 0.8, 1.25)
        Dim c As TORTERIOPoint = ToCad(e.Location)
        Dim v As TORTERIOPoint() = m_Doc.GetViewPortCad()
        ' Both corners move toward or away from the cursor point c, which stays under the mouse: X
        ' from 0 to 40 with c.X = 10 and f = 0.8 becomes 2 to 34.
        m_Doc.SetViewPortCAD(c.X + (v(0).X - c.X) * f, c.Y + (v(0).Y - c.Y) * f, c.X + (v(1).X - c.X) * f, c.Y + (v(1).Y - c.Y) * f)
        m_Canvas.Invalidate()
    End Sub

#End Region

#Region "Eingabe"

    Private Sub Canvas_MouseMove(sender As Object, e As MouseEventArgs)
        ' Move receives raw screen points and the document's Graph, while the other mouse events
        ' pass CAD points.
        m_Doc.MouseMove(New PointF(e.X, e.Y), e, m_Doc.Graph)
        Dim c As TORTERIOPoint = ToCad(e.Location)
        m_StatusPos.Text = String.Format("X {0:0.00}  Y {1:0.00}", c.X, c.Y)
        ' Fenster aufziehen: linke Taste gehalten, kein Befehl aktiv.
        If e.Button = MouseButtons.Left AndAlso Not m_Doc.CMDActive Then
            ' A frame starts only when the pointer leaves a 3-pixel square around the mouse-down
            ' point; from (100,100), a move to (103,104) starts it because dy is 4.
            If Not m_Framing AndAlso (System.Math.Abs(e.X - m_DownAt.X) > 3 OrElse System.Math.Abs(e.Y - m_DownAt.Y) > 3) Then
                m_Framing = True
                ' The first DrawRevFrame call after BeginRevFrameDraw is flagged True; later moves
                ' update the same frame.
                m_Doc.BeginRevFrameDraw(New PointF(m_DownAt.X, m_DownAt.Y))
                m_Doc.DrawRevFrame(New PointF(e.X, e.Y), True)
            ElseIf m_Framing Then
                m_Doc.DrawRevFrame(New PointF(e.X, e.Y))
            End If
        End If
    End Sub

    Private Sub Canvas_MouseDown(sender As Object, e As MouseEventArgs)
        m_Canvas.Focus()
        m_DownAt = e.Location
        m_Doc.MouseDown(ToCad(e.Location), e)
    End Sub

    Private Sub Canvas_MouseUp(sender As Object, e As MouseEventArgs)
        ' Holding Shift on release turns a click or a frame into a deselection.
        Dim deselect As Boolean = (ModifierKeys And Keys.Shift) = Keys.Shift
        If e.Button = MouseButtons.Right Then
            ' A right-click only commits a running command; otherwise it just refreshes.
            If m_Doc.CMDActive Then RunCommand(Cmd.Commit)
        ElseIf e.Button = MouseButtons.Left AndAlso m_Framing Then
            m_Framing = False
            m_Doc.EndRevFrameDraw()
            Dim a As TORTERIOPoint = ToCad(m_DownAt), b As TORTERIOPoint = ToCad(e.Location)
            ' Both screen corners are converted to CAD, and the document gets all four corners in
            ' the order a, (b.X, a.Y), b, (a.X, b.Y), whichever way the frame was dragged.
            m_Doc.MouseSelectRectangle({a, New TORTERIOPoint(b.X, a.Y), b, New TORTERIOPoint(a.X, b.Y)}, deselect)
        ElseIf e.Button = MouseButtons.Left Then
            ' A left release without a frame is a plain click at the CAD point.
            m_Doc.MouseClick(ToCad(e.Location), e, deselect)
        End If
        m_Canvas.Invalidate()
        ShowState()
    End Sub

    Private Sub Canvas_KeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Escape
                ' Escape cancels a running command; with none running it clears the selection.
                If m_Doc.CMDActive Then RunCommand(Cmd.Abort) Else m_Doc.DeselectObjects()
            Case Keys.Enter
                RunCommand(Cmd.Commit)
            Case Keys.Delete
                ' Delete goes through RunCommand, so an existing selection is deleted at once.
                RunCommand(Cmd.Delete)
        End Select
        m_Canvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Startet einen Befehl des Dokuments mit seinen Argumenten. Kopieren, Verschieben und Löschen
    ''' arbeiten auf der Auswahl: ist schon etwas gewählt, wird die Auswahl gleich übernommen.
    ''' </summary>
    Private Sub RunCommand(command As String)
        Select Case command
            Case Cmd.Symbol
                m_Doc.ExcecuteCmd(command, {SystemIcons.Information})
            Case Cmd.SymbolBlock
                m_Doc.ExcecuteCmd(command, {PlanSymbols.Arrow(m_Doc)})
            Case Cmd.Copy, Cmd.Move, Cmd.Delete
                m_Doc.ExcecuteCmd(command)
                ' If objects are already selected, the command is committed at once and acts on
                ' them; otherwise it waits for a selection.
                If m_Doc.SelectedObjects.Count > 0 Then m_Doc.ExcecuteCmd(Cmd.Commit)
            Case Cmd.Rotate
                m_Doc.ExcecuteCmd(command)
                ' Ohne genau einen gewählten Symbolblock öffnet das Dokument keinen Dialog.
                If m_Doc.CMDActive AndAlso m_Doc.ActiveText = Cmd.Rotate Then m_Doc.ExcecuteCmd(Cmd.Abort) : m_StatusInfo.Text = "Drehen: einen Symbolblock wählen"
            Case Else
                m_Doc.ExcecuteCmd(command)
        End Select
        ' Focus returns to the canvas so keys work again after a toolbar click.
        m_Canvas.Focus()
        m_Canvas.Invalidate()
        ShowState()
    End Sub

    ''' <summary>Nach Abschluss einer Messung zeigt die Statuszeile Länge und Fläche, wie das Dokument sie rechnet.</summary>
    Private Sub Doc_CommandCommitAbort(sender As Object, e As CommandCommitAbortEventArgs)
        Dim pl As ISHGPolyLine = TryCast(e.ActiveObject, ISHGPolyLine)
        ' Only a committed measuring command whose object is a polyline updates the text; aborts
        ' and other commands leave the old text in place.
        If Not e.Aborted AndAlso pl IsNot Nothing AndAlso {Cmd.Mea_PolyLine, Cmd.Mea_Area, Cmd.Mea_AreaFilled}.Contains(e.ActiveCommand) Then
            m_StatusInfo.Text = String.Format("Länge {0:0.00} m   Fläche {1:0.00} m²", pl.Perimeter, pl.Area)
        End If
    End Sub

    Private Sub ShowState()
        m_StatusCmd.Text = If(m_Doc.CMDActive, "Befehl: " & m_Doc.ActiveText, "Auswahl") & " | Ebene: " & m_Doc.LayerManager.CurrentLayer.Name
        ' Type names lose "ISHG", so an ISHGPolyLine is listed as "PolyLine".
        m_StatusSel.Text = If(m_Doc.SelectedObjects.Count = 0, "", "| gewählt: ") & String.Join(", ", m_Doc.SelectedObjects.Cast(Of ISHGBase)().Select(Function(o) o.GetType.Name.Replace("ISHG", "")).ToArray())
    End Sub

#End Region

#Region "Ebenen"

    Private Sub FillLayerTree()
        m_Layers.Nodes.Clear()
        Dim top As TreeNode = m_Doc.LayerManager.GetLayersAsTree()
        top.Text = TORTERIOLayerManager.RootLayer
        m_Layers.Nodes.Add(top)
        For Each n As TreeNode In AllNodes(m_Layers.Nodes)
            ' Every node's Tag must hold a layer here; setting Checked and SelectedNode raises
            ' AfterCheck and AfterSelect, which write back the same frozen state and current
            ' layer.
            n.Checked = Not CType(n.Tag, TORTERIOLayer).Frozen
            If CType(n.Tag, TORTERIOLayer) Is m_Doc.LayerManager.CurrentLayer Then m_Layers.SelectedNode = n
        Next
        m_Layers.ExpandAll()
        ShowState()
    End Sub

    Private Function AllNodes(nodes As TreeNodeCollection) As IEnumerable(Of TreeNode)
        ' Recursively yields each node before its children, depth first.
        Return nodes.Cast(Of TreeNode)().SelectMany(Function(n) {n}.Concat(AllNodes(n.Nodes)))
    End Function

    ''' <summary>Neue Ebene unter der aktuellen; sie wird die aktuelle.</summary>
    Private Sub AddLayer()
        Dim name As String
        ' The counter skips names already in use: if "Ebene 1" exists, the next try is "Ebene 2".
        Do
            m_LayerCount += 1
            name = "Ebene " & m_LayerCount
        Loop While m_Doc.LayerManager.GetLayer(name) IsNot Nothing
        ' The layer is added under the current one and made current before the tree is rebuilt to
        ' show it.
        m_Doc.LayerManager.AddLayer(name, m_Doc.LayerManager.CurrentLayer.Name)
        m_Doc.LayerManager.SetCurrentLayer(name)
        FillLayerTree()
    End Sub

#End Region

End Class
