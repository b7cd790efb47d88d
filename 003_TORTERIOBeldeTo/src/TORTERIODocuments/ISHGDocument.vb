' Holds a 2D drawing document: graph objects on layers, group definitions, the selection, grip and
' snap points, print settings and the mapping between CAD and screen coordinates, all rendered
' onto a Windows Forms Graphics. The mouse handlers hit-test in screen coordinates and feed the
' running drawing command, while ExcecuteCmd starts, commits and aborts that command through the
' shared pCMD fields. Listeners register delegates in one keyed dictionary, and each Notify method
' dispatches to them by delegate type. SetViewPortCAD and SetViewPortScreen must both run before
' the transforms or Draw give useful results. Draw paints, in order, a captured background,
' external under-delegates, the objects, grips and snap marker, then overlay delegates. Custom
' serialization stores a list of member names so that loading reads back exactly those fields.
#Region "Imports"

Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Text
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.TORTERIOConfigurationService
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.BeldeTo.TORTERIOLayers
Imports TORTERIO.BeldeTo.Math.Math
Imports TORTERIO.BeldeTo.Win32.GDI

#End Region

Namespace TORTERIODocuments

    ''' <summary>
    ''' General Graphic Base Object
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable>
    Public Class ISHGDocument
        Implements ISerializable, IDeserializationCallback, IObjectSyncInfo
#Region "Members"
        ''' <summary>
        ''' Raster-operation code passed to BitBlt, both when CreateBufferImage captures the
        ''' control's pixels and in Draw's copy from pGraphics.
        ''' </summary>
        Public Const BLTROP As Integer = &HCC0020
        Public Shared pKlickDist As Int16 = 15
        ''' <summary>
        ''' GetObjectData skips every field marked NonSerialized. After loading, such fields hold
        ''' only what their initializers give, because VB runs field initializers in the
        ''' deserialization constructor as it does in any other constructor.
        ''' </summary>
        <NonSerialized>
        Private pGraphics As System.Drawing.Graphics
        <NonSerialized>
        Private pBufferedGraphics As System.Drawing.Graphics
        <NonSerialized>
        Private pBufGfx As System.Drawing.BufferedGraphics

        <NonSerialized>
        Private m_PrintRectWidth As Double
        <NonSerialized>
        Private m_IsPrinting As Boolean
        <NonSerialized>
        Private m_DisableCorrection As Boolean
        ''' <summary>
        ''' The print-sheet settings from here to pLastLandscape carry no NonSerialized mark, so
        ''' they are saved and restored with the document.
        ''' </summary>
        Private pPrintVerfasser As String = _CreateUser
        Private pPrintMasstab As String = "1:10"
        Private pPrintInhalt As String = "EG"
        Private pPrintPLKPos As String = cPlkPos.U
        Private pPrintLogoLU As String = ""
        Private pPrintLogoLO As String = ""
        Private pPrintLogoRO As String = ""
        Private pPrintDescription As String = ""
        Private pPrintPlkWhiteBackGrnd As Boolean = True
        Private pPrintLogoRU As String = ""
        Private pPrintBorderColor As System.Drawing.Color = Color.Black
        Private pPrintFont As System.Drawing.Font = Nothing
        Private pPrintFontColor As System.Drawing.Color = System.Drawing.Color.Black
        Private pLastPrinterName As String = ""
        Private pLastPaperFormat As PageSettings = Nothing
        Private pLastLandscape As Boolean


        ''' <summary>
        ''' Set inside ExcecuteCmd's Commit case when a Copy or Move commit only moves on to its
        ''' Begin stage. The end of ExcecuteCmd reads it to keep the command active, then resets it
        ''' to False.
        ''' </summary>
        <NonSerialized>
        Private pCMDDontCommit As Boolean = False

        ''' <summary>
        ''' Milliseconds the cursor must rest before a tool tip is requested. MouseMove copies this
        ''' value into the timer interval on every move.
        ''' </summary>
        <NonSerialized>
        Private m_QuickInfoDelay As Integer = 800
        <NonSerialized>
        Private m_PrintRectHeight As Double
        <NonSerialized>
        Private m_MarginBounds As New System.Drawing.Rectangle
        ''' <summary>
        ''' Set once the timer tick has raised a tool tip request. MouseMove clears it on every
        ''' move.
        ''' </summary>
        <NonSerialized>
        Private pDropToolTipTimerEvent As Boolean = False
        ''' <summary>
        ''' When True, NotifySubscribers returns at once, so redraw requests are dropped. The other
        ''' Notify methods do not read this flag.
        ''' </summary>
        <NonSerialized>
        Private pDropNotifySubcribers As Boolean = False
        ''' <summary>
        ''' Grip points are drawn by Draw and hit-tested in MouseMove. The Delete commit in
        ''' ExcecuteCmd clears them before and after removing objects.
        ''' </summary>
        <NonSerialized>
        Private pGripPoints As New TORTERIOHashArrayList
        ''' <summary>
        ''' Rebuilt on every MouseMove while a command is active, and read by GetNearestSnapPoint.
        ''' </summary>
        <NonSerialized>
        Private pSnapPoints As New List(Of ISHGSnapPoint)
        ''' <summary>
        ''' Grip point found under the cursor by the last MouseMove, or Nothing. MouseClick uses it
        ''' to start a GripPointMove.
        ''' </summary>
        <NonSerialized>
        Private pFoundGripPoint As New ISHGGripPoint
        ''' <summary>
        ''' Grip being dragged. While it is set, MouseMove moves it to the cursor instead of
        ''' searching for grips.
        ''' </summary>
        <NonSerialized>
        Private pSelectedGripPoint As ISHGGripPoint
        ''' <summary>
        ''' Selected objects keyed by Name. These names must match the keys in pGraphObjects,
        ''' because DeselectObjects and DeselectObject look the objects up there by name.
        ''' </summary>
        <NonSerialized>
        Private pSelectedObjects As New TORTERIOHashArrayList
        ''' <summary>
        ''' Topmost object under the cursor from the last MouseMove. The tool tip tick passes it as
        ''' the sender of the tool tip request.
        ''' </summary>
        <NonSerialized>
        Private pFoundObject As ISHGBase
        ''' <summary>
        ''' Optional subset of the objects. When it holds any object, GraphObjects returns it
        ''' instead of pGraphObjects, and Draw paints only this subset.
        ''' </summary>
        <NonSerialized>
        Private pDrawableObjects As New TORTERIOHashArrayList
        <NonSerialized>
        Private pBoundControl As Control
        ''' <summary>
        ''' Anchor of the rubber-band frame, kept in CAD coordinates so that DrawRevFrame maps it
        ''' through the current viewport on each call.
        ''' </summary>
        <NonSerialized>
        Private pRevFrameBasePoint As TORTERIOPoint
        <NonSerialized>
        Private pDrawRevFrame As Boolean = False
        ''' <summary>
        ''' While True, Draw paints nothing.
        ''' </summary>
        <NonSerialized>
        Private pSuspended As Boolean = False
        ''' <summary>
        ''' View opened by a double click. MouseMove and MouseDown forward events to it when the
        ''' cursor lies inside it.
        ''' </summary>
        <NonSerialized>
        Private pOpenedView As TORTERIOView
        <NonSerialized>
        Private pDrawOrderSorter As New cDrawOrderComp("DrawOrder", System.Windows.Forms.SortOrder.Descending)
        ''' <summary>
        ''' Comparer Draw uses to sort pGraphObjects before painting.
        ''' </summary>
        <NonSerialized>
        Private pDrawOrderSorter2 As New DrawOrderGBaseComparer("DrawOrder", System.Windows.Forms.SortOrder.Descending)
        ''' <summary>
        ''' Set by ShutDown. Draw checks it and paints nothing afterwards.
        ''' </summary>
        <NonSerialized>
        Private pShuttingDown As Boolean = False
        ''' <summary>
        ''' While True, NotifySelectionChangedSubscribers stays silent. EndSelectTransaction clears
        ''' the flag and sends one notification.
        ''' </summary>
        <NonSerialized>
        Private pSelectionTransactional As Boolean = False
        ''' <summary>
        ''' Snapshot of the control's pixels made by CreateBufferImage. Draw paints each frame on a
        ''' clone of it and takes a new snapshot whenever the CAD viewport changes.
        ''' </summary>
        <NonSerialized>
        Private pBufferImage As Bitmap
        <NonSerialized>
        Private pBufferImageState As BufferImageStateEnum
        ''' <summary>
        ''' Main window handle. CalculateDisplayScale needs it to be non-zero to read the device
        ''' metrics, and the overlap tests walk its child windows.
        ''' </summary>
        <NonSerialized>
        Private pMainHWND As IntPtr
        ''' <summary>
        ''' Handle of the drawing control, compared against the main window's child windows in the
        ''' overlap tests.
        ''' </summary>
        <NonSerialized>
        Private pControlHWND As IntPtr
        <NonSerialized>
        Private pOverlayDrawMode As OverlayDrawModeEnum
        ''' <summary>
        ''' Chooses which passes Draw runs: the document's objects, the external delegates, or both.
        ''' </summary>
        <NonSerialized>
        Private pDrawRange As DrawRangesEnum = DrawRangesEnum.GraphicsAndExternal
        ''' <summary>
        ''' Draw overwrites this with a new manager when it starts, and disposes it and sets it to
        ''' Nothing when it ends.
        ''' </summary>
        <NonSerialized>
        Private pBrushManager As BrushManager = Nothing
        'Rotations
        <NonSerialized>
        Private pRotateForm As FRotateGraphObject = Nothing
        ''' <summary>
        ''' Two corners in screen coordinates. When both are set, Draw rotates its output around
        ''' their midpoint, and TransformPointCAD_WithRotation uses the same midpoint.
        ''' </summary>
        <NonSerialized>
        Public pClipRect() As TORTERIOPoint
        ''' <summary>
        ''' View rotation in radians. Draw converts it to degrees for its matrix, and the Add
        ''' methods store its negative on new icons and texts. Draw resets it to 0 whenever ClipRect
        ''' is not set.
        ''' </summary>
        <NonSerialized>
        Public Rotation As Double
        ''' <summary>
        ''' Center of rotation, set by Draw to the midpoint of ClipRect and used by
        ''' TransformPointWithRotation. When it is Nothing, that method applies no rotation.
        ''' </summary>
        <NonSerialized>
        Public RotationNullPoint As TORTERIOPoint
        <NonSerialized>
        Public RotationNullPointCalc As TORTERIOPoint
#End Region

#Region "Spezial Methods"

        ''' <summary>
        ''' Command names used by MouseClick and ExcecuteCmd, which compare them in lower case. The
        ''' values are what counts: the three Mea_ members hold values that start with Me_, so a
        ''' caller must pass the value, not the member name.
        ''' </summary>
        Public Structure DrawCommands
            ''' <summary>
            ''' A VB structure must declare at least one instance member, and every command name
            ''' here is Shared.
            ''' </summary>
            Private x As Integer
            Public Shared Abort As String = "Abort"
            Public Shared Commit As String = "Commit"
            Public Shared Delete As String = "Delete"
            Public Shared BeforeDelete As String = "BeforeDelete"
            Public Shared Symbol As String = "Symbol"
            Public Shared SymbolBlock As String = "SymbolBlock"
            Public Shared Text As String = "Text"
            Public Shared PolyLine As String = "PolyLine"
            Public Shared Area As String = "Area"
            Public Shared FilledArea As String = "FilledArea"
            Public Shared Circle As String = "Circle"
            Public Shared FilledCircle As String = "FilledCircle"
            Public Shared GripPointMove As String = "GripPointMove"
            Public Shared Move As String = "Move"
            Public Shared Copy As String = "Copy"
            Public Shared Rotate As String = "Rotate"
            Public Shared Mea_PolyLine As String = "Me_PolyLine"
            Public Shared Mea_Area As String = "Me_Area"
            Public Shared Mea_AreaFilled As String = "Me_AreaFilled"
            Public Shared CopyThemeVals As String = "CopyThemeVals"
            Public Shared PointId As String = "PointId"
        End Structure

        ''' <summary>
        ''' Every delegate type below is stored in the single pEventHandlersByKey dictionary. Each
        ''' Notify method picks out handlers by testing the delegate's type, so a handler is called
        ''' only by the Notify method that matches its type.
        ''' </summary>
        Public Delegate Sub CommandCommitAbort(sender As Object, e As CommandCommitAbortEventArgs)
        Public Delegate Sub DisplayScaleChanged(sender As Object, e As System.EventArgs)
        Public Delegate Sub ExternalDrawObjects(sender As Object, e As ExternalDrawObjectsEventArgs)
        Public Delegate Sub MouseActionHandler(sender As Object, e As EngineMouseEventArgs)
        Public Delegate Sub RequestRedraw(sender As Object, e As RequestRedrawEventArgs)
        Public Delegate Sub SelectionChanged(sender As Object, e As UICuesEventArgs)
        Public Delegate Sub ToolTipRequest(sender As Object, e As System.EventArgs)

        ''' <summary>
        ''' Read by Add2SelectedObject and MouseSelectRectangle. In SingeSelection mode, a new
        ''' selection first clears the old one.
        ''' </summary>
        Public Enum SelectionModeEnum As Integer
            SingeSelection = 0
            MultiSelection = 1
        End Enum

        ''' <summary>
        ''' Bit flags combined in pSnapMode. GetNearestSnapPoint keeps a snap point only when all of
        ''' its type bits are set in the mode; for example, EndOrMid is 3, that is EndPoint 1 Or
        ''' MidPoint 2.
        ''' </summary>
        Public Enum SnapModeEnum As Integer
            None = 0
            EndPoint = 1
            MidPoint = 2
            BasePoint = 4
            NearestPoint = 8
            EndOrMid = EndPoint Or MidPoint
            INSERTION_POINT = 16
            GroupInstance = 32
            Node = 64
        End Enum

        ''' <summary>
        ''' Passed unchanged to every external draw delegate through ExternalDrawObjectsEventArgs.
        ''' </summary>
        Public Enum OverlayDrawModeEnum As Integer
            Over = 0
            Under = 1
        End Enum

        ''' <summary>
        ''' ForceRedraw, and Draw without buffer, set NULL. Draw sets SHOULDBECREATED before a
        ''' capture, and CreateBufferImage ends in PRESENT or NULL_DueOverlapped.
        ''' </summary>
        Public Enum BufferImageStateEnum As Integer
            NULL = 0
            NULL_DueOverlapped = 1
            PRESENT = 2
            SHOULDBECREATED = 3
        End Enum

        ''' <summary>
        ''' Graphics paints only the document's objects, grips and snap marker. External runs only
        ''' the delegates from SetExternalDrawObjectsDelegate. GraphicsAndExternal does both.
        ''' </summary>
        Public Enum DrawRangesEnum As Integer
            Graphics = 0
            GraphicsAndExternal = 1
            External = 2
        End Enum

        Private pSelectMode As SelectionModeEnum = SelectionModeEnum.SingeSelection
        ''' <summary>
        ''' Defaults to EndOrMid, the value 3.
        ''' </summary>
        Private pSnapMode As SnapModeEnum = SnapModeEnum.EndPoint Or SnapModeEnum.MidPoint

        ''' <summary>
        ''' GetObjectData saves the layer manager, the object list and the group definitions. It
        ''' leaves out pGraphObjects while the shared DontSaveGObj flag is set.
        ''' </summary>
        Private pLayerManager As New TORTERIOLayerManager
        Private pGraphObjects As New TORTERIOHashArrayList
        Private pGeomGroupDefinitions As New TORTERIOHashArrayList


        Public pnullxkorr As Double
        Public pnullykorr As Double

#End Region

#Region "Properties"

        Public Property nullxkorr As Double
            Get
                Return pnullxkorr
            End Get
            Set(ByVal value As Double)
                pnullxkorr = value
            End Set
        End Property

        Public Property nullykorr As Double
            Get
                Return pnullykorr
            End Get
            Set(ByVal value As Double)
                pnullykorr = value
            End Set
        End Property

        ''' <summary>
        ''' A handler added this way gets a fresh GUID key, so each call adds another entry, and the
        ''' caller holds no key to remove it with.
        ''' </summary>
        Public Sub AddRequestRedrawHandler(ByRef Handler As RequestRedraw)
            AddEventHandler(Handler)
        End Sub

        ''' <summary>
        ''' Sends a redraw request to every RequestRedraw handler, with IRect defaulting to an empty
        ''' RectangleF. Handlers run in the dictionary's enumeration order, and an exception from
        ''' one handler stops the rest.
        ''' </summary>
        Public Sub NotifySubscribers(Optional ByVal IRect As RectangleF = Nothing, Optional RequestToRedraw As RequestRedrawEventArgs = Nothing)
            If pDropNotifySubcribers Then Return

            If pEventHandlersByKey IsNot Nothing Then
                If pEventHandlersByKey.Count > 0 Then
                    For Each del As [Delegate] In pEventHandlersByKey.Values
                        If TypeOf del Is RequestRedraw Then
                            ' A supplied RequestToRedraw wins, and IRect is then ignored.
                            If RequestToRedraw Is Nothing Then
                                CType(del, RequestRedraw).Invoke(Me, New RequestRedrawEventArgs(IRect))
                            Else
                                CType(del, RequestRedraw).Invoke(Me, RequestToRedraw)
                            End If
                        End If
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Uses a generated GUID key, like AddRequestRedrawHandler, so repeated calls register the
        ''' handler repeatedly.
        ''' </summary>
        Public Sub SetToolTipRequestEventHandler(ByRef Handler As ToolTipRequest)
            AddEventHandler(Handler)
        End Sub

        ''' <summary>
        ''' Passes the given sender rather than the document, so handlers receive the object found
        ''' under the cursor, which may be Nothing.
        ''' </summary>
        Public Sub NotifyToolTipRequestEventSubscribers(ByVal sender As Object)
            If pEventHandlersByKey IsNot Nothing Then
                For Each del As [Delegate] In pEventHandlersByKey.Values
                    If TypeOf del Is ToolTipRequest Then CType(del, ToolTipRequest).Invoke(sender, New System.EventArgs)
                Next
            End If
        End Sub
        ''' <summary>
        ''' Damit kann gesteuert werden ob EventsWeitergeleitet werden sollen.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property DropNotifySubscribers() As Boolean
            Get
                Return pDropNotifySubcribers
            End Get
            Set(ByVal value As Boolean)
                pDropNotifySubcribers = value
            End Set
        End Property

        ''' <summary>
        ''' Uses a generated GUID key, so each call adds one more SelectionChanged entry.
        ''' </summary>
        Public Sub SetSelectionChangedEventhandler(ByRef Handler As SelectionChanged)
            AddEventHandler(Handler)
        End Sub


        ''' <summary>
        ''' Stays silent while a selection transaction is open. EndSelectTransaction calls it once
        ''' the transaction ends, so a batch of select calls produces a single event.
        ''' </summary>
        Public Sub NotifySelectionChangedSubscribers()
            If Not pSelectionTransactional Then
                If pEventHandlersByKey IsNot Nothing Then
                    For Each del As [Delegate] In pEventHandlersByKey.Values
                        If TypeOf del Is SelectionChanged Then CType(del, SelectionChanged).Invoke(Me, New UICuesEventArgs(UICues.Changed))
                    Next
                End If
            End If
        End Sub

        'Sonderbehandlung von Events..

        Public Sub SetCommandCommitAbortEventHandler(ByVal Handler As CommandCommitAbort)
            AddEventHandler(Handler)
        End Sub

        ''' <summary>
        ''' Raised when a command starts, commits or aborts, and at the BeforeDelete stage.
        ''' ExcecuteCmd passes True as the last constructor argument on the abort paths and False on
        ''' all others.
        ''' </summary>
        Public Sub NotifyCommandCommitAbortEventSuibscribers(e As CommandCommitAbortEventArgs)
            If pEventHandlersByKey IsNot Nothing Then
                For Each del As [Delegate] In pEventHandlersByKey.Values
                    If TypeOf del Is CommandCommitAbort Then CType(del, CommandCommitAbort).Invoke(Me, e)
                Next
            End If
        End Sub


        ''' <summary>
        ''' Löst Event MouseAction aus.
        ''' </summary>
        ''' <param name="e">Event Daten.</param>
        ''' <remarks></remarks>
        Public Sub NotifyMouseActionEventSubscribers(e As EngineMouseEventArgs)
            ' Each mouse handler calls this first, before the document reacts, so subscribers see
            ' the raw event ahead of any selection or command change.
            If pEventHandlersByKey IsNot Nothing Then
                For Each del As [Delegate] In pEventHandlersByKey.Values
                    If TypeOf del Is MouseActionHandler Then CType(del, MouseActionHandler).Invoke(Me, e)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Löst Event DisplayScaleChanged aus.
        ''' </summary>
        ''' <param name="e">Event Daten.</param>
        ''' <remarks></remarks>
        Public Sub NotifyDisplayScaleChangedSubscribers(e As EventArgs)
            ' Fired by the DisplayScale setter when the value changes, and by
            ' CalculateDisplayScale after each viewport change unless printing.
            If pEventHandlersByKey IsNot Nothing Then
                For Each del As [Delegate] In pEventHandlersByKey.Values
                    If TypeOf del Is DisplayScaleChanged Then CType(del, DisplayScaleChanged).Invoke(Me, e)
                Next
            End If
        End Sub


        ''' <summary>
        ''' Dictionary für alle Eventhandler.
        ''' </summary>
        ''' <remarks></remarks>
        <NonSerialized>
        Private pEventHandlersByKey As Dictionary(Of String, [Delegate])

        ''' <summary>
        ''' Fügt einen Eventhandler hinzu. Env. Verhindert das nicht möglich auf Speicher Adressen zuzugreifen .
        ''' </summary>
        ''' <param name="Handler">Handler.</param>
        ''' <remarks></remarks>
        Public Sub AddEventHandler(ByVal Handler As [Delegate])
            ' The dictionary is created on first use, so every reader checks it for Nothing first.
            If pEventHandlersByKey Is Nothing Then
                pEventHandlersByKey = New Dictionary(Of String, [Delegate])
            End If
            ' A new GUID on every call keeps the key unique, so Add cannot fail on a duplicate
            ' key.
            pEventHandlersByKey.Add(System.Guid.NewGuid.ToString, Handler)
        End Sub
        ''' <summary>
        ''' Damit kann ein Eventhandler hinzugefügt oder ersetzt werden.
        ''' </summary>
        ''' <param name="key">Key.</param>
        ''' <param name="Handler">Eventhandler Method.</param>
        ''' <remarks></remarks>
        Public Sub AddEventHandler(ByVal key As String, ByVal Handler As [Delegate])

            ' With a caller-chosen key, the handler replaces any earlier one under the same key,
            ' so re-registering does not pile up duplicate calls. ExistEventHandler and
            ' RemoveEventHandler work with the same key.
            If pEventHandlersByKey Is Nothing Then pEventHandlersByKey = New Dictionary(Of String, [Delegate])
            If pEventHandlersByKey.ContainsKey(key) Then
                pEventHandlersByKey(key) = Handler
            Else
                pEventHandlersByKey.Add(key, Handler)
            End If
        End Sub
        ''' <summary>
        ''' Checks if the Evenhanlder exists.
        ''' </summary>
        ''' <param name="key">Eventhandler as Key.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ExistEventHandler(ByVal key As String) As Boolean
            ' A dictionary that was never created reads as False, so callers need not know whether
            ' any handler was ever added.
            If pEventHandlersByKey Is Nothing Then Return False
            Return pEventHandlersByKey.ContainsKey(key)
        End Function
        ''' <summary>
        ''' Entfernt einen Handler.
        ''' </summary>
        ''' <param name="key"></param>
        ''' <remarks></remarks>
        Public Sub RemoveEventHandler(ByVal key As String)
            ' Unknown keys and a dictionary that was never created are ignored.
            If pEventHandlersByKey IsNot Nothing Then
                If pEventHandlersByKey.ContainsKey(key) Then pEventHandlersByKey.Remove(key)
            End If
        End Sub

        ''' <summary>
        ''' External draw delegates keyed as Order_Key. Draw sorts the keys as strings, calls the
        ''' ones containing DRAW_UNDER_ before the objects, and calls the rest after them.
        ''' </summary>
        <NonSerialized>
        Private pExternalDrawFunctions As New Dictionary(Of String, ExternalDrawObjects)
        ''' <summary>
        ''' Setzt ein Delegate fuer die Erweiterung des Zeichen Prozesses des Graphikers..
        ''' </summary>
        ''' <param name="Key">Key mit der das Delegate gesetzt wird. Der Zeichnen Key wird vorne angestellt.</param>
        ''' <param name="func">Delegate</param>
        ''' <param name="Order">Order Index deer die Autrufsequenz bestimmt.</param>
        ''' <remarks>Beispiel der Set parameter 'DRAW_UNDER_MyExternalDrawing' wird als HintergrundGestaltung interpretiert.</remarks>

        Public Sub SetExternalDrawObjectsDelegate(Key As String, func As ExternalDrawObjects, Optional Order As Integer = 99)
            ' The stored key is Order & "_" & Key; for example, Order 5 and Key DRAW_UNDER_Grid
            ' give 5_DRAW_UNDER_Grid. Passing Nothing for an existing key removes it, so replacing
            ' or removing needs the same Order that was used when adding. Because Draw sorts keys
            ' as strings, Order 10 (10_...) runs before Order 9 (9_...).
            If pExternalDrawFunctions.ContainsKey(Order & "_" & Key) Then
                If func Is Nothing Then
                    pExternalDrawFunctions.Remove(Order & "_" & Key)
                Else
                    pExternalDrawFunctions(Order & "_" & Key) = func
                End If
            Else
                pExternalDrawFunctions.Add(Order & "_" & Key, func)
            End If
        End Sub

#End Region

#Region "Properties"

        <Browsable(False)>
        Public Property Graph() As System.Drawing.Graphics
            Get
                Graph = pGraphics
            End Get
            Set(ByVal Value As System.Drawing.Graphics)
                pGraphics = Value

                ' Every surface assigned through Graph gets anti-aliasing. Surfaces set by
                ' Draw(Graph, ...) or SetGraphicsFromBoundControl keep their own smoothing mode.
                pGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            End Set
        End Property

        ''' <summary>
        ''' Bestimmt ob Buffering bei Graphics zu bearbeiten verwendet wird oder nicht.
        ''' </summary>
        ''' <value>
        '''   <c>true</c> if [use buffer]; otherwise, <c>false</c>.
        ''' </value>
        ''' <remarks></remarks>
        Public Property UseBuffer() As Boolean
            Get
                Return pUseBuffer
            End Get
            Set(ByVal Value As Boolean)
                pUseBuffer = Value
            End Set
        End Property

        Private pUseBuffer As Boolean = True
        <Browsable(False)>
        Public Property BufGfx() As System.Drawing.BufferedGraphics
            Get
                Return pBufGfx
            End Get
            Set(ByVal Value As System.Drawing.BufferedGraphics)

            End Set
        End Property

        <Browsable(False)>
        Public Property ControlWndHandle() As IntPtr
            Get
                Return pControlHWND
            End Get
            Set(ByVal Value As IntPtr)
                pControlHWND = Value
            End Set
        End Property

        <Browsable(False)>
        Public Property MainWndHandle() As IntPtr
            Get
                Return pMainHWND
            End Get
            Set(ByVal Value As IntPtr)
                pMainHWND = Value
            End Set
        End Property

        <NonSerialized>
        Private pGrapheditmode As Boolean
        Public Property GraphEditmode() As Boolean
            Get
                Return pGrapheditmode
            End Get
            Set(ByVal Value As Boolean)
                pGrapheditmode = Value
            End Set
        End Property

        <NonSerialized>
        Private pGrapheditmodeDisabled As Boolean
        Public Property GraphEditmodeDisabled() As Boolean
            Get
                Return pGrapheditmodeDisabled
            End Get
            Set(ByVal Value As Boolean)
                pGrapheditmodeDisabled = Value
            End Set
        End Property

        <NonSerialized>
        Private pDisplayScale As Double
        Public Property DisplayScale As Double
            Get
                Return pDisplayScale
            End Get
            Set(value As Double)
                ' Only a real change notifies subscribers. CalculateDisplayScale writes the field
                ' directly and sends its own notification.
                If value <> pDisplayScale Then
                    pDisplayScale = value
                    NotifyDisplayScaleChangedSubscribers(System.EventArgs.Empty)
                End If
            End Set
        End Property

        <Browsable(False)>
        Public ReadOnly Property LayerManager() As TORTERIOLayerManager
            Get
                LayerManager = pLayerManager
            End Get
        End Property

        Public ReadOnly Property GraphObjects() As TORTERIOHashArrayList
            Get
                ' When the drawable subset has entries, every user of GraphObjects sees only that
                ' subset: hit-testing, rectangle selection, the neighbor search and Draw's setup
                ' loop. Adding, removing, type search and export still work on pGraphObjects.
                If pDrawableObjects.Count > 0 Then
                    Return pDrawableObjects
                Else
                    Return pGraphObjects
                End If
            End Get
        End Property

        Public ReadOnly Property GeomGroupDefinitions() As TORTERIOHashArrayList
            Get
                Return pGeomGroupDefinitions
            End Get
        End Property

        Public ReadOnly Property EventHandler() As Dictionary(Of String, [Delegate])
            Get
                Return pEventHandlersByKey
            End Get
        End Property

#End Region
        Public Property GripPoints As TORTERIOHashArrayList
            Get
                Return pGripPoints
            End Get
            Set(value As TORTERIOHashArrayList)

            End Set
        End Property
        Public Property SelectedGripPoint() As ISHGGripPoint
            Get
                Return pSelectedGripPoint
            End Get
            Set(value As ISHGGripPoint)
                pSelectedGripPoint = value
            End Set
        End Property

        <Browsable(False)>
        Public Property SnapPoints() As List(Of ISHGSnapPoint)
            Get
                Return pSnapPoints
            End Get
            Set(value As List(Of ISHGSnapPoint))
                pSnapPoints = value
            End Set
        End Property

        Public Property SelectedObjects() As TORTERIOHashArrayList
            Get
                SelectedObjects = pSelectedObjects
            End Get
            Set(ByVal Value As TORTERIOHashArrayList)
                ' Replacing this list also replaces what Delete, Copy and Move act on, since they
                ' read pSelectedObjects.
                pSelectedObjects = Value
            End Set
        End Property

        <Browsable(False)>
        Public ReadOnly Property DrawableObjects As TORTERIOHashArrayList
            Get
                Return pDrawableObjects
            End Get
        End Property

        ''' <summary>
        ''' Gets or Sets the MarginBounds.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Marginbounds() As System.Drawing.Rectangle
            Get
                Return m_MarginBounds
            End Get
            Set(ByVal value As System.Drawing.Rectangle)
                m_MarginBounds = value
            End Set
        End Property

        Public Property Suspended As Boolean
            Get
                Return pSuspended
            End Get
            Set(value As Boolean)
                pSuspended = value
            End Set
        End Property

        Public Property SelectionMode As SelectionModeEnum
            Get
                Return pSelectMode
            End Get
            Set(value As SelectionModeEnum)
                pSelectMode = value
                ' Every assignment writes the new mode and the current stack trace to the log
                ' through LogHandler.LogError, so each caller of this setter shows up there.
                Dim trace As New System.Diagnostics.StackTrace
                LogHandler.LogError(GetType(ISHGDocument), "SelectionMode set " & value.ToString & vbCrLf & trace.ToString, New Exception("empty"))
            End Set
        End Property

        Public Property SnapMode As SnapModeEnum
            Get
                Return pSnapMode
            End Get
            Set(value As SnapModeEnum)
                pSnapMode = value
            End Set
        End Property

        Public Property ClipRect As TORTERIOPoint()
            Get
                Return pClipRect
            End Get
            Set(value As TORTERIOPoint())
                pClipRect = value
            End Set
        End Property

        Public ReadOnly Property SelectionTransactional As Boolean
            Get
                Return pSelectionTransactional
            End Get
        End Property

        Public Property BufferImageState As BufferImageStateEnum
            Get
                Return pBufferImageState
            End Get
            Set(value As BufferImageStateEnum)
                pBufferImageState = value
            End Set
        End Property

        Public Property DisableCorrection As Boolean
            Get
                ' True makes TransformPoint use the screen viewport's corner as its offset,
                ' instead of the fixed offset that depends on the rotation.
                Return m_DisableCorrection
            End Get
            Set(value As Boolean)
                m_DisableCorrection = value
            End Set
        End Property

        Public Property OverlayDrawMode As OverlayDrawModeEnum
            Get
                Return pOverlayDrawMode
            End Get
            Set(value As OverlayDrawModeEnum)
                pOverlayDrawMode = value
            End Set
        End Property

        Public Property DrawRange As DrawRangesEnum
            Get
                Return pDrawRange
            End Get
            Set(value As DrawRangesEnum)
                pDrawRange = value
            End Set
        End Property

        Public Function GeomGroupDefinitionsContains(Key As String) As Boolean
            ' Key is a group definition name, the same key that AddGroupDefiniton checks before
            ' adding.
            Return GeomGroupDefinitions.ContainsKey(Key)
        End Function

#Region "Command Attributes"
        ''' <summary>
        ''' The command state below is shared by MouseMove, MouseClick and ExcecuteCmd. pCMDActive
        ''' tells whether a command is running and pCMDActiveText names it. pCMDActiveObject holds
        ''' what the command works on: a graph object, a grip's base object, or an ArrayList for
        ''' Copy and Move. pCMDTag tracks the Copy and Move stages, and pCMDTempObj holds the start
        ''' point of a move.
        ''' </summary>
        <NonSerialized>
        Private pCMDActive As Boolean
        <NonSerialized>
        Private pCMDActiveText As String
        <NonSerialized>
        Private pCMDLast As String
        <NonSerialized>
        Private pCMDActiveObject As Object
        <NonSerialized>
        Private pCMDActiveArgs() As Object
        <NonSerialized>
        Private pCMDLastArgs() As Object
        <NonSerialized>
        Private pCMDTempObj As Object
        <NonSerialized>
        Private pCMDTag As String

        ''' <summary>
        ''' Gets whether a command is active.
        ''' </summary>
        ''' <value>
        '''   <c>true</c> if [CMD active]; otherwise, <c>false</c>.
        ''' </value>
        Public ReadOnly Property CMDActive As Boolean
            Get
                Return pCMDActive
            End Get
        End Property

        ''' <summary>
        ''' Gets the last command.
        ''' </summary>
        ''' <value>
        ''' The last command.
        ''' </value>
        Public ReadOnly Property CMDLast As String
            Get
                Return pCMDLast
            End Get
        End Property
        ''' <summary>
        ''' Gets the last commands arguments.
        ''' </summary>
        ''' <value>
        ''' The CMD last args.
        ''' </value>
        Public ReadOnly Property CMDLastArgs As Object()
            Get
                Return pCMDLastArgs
            End Get
        End Property

        ''' <summary>
        ''' Gets the current active Object.
        ''' </summary>
        ''' <value>
        ''' The CMD active object.
        ''' </value>
        Public ReadOnly Property CMDActiveObject As Object
            Get
                Return pCMDActiveObject
            End Get
        End Property
#End Region

#Region "Export"
        ''' <summary>
        ''' Returns the graphic elements and the layers as data tables.
        ''' </summary>
        ''' <param name="FileID">File Id written to each row.</param>
        ''' <returns>The elements table and the layers table.</returns>
        Public Function ItemsAsDataSet(Optional FileID As Integer = 0) As DataTable()
            ' Builds two detached tables: one row for each object in pGraphObjects (not the
            ' drawable subset) and one row for each layer returned by the layer manager. FileID is
            ' copied into every row of both tables.
            Dim tElements As New DataTable("T_GELEMENTS")
            Dim tLayers As New DataTable("T_LAYERS")
            tElements.Columns.Add("GID", GetType(String))
            tElements.Columns.Add("PID", GetType(String))
            tElements.Columns.Add("FileID", GetType(Integer))
            tElements.Columns.Add("GType", GetType(String))
            tElements.Columns.Add("Layer", GetType(String))
            tElements.Columns.Add("FixedScreen", GetType(Boolean))
            tElements.Columns.Add("X", GetType(Double))
            tElements.Columns.Add("Y", GetType(Double))
            tElements.Columns.Add("Z", GetType(Double))
            tLayers.Columns.Add("FileID", GetType(Integer))
            tLayers.Columns.Add("Name", GetType(String))
            tLayers.Columns.Add("Alpha", GetType(Byte))
            tLayers.Columns.Add("Color", GetType(Integer))
            tLayers.Columns.Add("Frozen", GetType(Boolean))
            tLayers.Columns.Add("Inherited", GetType(Boolean))
            tLayers.Columns.Add("LineWidth", GetType(Single))
            tLayers.Columns.Add("Locked", GetType(Boolean))
            tLayers.Columns.Add("ParentLayer", GetType(String))
            tLayers.Columns.Add("SystemLayer", GetType(Boolean))

            Dim layers As TORTERIOHashArrayList
            For Each obj As Object In pGraphObjects
                Dim row As DataRow = tElements.NewRow
                ' TryCast yields Nothing for an entry that is not ISHGBase, and the next line then
                ' throws, so every entry in the list must be an ISHGBase.
                Dim gBase As ISHGBase = TryCast(obj, ISHGBase)
                row("GID") = gBase.Name
                ' PID is always written empty. GType is the object's runtime class name, for
                ' example ISHGPolyLine.
                row("PID") = ""
                row("FileID") = FileID
                row("GType") = obj.GetType.Name
                row("Layer") = gBase.Layer.Name
                row("FixedScreen") = gBase.FixedScreen
                row("X") = gBase.X
                row("Y") = gBase.Y
                row("Z") = gBase.Z
                tElements.Rows.Add(row)
            Next

            layers = pLayerManager.GetLayers()
            For Each layer As TORTERIOLayer In layers
                Dim row As DataRow = tLayers.NewRow
                row("FileID") = FileID
                row("Name") = layer.Name
                row("Alpha") = layer.Alpha
                ' The color is stored as a 32-bit ARGB integer, which Color.FromArgb turns back
                ' into the same color.
                row("Color") = layer.Color.ToArgb
                row("Frozen") = layer.Frozen
                row("Inherited") = layer.InheritFromParent
                row("LineWidth") = layer.LineWidth
                row("Locked") = layer.Locked
                ' A layer without a parent leaves ParentLayer as DBNull.
                If layer.ParentLayer IsNot Nothing Then
                    row("ParentLayer") = layer.ParentLayer.Name
                End If
                row("SystemLayer") = layer.SystemLayer
                tLayers.Rows.Add(row)
            Next

            ' The elements table comes first and the layers table second.
            Return New DataTable() {tElements, tLayers}
        End Function
#End Region

#Region "Print Settings"

        ''' <summary>
        ''' Gets or Sets the Print rectangle witdh.
        ''' </summary>
        ''' <value>
        ''' The width of the print rect.
        ''' </value>
        ''' <remarks></remarks>
        Public Property PrintRectWidth() As Double
            Get
                Return m_PrintRectWidth
            End Get
            Set(ByVal Value As Double)
                m_PrintRectWidth = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or Sets thr pront rect height.
        ''' </summary>
        ''' <value>
        ''' The height of the print rect.
        ''' </value>
        ''' <remarks></remarks>
        Public Property PrintRectHeight() As Double
            Get
                Return m_PrintRectHeight
            End Get
            Set(ByVal Value As Double)
                m_PrintRectHeight = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or Sets, if it is in the Print process.
        ''' </summary>
        ''' <value>
        '''   <c>true</c> if this instance is printing; otherwise, <c>false</c>.
        ''' </value>
        ''' <remarks>This property must e set in the PrintPage code</remarks>
        Public Property IsPrinting() As Boolean
            Get
                ' Apart from the printable-layer filter in Draw, this flag switches TransformPoint
                ' to the screen-corner offset, hides the print frame and suppresses the
                ' display-scale event.
                Return m_IsPrinting
            End Get
            Set(ByVal Value As Boolean)
                m_IsPrinting = Value
            End Set
        End Property
        Public Property PrintVerfasser() As String
            Get
                Return pPrintVerfasser
            End Get
            Set(value As String)
                pPrintVerfasser = value
            End Set
        End Property
        Public Property PrintMasstab() As String
            Get
                Return pPrintMasstab
            End Get
            Set(value As String)
                pPrintMasstab = value
            End Set
        End Property
        Public Property PrintInhalt() As String
            Get
                Return pPrintInhalt
            End Get
            Set(value As String)
                pPrintInhalt = value
            End Set
        End Property
        Public Property PrintPLKPos() As String
            Get
                Return pPrintPLKPos
            End Get
            Set(value As String)
                pPrintPLKPos = value
            End Set
        End Property
        Public Property PrintLogoLU() As String
            Get
                Return pPrintLogoLU
            End Get
            Set(value As String)
                pPrintLogoLU = value
            End Set
        End Property
        Public Property PrintLogoLO() As String
            Get
                Return pPrintLogoLO
            End Get
            Set(value As String)
                pPrintLogoLO = value
            End Set
        End Property
        Public Property PrintLogoRO() As String
            Get
                Return pPrintLogoRO
            End Get
            Set(value As String)
                pPrintLogoRO = value
            End Set
        End Property
        Public Property PrintDescription() As String
            Get
                Return pPrintDescription
            End Get
            Set(value As String)
                pPrintDescription = value
            End Set
        End Property
        Public Property PrintPlkWhiteBackground() As Boolean
            Get
                Return pPrintPlkWhiteBackGrnd
            End Get
            Set(value As Boolean)
                pPrintPlkWhiteBackGrnd = value
            End Set
        End Property
        Public Property PrintLogoRU() As String
            Get
                Return pPrintLogoRU
            End Get
            Set(value As String)
                pPrintLogoRU = value
            End Set
        End Property
        Public Property PrintBorderColor() As System.Drawing.Color
            Get
                Return pPrintBorderColor
            End Get
            Set(value As System.Drawing.Color)
                pPrintBorderColor = value
            End Set
        End Property

        Public Property PrintFont() As System.Drawing.Font
            Get
                Return pPrintFont
            End Get
            Set(value As System.Drawing.Font)
                pPrintFont = value
            End Set
        End Property
        Public Property PrintFontColor() As System.Drawing.Color
            Get
                Return pPrintFontColor
            End Get
            Set(value As System.Drawing.Color)
                pPrintFontColor = value
            End Set
        End Property

        <Browsable(False)>
        Public Property LastPrintername() As String
            Get
                Return pLastPrinterName
            End Get
            Set(value As String)
                pLastPrinterName = value
            End Set
        End Property
        <Browsable(False)>
        Public Property LastPaperformat() As PageSettings
            Get
                Return pLastPaperFormat
            End Get
            Set(value As PageSettings)
                pLastPaperFormat = value
            End Set
        End Property

        <Browsable(False)>
        Public Property LastLandscape() As Boolean
            Get
                Return pLastLandscape
            End Get
            Set(value As Boolean)
                pLastLandscape = value
            End Set
        End Property
        Public ReadOnly Property ActiveText As String
            Get
                Return pCMDActiveText
            End Get
        End Property
#End Region

#Region "Methods"
        ''' <summary>
        ''' The bound control is used for CreateGraphics, for turning client points into screen
        ''' points in DrawMouse and DrawRevFrame, and it is handed to the rotate dialog.
        ''' </summary>
        Public Sub SetBoundControl(ByVal BoundControl As Control)
            pBoundControl = BoundControl
        End Sub

        Public Sub SetGraphicsFromBoundControl()
            If pBoundControl IsNot Nothing Then
                ' If CreateGraphics throws, the error is swallowed and pGraphics keeps its
                ' previous value.
                Try
                    pGraphics = pBoundControl.CreateGraphics()
                Catch ex As Exception

                End Try

            End If
        End Sub

        ''' <summary>
        ''' Gets or Sets the Quick Information Delay.
        ''' </summary>
        ''' <value>
        ''' The Quick info Delay.
        ''' </value>
        ''' <remarks></remarks>
        <Browsable(False)>
        Public Property QuickInfoDelay() As Integer
            Get
                Return m_QuickInfoDelay
            End Get
            Set(ByVal value As Integer)
                ' Zero or negative values are ignored, and the previous delay stays.
                If value > 0 Then m_QuickInfoDelay = value
            End Set
        End Property

#End Region

#Region "Brush Manager Handling"
        Public Property BrushManager As BrushManager
            Get
                Return pBrushManager
            End Get
            Set(value As BrushManager)
                pBrushManager = value
            End Set
        End Property


        ''' <summary>
        ''' Initalizes the Brush Manager
        ''' </summary>
        Public Sub InitBrushManager()
            ' Creates a manager only when none exists. Draw overwrites the field with its own
            ' manager and leaves it Nothing afterwards, so a manager created here does not outlast
            ' the next Draw.
            If BrushManager Is Nothing Then
                BrushManager = New BrushManager(Me)
            End If
        End Sub
        ''' <summary>
        ''' Destry the Brush Manager and all Cached Resources
        ''' </summary>
        Public Sub DestryBrushManager()
            ' Does nothing when no manager exists.
            If BrushManager IsNot Nothing Then
                BrushManager.Dispose()
                BrushManager = Nothing
            End If
        End Sub

#End Region

#Region "Transform Coordinates"

#Region "Cad <> Screen"

        ''' <summary>
        ''' SetViewPortCAD sets the CAD corners and extents together, and SetViewPortScreen sets the
        ''' screen ones. The transforms below read both sets, so both must be set before any point
        ''' is transformed.
        ''' </summary>
        Private pLLCad As TORTERIOPoint
        Private pURCad As TORTERIOPoint
        Private pLLScreen As PointF
        Private pURScreen As PointF
        Private pScreenWidth As Double
        Private pScreenHeight As Double
        Private pCADWidth As Double
        Private pCADHeight As Double

        ''' <summary>
        ''' Cached values of 1/pCADWidth and 1/pCADHeight used by TransformPoint. They are not
        ''' serialized, so TransformPoint recomputes them whenever it finds them at 0.
        ''' </summary>
        <NonSerialized>
        Private pCADWidthRez As Double
        <NonSerialized>
        Private pCADHeightRez As Double

        Public ReadOnly Property ViewPortScreen As TORTERIORectangle
            Get
                ' Built from the two screen corners, which are (0,0) until SetViewPortScreen runs.
                Return New TORTERIORectangle(pLLScreen.X, pLLScreen.Y, pURScreen.X, pURScreen.Y)
            End Get
        End Property

        Public ReadOnly Property ViewPortCAD As TORTERIORectangle
            Get
                ' Nothing until SetViewPortCAD has run.
                If pLLCad IsNot Nothing AndAlso pURCad IsNot Nothing Then
                    Return New TORTERIORectangle(pLLCad.X, pLLCad.Y, pURCad.X, pURCad.Y)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Maps a CAD point to screen coordinates. x scales linearly from the viewport's left edge;
        ''' y is flipped, because CAD y grows upwards and screen y grows downwards. Example with CAD
        ''' viewport (0,0)-(100,50) and an 800 x 400 screen: point (25,10) gives x = 800*25/100 =
        ''' 200 and y = 400 - 400*10/50 = 320, plus the offset chosen below.
        ''' </summary>
        Public Function TransformPoint(Point As TORTERIOPoint) As PointF

            Dim RetPoint As PointF
            ' Without correction, the offset is the lower-left corner of the screen viewport.
            Dim nullcorr As New PointF(pLLScreen.X, pLLScreen.Y)


            ' When not printing and correction is enabled, the offset becomes the fixed (1, 1.8),
            ' with signs set by the quadrant of Rotation. Rotation in (0, pi/2] negates x, (pi/2,
            ' pi] negates both, and (pi, 3pi/2] negates y. Zero, negative values and values above
            ' 3pi/2 keep both signs positive.
            If Not IsPrinting AndAlso Not m_DisableCorrection Then
                nullcorr.Y = 1.8
                nullcorr.X = 1
                Dim qu4 As Double = System.Math.PI / 2 ' 90 Grad
                If Rotation > 0 AndAlso Rotation <= qu4 Then
                    nullcorr.X = nullcorr.X * -1
                ElseIf Rotation > qu4 AndAlso Rotation <= System.Math.PI Then
                    nullcorr.X = nullcorr.X * -1
                    nullcorr.Y = nullcorr.Y * -1
                ElseIf Rotation > System.Math.PI AndAlso Rotation <= (System.Math.PI + qu4) Then
                    nullcorr.Y = nullcorr.Y * -1
                ElseIf Rotation > (System.Math.PI + qu4) Then

                End If

            End If

            ' Recomputes the cached values when they are 0, as after loading, but only for
            ' non-zero extents; a zero extent leaves them at 0.
            If pCADWidthRez = 0 AndAlso pCADWidth <> 0 AndAlso pCADHeight <> 0 Then
                pCADHeightRez = 1 / pCADHeight
                pCADWidthRez = 1 / pCADWidth
            End If

            ' Without a point or a CAD viewport, the result is PointF.Empty, that is (0,0).
            If Point IsNot Nothing AndAlso pLLCad IsNot Nothing Then
                RetPoint = New PointF
                RetPoint.X = pScreenWidth * (Point.X - pLLCad.X) * pCADWidthRez + nullcorr.X
                RetPoint.Y = pScreenHeight - pScreenHeight * (Point.Y - pLLCad.Y) * pCADHeightRez + nullcorr.Y
                Return RetPoint
            Else
                Return Drawing.PointF.Empty
            End If
        End Function

        ''' <summary>
        ''' Returns an array of the same length, in which Nothing entries stay PointF.Empty. Points
        ''' itself must not be Nothing, because its upper bound is read first.
        ''' </summary>
        Public Function TransformPoints(Points() As TORTERIOPoint) As PointF()
            Dim rc(Points.GetUpperBound(0)) As PointF

            For i As Integer = 0 To Points.GetUpperBound(0)
                If Points(i) IsNot Nothing Then rc(i) = TransformPoint(Points(i))
            Next
            Return rc
        End Function

        ''' <summary>
        ''' Unlike the array overload, this returns Nothing for a Nothing or empty list. Every
        ''' element must be a TORTERIOPoint, because the loop casts each one.
        ''' </summary>
        Public Function TransformPoints(Points As ArrayList) As PointF()

            Dim rc As PointF() = Nothing
            Dim AllPoints() As PointF
            If Points IsNot Nothing AndAlso Points.Count > 0 Then
                ReDim AllPoints(Points.Count - 1)
                Dim i As Integer = 0

                For Each TPoint As TORTERIOPoint In Points
                    AllPoints(i) = TransformPoint(TPoint)
                    i += 1
                Next
                rc = AllPoints
            End If


            Return rc
        End Function

        ''' <summary>
        ''' Transforms a point to screen coordinates and rotates it by the rotation.
        ''' </summary>
        ''' <param name="Point"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function TransformPointWithRotation(Point As TORTERIOPoint) As PointF

            Dim rc As PointF
            Dim cPoint As PointF = TransformPoint(Point)

            ' Turns the screen point by -Rotation around RotationNullPoint, the same center and
            ' angle as the matrix Draw applies, so the result lands where the rotated output shows
            ' the point.
            If RotationNullPoint IsNot Nothing Then

                rc = RotatePoint(RotationNullPoint, TORTERIOPoint.FromPointF(cPoint), -Rotation).ToPointF
            Else
                rc = cPoint
            End If

            Return rc
        End Function

        ''' <summary>
        ''' Points must not be Nothing. Each element is transformed and rotated as in
        ''' TransformPointWithRotation, and a Nothing element becomes the empty point before
        ''' rotation.
        ''' </summary>
        Public Function TransformPointsWithRotation(Points As IEnumerable(Of TORTERIOPoint)) As PointF()

            Dim PointRets As New List(Of PointF)
            For Each sPoint As TORTERIOPoint In Points
                PointRets.Add(TransformPointWithRotation(sPoint))
            Next


            Return PointRets.ToArray
        End Function

        ''' <summary>
        ''' Transforms the distance2d based on Cad size
        ''' </summary>
        ''' <param name="Dist">Distance in Cad Units.</param>
        ''' <returns>Distance in Screen Units.</returns>
        ''' <remarks></remarks>
        Public Function TransformDist2d(Dist As Double) As Double

            ' An angle of 0 measures the distance along the x axis only, so the result is Dist
            ' times the horizontal screen-per-CAD ratio.
            Return TransformDist2d(Dist, 0)

        End Function

        ''' <summary>
        ''' Converts a CAD length at the given angle in radians into screen units, scaling its x and
        ''' y parts by the separate horizontal and vertical ratios. Example: an 800 x 400 screen
        ''' over a 100 x 50 CAD viewport gives a ratio of 8 on both axes, so Dist 10 becomes 80 at
        ''' any angle. With unequal ratios, the result depends on Angle.
        ''' </summary>
        Public Function TransformDist2d(Dist As Double, Angle As Double) As Double

            Dim Sin As Double = Dist * System.Math.Sin(Angle)
            Dim Cos As Double = Dist * System.Math.Cos(Angle)

            Dim scF As Double = pScreenWidth / pCADWidth
            Dim scHF As Double = pScreenHeight / pCADHeight

            Try
                ' Non-positive CAD extents return 0. The ratios above are computed before this
                ' check, which for Double yields infinity or NaN rather than an exception.
                If pCADWidth > 0 AndAlso pCADHeight > 0 Then
                    Return System.Math.Sqrt(Cos * scF * (Cos * scF) + Sin * scHF * (Sin * scHF))
                End If
            Catch ex As Exception
            End Try

            Return 0

        End Function

        ''' <summary>
        ''' Converts the screen vector from Src to dest into CAD units. The deltas are first rounded
        ''' to whole pixels; Math.Round rounds halves to even, so 2.5 becomes 2. y is not flipped,
        ''' so a downward screen move gives a positive CAD y. Example: an 800 x 400 screen over a
        ''' 100 x 50 CAD viewport, with Src (0,0) and dest (8.4,4), gives (8*0.125, 4*0.125) = (1,
        ''' 0.5).
        ''' </summary>
        Public Function TransformDist2d(Src As PointF, dest As PointF) As TORTERIOPoint
            Dim scF As Double = pCADWidth / pScreenWidth
            Dim scHF As Double = pCADHeight / pScreenHeight

            Dim Rpoint As New TORTERIOPoint
            Dim xL As Integer
            Dim yL As Integer

            xL = System.Math.Round(dest.X - Src.X)
            yL = System.Math.Round(dest.Y - Src.Y)

            Rpoint.X = xL * scF
            Rpoint.Y = yL * scHF

            Return Rpoint
        End Function
#Region "1 Point Methods"

        Public Function TransformPointCAD(ByRef SPoint As PointF) As TORTERIOPoint
            Return TransformPointCAD(TORTERIOPoint.FromPointF(SPoint))
        End Function

        ''' <summary>
        ''' Inverse of TransformPoint without its offset: x = LL.X + width*(sx -
        ''' screenLL.X)/screenWidth, and y is flipped back. Example with CAD (0,0)-(100,50) and an
        ''' 800 x 400 screen at the origin: (200,320) gives (25, 50 - 50*320/400) = (25,10). Returns
        ''' Nothing until both CAD corners are set, and SPoint must not be Nothing.
        ''' </summary>
        Public Function TransformPointCAD(ByRef SPoint As TORTERIOPoint) As TORTERIOPoint
            Dim RPoint As New TORTERIOPoint

            If pLLCad IsNot Nothing AndAlso pURCad IsNot Nothing Then
                RPoint.X = pLLCad.X + pCADWidth * (SPoint.X - pLLScreen.X) / pScreenWidth
                RPoint.Y = pLLCad.Y + pCADHeight - pCADHeight * (SPoint.Y - pLLScreen.Y) / pScreenHeight
                Return RPoint
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Points must not be Nothing. The result has one entry for each input, and every entry is
        ''' Nothing when no CAD viewport exists.
        ''' </summary>
        Public Function TransformPointsCAD(ByRef Points() As PointF) As TORTERIOPoint()
            Dim RTorterioPoint(Points.Length - 1) As TORTERIOPoint
            For i As Integer = 0 To Points.Length - 1
                RTorterioPoint(i) = TransformPointCAD(Points(i))
            Next
            Return RTorterioPoint
        End Function


        Public Function TransformPointCAD_WithRotation(sPoint As PointF) As TORTERIOPoint
            Return TransformPointCAD_WithRotation(TORTERIOPoint.FromPointF(sPoint))
        End Function

        ''' <summary>
        ''' With a ClipRect, converts both the clip center and the point to CAD and passes them to
        ''' RotateVector with -Rotation. This is the same center the output is turned around in
        ''' Draw. Without a ClipRect, it is a plain TransformPointCAD. Both ClipRect entries must be
        ''' set, because only the first is checked.
        ''' </summary>
        Public Function TransformPointCAD_WithRotation(sPoint As TORTERIOPoint) As TORTERIOPoint

            If ClipRect IsNot Nothing AndAlso ClipRect(0) IsNot Nothing Then

                Dim cad(1) As TORTERIOPoint
                cad(0) = New TORTERIOPoint(ClipRect(0).X, ClipRect(0).Y)
                cad(1) = New TORTERIOPoint(ClipRect(1).X, ClipRect(1).Y)
                Dim nullpCAD As New TORTERIOPoint
                ' Midpoint of the two corners; for example, corners (100,300) and (500,100) give
                ' (300,200).
                nullpCAD.X = cad(0).X + (cad(1).X - cad(0).X) / 2
                nullpCAD.Y = cad(1).Y + (cad(0).Y - cad(1).Y) / 2

                Dim nullscreen As TORTERIOPoint = TransformPointCAD(nullpCAD)
                Dim varScreen As TORTERIOPoint = TransformPointCAD(sPoint)

                Return RotateVector(nullscreen, varScreen, -Rotation)

            Else
                Return TransformPointCAD(sPoint)
            End If

        End Function

        ''' <summary>
        ''' Array form of the method above. The points array must not be Nothing.
        ''' </summary>
        Public Function TransformPointCAD_WithRotation(ByRef points() As PointF) As TORTERIOPoint()

            Dim RTorterioPoint(points.Length - 1) As TORTERIOPoint
            For i As Integer = 0 To points.Length - 1
                RTorterioPoint(i) = TransformPointCAD_WithRotation(points(i))
            Next
            Return RTorterioPoint

        End Function

        ''' <summary>
        ''' Rotates VarPoint about FixPoint by angle radians using the standard formula; for
        ''' example, FixPoint (0,0), VarPoint (1,0) and pi/2 give about (0,1). Returns Nothing if an
        ''' exception occurs, for example when a point is Nothing.
        ''' </summary>
        Public Function RotatePoint(FixPoint As TORTERIOPoint, VarPoint As TORTERIOPoint, angle As Double) As TORTERIOPoint
            Try

                'Offset Points by FixPoint

                Dim tPoint As New TORTERIOPoint(VarPoint.X - FixPoint.X, VarPoint.Y - FixPoint.Y)
                Dim tx As Double = tPoint.X
                Dim ty As Double = tPoint.Y


                'Rotate Point and Offset back..
                tPoint.X = tx * System.Math.Cos(angle) - ty * System.Math.Sin(angle)
                tPoint.Y = tx * System.Math.Sin(angle) + ty * System.Math.Cos(angle)
                'Add the original offset to the rotated points..
                tPoint.X += FixPoint.X
                tPoint.Y += FixPoint.Y
                Return tPoint
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

#End Region

#End Region

#End Region

#Region "GraphObject Draw"
        ' Eigenschaften
        Public Property DrawText As Boolean = False
#End Region

#Region "GraphObject Handle Events"

        ''' <summary>
        ''' Returns the GraphObjects present at this point.
        ''' </summary>
        ''' <param name="Point">Point.</param>
        ''' <param name="g">Visual Device.</param>
        ''' <param name="DontSelect">Set this true If You don't want that the Object is being selected.</param>
        ''' <param name="Deselect">Deselect all selected Elements(Default).</param>
        Public Function GetGraphElementsByPoint(ByVal Point As PointF, Optional ByVal g As Graphics = Nothing, Optional ByVal DontSelect As Boolean = False, Optional Deselect As Boolean = True, Optional checkLayerDrawOrder As Boolean = True) As ArrayList

            ' A supplied Graphics becomes the document's drawing surface for all later calls, not
            ' only for this hit test.
            If g IsNot Nothing Then pGraphics = g

            If GraphObjects IsNot Nothing Then
                Dim tResults As New TORTERIOHashArrayList
                ' The point stays in screen coordinates, and the objects hit-test against it.
                ' Callers that hold CAD points must convert them first, as MouseClick does with
                ' TransformPoint.
                Dim tPoint As New TORTERIOPoint(Point.X, Point.Y)

                ' Only Layers that are not frozen or locked
                Dim selecteds As ISHGBase() = (From tBase As ISHGBase In GraphObjects
                                               Where Not tBase.Layer.Frozen AndAlso Not tBase.Layer.Locked AndAlso (tBase.PointInObject(tPoint) OrElse tBase.PointOnObject(tPoint) > -1)
                                               Order By tBase.Layer.DrawOrder).ToArray

                ' Hits come only from layers that are neither frozen nor locked, ordered by
                ' ascending layer DrawOrder. The LINQ sort is stable, so list order is kept within
                ' a layer. The first hit's DrawOrder sets the level kept by the loop below.
                If selecteds IsNot Nothing AndAlso selecteds.Length > 0 Then
                    Dim LayerDrawOrder As Integer = selecteds(0).Layer.DrawOrder

                    ' Unless DontSelect is set, the select and deselect calls run inside a
                    ' transaction, so listeners get one SelectionChanged at the end.
                    If Not DontSelect Then
                        BeginSelectTransaction()
                    End If
                    For Each gobj As ISHGBase In selecteds
                        ' Ob der Punkt im Objekt liegt.
                        If LayerDrawOrder <> gobj.Layer.DrawOrder And checkLayerDrawOrder = True Then
                            Exit For
                        Else
                            If Not DontSelect Then
                                ' When Deselect is True, each hit object is deselected; when it is
                                ' False, the object is selected through SelectMe(False).
                                If Deselect Then
                                    gobj.DeselectMe()

                                Else
                                    gobj.SelectMe(False)
                                End If
                            End If
                            ' Only objects whose AttachedObjects is set go into the result. Other
                            ' objects can still be selected or deselected above, but they are not
                            ' returned.
                            If gobj.AttachedObjects IsNot Nothing Then
                                If Not pSelectedObjects.ContainsKey(gobj.Name) Then
                                    tResults.Add(gobj, gobj.Name)
                                Else
                                    If Not tResults.ContainsKey(gobj.Name) Then tResults.Add(gobj, gobj.Name)
                                End If
                            End If
                        End If
                    Next
                    If Not DontSelect Then
                        EndSelectTransaction()
                    End If
                End If
                ' An empty list means nothing was hit. Nothing is returned only when GraphObjects
                ' is Nothing, and only after the selection has been cleared.
                Return tResults
            End If
            DeselectObjects()
            Return Nothing
        End Function

        ''' <summary>
        ''' Collects objects of exactly ElementType from pGraphObjects; subclasses do not match.
        ''' Unless DontSelect is set, matches on unfrozen layers that are not yet selected get
        ''' SelectMe(False), and every non-matching object is deselected.
        ''' </summary>
        Public Function GetGraphElementsByType(ByVal ElementType As Type, Optional ByVal DontSelect As Boolean = False) As TORTERIOHashArrayList
            If pGraphObjects IsNot Nothing Then
                Dim tresults As New TORTERIOHashArrayList
                For Each gObj As ISHGBase In pGraphObjects
                    If gObj.GetType Is ElementType Then
                        tresults.Add(gObj, gObj.Name)
                        If Not DontSelect AndAlso gObj.Layer.Frozen = False AndAlso pSelectedObjects(gObj.Name) Is Nothing Then
                            gObj.SelectMe(False)
                        End If
                    Else
                        If Not DontSelect Then gObj.DeselectMe()
                    End If
                Next
                Return tresults
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Handles the Mouse move Event.
        ''' </summary>
        ''' <param name="Point">Point in Screen Coordinates.</param>
        ''' <param name="e">Evnet Data.</param>
        ''' <param name="g">Graphics in which to Draw.</param>
        Public Function MouseMove(ByVal Point As PointF, ByVal e As System.Windows.Forms.MouseEventArgs, g As Drawing.Graphics) As ISHGBase
            ' Returns the topmost object under the cursor when no command is running, and Nothing
            ' otherwise.
            Dim gObj As ISHGBase = Nothing
            NotifyMouseActionEventSubscribers(New EngineMouseEventArgs(e, EngineMouseEventArgs.MouseAction.Move))

            ''Prevent Live Drawing if GripAction Occurs..
            If pCMDActiveText <> DrawCommands.GripPointMove AndAlso pCMDActiveObject IsNot Nothing AndAlso pCMDActiveObject.GetType Is GetType(ISHGPolyLine) Then
                ' An object of exactly type ISHGPolyLine that is being drawn follows the cursor;
                ' the screen point is converted to CAD first.
                CType(pCMDActiveObject, ISHGPolyLine).SetCurrentPoint(TransformPointCAD(Point))
            End If


            'Find Graph Object Under Cursor.

            If Not pCMDActive Then
                ' The timer is created when needed, because its tick disposes it. It is stopped on
                ' every move, so the waiting time starts over whenever the cursor moves.
                If pToolTipTimer Is Nothing Then pToolTipTimer = New System.Windows.Forms.Timer
                pToolTipTimer.Interval = m_QuickInfoDelay
                pToolTipTimer.Enabled = False
                ' Hit test only, with DontSelect True, so hovering never changes the selection.
                Dim selected As ArrayList = GetGraphElementsByPoint(Point, g, True)
                pFoundObject = Nothing
                If selected IsNot Nothing AndAlso selected.Count > 0 Then
                    Dim selSort As New SortedList
                    For i As Integer = 0 To selected.Count - 1
                        Dim pObj As ISHGBase = CType(selected(i), ISHGBase)
                        ' The sort key is the layer DrawOrder padded to four digits, then the list
                        ' index padded to five; for example, DrawOrder 3 at index 12 gives
                        ' 0003_00012. SortedList orders these as strings, so the lowest DrawOrder
                        ' wins and ties go to the earlier hit. This holds while DrawOrder stays
                        ' between 0 and 9999 and there are fewer than 100000 hits.
                        If pObj.Layer IsNot Nothing AndAlso pObj.Layer.Frozen = False Then selSort.Add(Format(pObj.Layer.DrawOrder, "0000") & "_" & Format(i, "00000"), pObj)
                    Next

                    ' Only the first entry, the lowest key, is used.
                    For Each ob As ISHGBase In selSort.Values
                        pFoundObject = ob
                        gObj = ob
                        Exit For
                    Next

                    If Not pCMDActive Then
                        ' The cursor position at arming time is stored in Tag, and the tick
                        ' compares against it to see whether the cursor stayed still.
                        pToolTipTimer.Enabled = True
                        Dim p As New System.Drawing.Point
                        Call GetCursorPos(p)
                        pToolTipTimer.Tag = p
                    End If
                End If
            End If
            pDropToolTipTimerEvent = False
            ' Hier wahrscheinlich nur die modifizierte Extends zeichen.
            Dim rpoint As TORTERIOPoint = TransformPointCAD(Point)
            ' The opened view receives CAD coordinates, while its hit test uses the screen point.
            If pOpenedView IsNot Nothing Then
                If pOpenedView.PointInObject(TORTERIOPoint.FromPointF(Point)) Then
                    pOpenedView.MouseMove(rpoint, e)
                End If
            End If


            'Generate All Available SnapPoints to choose.
            pSnapPoints.Clear()
            ' Snap points are rebuilt on each move, and only while a command is active. When the
            ' active object is not an ISHGBase, such as the ArrayList used by Copy or Move, the
            ' ElseIf fails for every object and none of them adds snap points.
            If pCMDActive Then
                For Each rObj As ISHGBase In pGraphObjects
                    If TypeOf (rObj) Is ISnapPointPopulate Then
                        If pCMDActiveObject Is Nothing Then
                            CType(rObj, ISnapPointPopulate).PopulateSnapPoint(rpoint)
                        ElseIf TypeOf pCMDActiveObject Is ISHGBase AndAlso CType(pCMDActiveObject, ISHGBase).Name <> rObj.Name Then
                            CType(rObj, ISnapPointPopulate).PopulateSnapPoint(rpoint)
                        End If
                        ' The active object does not populate its own snap points.
                    End If
                Next
            End If


            'Build Temp Objects..
            If pCMDActive AndAlso pCMDActiveText <> DrawCommands.GripPointMove Then
                ' Live preview during any command except a grip drag: a polyline follows the
                ' cursor, a circle takes the cursor distance as its radius and requests a redraw,
                ' and Copy or Move shifts its objects.
                If pCMDActiveObject IsNot Nothing AndAlso pCMDActiveObject.GetType Is GetType(ISHGPolyLine) Then

                    'Polylinie verläuft nach ShadowMouse Point
                    CType(pCMDActiveObject, ISHGPolyLine).SetCurrentPoint(rpoint)
                ElseIf pCMDActiveObject IsNot Nothing AndAlso TypeOf (pCMDActiveObject) Is ISHGCircle Then


                    'Kreis Radius != Startpoint zur Zeit der Transformation..
                    Dim lCircle As ISHGCircle = CType(pCMDActiveObject, ISHGCircle)
                    ' The radius becomes the CAD distance that GetDist2d measures between the
                    ' circle and the cursor.
                    lCircle.Radius = GetDist2d(lCircle, rpoint)
                    NotifySubscribers(Nothing, New RequestRedrawEventArgs("Circle Set Radius"))

                ElseIf pCMDActiveObject IsNot Nothing Then

                    'For Commands that Apply a Move Move objects..
                    If pCMDActiveText = DrawCommands.Copy OrElse pCMDActiveText = DrawCommands.Move Then
                        ' Objects follow the cursor only after MouseClick has picked them up,
                        ' which sets the tag to InCopy or InMove. Each delta is measured from the
                        ' pick-up point kept in pCMDTempObj; for example, pick-up (10,10) and
                        ' cursor (12,15) give (2,5).
                        If pCMDTag = "InCopy" OrElse pCMDTag = "InMove" Then
                            For Each tobjBase As ISHGBase In CType(pCMDActiveObject, ArrayList)
                                Dim spoint As TORTERIOPoint = pCMDTempObj
                                tobjBase.MoveDelta(New TORTERIOPoint(rpoint.X - spoint.X, rpoint.Y - spoint.Y))
                            Next
                        End If
                    End If


                End If
            End If


            'Check for GripPoints
            If SelectedGripPoint Is Nothing Then
                ' When no grip is being dragged, the first grip near the cursor is remembered for
                ' MouseClick. When a grip is being dragged, that grip follows the cursor.
                pFoundGripPoint = Nothing
                If pGripPoints IsNot Nothing AndAlso pGripPoints.Count > 0 Then
                    For Each gripPoint As ISHGGripPoint In pGripPoints
                        If gripPoint.IsMouseNear(rpoint) Then
                            pFoundGripPoint = gripPoint
                            Exit For
                        End If
                    Next
                End If
            Else
                SelectedGripPoint.Move(rpoint)
            End If


            'Nur ZumTest
            Select Case e.Button
                Case System.Windows.Forms.MouseButtons.Right
            End Select
            Return gObj

        End Function

        ''' <summary>
        ''' Handels the Mouse Click Event..
        ''' </summary>
        ''' <param name="Point">Point.</param>
        ''' <param name="e">Event.</param>
        Public Sub MouseClick(ByVal Point As TORTERIOPoint, ByVal e As System.Windows.Forms.MouseEventArgs, DeselectMode As Boolean)
            NotifyMouseActionEventSubscribers(New EngineMouseEventArgs(e, EngineMouseEventArgs.MouseAction.Click))
            ' iscommited marks the commands during which a click still acts as a plain selection
            ' click: always for Delete and GripPointMove, and for Copy and Move until their tag is
            ' set. This is how the objects to delete, copy or move are selected while the command
            ' runs.
            Dim iscommited As Boolean = False
            ' The Select below lower-cases the text, so Nothing is first turned into an empty
            ' string.
            If pCMDActiveText Is Nothing Then pCMDActiveText = ""
            Select Case pCMDActiveText.ToLower
                Case DrawCommands.Delete.ToLower
                    iscommited = True
                Case DrawCommands.GripPointMove.ToLower
                    iscommited = True
                Case DrawCommands.Copy.ToLower, DrawCommands.Move.ToLower
                    If pCMDTag Is Nothing OrElse pCMDTag.Length = 0 Then iscommited = True

            End Select
            If Not pCMDActive OrElse iscommited Then
                ' Selection click. With no grip under the cursor, the clicked object is selected
                ' or deselected according to DeselectMode; the CAD point is converted to screen
                ' coordinates for the hit test.
                If SelectedGripPoint Is Nothing Then
                    If pFoundGripPoint Is Nothing Then
                        GetGraphElementsByPoint(TransformPoint(Point), , , DeselectMode)
                    Else

                        ' A grip under the cursor starts a drag. Abort runs before the base object
                        ' is stored, because the Abort case cleans up and removes whatever
                        ' pCMDActiveObject holds. The click point is stored as MoveBasePoint so
                        ' that an Abort can move the grip back.
                        ExcecuteCmd(DrawCommands.Abort)

                        pCMDActiveObject = pFoundGripPoint.BaseObject
                        SelectedGripPoint = pFoundGripPoint
                        SelectedGripPoint.MoveBasePoint = Point
                        ExcecuteCmd(DrawCommands.GripPointMove, New Object() {pFoundGripPoint})

                    End If


                Else
                    ' A second click during a grip drag commits the move and releases the grip.
                    ExcecuteCmd(DrawCommands.Commit)
                    SelectedGripPoint = Nothing
                End If


            Else

                Try
                    Dim pCmd As String = pCMDActiveText.ToLower

                    ' A snap point within reach replaces the click position, so new geometry lands
                    ' exactly on it.
                    Dim sPoint As ISHGSnapPoint = GetNearestSnapPoint()
                    If sPoint IsNot Nothing Then
                        Point = New TORTERIOPoint(sPoint.X, sPoint.Y)
                    End If


                    'Entsprechen-de Shapes in die Layer-Datenbank einfügen
                    If pCmd = DrawCommands.Symbol.ToLower Then
                        ' Symbol and SymbolBlock take their image or block name from the first
                        ' command argument and commit at once. The AddIcon overload is chosen at
                        ' run time from that argument's type (Icon, Image or String), since the
                        ' argument is typed Object and late binding is in use.
                        pCMDActiveObject = AddIcon("", Point, pCMDActiveArgs(0))
                        ExcecuteCmd(DrawCommands.Commit)
                    ElseIf pCmd = DrawCommands.SymbolBlock.ToLower Then
                        pCMDActiveObject = AddGroupInstance("", pCMDActiveArgs(0), Point)
                        ExcecuteCmd(DrawCommands.Commit)
                    ElseIf pCmd = DrawCommands.Text.ToLower Then
                        ' Text is placed with a fixed sample text and committed at once.
                        pCMDActiveObject = AddText("", Point, "Text123")
                        ExcecuteCmd(DrawCommands.Commit)
                    ElseIf pCmd = DrawCommands.PolyLine.ToLower Then
                        ' The first click creates the polyline, which BeginPolyLine adds to the
                        ' document immediately; later clicks append vertices. The command ends
                        ' only through a separate Commit or Abort.
                        If pCMDActiveObject Is Nothing Then
                            pCMDActiveObject = BeginPolyLine("", Point)
                        Else
                            Dim Pl As ISHGPolyLine = TryCast(pCMDActiveObject, ISHGPolyLine)
                            If Pl IsNot Nothing Then Pl.AddPoint(New TORTERIOPoint(Point.X, Point.Y))
                        End If
                    ElseIf pCmd = DrawCommands.Area.ToLower Then
                        ' The area variants are closed polylines; Filled and the M_ measurement
                        ' flags set them apart.
                        If pCMDActiveObject Is Nothing Then
                            Dim Pl As ISHGPolyLine = BeginPolyLine("", Point)
                            Pl.Closed = True
                            Pl.Filled = False
                            pCMDActiveObject = Pl
                        Else
                            Dim Pl As ISHGPolyLine = TryCast(pCMDActiveObject, ISHGPolyLine)
                            If Pl IsNot Nothing Then Pl.AddPoint(New TORTERIOPoint(Point.X, Point.Y))
                        End If
                    ElseIf pCmd = DrawCommands.FilledArea.ToLower Then
                        If pCMDActiveObject Is Nothing Then
                            Dim Pl As ISHGPolyLine = BeginPolyLine("", Point)
                            Pl.Closed = True
                            Pl.Filled = True
                            pCMDActiveObject = Pl
                        Else
                            Dim Pl As ISHGPolyLine = TryCast(pCMDActiveObject, ISHGPolyLine)
                            If Pl IsNot Nothing Then Pl.AddPoint(Point)
                        End If
                    ElseIf pCmd = DrawCommands.Mea_PolyLine.ToLower Then
                        If pCMDActiveObject Is Nothing Then
                            Dim Pl As ISHGPolyLine = BeginPolyLine("", Point)
                            Pl.M_Show = True
                            Pl.M_SingleLengths = True
                            Pl.M_PointLengths = True
                            pCMDActiveObject = Pl
                        Else
                            Dim Pl As ISHGPolyLine = TryCast(pCMDActiveObject, ISHGPolyLine)
                            If Pl IsNot Nothing Then Pl.AddPoint(Point)
                        End If
                    ElseIf pCmd = DrawCommands.Mea_Area.ToLower Then
                        If pCMDActiveObject Is Nothing Then
                            Dim Pl As ISHGPolyLine = BeginPolyLine("", Point)

                            Pl.Closed = True
                            Pl.Filled = False
                            Pl.M_Show = True
                            Pl.M_SingleLengths = True
                            Pl.M_PointLengths = True
                            Pl.M_Area = True
                            pCMDActiveObject = Pl
                        Else
                            Dim Pl As ISHGPolyLine = TryCast(pCMDActiveObject, ISHGPolyLine)
                            If Pl IsNot Nothing Then Pl.AddPoint(Point)
                        End If
                    ElseIf pCmd = DrawCommands.Mea_AreaFilled.ToLower Then
                        If pCMDActiveObject Is Nothing Then
                            Dim Pl As ISHGPolyLine = BeginPolyLine("", Point)
                            Pl.Closed = True
                            Pl.Filled = True
                            Pl.M_Show = True
                            Pl.M_SingleLengths = True
                            Pl.M_PointLengths = True
                            Pl.M_Area = True
                            pCMDActiveObject = Pl
                        Else
                            Dim Pl As ISHGPolyLine = TryCast(pCMDActiveObject, ISHGPolyLine)
                            If Pl IsNot Nothing Then Pl.AddPoint(Point)
                        End If

                    ElseIf pCmd = DrawCommands.Circle.ToLower Then
                        ' The first click places a circle with a provisional radius of 2.0. The
                        ' second click sets the radius to the distance to the click and commits.
                        If pCMDActiveObject Is Nothing Then
                            pCMDActiveObject = AddCircle("", Point, 2.0#)
                        ElseIf TypeOf pCMDActiveObject Is ISHGCircle Then
                            Dim lCircle As ISHGCircle = CType(pCMDActiveObject, ISHGCircle)
                            lCircle.Radius = GetDist2d(lCircle, Point)
                            ExcecuteCmd(DrawCommands.Commit)
                        End If
                    ElseIf pCmd = DrawCommands.FilledCircle.ToLower Then
                        If pCMDActiveObject Is Nothing Then
                            pCMDActiveObject = AddCircle("", Point, 2.0#)
                            If pCMDActiveObject IsNot Nothing Then CType(pCMDActiveObject, ISHGCircle).Filled = True
                        ElseIf TypeOf pCMDActiveObject Is ISHGCircle Then
                            Dim lCircle As ISHGCircle = CType(pCMDActiveObject, ISHGCircle)
                            lCircle.Radius = GetDist2d(lCircle, Point)
                            ExcecuteCmd(DrawCommands.Commit)
                        End If
                    ElseIf pCmd = DrawCommands.Delete.ToLower Then



                    ElseIf pCmd = DrawCommands.Copy.ToLower OrElse pCmd = DrawCommands.Move.ToLower Then

                        ' Second stage of Copy or Move, after a Commit has confirmed the selection
                        ' and set BeginCopy or BeginMove. Copy works on the copies returned by
                        ' Copy, and Move works on the originals. The originals are deselected by
                        ' name, the list becomes the active object, the click point becomes the
                        ' drag origin, and the tag moves on to InCopy or InMove.
                        If pCMDTag IsNot Nothing Then
                            If pCMDTag = "BeginCopy" OrElse pCMDTag = "BeginMove" Then
                                If pSelectedObjects.Count > 0 Then


                                    Dim tobjNames As New Specialized.StringCollection
                                    Dim tobjects As New ArrayList
                                    For Each tObj As ISHGBase In pSelectedObjects
                                        tobjNames.Add(tObj.Name)
                                        If pCMDActiveText.ToLower = DrawCommands.Copy.ToLower Then
                                            tobjects.Add(tObj.Copy)
                                        Else
                                            tobjects.Add(tObj)
                                        End If
                                    Next

                                    Dim tstringEnumm As Specialized.StringEnumerator = tobjNames.GetEnumerator
                                    While tstringEnumm.MoveNext
                                        Dim tstring As String = tstringEnumm.Current
                                        CType(pGraphObjects.Item(tstring), ISHGBase).DeselectMe()
                                    End While

                                    pCMDActiveObject = tobjects

                                    pCMDTempObj = Point
                                    pCMDTag = IIf(pCMDActiveText.ToLower = DrawCommands.Copy.ToLower, "InCopy", "InMove")
                                    Exit Sub
                                End If
                            End If
                        End If

                        ' Third click: each object ends its move and a Commit is issued for each
                        ' one. For Each walks the list it read at the start, so Commit clearing
                        ' pCMDActiveObject does not end the loop.
                        If pCMDTag IsNot Nothing AndAlso (pCMDTag = "InCopy" OrElse pCMDTag = "InMove") AndAlso pCMDActiveObject IsNot Nothing Then

                            For Each tObjbase As ISHGBase In pCMDActiveObject
                                tObjbase.MoveEnd()
                                ExcecuteCmd(DrawCommands.Commit)
                            Next
                        End If
                    ElseIf pCmd = DrawCommands.CopyThemeVals.ToLower Then
                        GetGraphElementsByPoint(TransformPoint(Point), , , True)
                    ElseIf pCmd = DrawCommands.Move.ToLower Then
                        If pCMDTag Is Nothing OrElse pCMDTag = String.Empty Then
                            pCMDTag = "InMove"
                            pCMDTempObj = Point
                            Exit Sub
                        ElseIf pCMDTag = "InMove" Then
                            For Each tObjBase As ISHGBase In CType(pCMDActiveArgs(0), ArrayList)
                                tObjBase.MoveEnd()
                            Next
                            ExcecuteCmd(DrawCommands.Commit)
                        End If

                    ElseIf pCmd = DrawCommands.PointId.ToLower Then
                        ' PointId stores a copy of the clicked point, after any snapping, as the
                        ' active object, so the Commit notification carries it to subscribers.
                        pCMDActiveObject = New TORTERIOPoint(Point.X, Point.Y, Point.Z, Point.Rotation)
                        ExcecuteCmd(DrawCommands.Commit)
                    End If
                Catch ex As Exception
                    ' Any failure in a command branch aborts the whole command, which also removes
                    ' a half-built temporary object.
                    ExcecuteCmd(DrawCommands.Abort)
                End Try


            End If
        End Sub

        ''' <summary>
        ''' Handels the Mouse Down Event.
        ''' </summary>
        ''' <param name="Point">Point.</param>
        ''' <param name="e">Event.</param>
        Public Sub MouseDown(Point As TORTERIOPoint, ByVal e As System.Windows.Forms.MouseEventArgs)
            NotifyMouseActionEventSubscribers(New EngineMouseEventArgs(e, EngineMouseEventArgs.MouseAction.Down))

            If pOpenedView IsNot Nothing Then
                ' The view's hit test takes the screen position, while its handler receives the
                ' CAD point.
                If pOpenedView.PointInObject(TORTERIOPoint.FromPointF(TransformPoint(Point))) Then
                    pOpenedView.MouseDown(Point, e)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Handels the Mouse Double Click Event.
        ''' </summary>
        ''' <param name="Point">Pointelement.</param>
        Public Sub MouseDblClick(Point As TORTERIOPoint)

            NotifyMouseActionEventSubscribers(New EngineMouseEventArgs(System.Windows.Forms.MouseButtons.Left, 1, Point.X, Point.Y, 0, EngineMouseEventArgs.MouseAction.DblClick))

            ' Any opened view is closed first. Only when the first hit is exactly a TORTERIOView
            ' is that view opened and remembered, the selection cleared and a redraw requested.
            If pOpenedView IsNot Nothing Then pOpenedView.Opened = False
            Dim selected As ArrayList = GetGraphElementsByPoint(TransformPoint(Point))
            If selected IsNot Nothing AndAlso selected.Count > 0 AndAlso selected(0).GetType Is GetType(TORTERIOView) Then
                Dim pview As TORTERIOView = CType(selected(0), TORTERIOView)
                DeselectObjects()
                pview.Opened = True
                pOpenedView = pview
                NotifySubscribers(Nothing)
            End If
        End Sub


        ''' <summary>
        ''' Handle the Rectangle Select Operation..
        ''' </summary>
        ''' <param name="rectCAD"></param>
        ''' <param name="deselect"></param>
        Public Sub MouseSelectRectangle(rectCAD() As TORTERIOPoint, ByVal deselect As Boolean)
            ' rectCAD is the selection window in CAD coordinates. All changes run in one selection
            ' transaction, which Finally ends so that listeners are notified even after an error.
            Try
                BeginSelectTransaction()

                Dim tresults As New List(Of ISHGBase)

                ' In single-selection mode, a selecting window replaces the old selection. A
                ' deselecting window keeps the old selection and removes only the hits.
                If Not deselect AndAlso SelectionMode = SelectionModeEnum.SingeSelection Then DeselectObjects()
                For Each obj As ISHGBase In GraphObjects

                    If obj.AreaIntersects(rectCAD) Then
                        tresults.Add(obj)
                    Else ' This is to get Single Point Graphic Objects like icons for example
                        ' Types are matched by exact class name, so subclasses of ISHGIcon or
                        ' ISHGPolyLine are not tested here. An icon counts when its position lies
                        ' inside the window (PointInArea returns 1), and a polyline when its first
                        ' vertex does.
                        Dim isIn As Boolean = False
                        Select Case obj.GetType.Name
                            Case GetType(ISHGIcon).Name
                                isIn = (PointInArea(obj, rectCAD) = 1)
                            Case GetType(ISHGPolyLine).Name
                                isIn = (PointInArea(CType(obj, ISHGPolyLine).Points(0), rectCAD) = 1)
                        End Select
                        If isIn Then tresults.Add(obj)
                    End If
                Next
                If tresults.Count > 0 Then
                    For Each obj As ISHGBase In tresults
                        If deselect = True Then
                            obj.DeselectMe()
                        Else

                            obj.SelectMe(True)

                        End If

                    Next
                End If

            Catch ex As Exception
                LogHandler.ShowError(GetType(ISHGDocument), "Fehler beim wählen der Elemente mit Fenster.", ex)
            Finally
                EndSelectTransaction()

            End Try
        End Sub
#End Region

#Region "SnapPoints"

        ''' <summary>
        ''' Returns the closest populated snap point whose type is enabled in SnapMode and that lies
        ''' within 25 screen units, or Nothing.
        ''' </summary>
        Public Function GetNearestSnapPoint() As ISHGSnapPoint
            Dim rc As ISHGSnapPoint = Nothing
            ' The reach in CAD units equals 25 screen pixels along x. With a CAD width of 100 on
            ' an 800-pixel screen, it is 25*100/800 = 3.125.
            If pSnapPoints.Count > 0 Then

                ' The snap distance of 25 screen units should be derived from the snap point size.

                Dim dist As Double = GetDist2d(TransformPointCAD(New TORTERIOPoint(0, 0)), TransformPointCAD(New TORTERIOPoint(25, 0)))
                ' SnapTypes Snappoints sort by distance..
                Dim temparray = From tSnapPoint In pSnapPoints
                                Where tSnapPoint.SnapType = (tSnapPoint.SnapType And pSnapMode) And tSnapPoint.Distance < dist
                                Order By tSnapPoint.Distance

                ' A snap type passes when its bits are a subset of the mode. MidPoint (2) with
                ' mode 3 gives 2 And 3 = 2 and is kept; NearestPoint (8) gives 8 And 3 = 0 and is
                ' dropped. The query runs once when Count is read and again for First, which takes
                ' the closest point.
                If temparray IsNot Nothing AndAlso temparray.Count > 0 Then
                    rc = temparray.First
                End If

            End If
            Return rc

        End Function

#End Region

#Region "Selection"

        ''' <summary>
        ''' Removes from the selection every selected object that is still in pGraphObjects. It
        ''' opens a transaction only when none is open, so it can run inside a caller's transaction
        ''' without ending it early.
        ''' </summary>
        Public Sub DeselectObjects()

            If pSelectedObjects IsNot Nothing And pSelectedObjects.Count > 0 Then
                Dim IsTransaktional As Boolean = pSelectionTransactional
                If Not IsTransaktional Then BeginSelectTransaction()
                ' Names are copied first, because RemoveSelectedObject removes entries from
                ' pSelectedObjects, and that list must not change while it is being enumerated.
                Dim Names As New Specialized.StringCollection
                For Each gObj As ISHGBase In pSelectedObjects
                    Names.Add(gObj.Name)
                Next
                Dim tstringEnumm As Specialized.StringEnumerator = Names.GetEnumerator
                While tstringEnumm.MoveNext
                    Dim tstring As String = tstringEnumm.Current
                    ' A selected name that is no longer found in pGraphObjects is skipped, and its
                    ' entry stays in pSelectedObjects.
                    If pGraphObjects.Item(tstring) IsNot Nothing Then
                        RemoveSelectedObject(CType(pGraphObjects.Item(tstring), ISHGBase), False)
                    End If
                End While
                If Not IsTransaktional Then EndSelectTransaction()

            End If

        End Sub
        ''' <summary>
        ''' Removes one object, looked up by its Name in pGraphObjects, and notifies listeners
        ''' whenever the selection was not empty.
        ''' </summary>
        Public Sub DeselectObject(Obj As ISHGBase, Optional Notify As Boolean = True)
            If pSelectedObjects IsNot Nothing And pSelectedObjects.Count > 0 Then
                If pGraphObjects.Item(Obj.Name) IsNot Nothing Then
                    RemoveSelectedObject(CType(pGraphObjects.Item(Obj.Name), ISHGBase), False)
                End If
                NotifySelectionChangedSubscribers()
            End If


        End Sub


        ''' <summary>
        ''' In SingeSelection mode without Multiselect, the old selection is cleared first, so only
        ''' this object stays selected. Any exception is swallowed, and then no notification is
        ''' sent.
        ''' </summary>
        Protected Friend Sub Add2SelectedObject(ByVal Obj As ISHGBase, Optional ByVal Notify As Boolean = True, Optional ByVal Multiselect As Boolean = False)
            Try
                If pSelectMode = ISHGDocument.SelectionModeEnum.SingeSelection And Not Multiselect Then
                    DeselectObjects()
                    pSelectedObjects.Add(Obj, Obj.Name)
                Else
                    pSelectedObjects.Add(Obj, Obj.Name)
                End If


                If Notify Then
                    NotifySelectionChangedSubscribers()
                End If
            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' Removes the entry by name before deselecting. The Selected check avoids calling
        ''' DeselectMe on an object that is already deselected. Exceptions are swallowed.
        ''' </summary>
        Protected Friend Sub RemoveSelectedObject(ByVal Obj As ISHGBase, Optional ByVal Notify As Boolean = True)
            Try
                pSelectedObjects.Remove(Obj.Name)
                If Obj.Selected Then
                    Obj.DeselectMe()
                End If

                If Notify Then NotifySelectionChangedSubscribers()
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' A plain flag, not a counter. An inner Begin/End pair ends an outer transaction early and
        ''' sends its notification at that point.
        ''' </summary>
        Public Sub BeginSelectTransaction()
            pSelectionTransactional = True
        End Sub

        ''' <summary>
        ''' Always notifies once, even when nothing changed.
        ''' </summary>
        Public Sub EndSelectTransaction()
            pSelectionTransactional = False
            NotifySelectionChangedSubscribers()
        End Sub


#End Region

#Region "Draw"
#Region "view Port Handling"
        ''' <summary>
        ''' Sets the view port coordinates (CAD).
        ''' </summary>
        ''' <param name="x1">Left.</param>
        ''' <param name="y1">Bottom.</param>
        ''' <param name="x2">Right.</param>
        ''' <param name="y2">Top.</param>
        Public Sub SetViewPortCAD(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)

            ' Stores new corner points with the derived extents and their reciprocals, then
            ' recomputes the display scale. Example: (0,0,100,50) gives width 100, height 50 and
            ' reciprocals 0.01 and 0.02. Equal x or y values give a zero extent and an infinite
            ' reciprocal.
            pLLCad = New TORTERIOPoint(x1, y1, 0)
            pURCad = New TORTERIOPoint(x2, y2, 0)
            pCADWidth = pURCad.X - pLLCad.X
            pCADHeight = pURCad.Y - pLLCad.Y
            pCADHeightRez = 1 / pCADHeight
            pCADWidthRez = 1 / pCADWidth

            CalculateDisplayScale()
        End Sub

        ''' <summary>
        ''' Sets the view port coordinates (CAD).
        ''' </summary>
        ''' <param name="LL">LowerLetf.</param>
        ''' <param name="UR">UpperRight.</param>
        Public Sub SetViewPortCAD(ByRef LL As TORTERIOPoint, ByRef UR As TORTERIOPoint)
            ' TORTERIOPoint is a reference type, so the passed points are stored, not copied.
            ' Changing LL or UR later moves the viewport without updating the extents and
            ' reciprocals.
            pLLCad = LL
            pURCad = UR

            pCADWidth = pURCad.X - pLLCad.X
            pCADHeight = pURCad.Y - pLLCad.Y
            pCADHeightRez = 1 / pCADHeight
            pCADWidthRez = 1 / pCADWidth

            CalculateDisplayScale()

        End Sub

        ''' <summary>
        ''' Sets the view port coordinates (Screen).
        ''' </summary>
        ''' <param name="LL">LowerLetf.</param>
        ''' <param name="UR">UpperRight.</param>
        Public Sub SetViewPortScreen(ByVal LL As PointF, ByRef UR As PointF)
            ' Width and height are plain differences, so UR must lie to the right of and below LL
            ' in screen terms for the extents to be positive; for example, (0,0) and (800,400)
            ' give 800 x 400.
            pLLScreen = LL
            pURScreen = UR

            pScreenWidth = pURScreen.X - pLLScreen.X
            pScreenHeight = pURScreen.Y - pLLScreen.Y
            CalculateDisplayScale()

        End Sub

        ''' <summary>
        ''' The array holds the stored point references, not copies.
        ''' </summary>
        Public Function GetViewPortCad() As TORTERIOPoint()
            Dim rc(1) As TORTERIOPoint
            rc.SetValue(pLLCad, 0)
            rc.SetValue(pURCad, 1)
            Return rc
        End Function

        Public Function GetViewPortScreen() As PointF()
            Dim rc(1) As PointF
            rc.SetValue(pLLScreen, 0)
            rc.SetValue(pURScreen, 1)
            Return rc
        End Function

        ''' <summary>
        ''' Computes how many CAD units one metre of physical screen shows. Example: a display 508
        ''' mm and 1920 pixels wide, at 8 pixels per CAD unit, gives 0.508/1920*8 = 0.0021167 m per
        ''' unit, so the scale is about 472. Without a main window, or before the screen viewport is
        ''' set (s = 0), the scale is 0.
        ''' </summary>
        Private Sub CalculateDisplayScale()
            ' Get the scale-Factor to display current scale on the Screen
            If pMainHWND <> IntPtr.Zero Then

                ' Device metrics are read from the main window's device context, which is released
                ' and disposed before the result is used.
                Dim dg As Graphics = Control.FromHandle(pMainHWND).CreateGraphics()

                Dim desktopDc As IntPtr = dg.GetHdc()

                ' The indexes are the GetDeviceCaps codes for the quantities named by the
                ' variables: physical size in millimetres and resolution in pixels.
                Dim HORZSize As Int32 = GetDeviceCaps(desktopDc, 4)
                Dim VERTSIZE As Int32 = GetDeviceCaps(desktopDc, 6)
                Dim HORZRES As Int32 = GetDeviceCaps(desktopDc, 8)
                Dim VERTRES As Int32 = GetDeviceCaps(desktopDc, 10)


                ' Lines per mm or Px per mm??
                dg.ReleaseHdc(desktopDc)
                dg.Dispose()
                Dim s As Double = TransformDist2d(1.0#)

                Dim unit As Double = ((HORZSize) / 1000) / HORZRES * s

                If unit > 0 Then
                    pDisplayScale = 1 / unit
                Else
                    pDisplayScale = 0.0#
                End If
            Else
                pDisplayScale = 0.0#
            End If
            ' The notification is suppressed while IsPrinting is set.
            If Not IsPrinting Then NotifyDisplayScaleChangedSubscribers(EventArgs.Empty)
        End Sub

#End Region
        ''' <summary>
        ''' CAD viewport at the time of the last buffer capture. Draw takes a new capture when the
        ''' current corners differ from these.
        ''' </summary>
        Private pOldLLCad As TORTERIOPoint = Nothing
        Private pOldURCad As TORTERIOPoint = Nothing
        ''' <summary>
        ''' Creates the Drawing to the Drawing Device. It Does include a Call Back Instance to Redraw.
        ''' </summary>
        Public Sub ForceRedraw()
            ' Drops the buffered background so the next Draw captures a new one, and draws only
            ' when a CAD viewport exists, which Draw requires. Every exception is swallowed,
            ' including one from an object's Draw.
            Try

                pBufferImage = Nothing
                pBufferImageState = BufferImageStateEnum.NULL
                If pURCad IsNot Nothing AndAlso pLLCad IsNot Nothing Then
                    Draw()
                End If

            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Creates the Drawing to the Drawing Device.
        ''' </summary>
        ''' <param name="redraw">True, if it is a redraw (use buffer if possible).</param>
        ''' <param name="withoutBuffer">True to create the output without Buffered Graphics.</param>
        Public Sub Draw(Optional ByVal redraw As Boolean = True, Optional ByVal withoutBuffer As Boolean = False)

            ' Reads both CAD corners without checking them, so the CAD viewport must be set;
            ' ForceRedraw checks this before calling.
            Dim scaleFac As New PointF(pURCad.X - pLLCad.X, pURCad.Y - pLLCad.Y)
            ' A new BrushManager is created on every call and disposed at the end, overwriting any
            ' manager set before.
            BrushManager = New BrushManager(Me)

            ' Nothing is painted while shutting down, while suspended or without a surface, though
            ' the BrushManager is still created and disposed.
            If Not pShuttingDown AndAlso Not pSuspended AndAlso pGraphics IsNot Nothing AndAlso pGraphObjects IsNot Nothing Then

                If withoutBuffer Then
                    pBufferImage = Nothing
                    pBufferImageState = BufferImageStateEnum.NULL
                Else
                    ' A new background is captured when there is none yet, or when the CAD
                    ' viewport has moved or zoomed since the last capture, compared corner by
                    ' corner.
                    If pBufferImage Is Nothing OrElse pOldLLCad Is Nothing OrElse pOldLLCad.X <> pLLCad.X OrElse pOldLLCad.Y <> pLLCad.Y OrElse pOldURCad.X <> pURCad.X OrElse pOldURCad.Y <> pURCad.Y Then

                        pOldLLCad = New TORTERIOPoint(pLLCad.X, pLLCad.Y)
                        pOldURCad = New TORTERIOPoint(pURCad.X, pURCad.Y)

                        If Not withoutBuffer Then
                            pBufferImageState = BufferImageStateEnum.SHOULDBECREATED
                            CreateBufferImage()
                        End If
                    End If
                End If

                If pGraphics IsNot Nothing Then

                    ' Each frame is painted on a clone of the snapshot, so the snapshot stays
                    ' untouched for later frames with the same viewport. Without a snapshot,
                    ' painting goes straight to pGraphics.
                    Dim tBuffer As Bitmap = If(pBufferImage IsNot Nothing, CType(pBufferImage.Clone, Bitmap), Nothing)
                    Dim Gr As Graphics = pGraphics
                    If tBuffer IsNot Nothing Then Gr = Graphics.FromImage(tBuffer)
                    If Gr Is Nothing Then Throw New InvalidOperationException("BeldeTo Drawing Device is Nothing.")
                    If pBufferImage IsNot Nothing Then
                        Gr.DrawImageUnscaled(pBufferImage, 0, 0)
                    ElseIf pBufGfx IsNot Nothing Then
                        Dim hdc As IntPtr = Gr.GetHdc()
                        Dim desktopDc As IntPtr = pGraphics.GetHdc()
                        BitBlt(hdc, 0, 0, pScreenWidth, pScreenHeight, desktopDc, 0, 0, BLTROP)

                        Gr.ReleaseHdc(hdc)
                        pGraphics.ReleaseHdc(desktopDc)
                    End If
                    ' Rotation needs both clip corners. Their midpoint becomes the center, and the
                    ' radian Rotation is turned into negative degrees; for example, pi/2 becomes
                    ' -90.
                    If ClipRect IsNot Nothing AndAlso ClipRect.Length > 1 AndAlso ClipRect(0) IsNot Nothing Then
                        Dim RotClip(1) As PointF
                        RotClip(0) = New PointF(ClipRect(0).X, ClipRect(0).Y)
                        RotClip(1) = New PointF(ClipRect(1).X, ClipRect(1).Y)
                        RotationNullPoint = New TORTERIOPoint(ClipRect(0).X + (ClipRect(1).X - ClipRect(0).X) / 2, ClipRect(1).Y + (ClipRect(0).Y - ClipRect(1).Y) / 2)

                        Dim NullMat As New Drawing2D.Matrix
                        If Rotation <> 0 Then
                            NullMat.RotateAt(-(Rotation / (System.Math.PI * 2)) * 360, RotationNullPoint.ToPointF)
                            Gr.Transform = NullMat
                        End If


                    Else
                        ' Without a clip rectangle the rotation is cleared, so a rotation lasts
                        ' only while ClipRect is set.
                        Rotation = 0
                        RotationNullPoint = Nothing

                    End If


                    For i As Integer = 0 To GraphObjects.Count - 1
                        ' Objects without a document get this one, and polylines on unfrozen
                        ' layers rebuild their measuring objects before anything is painted.
                        If CType(GraphObjects(i), ISHGBase).Document Is Nothing Then CType(GraphObjects(i), ISHGBase).Document = Me
                        If TypeOf GraphObjects(i) Is ISHGPolyLine AndAlso CType(GraphObjects(i), ISHGBase).Layer.Frozen = False Then
                            TryCast(GraphObjects(i), ISHGPolyLine).GenerateMeasuringObjects(False, False, False)
                        End If
                    Next

                    ' Only pGraphObjects is sorted again; a drawable subset keeps its own order.
                    pGraphObjects.Sorted = False
                    pGraphObjects.Sort(pDrawOrderSorter2)


                    ' Under-delegates run first, in sorted key order. One failure skips the
                    ' remaining ones, because the Try wraps the whole loop.
                    Try
                        If pExternalDrawFunctions.Count > 0 Then
                            If pDrawRange = DrawRangesEnum.External OrElse pDrawRange = DrawRangesEnum.GraphicsAndExternal Then
                                Dim kselist(pExternalDrawFunctions.Keys.Count - 1) As String
                                pExternalDrawFunctions.Keys.CopyTo(kselist, 0)
                                Array.Sort(kselist)
                                For Each sk As String In kselist
                                    'Draw Under
                                    If sk.Contains("DRAW_UNDER_") Then
                                        pExternalDrawFunctions(sk).Invoke(Me, New ExternalDrawObjectsEventArgs(Gr, pOverlayDrawMode))
                                    End If
                                Next
                            End If
                        End If
                    Catch ex As Exception

                    End Try

                    If pDrawRange = DrawRangesEnum.Graphics OrElse pDrawRange = DrawRangesEnum.GraphicsAndExternal Then

                        If pDrawableObjects.Count > 0 Then
                            For Each cbase As ISHGBase In pDrawableObjects
                                If cbase.Layer IsNot Nothing AndAlso Not cbase.Layer.Frozen Then
                                    ' AndAlso binds tighter than OrElse. When printing, only
                                    ' printable layers are drawn; otherwise every unfrozen layer
                                    ' is drawn.
                                    If IsPrinting AndAlso cbase.Layer.PrintAble OrElse Not IsPrinting Then
                                        Try
                                            cbase.Draw(Gr)
                                        Catch ex As Exception
                                            ' An object's failure is rethrown and ends this Draw
                                            ' before the overlays, the print frame and the final
                                            ' copy to the screen.
                                            Throw ex
                                        End Try
                                    End If
                                End If
                            Next
                        Else
                            For Each cbase As ISHGBase In pGraphObjects
                                If cbase.Layer IsNot Nothing AndAlso Not cbase.Layer.Frozen Then
                                    If IsPrinting AndAlso cbase.Layer.PrintAble OrElse Not IsPrinting Then
                                        Try
                                            cbase.Draw(Gr)
                                        Catch ex As Exception
                                            Throw ex
                                        End Try
                                    End If
                                End If
                            Next
                        End If
                        ' Grips and the nearest snap marker are drawn on top of the objects, but
                        ' only when the Graphics range is enabled.
                        For Each gripPoint As ISHGGripPoint In pGripPoints
                            gripPoint.Draw(Gr)
                        Next

                        Dim nearestsnapPoint As ISHGSnapPoint = GetNearestSnapPoint()
                        If nearestsnapPoint IsNot Nothing Then nearestsnapPoint.Draw(Gr)

                    End If

                    ' Overlay delegates run after the objects, again in sorted key order, and one
                    ' failure skips the rest.
                    Try
                        If pExternalDrawFunctions.Count > 0 Then
                            If pDrawRange = DrawRangesEnum.External OrElse pDrawRange = DrawRangesEnum.GraphicsAndExternal Then
                                Dim kselist(pExternalDrawFunctions.Keys.Count - 1) As String
                                pExternalDrawFunctions.Keys.CopyTo(kselist, 0)
                                Array.Sort(kselist)
                                For Each sk As String In kselist
                                    If sk.Contains("DRAW_UNDER_") = False Then
                                        pExternalDrawFunctions(sk).Invoke(Me, New ExternalDrawObjectsEventArgs(Gr, pOverlayDrawMode))
                                    End If
                                Next
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                    ' The transform is reset so that the print frame below is drawn without
                    ' rotation.
                    Gr.ResetTransform()
                    Gr.ResetClip()

                    'Draw Print Rectangle
                    If Not m_IsPrinting AndAlso m_PrintRectHeight > 0 AndAlso m_PrintRectWidth > 0 Then

                        ' The print frame is centered on the CAD viewport and sized PrintRectWidth
                        ' by PrintRectHeight in CAD units. It is shown only when not printing and
                        ' when both sizes are positive. Example: viewport (0,0)-(100,50) with 40 x
                        ' 20 gives x from 30 to 70 and y from 15 to 35.
                        Dim r As New RectangleF((pURCad.X + pLLCad.X) / 2 - m_PrintRectWidth / 2, (pURCad.Y + pLLCad.Y) / 2 - m_PrintRectHeight / 2, m_PrintRectWidth, m_PrintRectHeight)

                        ' Five points, with the first one repeated, close the outline.
                        Dim tPnts(4) As TORTERIOPoint
                        tPnts(0) = New TORTERIOPoint(r.Left, r.Bottom)
                        tPnts(1) = New TORTERIOPoint(r.Right, r.Bottom)
                        tPnts(2) = New TORTERIOPoint(r.Right, r.Top)
                        tPnts(3) = New TORTERIOPoint(r.Left, r.Top)
                        tPnts(4) = New TORTERIOPoint(r.Left, r.Bottom)
                        Dim tPen As New Pen(Color.DarkBlue, 5)
                        Gr.DrawPolygon(tPen, TransformPoints(tPnts))
                        tPen.Dispose()
                    End If

                    ' The finished clone is copied to the surface in one step; then the clone and
                    ' its Graphics are disposed.
                    If tBuffer IsNot Nothing Then
                        Me.pGraphics.DrawImageUnscaled(tBuffer, 0, 0)
                        Gr.Dispose()
                        tBuffer.Dispose()
                    End If
                End If
            End If

            BrushManager.Dispose()
            BrushManager = Nothing
        End Sub

        ''' <summary>
        ''' Creates the Drawing on the given Drawing Device.
        ''' </summary>
        ''' <param name="Graph"></param>
        ''' <param name="Redraw"></param>
        ''' <param name="withoutBuffer"></param>
        ''' <remarks></remarks>
        Public Sub Draw(ByVal Graph As System.Drawing.Graphics, Optional ByVal Redraw As Boolean = True, Optional ByVal withoutBuffer As Boolean = False)

            ' Switches the surface permanently, then draws; later calls to Draw keep using Graph.
            pGraphics = Graph
            Draw(Redraw, withoutBuffer)

        End Sub

#Region "IsWindowOverlapped"

        ''' <summary>
        ''' Captures the control's current pixels from pGraphics into a 24-bit bitmap when the
        ''' control is not overlapped. Otherwise it drops the snapshot and records
        ''' NULL_DueOverlapped. Returns True only when a snapshot was made.
        ''' </summary>
        Private Function CreateBufferImage() As Boolean

            ' Above 33177600 \ 4 = 8294400 pixels, no capture is tried and the state is left
            ' unchanged. For example, 1920 x 1080 = 2073600 passes.
            If CInt(pScreenWidth * pScreenHeight) > 33177600 \ 4 Then
                Return False
            End If

            If MainWindowIsOnTop(pMainHWND) Then

                ' An overlapped control is not captured, since BitBlt from its device context
                ' copies whatever is visible on screen, including the window on top.
                If Not WindowOverlappedHelper.IsOverlapped(pControlHWND, pMainHWND) Then

                    pBufferImage = New Bitmap(pScreenWidth, pScreenHeight, System.Drawing.Imaging.PixelFormat.Format24bppRgb)

                    Dim g As Drawing.Graphics = Graphics.FromImage(pBufferImage)

                    Dim hdc As IntPtr = g.GetHdc
                    Dim desktopDc As IntPtr = pGraphics.GetHdc()
                    BitBlt(hdc, 0, 0, pBufferImage.Width, pBufferImage.Height, desktopDc, 0, 0, BLTROP)
                    g.ReleaseHdc(hdc)
                    pGraphics.ReleaseHdc(desktopDc)
                    g.Dispose()
                    pBufferImageState = BufferImageStateEnum.PRESENT
                    Return True
                End If
            End If

            If pBufferImage IsNot Nothing Then pBufferImage.Dispose()
            pBufferImage = Nothing
            pBufferImageState = BufferImageStateEnum.NULL_DueOverlapped

            Return False
        End Function

        ''' <summary>
        ''' Prüft, ob das übergebene Fenster (das Kind-Fenster) von einem anderen Fenster überlappt ist.
        ''' </summary>
        ''' <param name="hwnd"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function IsWindowOverlapped(hwnd As IntPtr) As Boolean

            ' Lists the main window's visible child windows with their nesting depth, and sets a
            ' clip region on pBufGfx that excludes them when pBufGfx is available. Returns True
            ' when a window at depth 1 up to the control's own depth, other than the control,
            ' intersects the control's rectangle. A control missing from the list also counts as
            ' overlapped.
            Dim tChilds As New Dictionary(Of String, TreeNode)
            Dim tCRekt As RectangleF = GetWindowRectF(pControlHWND)
            GetChildWindowList(pMainHWND, 0, tChilds)
            Dim tClip As System.Drawing.Region = BuildClipRegion(tChilds)
            If tClip IsNot Nothing AndAlso pBufGfx IsNot Nothing AndAlso pBufGfx.Graphics IsNot Nothing Then

                pBufGfx.Graphics.Clip = tClip

            End If
            If tChilds.ContainsKey(pControlHWND.ToString) Then
                ' The depth is stored as the TreeNode's text, and Val turns it back into a number.
                Dim tNr As Integer = Val(tChilds(pControlHWND.ToString).Text)
                For Each tTree As TreeNode In tChilds.Values
                    If Val(tTree.Text) > 0 AndAlso Val(tTree.Text) <= tNr AndAlso tTree.Name <> pControlHWND.ToString Then
                        Dim cRect As RectangleF = CType(tTree.Tag, RectangleF)
                        If cRect.IntersectsWith(tCRekt) Then
                            Return True
                        End If
                    End If
                Next
            Else
                Return True
            End If


            Return False
        End Function

        Public Function BuildClipRegion(tChilds As Dictionary(Of String, TreeNode)) As System.Drawing.Region

            ' Starts from the control's rectangle moved to (0,0) and cuts out every qualifying
            ' window, shifted into control-relative coordinates. Example: with the control at
            ' (100,200), a 100 x 100 window at (150,250) removes the square at (50,50). Returns
            ' Nothing when anything fails.
            Try
                Dim tCRekt As RectangleF = GetWindowRectF(pControlHWND)
                Dim clipX As Integer = tCRekt.X
                Dim clipY As Integer = tCRekt.Y
                tCRekt.X = 0
                tCRekt.Y = 0
                Dim rg As New Drawing.Region(tCRekt)

                If tChilds.ContainsKey(pControlHWND.ToString) Then
                    Dim tNr As Integer = Val(tChilds(pControlHWND.ToString).Text)
                    For Each tTree As TreeNode In tChilds.Values
                        Dim cRect As RectangleF = CType(tTree.Tag, RectangleF)
                        cRect.X -= clipX
                        cRect.Y -= clipY
                        If Val(tTree.Text) > 0 AndAlso Val(tTree.Text) <= tNr AndAlso tTree.Name <> pControlHWND.ToString Then

                            If cRect.IntersectsWith(tCRekt) Then rg.Exclude(cRect)
                        End If
                    Next
                End If
                Return rg
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Walks all descendants depth-first. Each visible window with text or a class name becomes
        ''' a TreeNode keyed by its handle, with Text = depth, Tag = screen rectangle, Name = handle
        ''' and ImageKey = text. Hidden or nameless windows are skipped, but their children are
        ''' still walked.
        ''' </summary>
        Public Shared Sub GetChildWindowList(hwnd As IntPtr, level As Integer, list As Dictionary(Of String, TreeNode))
            Dim hwndChild As IntPtr = GetWindow(hwnd, GetWindow_Cmd.GW_CHILD)
            Dim s As String
            Dim tRect As RectangleF

            While hwndChild <> IntPtr.Zero
                s = GetWindowText(hwndChild)
                ' GetWindowText returns Nothing only for a non-positive handle, and in VB string
                ' comparison Nothing equals an empty string, so such windows are skipped.
                If s <> String.Empty AndAlso IsWindowVisible(hwndChild) Then
                    Dim treeNode As New TreeNode(level.ToString)
                    tRect = GetWindowRectF(hwndChild)
                    treeNode.Tag = tRect
                    treeNode.Name = hwndChild.ToString
                    treeNode.ImageKey = s
                    list.Add(hwndChild.ToString, treeNode)
                End If
                GetChildWindowList(hwndChild, level + 1, list)
                hwndChild = GetWindow(hwndChild, GetWindow_Cmd.GW_HWNDNEXT)
            End While

        End Sub

        ''' <summary>
        ''' Prüft, ob in dem Fenster, das zuerst an der Bildschirmposition gemessen ausgegben wird, die Kind-Fenster zuerst ausgegeben werden.
        ''' Wenn die Kindfenster weiter vorne liegen, dann kann das IsWindowOverlapped-Testverfahren nicht greifen.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function IsChildOnTop(hwnd As IntPtr) As Boolean
            Dim hwndTopChild As IntPtr = GetTopWindow(hwnd)

            While hwndTopChild <> IntPtr.Zero And hwndTopChild <> hwnd
                GetWindowText(hwndTopChild)
                hwndTopChild = GetWindow(hwndTopChild, GetWindow_Cmd.GW_HWNDNEXT)
            End While
            Return True
        End Function


        Public Shared Function MainWindowIsOnTop(hwnd As IntPtr) As Boolean
            Return True
        End Function

        Public Shared Function GetOverlappingWindows(hwnd As IntPtr) As List(Of String)
            ' Walks the top-level sibling chain from the first window in Z order down to hwnd,
            ' collecting the text of visible, named windows above it. If hwnd is never reached,
            ' the walk ends at the end of the chain.
            Dim hwndNext As IntPtr = GetWindow(hwnd, GetWindow_Cmd.GW_HWNDFIRST)
            Dim wText As String = GetWindowText(hwndNext)
            Dim rc As New List(Of String)

            While hwndNext <> IntPtr.Zero
                If hwnd <> hwndNext AndAlso wText <> String.Empty AndAlso IsWindowVisible(hwndNext) Then
                    rc.Add(wText)
                End If
                If hwnd = hwndNext Then Exit While
                hwndNext = GetWindow(hwndNext, GetWindow_Cmd.GW_HWNDNEXT)
                wText = GetWindowText(hwndNext)
            End While
            Return rc
        End Function

        Public Shared Function GetWindowText(hWnd As IntPtr) As String
            ' Non-positive handles give Nothing. A window without text returns its class name
            ' instead, read into a 2000-character buffer.
            If hWnd.ToInt32 <= 0 Then Return Nothing

            Dim length As Integer = GetWindowTextLength(hWnd)
            Dim sb As StringBuilder
            If length = 0 Then
                Dim className As New StringBuilder(2000)
                GetClassName(hWnd, className, 2000)
                Return className.ToString
            Else
                ' One extra character leaves room for the terminating null that the API writes.
                sb = New StringBuilder("", length + 1)
                GetWindowText(hWnd, sb, sb.Capacity)
                Return sb.ToString
            End If
        End Function

        ''' <summary>
        ''' Converts the Win32 edges into position and size; for example, left 10, top 20, right 110
        ''' and bottom 70 give a 100 x 50 rectangle at (10,20).
        ''' </summary>
        Public Shared Function GetWindowRectF(hwnd As IntPtr) As RectangleF
            Dim r As New RECT
            GetWindowRect(hwnd, r)
            Return New RectangleF(r.left, r.top, r.right - r.left, r.bottom - r.top)
        End Function

        ''' <summary>
        ''' Command codes for GetWindow, with the values of the Win32 GW_ constants of the same
        ''' names.
        ''' </summary>
        Public Enum GetWindow_Cmd As Integer
            GW_HWNDFIRST = 0
            GW_HWNDLAST = 1
            GW_HWNDNEXT = 2
            GW_HWNDPREV = 3
            GW_OWNER = 4
            GW_CHILD = 5

            GW_ENABLEDPOPUP = 6
        End Enum


        ''' <summary>
        ''' Fills the point with the cursor position in screen coordinates and returns non-zero on
        ''' success, which the tool tip tick checks.
        ''' </summary>
        Public Declare Function GetCursorPos Lib "user32" (ByRef lpPoint As System.Drawing.Point) As Integer

        Private Declare Function BitBlt Lib "gdi32.dll" (ByVal hdcDest As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As Integer) As Long

        Private Declare Auto Function GetWindow Lib "user32.dll" (hWnd As IntPtr, uCmd As UInteger) As IntPtr
        Private Declare Function IsWindowVisible Lib "user32.dll" (hwnd As IntPtr) As Boolean
        Private Declare Function GetWindowRect Lib "user32.dll" (hWnd As IntPtr, ByRef lpRect As RECT) As Boolean


        Private Declare Function PtInRegion Lib "gdi32.dll" (hrgn As IntPtr, X As Integer, Y As Integer) As Boolean
        Private Declare Function GetRgnBox Lib "gdi32.dll" (hrgn As IntPtr, ByRef lprc As RECT) As Integer
        ''' <summary>
        ''' The field order must stay left, top, right, bottom, matching the Win32 RECT layout that
        ''' the declared functions fill.
        ''' </summary>
        Private Structure RECT
            Public left As Integer
            Public top As Integer
            Public right As Integer
            Public bottom As Integer
        End Structure

        Private Declare Function GetTopWindow Lib "user32.dll" (hwnd As IntPtr) As IntPtr
        Private Declare Function GetNextWindow Lib "user32" (hWnd As IntPtr, wFlag As Integer) As IntPtr

        Private Declare Auto Function GetWindowText Lib "user32.dll" (hwnd As IntPtr, lpString As StringBuilder, cch As Integer) As Integer
        Private Declare Auto Function GetWindowTextLength Lib "user32.dll" (hwnd As IntPtr) As Integer
        <DllImport("user32.dll", EntryPoint:="GetClassName", CharSet:=CharSet.Auto)>
        Private Shared Function GetClassName(hWnd As IntPtr,
                                             lpClassName As System.Text.StringBuilder,
                                             nMaxCount As Integer) As Integer
        End Function
#End Region

        Private Function CmpVal(ByVal Val1 As Integer, ByVal Val2 As Integer, Optional ByVal Dither As Integer = 3) As Object
            If Val1 <= Val2 + Dither AndAlso Val1 >= Val2 - Dither Then
                Return True
            End If
            Return False
        End Function

        Private Sub DrawCross(ByVal g As Graphics, ByVal pnt As PointF, Optional ByVal Length As Integer = 5)
            Try
                g.DrawLine(Pens.Red, pnt.X - Length, pnt.Y - Length, pnt.X + Length, pnt.Y + Length)
                g.DrawLine(Pens.Red, pnt.X - Length, pnt.Y + Length, pnt.X + Length, pnt.Y - Length)
            Catch ex As Exception

            End Try


        End Sub


        ''' <summary>
        ''' Draws a 30-pixel crosshair with reversible lines, which invert the pixels under them, so
        ''' drawing the previous cross again erases it. The Static locals keep the last position for
        ''' each document, and the first call skips the erase because nothing has been drawn yet.
        ''' </summary>
        Public Sub DrawMouse(ByVal Point As Point)
            Static spoint As New Point(0, 0)
            Static fPoint As Boolean = True
            ' ControlPaint's reversible drawing works in screen coordinates, so the client point
            ' is converted first.
            Dim nPoint As Point = pBoundControl.PointToScreen(Point)

            If Not fPoint Then ControlPaint.DrawReversibleLine(New Point(spoint.X - 15, spoint.Y), New Point(spoint.X + 15, spoint.Y), System.Drawing.Color.White)
            If Not fPoint Then ControlPaint.DrawReversibleLine(New Point(spoint.X, spoint.Y - 15), New Point(spoint.X, spoint.Y + 15), System.Drawing.Color.White)
            ControlPaint.DrawReversibleLine(New Point(nPoint.X - 15, nPoint.Y), New Point(nPoint.X + 15, nPoint.Y), System.Drawing.Color.White)
            ControlPaint.DrawReversibleLine(New Point(nPoint.X, nPoint.Y - 15), New Point(nPoint.X, nPoint.Y + 15), System.Drawing.Color.White)


            fPoint = False
            spoint = nPoint
        End Sub

        ''' <summary>
        ''' The anchor is kept in CAD coordinates, so it stays on the same spot of the drawing if
        ''' the view changes while the frame is dragged.
        ''' </summary>
        Public Sub BeginRevFrameDraw(ByRef Point As PointF)
            pRevFrameBasePoint = TransformPointCAD(Point)
            pDrawRevFrame = True
        End Sub

        Public Sub EndRevFrameDraw()
            pDrawRevFrame = False
        End Sub

        ''' <summary>
        ''' Rubber-band frame from the anchor to SecPoint, given in client coordinates and drawn
        ''' reversibly in screen coordinates. The previous frame is drawn again to erase it, then
        ''' the new frame is drawn. Reset skips the erase once, for the case where no earlier frame
        ''' is on screen. Dragging up or left gives a negative width or height.
        ''' </summary>
        Public Sub DrawRevFrame(SecPoint As PointF, Optional Reset As Boolean = False)
            Static lrect As New Rectangle
            Static reset_ As Boolean
            If Reset Then reset_ = True
            Dim lpoint As PointF = pBoundControl.PointToScreen(Point.Round(TransformPoint(pRevFrameBasePoint)))
            Dim spoint As PointF = pBoundControl.PointToScreen(Point.Round(SecPoint))

            Dim rect As New Rectangle(lpoint.X, lpoint.Y, spoint.X - lpoint.X, spoint.Y - lpoint.Y)

            If Not reset_ Then ControlPaint.DrawReversibleFrame(lrect, System.Drawing.Color.Black, FrameStyle.Dashed)
            ControlPaint.DrawReversibleFrame(rect, System.Drawing.Color.Black, FrameStyle.Dashed)
            lrect = rect
            reset_ = False

        End Sub

#Region "GraphObject Helpers"
        Public Sub AddGraphObject(ByRef graphObject As ISHGBase)
            ' Uses the layer manager's current layer, which must exist.
            AddGraphObject(graphObject, pLayerManager.CurrentLayer.Name)
        End Sub

        ''' <summary>
        ''' Adds an existing object: it sets the object's document and layer name, replaces its Name
        ''' with the result of CopyName, keys the list by that name and requests a redraw. The
        ''' type-specific Add methods below pass ISHGBase.Count + pGraphObjects.Count + 1 to
        ''' SetCount; this one passes pGraphObjects.Count + 1. A Nothing object only stamps the
        ''' change info.
        ''' </summary>
        Public Sub AddGraphObject(ByRef graphObject As ISHGBase, layerName As String)
            ISHGBase.SetCount(pGraphObjects.Count + 1)
            If graphObject IsNot Nothing Then
                graphObject.Document = Me
                graphObject.LayerName = layerName

                graphObject.Name = graphObject.CopyName(graphObject.Name, 0)
                pGraphObjects.Add(graphObject, graphObject.Name)
                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddGraphObject"))
            End If
            SetAEInfo()
        End Sub

        ''' <summary>
        ''' Adds a Line to the Document's GraphObject List.
        ''' </summary>
        ''' <param name="Name">Lines Name.</param>
        ''' <param name="StartPoint">Lines StartPoint.</param>
        ''' <param name="EndPoint">Lines EndPoint.</param>
        ''' <returns>Line Object if successful. Otherwise returns Nothing.</returns>
        Public Function AddLine(ByVal Name As String, ByVal StartPoint As TORTERIOPoint, ByVal EndPoint As TORTERIOPoint) As ISHGLinie
            ' Each Add method below follows the same pattern: set ISHGBase's counter, construct
            ' the object, attach it to this document and the current layer, add it keyed by Name,
            ' request a redraw with a reason text, and stamp the change info.
            ISHGBase.SetCount(pGraphObjects.Count + 1)

            Dim ph As New ISHGLinie(Name, StartPoint, EndPoint)
            AddLine = Nothing
            If ph IsNot Nothing Then
                ph.Document = Me
                ph.LayerName = pLayerManager.CurrentLayer.Name
                AddLine = ph
                pGraphObjects.Add(ph, ph.Name)
                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddLine"))
            End If
            SetAEInfo()
        End Function

        ''' <summary>
        ''' Adds a Hatch to the Document's GraphObject List.
        ''' </summary>
        ''' <param name="Name">Hatches Name.</param>
        ''' <returns>Hatch Object if successful. Otherwise returns Nothing.</returns>
        Public Function AddHatch(ByVal Name As String, Blockname As String) As ISHGHatch
            ISHGBase.SetCount(pGraphObjects.Count + 1)

            Dim ph As New ISHGHatch(Name, Blockname)
            AddHatch = Nothing
            If ph IsNot Nothing Then
                ph.Document = Me
                ph.LayerName = pLayerManager.CurrentLayer.Name
                AddHatch = ph
                pGraphObjects.Add(ph, ph.Name)

                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddHatch"))
            End If
            SetAEInfo()
        End Function

        ''' <summary>
        ''' Adds a PolyLine to the Document's GraphObject List.
        ''' </summary>
        ''' <param name="Name">PolyLines Name.</param>
        ''' <param name="Points">PolyLines Points.</param>
        ''' <returns>PolyLine Object if successful. Otherwise returns Nothing.</returns>
        Public Function AddPolyLine(ByVal Name As String, ByVal Points() As TORTERIOPoint) As ISHGPolyLine
            Return AddPolyLine(Name, Points, pLayerManager.CurrentLayer.Name)
        End Function

        ''' <summary>
        ''' Unlike the other Add methods, this one requests no redraw. A single point starts an open
        ''' drawing through BeginDraw, two or more points become the vertex list, and Nothing leaves
        ''' the polyline without points.
        ''' </summary>
        Public Function AddPolyLine(Name As String, Points() As TORTERIOPoint, layerName As String) As ISHGPolyLine
            ISHGBase.SetCount(pGraphObjects.Count + 1)
            Dim pl As New ISHGPolyLine(Name)
            AddPolyLine = Nothing
            If pl IsNot Nothing Then
                pl.Document = Me

                If Points IsNot Nothing AndAlso Points.GetUpperBound(0) = 0 Then
                    pl.BeginDraw(Points(0))
                Else
                    If Points IsNot Nothing Then pl.Points = Points
                End If
                pl.LayerName = layerName
                pGraphObjects.Add(pl, pl.Name)
                AddPolyLine = pl
            End If
            SetAEInfo()
        End Function

        ''' <summary>
        ''' Creates a polyline in drawing state from its first point and adds it to the list at
        ''' once, so Draw paints it while it grows. No redraw is requested here.
        ''' </summary>
        Public Function BeginPolyLine(ByVal Name As String, ByVal Point As TORTERIOPoint) As ISHGPolyLine
            ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
            Dim pl As New ISHGPolyLine(Name)
            BeginPolyLine = Nothing
            If pl IsNot Nothing Then
                pl.Document = Me
                'Bei Festlegung des Startpunktes wird das Objekt zum temporären Objekt.

                pl.LayerName = pLayerManager.CurrentLayer.Name
                pl.BeginDraw(Point)

                pGraphObjects.Add(pl, pl.Name)
                BeginPolyLine = pl


                SetAEInfo()
            End If
        End Function

        ''' <summary>
        ''' Adds a gicon to the documents GraphObjects List.
        ''' </summary>
        ''' <param name="Name">Icon's Name.</param>
        ''' <param name="Point">Icons Point.</param>
        ''' <param name="Icon">Icons Icon.</param>
        ''' <returns>Icon Object if successful. Otherwise returns Nothing.</returns>
        Public Function AddIcon(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal Icon As System.Drawing.Icon) As ISHGIcon
            ' Each AddIcon overload stores -Rotation on the icon as it is; the text methods
            ' convert the same value to degrees with RadToDegree.
            ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)

            Dim ph As New ISHGIcon(Name, Point, Icon)
            AddIcon = Nothing
            If ph IsNot Nothing Then
                ph.Document = Me
                ph.LayerName = pLayerManager.CurrentLayer.Name
                ph.Rotation = -Rotation
                AddIcon = ph
                pGraphObjects.Add(ph, ph.Name)
                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddIcon"))
            End If
            SetAEInfo()
        End Function

        ''' <summary>
        ''' Adds a ggIcon to the documents GraphObjects List.
        ''' </summary>
        ''' <param name="Name">Icons's Name.</param>
        ''' <param name="Point">Icon's Point.</param>
        ''' <param name="Image">Icon's Image.</param>
        ''' <returns>ggIcon Object if successful. Otherwise returns Nothing.</returns>
        Public Function AddIcon(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal Image As System.Drawing.Image) As ISHGIcon
            ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)

            Dim ph As New ISHGIcon(Name, Point, Image)
            AddIcon = Nothing
            If ph IsNot Nothing Then
                ph.Document = Me
                ph.LayerName = pLayerManager.CurrentLayer.Name
                ph.Rotation = -Rotation
                AddIcon = ph
                pGraphObjects.Add(ph, ph.Name)
                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddIcon"))
            End If
            SetAEInfo()
        End Function

        ''' <summary>
        ''' Copies X, Y and Z from Point, so later changes to Point do not move the icon; the image
        ''' is referenced by ImageName only.
        ''' </summary>
        Public Function AddIcon(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal ImageName As String) As ISHGIcon
            ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)

            Dim ph As New ISHGIcon(Name)
            ph.X = Point.X
            ph.Y = Point.Y
            ph.Z = Point.Z
            ph.ImageName = ImageName
            AddIcon = Nothing
            If ph IsNot Nothing Then
                ph.Document = Me
                ph.LayerName = pLayerManager.CurrentLayer.Name
                ph.Rotation = -Rotation
                AddIcon = ph
                pGraphObjects.Add(ph, ph.Name)
                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddIcon"))
            End If
            SetAEInfo()
        End Function

        ''' <summary>
        ''' Adds a circle to the documents GraphObjects List.
        ''' </summary>
        ''' <param name="Name">Circle's Name.</param>
        ''' <param name="Point">Circle's Point.</param>
        ''' <param name="Radius">Circle's Radius.</param>
        ''' <returns>Circle Object if successful. Otherwise returns Nothing.</returns>
        Public Function AddCircle(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal Radius As Double) As ISHGCircle
            ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)

            Dim ph As New ISHGCircle(Name, Point, Radius)
            AddCircle = Nothing
            If ph IsNot Nothing Then
                ph.Document = Me
                ph.LayerName = pLayerManager.CurrentLayer.Name
                AddCircle = ph
                pGraphObjects.Add(ph, ph.Name)
                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddCircle"))
            End If
            SetAEInfo()
        End Function

        ''' <summary>
        ''' Adds a text to the document's GraphObjects List.
        ''' </summary>
        ''' <param name="Name">Name.</param>
        ''' <param name="Point">BasePoint.</param>
        ''' <param name="Text">Text.</param>
        ''' <returns>Text Object if successful. Otherwise returns Nothing.</returns>
        Public Function AddText(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal Text As String) As ISHGText
            ' The text is scaled with a fixed CAD height of 0.3, and in a rotated view it gets the
            ' matching rotation in degrees; for example, Rotation pi/2 gives -90.
            ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
            Dim ph As New ISHGText(Name, Point, Text)
            AddText = Nothing
            If ph IsNot Nothing Then
                ph.Document = Me
                ph.LayerName = pLayerManager.CurrentLayer.Name
                If Rotation <> 0 Then ph.Rotation = RadToDegree(-Rotation)
                ph.Scaled = True
                ph.CadHeight = 0.3

                AddText = ph
                pGraphObjects.Add(ph, ph.Name)
                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddText"))
            End If
            SetAEInfo()
        End Function


        Public Function AddText(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal Text As String, ByVal height As Double) As ISHGText
            ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
            Dim ph As New ISHGText(Name, Point, Text)
            AddText = Nothing
            If ph IsNot Nothing Then
                ph.Document = Me
                ph.LayerName = pLayerManager.CurrentLayer.Name
                If Rotation <> 0 Then ph.Rotation = RadToDegree(-Rotation)
                ph.Scaled = True
                ph.CadHeight = 0.3

                AddText = ph
                pGraphObjects.Add(ph, ph.Name)
                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddText"))
            End If
            SetAEInfo()
        End Function

        ''' <summary>
        ''' Adds a Ellipse with a major axis parallel to the x-axis and a minor axis parallel to the y-axis ellipse to the Document's GraphObject List.
        ''' </summary>
        ''' <param name="Name">Ellipses Name.</param>
        ''' <param name="Center">Ellipses Center.</param>
        ''' <param name="TopLeft">Ellipses TopLeft.</param>
        ''' <param name="BottomRight">Ellipses BottomRight.</param>
        ''' <returns>Ellipse Object if successful. Otherwise returns Nothing.</returns>
        Public Function AddEllipse(ByVal Name As String, ByVal Center As TORTERIOPoint, ByVal TopLeft As TORTERIOPoint, ByVal BottomRight As TORTERIOPoint) As ISHGEllipse
            ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)

            Dim ph As New ISHGEllipse(Name, Center, TopLeft, BottomRight)
            AddEllipse = Nothing
            If ph IsNot Nothing Then
                ph.Document = Me
                ph.LayerName = pLayerManager.CurrentLayer.Name
                AddEllipse = ph
                pGraphObjects.Add(ph, ph.Name)
                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddEllipse"))
            End If
            SetAEInfo()
        End Function

        ''' <summary>
        ''' Adds a Arc to the Document's GraphObject List.
        ''' </summary>
        ''' <param name="Name">Arcs Name.</param>
        ''' <param name="Center">Arcs Center.</param>
        ''' <param name="StartAngle">Arcs StartAngle.</param>
        ''' <param name="SweepAngle">Arcs SweepAngle.</param>
        ''' <param name="Radius">Arcs Radius.</param>
        ''' <returns>Arc Object if successful. Otherwise returns Nothing.</returns>
        Public Function AddArc(ByVal Name As String, ByVal Center As TORTERIOPoint, ByVal StartAngle As Double, ByVal SweepAngle As Double, ByVal Radius As Double) As ISHGArc
            ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)

            Dim ph As New ISHGArc(Name, Center, StartAngle, SweepAngle, Radius)
            AddArc = Nothing
            If ph IsNot Nothing Then
                ph.Document = Me
                ph.LayerName = pLayerManager.CurrentLayer.Name
                AddArc = ph
                pGraphObjects.Add(ph, ph.Name)
                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddArc"))
            End If
            SetAEInfo()
        End Function

        ''' <summary>
        ''' Adds an ellipitical Arc Entity to the Document's GraphObject List.
        ''' </summary>
        ''' <param name="Name">Arcs Name.</param>
        ''' <param name="Center">Arcs Center.</param>
        ''' <param name="StartAngle">Arcs StartAngle.</param>
        ''' <param name="SweepAngle">Arcs SweepAngle.</param>
        ''' <returns>Arc Object if successful. Otherwise returns Nothing.</returns>
        Public Function AddEllipticalArc(ByVal Name As String, ByVal Center As TORTERIOPoint, TopLeft As TORTERIOPoint, BottomRight As TORTERIOPoint, ByVal StartAngle As Double, ByVal SweepAngle As Double) As ISHGEllipticalArc
            ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)

            Dim ph As New ISHGEllipticalArc(Name, Center, TopLeft, BottomRight, StartAngle, SweepAngle)
            AddEllipticalArc = Nothing
            If ph IsNot Nothing Then
                ph.Document = Me
                ph.LayerName = pLayerManager.CurrentLayer.Name
                AddEllipticalArc = ph
                pGraphObjects.Add(ph, ph.Name)
                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddArc"))
            End If
            SetAEInfo()
        End Function


        ''' <summary>
        ''' Adds a GroupDefiniton to the Document's GraphObject List.
        ''' </summary>
        ''' <param name="Name">GroupDefinitons Name.</param>
        ''' <returns>GroupDefinition Object if successful. Otherwise returns Nothing.</returns>
        Public Function AddGroupDefiniton(ByVal Name As String) As ISHGGroupDefinition
            ' Definitions go into GeomGroupDefinitions, not pGraphObjects, so Draw never paints
            ' them directly. An existing name returns Nothing and changes nothing, though the
            ' counter has already been set.
            ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
            If Not GeomGroupDefinitions.ContainsKey(Name) Then
                Dim ph As New ISHGGroupDefinition(Name)
                AddGroupDefiniton = Nothing
                If ph IsNot Nothing Then
                    ph.Document = Me
                    ph.LayerName = pLayerManager.CurrentLayer.Name
                    AddGroupDefiniton = ph
                    GeomGroupDefinitions.Add(ph, ph.Name)
                    NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddGroupDef"))
                End If
                SetAEInfo()
            Else

                Return Nothing

            End If

        End Function

        ''' <summary>
        ''' Adds a GroupDefinition to the Document's GeomGroupDefinitions List.
        ''' </summary>
        ''' <param name="Name">GroupDefinitons Name.</param>
        ''' <returns>GroupDefinition Object if successful. Otherwise returns Nothing.</returns>
        Public Function AddGroupDefiniton(ByVal Name As String, GroupDefinition As ISHGGroupDefinition) As ISHGGroupDefinition
            ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
            If Not GeomGroupDefinitions.ContainsKey(Name) Then
                AddGroupDefiniton = Nothing
                If GroupDefinition IsNot Nothing Then
                    GroupDefinition.Document = Me
                    GroupDefinition.LayerName = pLayerManager.CurrentLayer.Name
                    AddGroupDefiniton = GroupDefinition
                    GeomGroupDefinitions.Add(GroupDefinition, GroupDefinition.Name)
                    NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddGroupDef"))
                End If
                SetAEInfo()

            Else

                Return Nothing

            End If

        End Function

        ''' <summary>
        ''' Adds a Group Instance to the Document's GraphObject List.
        ''' </summary>
        ''' <param name="Name">Group Instance Name.</param>
        ''' <param name="BlockName">Block Name.</param>
        ''' <param name="BasePoint">Basis Point to transform the group instance.</param>
        ''' <returns>GroupInstance Object if successful. Otherwise returns Nothing.</returns>
        Public Function AddGroupInstance(ByVal Name As String, ByVal BlockName As String, ByVal BasePoint As TORTERIOPoint) As ISHGGroupInstance
            ' BlockName refers by name to a definition in GeomGroupDefinitions; it is stored
            ' without any check here.
            ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
            Dim ph As New ISHGGroupInstance(Name, BlockName, BasePoint)
            AddGroupInstance = Nothing
            If ph IsNot Nothing Then
                ph.Document = Me
                ph.LayerName = pLayerManager.CurrentLayer.Name
                AddGroupInstance = ph
                pGraphObjects.Add(ph, ph.Name)
                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddGroupIns"))
            End If
            SetAEInfo()

        End Function

        ''' <summary>
        ''' Adds a Script Icon to the Documents GraphObject List.
        ''' </summary>
        ''' <param name="Name">Script Icons Name.</param>
        ''' <returns>Script Icon Object if successful. Otherwise returns Nothing.</returns>
        Public Function AddScriptIcon(ByVal Name As String, ByVal Point As TORTERIOPoint) As ISHGScriptIcon
            ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
            Dim ph As New ISHGScriptIcon(Name, Point)
            AddScriptIcon = Nothing
            If ph IsNot Nothing Then
                ph.Document = Me
                ph.LayerName = pLayerManager.CurrentLayer.Name
                AddScriptIcon = ph
                pGraphObjects.Add(ph, ph.Name)
                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddScriptIcon"))
            End If
            SetAEInfo()

        End Function

        Public Function AddScriptIcon(ByVal Name As String, ByVal Point As TORTERIOPoint, scriptKey As String) As ISHGScriptIcon
            ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
            Dim ph As New ISHGScriptIcon(Name, Point, scriptKey)
            AddScriptIcon = Nothing
            If ph IsNot Nothing Then
                ph.Document = Me
                ph.LayerName = pLayerManager.CurrentLayer.Name
                AddScriptIcon = ph
                pGraphObjects.Add(ph, ph.Name)
                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddScriptIcon"))
            End If
            SetAEInfo()

        End Function

        ''' <summary>
        ''' Adds a Single Text to the Document's GraphObject List.
        ''' </summary>
        ''' <param name="Name">Singletext Name.</param>
        ''' <param name="Point">Singletexts Insertion Point.</param>
        ''' <param name="Text">Singletext Text.</param>
        ''' <returns>SingleText Object if successful. Otherwise returns Nothing.</returns>
        Public Function AddSingleText(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal Text As String) As ISHGSingleText
            ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
            Dim ph As New ISHGSingleText(Name, Point, Text)
            AddSingleText = Nothing
            If ph IsNot Nothing Then
                ph.Document = Me
                ph.LayerName = pLayerManager.CurrentLayer.Name
                If Rotation <> 0 Then ph.Rotation = RadToDegree(-Rotation)
                ph.CadHeight = 0.3
                AddSingleText = ph
                pGraphObjects.Add(ph, ph.Name)
                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddText"))
            End If
            SetAEInfo()

        End Function

        ''' <summary>
        ''' Adds a Attribute to the Document's GraphObject List.
        ''' </summary>
        ''' <param name="Name">Attributes Name.</param>
        ''' <param name="Point">Attributes Insertion Point.</param>
        ''' <param name="Text">Attributes Text.</param>
        ''' <returns>Attribute Object if successful. Otherwise returns Nothing.</returns>
        Public Function AddAttribute(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal Text As String) As ISHGAttribute
            ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
            Dim ph As New ISHGAttribute(Name, Point, Text)
            AddAttribute = Nothing
            If ph IsNot Nothing Then
                ph.Document = Me
                ph.LayerName = pLayerManager.CurrentLayer.Name
                If Rotation <> 0 Then ph.Rotation = RadToDegree(-Rotation)
                ph.CadHeight = 0.3
                AddAttribute = ph
                pGraphObjects.Add(ph, ph.Name)
                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddAttribute"))
            End If
            SetAEInfo()

        End Function

        ''' <summary>
        ''' Adds a View to the Document's GraphObjects List.
        ''' </summary>
        ''' <param name="Name">Views Name.</param>
        ''' <param name="ScreenView">Views Rectangle in Screen Coordinates.</param>
        ''' <param name="CADView">Views Rectangle in CAD's Coordinates.</param>
        ''' <returns>View Object if successful. Otherwise returns Nothing.</returns>
        Public Function AddView(ByVal Name As String, ByVal ScreenView As System.Drawing.Rectangle, ByVal CADView As TORTERIORectangle) As TORTERIOView
            ISHGBase.SetCount(ISHGBase.Count + pGraphObjects.Count + 1)
            Dim ph As New TORTERIOView(ScreenView)
            AddView = Nothing
            If ph IsNot Nothing Then
                ph.Document = Me
                ph.LayerName = pLayerManager.CurrentLayer.Name
                AddView = ph
                pGraphObjects.Add(ph, ph.Name)
                NotifySubscribers(Nothing, New RequestRedrawEventArgs("AddView"))
            End If
            SetAEInfo()
        End Function

        ''' <summary>
        ''' Removes the object by its found Name and stamps the change info. It neither deselects
        ''' the object nor requests a redraw. Returns False when the name is unknown.
        ''' </summary>
        Public Function RemoveGraphObject(ByVal Name As String) As Boolean
            Dim lc As ISHGBase = pGraphObjects.Item(Name)
            RemoveGraphObject = False
            If lc IsNot Nothing Then
                pGraphObjects.Remove(lc.Name)
                lc = Nothing
                RemoveGraphObject = True
                SetAEInfo()
            End If
        End Function

        ''' <summary>
        ''' Removes a GraphObject from the Document's GraphObject List.
        ''' </summary>
        ''' <param name="GObj">GraphObject to remove.</param>
        ''' <returns> Bool.</returns>
        Public Function RemoveGraphObject(ByRef GObj As ISHGBase) As Boolean
            ' Sets the caller's variable to Nothing and returns True for any object that is not
            ' Nothing, whether or not the list held it.
            RemoveGraphObject = False
            If GObj IsNot Nothing Then
                pGraphObjects.Remove(GObj.Name)
                GObj = Nothing
                RemoveGraphObject = True
                SetAEInfo()

            End If
        End Function

#End Region

#Region "Advanced Graphic Element Functions"

        ''' <summary>
        ''' Selects all Neighboor Elements of the Selected One.
        ''' </summary>
        ''' <param name="element"></param>
        ''' <param name="maxDist"></param>
        ''' <remarks></remarks>
        Public Sub SelectNeighborElements(element As ISHGPolyLine, Optional maxDist As Double = Double.MaxValue)
            ' Neighbors are selected in one transaction. A Nothing or empty result does nothing:
            ' Nothing?.Count > 0 evaluates to Nothing, which If treats as False.
            Dim Neighbors As List(Of ISHGBase) = GetNeighborElements(element, maxDist)
            If Neighbors?.Count > 0 Then
                BeginSelectTransaction()
                For Each obj As ISHGBase In Neighbors
                    obj.SelectMe(True)
                Next
                EndSelectTransaction()
            End If
        End Sub

        ''' <summary>
        ''' Finds polylines with the same GewerkID that lie near the base polyline and are joined to
        ''' it by a straight vertex-to-vertex segment that no other candidate crosses.
        ''' </summary>
        Public Function GetNeighborElements(baseElement As ISHGPolyLine, Optional maxDist As Double = Double.MaxValue) As List(Of ISHGBase)

            ' Check in Buildings and Settlement.
            ' Then Travel from the Element from Points other similar Elements.
            Dim tresults As New List(Of ISHGBase)
            If baseElement IsNot Nothing Then
                Dim gewerkID As Integer = baseElement.GewerkID
                ' Candidates are polylines, including subclasses, with the same GewerkID; the base
                ' itself is excluded.
                Dim polylines As List(Of ISHGPolyLine) = (From tBase As ISHGBase In GraphObjects
                                                          Where tBase.GewerkID = gewerkID AndAlso TypeOf tBase Is ISHGPolyLine AndAlso tBase IsNot baseElement
                                                          Select CType(tBase, ISHGPolyLine)).ToList
                If polylines?.Count > 0 Then
                    ' Remove the polylines whose extents are farther away than maxDist.
                    If maxDist <> Double.MaxValue Then

                        ' Prefilter, in which remove_ = True means keep. A candidate stays when
                        ' any corner of its extents box lies within maxDist of a corner of the
                        ' base box, or when the two boxes overlap. All other candidates are
                        ' dropped.
                        Dim rem_ As New List(Of ISHGPolyLine)

                        Dim basePoints As List(Of TORTERIOPoint) = baseElement.Extends().ToList
                        ' Turns the extents into a closed box: extents (0,0) and (10,5) become
                        ' (0,0), (10,0), (10,5), (0,5), (0,0).
                        basePoints.Insert(1, New TORTERIOPoint(basePoints(1).X, basePoints(0).Y))
                        basePoints.Add(New TORTERIOPoint(basePoints(0).X, basePoints(2).Y))
                        basePoints.Add(New TORTERIOPoint(basePoints(0).X, basePoints(0).Y))

                        For Each gl As ISHGPolyLine In polylines
                            Dim remove_ As Boolean = False
                            Dim glPoints As List(Of TORTERIOPoint) = gl.Extends().ToList
                            glPoints.Insert(1, New TORTERIOPoint(glPoints(1).X, glPoints(0).Y))
                            glPoints.Add(New TORTERIOPoint(glPoints(0).X, glPoints(2).Y))
                            glPoints.Add(New TORTERIOPoint(glPoints(0).X, glPoints(0).Y))

                            For Each pnt As TORTERIOPoint In glPoints
                                For Each bpnt As TORTERIOPoint In basePoints
                                    If GetDist2d(bpnt, pnt) <= maxDist Then
                                        remove_ = True
                                        Exit For
                                    End If
                                Next
                                If remove_ Then
                                    Exit For
                                End If
                            Next

                            If remove_ = False Then
                                remove_ = AreaOverLapArea(basePoints.ToArray, glPoints.ToArray)
                            End If

                            If Not remove_ Then
                                rem_.Add(gl)
                            End If
                        Next

                        For Each GhPolyLine As ISHGPolyLine In rem_
                            polylines.Remove(GhPolyLine)
                        Next

                    End If


                    ' Check if Points are near and if no other polyline lies between them.
                    For Each ghPolyLine As ISHGPolyLine In polylines
                        ' A candidate counts as a neighbor when some pair of vertices within
                        ' maxDist (any pair when unlimited) gives a segment that crosses no other
                        ' candidate polyline. Only other candidates can block; the base and other
                        ' object types cannot.
                        Dim add_ As Boolean = False
                        For Each bpnt As TORTERIOPoint In baseElement.Points
                            For Each gpnt As TORTERIOPoint In ghPolyLine.Points
                                If maxDist = Double.MaxValue OrElse GetDist2d(bpnt, gpnt) <= maxDist Then
                                    Dim DisableAdd As Boolean = False
                                    For Each gPolyLine As ISHGPolyLine In polylines
                                        If gPolyLine IsNot ghPolyLine Then
                                            If IntersectionWithArea(New TORTERIOPoint() {bpnt, gpnt}, gPolyLine.Points) IsNot Nothing Then
                                                DisableAdd = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                    If DisableAdd = False Then
                                        add_ = True
                                        Exit For
                                    End If
                                End If
                            Next
                            If add_ Then Exit For
                        Next
                        If add_ Then
                            tresults.Add(ghPolyLine)
                        End If

                    Next

                End If
            End If
            Return tresults
        End Function

#End Region

#Region "CommandHandling"

        Public Function ExcecuteCmd(ByVal Cmd As String) As Integer
            Return ExcecuteCmd(Cmd, Nothing)
        End Function

        ''' <summary>
        ''' Central command state machine: a new command replaces the running one, Commit finishes
        ''' it and Abort rolls it back, and subscribers hear of each step. Afterwards pCMDActiveText
        ''' holds the command just run, even Commit or Abort, unless a Copy or Move commit deferred
        ''' itself.
        ''' </summary>
        Public Function ExcecuteCmd(ByVal Cmd As String, ByVal Args() As Object) As Integer
            If Cmd Is Nothing Then Cmd = ""

            'Aktiven Zeichenbefehl mit abort beenden.
            If pCMDActive AndAlso Cmd <> DrawCommands.Abort And Cmd <> DrawCommands.Commit Then

                ' Starting a command while another runs reports the old one as aborted. This check
                ' compares case-sensitively, while the Select below compares in lower case.
                Dim cad As New CommandCommitAbortEventArgs(pCMDActiveText, Cmd, pCMDActiveObject, pCMDActiveArgs, True)
                NotifyCommandCommitAbortEventSuibscribers(cad)


                'Beim Polyline Abbruch wird das Objekt aus der GraphObject List entfernt und im Speicher freigemacht.
                If pCMDActiveObject IsNot Nothing AndAlso pCMDActiveText = DrawCommands.PolyLine Then
                    ' Only an unfinished PolyLine is removed and disposed here, with its Dispose
                    ' called late-bound by name.
                    pGraphObjects.Remove(pCMDActiveObject.Name)
                    CallByName(pCMDActiveObject, "dispose", CallType.Method)
                    pCMDActiveObject = Nothing

                End If

                pCMDActiveText = ""


            End If

            ' Set for every command; the Abort and Commit cases set it back to False.
            pCMDActive = True
            ' Commit and Abort never overwrite the last command, so after an Abort pCMDLast still
            ' names the command that was aborted.
            If Cmd <> DrawCommands.Commit And Cmd <> DrawCommands.Abort Then
                pCMDLast = Cmd
                pCMDLastArgs = Args
            End If

            Select Case Cmd.ToLower
                Case DrawCommands.Abort.ToLower
                    pCMDActive = False
                    Dim cad As New CommandCommitAbortEventArgs(pCMDActiveText, Cmd, pCMDActiveObject, pCMDActiveArgs, True)
                    NotifyCommandCommitAbortEventSuibscribers(cad)

                    ' Aborting a grip drag moves the grip back to where the drag started.
                    If pCMDActiveText IsNot Nothing AndAlso pCMDActiveText.ToLower() = DrawCommands.GripPointMove.ToLower() Then
                        If SelectedGripPoint IsNot Nothing Then
                            SelectedGripPoint.Move(SelectedGripPoint.MoveBasePoint)
                            SelectedGripPoint = Nothing
                        End If
                    End If

                    ' Rolls back a temporary object, such as a circle placed by the first click,
                    ' by calling CleanAbort and removing it from the list. A grip drag keeps its
                    ' base object, Copy is handled below, and after a Rotate (pCMDLast) the
                    ' existing group instance stays in place.
                    If pCMDActiveText IsNot Nothing AndAlso pCMDActiveText <> DrawCommands.Copy AndAlso pCMDActiveObject IsNot Nothing AndAlso pCMDLast <> DrawCommands.Rotate Then
                        If TypeOf (pCMDActiveObject) Is ISHGBase AndAlso pCMDActiveText <> DrawCommands.GripPointMove Then
                            CType(pCMDActiveObject, ISHGBase).CleanAbort()
                            pGraphObjects.Remove(CType(pCMDActiveObject, ISHGBase).Name)
                        End If
                        pCMDActiveObject = Nothing

                    End If


                    If pCMDActiveText IsNot Nothing AndAlso pCMDActiveText = DrawCommands.Move AndAlso pCMDActiveObject IsNot Nothing Then
                        For Each obj As ISHGBase In pCMDActiveObject
                            obj.MoveDelta(New TORTERIOPoint(0, 0))
                            obj.MoveEnd()
                        Next
                        pCMDActiveObject = Nothing

                    End If

                    ' Copy rollback: before the pick-up click nothing was created; after it, the
                    ' copies are removed from the list by name.
                    If pCMDActiveText = DrawCommands.Copy Then
                        Select Case pCMDTag
                            Case "BeginCopy"
                                pCMDActiveObject = Nothing

                            Case "InCopy"
                                For Each obj As ISHGBase In pCMDActiveObject
                                    RemoveGraphObject(obj.Name)
                                Next
                                pCMDActiveObject = Nothing

                        End Select
                        pCMDTag = Nothing

                    End If
                    pCMDActiveText = ""

                Case DrawCommands.Commit.ToLower
                    ' Commit stamps the change info and ends the command. An object of exactly
                    ' type ISHGPolyLine in drawing state is finished, except after a grip drag.
                    SetAEInfo()
                    pCMDActive = False
                    If pCMDLast <> DrawCommands.GripPointMove AndAlso pCMDActiveObject IsNot Nothing AndAlso pCMDActiveObject.GetType Is GetType(ISHGPolyLine) Then
                        CType(pCMDActiveObject, ISHGPolyLine).EndDraw()

                    End If

                    ' Delete removes the selected objects that are not read-only. The selection
                    ' and grips are cleared first, BeforeDelete is sent with the list while the
                    ' objects still exist, and then each object is removed by name and disposed.
                    If pCMDActiveText.ToLower = DrawCommands.Delete.ToLower AndAlso pSelectedObjects.Count > 0 Then
                        Dim tobjNames As New Specialized.StringCollection
                        Dim tobjects As New ArrayList
                        For Each tObj As ISHGBase In pSelectedObjects
                            If Not tObj.IsReadonly Then
                                tobjNames.Add(tObj.Name)
                                tobjects.Add(tObj)
                            End If
                        Next
                        DeselectObjects()
                        GripPoints.Clear()
                        Dim cad As New CommandCommitAbortEventArgs(DrawCommands.BeforeDelete, Cmd, tobjects, pCMDActiveArgs, False)
                        NotifyCommandCommitAbortEventSuibscribers(cad)
                        Dim tstringEnumm As Specialized.StringEnumerator = tobjNames.GetEnumerator
                        While tstringEnumm.MoveNext
                            Dim tstring As String = tstringEnumm.Current
                            Dim tgBase As ISHGBase = CType(pGraphObjects.Item(tstring), ISHGBase)

                            RemoveGraphObject(tstring)
                            If tgBase IsNot Nothing Then tgBase.Dispose()
                            tgBase = Nothing
                        End While
                        DeselectObjects()
                        GripPoints.Clear()
                    End If

                    ' Copy and Move commit in stages. With nothing picked up and no tag, the
                    ' Commit only confirms the selection: it sets BeginCopy or BeginMove and
                    ' leaves the command active (see the end of this function), so the next click
                    ' picks the objects up.
                    If pCMDActiveText.ToLower = DrawCommands.Copy.ToLower OrElse pCMDActiveText.ToLower = DrawCommands.Move.ToLower Then
                        If pCMDActiveObject Is Nothing Then
                            If (pCMDTag Is Nothing) OrElse pCMDTag.Length = 0 Then
                                pCMDDontCommit = True
                                pCMDTag = IIf(pCMDActiveText.ToLower = DrawCommands.Copy.ToLower, "BeginCopy", "BeginMove")


                            Else
                                pCMDDontCommit = False
                            End If

                        End If
                    End If


                    ' A real commit notifies subscribers with the active object, then clears all
                    ' command state.
                    If Not pCMDDontCommit Then
                        Dim cad As New CommandCommitAbortEventArgs(pCMDActiveText, Cmd, pCMDActiveObject, pCMDActiveArgs, False)
                        NotifyCommandCommitAbortEventSuibscribers(cad)
                        pCMDActiveText = ""
                        pCMDActiveArgs = Nothing
                        pCMDActiveObject = Nothing
                        pCMDTag = Nothing
                        pCMDTempObj = Nothing
                    End If

                Case DrawCommands.Rotate.ToLower
                    ' Rotate works only when exactly one group instance is selected, and a grip
                    ' whose Tag is an attribute rotates that attribute instead. The modal dialog's
                    ' value becomes the argument of the Commit. Cancel aborts, which keeps the
                    ' instance because pCMDLast is Rotate.
                    If SelectedObjects.Count = 1 AndAlso TypeOf (SelectedObjects(0)) Is ISHGGroupInstance Then
                        pRotateForm = New FRotateGraphObject
                        pRotateForm.Document = Me
                        pRotateForm.BoundControl = pBoundControl
                        Dim gripPoint As ISHGGripPoint
                        gripPoint = If(Args IsNot Nothing AndAlso Args.Length > 0 AndAlso TypeOf Args(0) Is ISHGGripPoint, Args(0), Nothing)

                        If gripPoint?.Tag IsNot Nothing AndAlso TypeOf gripPoint.Tag Is ISHGAttribute Then
                            pCMDActiveObject = gripPoint.Tag
                        Else
                            pCMDActiveObject = SelectedObjects(0)
                        End If

                        pCMDActiveText = Cmd
                        If pRotateForm.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                            pCMDActiveArgs = New Object() {pRotateForm.numRot.Value}
                            ExcecuteCmd(DrawCommands.Commit, New Object() {pRotateForm.numRot.Value})
                        Else
                            ExcecuteCmd(DrawCommands.Abort)
                        End If
                    End If

                Case Else
                    ' Any other command is announced to subscribers as started, with its
                    ' arguments; the mouse handlers then carry out the drawing.
                    Dim cad As New CommandCommitAbortEventArgs(pCMDActiveText, Cmd, pCMDActiveObject, Args, False)
                    NotifyCommandCommitAbortEventSuibscribers(cad)

            End Select

            ' A deferred Copy or Move commit keeps the active text, arguments and tag, and stays
            ' active. Otherwise the command just run becomes the active text and the tag is
            ' cleared.
            If Not pCMDDontCommit Then
                pCMDActiveText = Cmd
                pCMDActiveArgs = Args
                pCMDTag = Nothing
            Else
                pCMDActive = True
            End If
            pCMDDontCommit = False

        End Function

#End Region

#Region "Document Handling"


        Public Sub NewLayerManager()

            ' Replaces the layer manager with a new, empty one; the graph objects are left as they
            ' are.
            pLayerManager = New TORTERIOLayerManager


        End Sub

        ''' <summary>
        ''' The deserialization constructor does not call this; callers run it after loading to get
        ''' empty grip and selection lists.
        ''' </summary>
        Public Sub InitAfterDeserialize()
            ' After Deserialize Initialized the Temp Data
            pGripPoints = New TORTERIOHashArrayList
            pSelectedObjects = New TORTERIOHashArrayList()

        End Sub


#End Region

#End Region

#Region "Header Information"
        ''' <summary>
        ''' Sync info required by IObjectSyncInfo; the backing fields are not marked NonSerialized,
        ''' so they are saved with the document.
        ''' </summary>
        Public Property CreateDateTime() As String Implements IObjectSyncInfo.CreateDateTime
        Public Property CreateUser() As String Implements IObjectSyncInfo.CreateUser
        Public Property CreateComputer() As String Implements IObjectSyncInfo.CreateComputer

        Public Property AEDateTime() As String Implements IObjectSyncInfo.AEDateTime
        Public Property AEUser() As String Implements IObjectSyncInfo.AEUser
        Public Property AEComputer() As String Implements IObjectSyncInfo.AEComputer
        Public Property AEComment() As String Implements IObjectSyncInfo.AEComment

        ''' <summary>
        ''' Stamps the time, user and computer of the last change unless stamping is suspended. The
        ''' hh in the format is a 12-hour clock, so 2:05:09 PM gives 020509 in the time part.
        ''' </summary>
        Public Sub SetAEInfo() Implements IObjectSyncInfo.SetAEInfo
            If Not _AESuspended Then
                _AEDateTime = Format(Now, "yyyyMMddhhmmss")
                _AEUser = My.User.Name
                _AEComputer = My.Computer.Name
            End If

        End Sub

        ''' <summary>
        ''' Also stamps the change info, so a new document starts with creation and change info set
        ''' together.
        ''' </summary>
        Public Sub SetCreateInfo() Implements IObjectSyncInfo.SetCreateInfo
            _CreateDateTime = Format(Now, "yyyyMMddhhmmss")
            _CreateUser = My.User.Name
            _CreateComputer = My.Computer.Name
            SetAEInfo()

        End Sub
        Public Sub SetAEComment(Comment As String) Implements IObjectSyncInfo.SetAEComment
            _AEComment = Comment


        End Sub
        ''' <summary>
        ''' While True, SetAEInfo leaves the change info as it is, though every Add and Remove still
        ''' calls it.
        ''' </summary>
        Friend _AESuspended As Boolean = False
        Public Sub ResumeAE() Implements IObjectSyncInfo.ResumeAE
            _AESuspended = False
        End Sub
        Public Sub SuspendAE() Implements IObjectSyncInfo.SuspendAE
            _AESuspended = True
        End Sub

#End Region

#Region "New Methods"


        ''' <summary>
        ''' Stamps the creation info, sets ISHGBase's counter and reads the DrawText option from
        ''' PropertyService, with False as the default.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            SetCreateInfo()


            ISHGBase.SetCount(pGraphObjects.Count + 1)

            DrawText = PropertyService.Get("RKVView.Core.DrawText", False)

        End Sub

        ''' <summary>
        ''' Created by MouseMove when needed and disposed by its own tick.
        ''' </summary>
        <NonSerialized>
        Private WithEvents pToolTipTimer As System.Windows.Forms.Timer

        ''' <summary>
        ''' Fires once. If the cursor is still within 5 pixels on both axes of where it was when the
        ''' timer was armed, a tool tip is requested for the found object. The timer is then
        ''' disposed, and MouseMove creates a new one.
        ''' </summary>
        Private Sub ToolTipTimerEplapsed(sender As Object, e As EventArgs) Handles pToolTipTimer.Tick
            Dim p As New System.Drawing.Point
            If GetCursorPos(p) <> 0 Then
                Dim gp As Point = pToolTipTimer.Tag
                If System.Math.Abs(gp.X - p.X) < 5 AndAlso System.Math.Abs(gp.Y - p.Y) < 5 AndAlso Not pDropToolTipTimerEvent Then
                    NotifyToolTipRequestEventSubscribers(pFoundObject)

                    pDropToolTipTimerEvent = True
                End If
            End If
            pToolTipTimer.Enabled = False
            pToolTipTimer.Dispose()
            pToolTipTimer = Nothing
        End Sub

        ''' <summary>
        ''' Draw paints nothing after this call.
        ''' </summary>
        Public Sub ShutDown()
            pShuttingDown = True
        End Sub


#End Region

#Region "Serialize"

        ''' <summary>
        ''' Deserialisiert die Daten.
        ''' </summary>
        ''' <param name="info">Informationen.</param>
        ''' <param name="context">Streaming Context.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' Field initializers have already run, so any field not found in the stream keeps its
            ' initial value; for example, PrintMasstab stays 1:10.
            Dim t As Type = Me.GetType
            Dim fi() As Reflection.FieldInfo = t.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public)
            Dim alleValues As Boolean = True
            Dim Members As String = ""

            Try
                ' Streams written by GetObjectData carry a semicolon-separated list of member
                ' names. A missing or empty list triggers the field-by-field fallback.
                Members = info.GetString("pSerializedMembers")

                If Members Is Nothing OrElse Members.Length = 0 Then
                    alleValues = False
                End If
            Catch ex As Exception
                alleValues = False
            End Try

            If alleValues = False Then

                ' Fallback: every serializable instance field is looked up by name, and it is
                ' skipped without error when it is absent or of the wrong type. Fields that back
                ' Static locals, whose names contain $STATIC$, are left out.
                For i As Integer = 0 To fi.Length - 1
                    If Not fi(i).IsNotSerialized Then
                        If Not fi(i).Name.Contains("$STATIC$") Then
                            Try
                                Dim objektwert As Object = info.GetValue(fi(i).Name, fi(i).FieldType)
                                fi(i).SetValue(Me, objektwert)
                            Catch ex As Exception
                            End Try
                        End If

                    End If
                Next
            Else
                Try
                    ' The trailing semicolon is removed before splitting, so
                    ' pLayerManager;pGraphObjects; gives two names. Names without a matching field
                    ' are ignored. The first failing read stops the rest and is logged.
                    If Members.EndsWith(";") Then Members = Members.Substring(0, Members.Length - 1)

                    Dim memb() As String = Members.Split(";")
                    For Each tmem As String In memb
                        Dim tField As Reflection.FieldInfo
                        tField = t.GetField(tmem, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public)
                        If tField IsNot Nothing Then
                            Dim objektwert As Object = info.GetValue(tmem, tField.FieldType)
                            tField.SetValue(Me, objektwert)
                        End If
                    Next

                Catch ex As Exception
                    LogHandler.LogError(GetType(ISHGDocument), "Error while deserializing ISHGDocument Members", ex)

                End Try
            End If
            ' DrawText is read again from PropertyService, overriding whatever value the stream
            ' held.
            DrawText = PropertyService.Get("RKVView.Core.DrawText", False)
        End Sub

        ''' <summary>
        ''' Rebuilt on every GetObjectData call. It is not written as a regular field entry but once
        ''' at the end, under its own name.
        ''' </summary>
        Private pSerializedMembers As String = ""
        ''' <summary>
        ''' Serialisiert die Daten.
        ''' </summary>
        ''' <param name="info">Informationen.</param>
        ''' <param name="context">Context.</param>
        ''' <remarks></remarks>
        Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
            ' Writes every instance field that is not marked NonSerialized and does not back a
            ' Static local, and records each name in pSerializedMembers. That list is stored last,
            ' so the constructor reads back exactly these fields.
            Dim t As Type
            Dim fi() As Reflection.FieldInfo
            t = Me.GetType
            fi = t.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            pSerializedMembers = ""
            For i As Integer = 0 To fi.Length - 1
                If Not fi(i).IsNotSerialized AndAlso Not fi(i).Name.Contains("$STATIC$") Then


                    Dim langsaem As Boolean = True

                    Select Case fi(i).Name
                        Case "pGraphObjects"
                            ' The shared DontSaveGObj flag leaves the object list out of the
                            ' stream; on load, the list then keeps its initializer, an empty list.
                            If pDontSaveGObjs Then langsaem = False

                        Case "pLayerManager"

                        Case Else
                            If pLayer2Save IsNot Nothing AndAlso pLayer2Save.Length > 0 AndAlso fi(i).Name = "pGraphObjects" Then

                            Else
                                ' pSerializedMembers is skipped here because it is added
                                ' explicitly after the loop.
                                If fi(i).Name = "pSerializedMembers" Then langsaem = False
                            End If
                    End Select



                    If langsaem Then

                        Dim objektwert As Object = fi(i).GetValue(Me)


                        ' Values are written as they are, so each one must be serializable or the
                        ' save fails.
                        info.AddValue(fi(i).Name, objektwert)
                        pSerializedMembers &= fi(i).Name & ";"

                    End If
                End If
            Next
            info.AddValue("pSerializedMembers", pSerializedMembers)

        End Sub

        Public Sub OnDeserialization(ByVal sender As Object) _
          Implements System.Runtime.Serialization.IDeserializationCallback.OnDeserialization
        End Sub


        ''' <summary>
        ''' Alle GraphObjekte werden nicht gespeichert --> für Komp. Gebäude, das die GraphObjekte als Attribute gespeichert hat.
        ''' </summary>
        ''' <remarks></remarks>
        <NonSerialized()> Private Shared pDontSaveGObjs As Boolean = False


        ''' <summary>
        ''' Wenn True, wird der LayerManager intern nicht gespeichert. Dies wird als Fehler angesehen.
        ''' Daher wird in diesem Fall der LayerManager geschlossen dargestellt.
        ''' </summary>
        ''' <remarks></remarks>
        <NonSerialized()> Private Shared pDontSaveInnerLayermanager As Boolean = False


        ''' <summary>
        ''' Es wird nur der Layer gespeichert, der unter Layer2Save angegeben wird.
        ''' </summary>
        ''' <remarks></remarks>
        <NonSerialized()> Private Shared pLayer2Save As String = ""

        ''' <summary>
        ''' Es werden alle GraphObjekte nicht gespeichert.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Property DontSaveGObj As Boolean
            Get
                ' Shared by all documents: once the flag is set, every document saved afterwards
                ' leaves out its objects until the flag is cleared.
                Return pDontSaveGObjs
            End Get
            Set(ByVal value As Boolean)
                pDontSaveGObjs = value
            End Set
        End Property

        ''' <summary>
        ''' Es wird nur dieser Layer gespeichert. Alle anderen Layer bleiben unberührt.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Property Layer2Save As String
            Get
                Return pLayer2Save
            End Get
            Set(ByVal value As String)
                pLayer2Save = value
            End Set
        End Property

        ''' <summary>
        ''' Der LayerManager wird nicht gespeichert.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Property DontSaveInnerLayermanager As Boolean
            Get
                Return pDontSaveInnerLayermanager
            End Get
            Set(ByVal value As Boolean)
                pDontSaveInnerLayermanager = value
            End Set
        End Property

#End Region

    End Class

End Namespace
