' Abstract base for drawable objects that are themselves points. It carries the object's document
' link, layer membership, styling, CAD and external identifiers, and sync metadata; subclasses
' supply drawing, hit testing, selection, child handling and moves. Most identity setters call
' SetAEInfo, which stamps modification time, user and machine and forwards to the document unless
' stamping is suspended. Once a document is attached, the suspension flag is the document's.
' Serialization is reflection based: each runtime type's serializable fields are cached in one
' shared dictionary, which FillClassTypeInfos must create before m_TypeFieldInfo is read.
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.TORTERIOLayers
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects.TORTERIOGeometryGroups
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects.TORTERIOGeometryObjects
Imports System.Reflection
Imports System.Runtime.Serialization

Namespace TORTERIOGraphObjects
''' <summary>
''' Besides the graph contract, it implements IConvertible so that ToType can hand back the instance
''' itself; every other conversion yields a default value.
''' </summary>
<Serializable()> _
Public MustInherit Class ISHGBase
    Inherits TORTERIOPoint
    Implements System.IDisposable
    Implements IObjectSyncInfo, IKeyValue, IConvertible


#Region "Variables"


    ''' <summary>
    ''' Only the LayerName setter reads this, to detect a change; while it is Nothing, every
    ''' assignment there counts as a change.
    ''' </summary>
    <NonSerialized()> _
    Protected pLayer As TORTERIOLayer
    ''' <summary>
    ''' The persisted link to the layer; layer objects are not serialized, so Layer finds them again
    ''' by this name.
    ''' </summary>
    Protected pLayerName As String
    ''' <summary>
    ''' The last layer Layer resolved; it is reused only while its Name still equals pLayerName, so
    ''' changing the name makes the next read look it up again.
    ''' </summary>
    <NonSerialized()> _
    Protected pLayerCache As TORTERIOLayer = Nothing
    ''' <summary>
    ''' Filled only when Layer does a lookup and cleared by ResetCache; LayerManager prefers it over
    ''' the document's manager.
    ''' </summary>
    <NonSerialized()> _
    Protected pLayerManagerCache As TORTERIOLayerManager = Nothing
    ''' <summary>
    ''' Not serialized, so it is Nothing after deserialization until Document is assigned; layer
    ''' lookup, sync forwarding and screen transforms all check it first.
    ''' </summary>
    <NonSerialized()> _
    Protected Friend pDocument As ISHGDocument
    <NonSerialized()> _
    Protected pIsGeomGroupSubElement As Boolean
    Protected pName As String
    Protected pAttachedObjects As Object
    <NonSerialized()> _
    Protected pSelected As Boolean
    ''' <summary>
    ''' Together with pScreenPoint, this lets an object stay at a screen position: FixedScreen
    ''' stores the screen coordinates here and converts them back when released.
    ''' </summary>
    Protected pFixedScreen As Boolean
    Protected pScreenPoint As TORTERIOPoint
    Protected pMoveDelta As TORTERIOPoint
    ''' <summary>
    ''' Not serialized; the Color getter reads pColorInt, so the persisted integer is the color that
    ''' counts.
    ''' </summary>
    <NonSerialized()> _
    Protected pColor As System.Drawing.Color = Nothing
    Protected pColorInt As Int32
    Protected pAlpha As Int16 = -1
    Protected pLineWidth As Single = 1.0F
    Protected pLineWidthCAD As Single = 1.0F
    Protected pIsReadonly As Boolean = False
    <NonSerialized()> _
    Protected pParent As ISHGBase
    <NonSerialized()> _
    Protected pChilds As TORTERIOHashArrayList
    <NonSerialized()> _
    Protected pAnnotations As TORTERIOHashArrayList

    Protected pRKVId As String
    Protected pHID As String
    Protected pAcadHandle As String
    Protected pAcadBlockHandle As String
    Protected pUseAcadInstColor As Boolean
    Protected pLayerPlotable As Boolean = True
    Protected pConfigID As String
    Protected pGewerkID As String
    Protected pAcadLayer As String
    Protected pBlockName As String

    ''' <summary>
    ''' ARGB value kept as decimal text; AcadElementColor parses it with CInt.
    ''' </summary>
    Protected pAcadElementColorInt As String
    Protected pAcadXRefPath As String
    <NonSerialized()> _
    Protected pMarkupElementId As String
    <NonSerialized()> _
    Protected pUpdateProcedure As Object

    ''' <summary>
    ''' Shared by all subclasses; only the naming constructor increments it, and SetCount can
    ''' overwrite it.
    ''' </summary>
    Private Shared pCount As Long
    Private Shared pBoundsOffset As Integer = 3
    Protected pMatrix As Matrix3
    <NonSerialized()> _
    Public Shared SerializedGObjs As Hashtable = New Hashtable

    ''' <summary>
    ''' The suspension flag used only while no document is attached; see _AESuspended.
    ''' </summary>
    <NonSerialized()> _
    Protected pAESuspended As Boolean = False
    ''' <summary>
    ''' Shared across every subclass and keyed by runtime type, so each type's fields are reflected
    ''' once; created lazily by FillClassTypeInfos.
    ''' </summary>
    <NonSerialized()> _
    Protected Shared m_TypeFieldInfoDict As Dictionary(Of System.Type, Dictionary(Of String, FieldInfo))

#End Region
#Region "Properties"

    <System.ComponentModel.Browsable(False)> _
    Public MustOverride ReadOnly Property GraphObjectType() As GraphObjectType

    Public Shared Property DotSaveGDoc As Boolean = False
    ''' <summary>
    ''' When True, GetObjectDataInternal leaves the field pAttachedObjects out of the stream for
    ''' every object.
    ''' </summary>
    Public Shared Property DontSaveGraphNode As Boolean = False

    ''' <summary>
    ''' The sync methods below write the compiler-generated backing fields (_CreateDateTime and so
    ''' on) directly. These are ordinary instance fields without NonSerialized, so GetClassTypeInfos
    ''' treats them like any other field.
    ''' </summary>
    Public Property CreateDateTime As String Implements IObjectSyncInfo.CreateDateTime
    Public Property CreateUser As String Implements IObjectSyncInfo.CreateUser
    Public Property CreateComputer As String Implements IObjectSyncInfo.CreateComputer
    Public Property AEDateTime As String Implements IObjectSyncInfo.AEDateTime
    Public Property AEUser As String Implements IObjectSyncInfo.AEUser
    Public Property AEComputer As String Implements IObjectSyncInfo.AEComputer
    Public Property AEComment As String Implements IObjectSyncInfo.AEComment

    ''' <summary>
    ''' Without a document, the object's own flag is used. With a document, reads and writes go to
    ''' the document's flag, so suspending through one object affects every stamp forwarded to that
    ''' document.
    ''' </summary>
    Friend Property _AESuspended() As Boolean
        Get
            If pDocument Is Nothing Then
                Return pAESuspended
            Else
                Return Document._AESuspended
            End If
        End Get
        Set(ByVal value As Boolean)
            If pDocument Is Nothing Then
                pAESuspended = value
                Return
            End If
            Document._AESuspended = value
        End Set
    End Property

    <System.ComponentModel.DisplayName("Fixiert am Bildschirm")> _
    <System.ComponentModel.Category("Objektinfo")> _
    <System.ComponentModel.TypeConverter(GetType(TORTERIO.TypeConverters.BooleanConverter))> _
    Public Overridable Property FixedScreen() As Boolean
        Get
            Return pFixedScreen
        End Get
        Set(ByVal value As Boolean)
            If value Then
                If pDocument IsNot Nothing Then
                    pScreenPoint = TORTERIOPoint.FromPointF(pDocument.TransformPoint(TORTERIOPoint.FromPointF(MyBase.ToPointF())))
                End If
            ElseIf pScreenPoint IsNot Nothing Then
                Dim cadPoint As TORTERIOPoint = pDocument.TransformPointCAD(pScreenPoint.ToPointF())
                X = cadPoint.X
                Y = cadPoint.Y
                Z = cadPoint.Z
            End If
            pFixedScreen = value
            DeselectMe()
        End Set
    End Property

    ''' <summary>
    ''' Sets the flag alone: no screen point is captured, pScreenPoint keeps its old value, and the
    ''' object stays selected.
    ''' </summary>
    Public Sub SetFixedScreenWithoutCoordTransform()
        pFixedScreen = True
    End Sub

    <System.ComponentModel.Browsable(False)> _
    Public Property IsReadonly() As Boolean
        Get
            Return pIsReadonly
        End Get
        Set(ByVal value As Boolean)
            pIsReadonly = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property Layer() As TORTERIOLayer
        Get
            If pLayerCache IsNot Nothing AndAlso pLayerCache.Name = pLayerName Then
                Return pLayerCache
            ElseIf pLayerName IsNot Nothing AndAlso pDocument IsNot Nothing AndAlso pDocument.LayerManager IsNot Nothing AndAlso pDocument.LayerManager.AllLayers IsNot Nothing Then
                pLayerManagerCache = pDocument.LayerManager
                pLayerCache = CType(pDocument.LayerManager.AllLayers(pLayerName), TORTERIOLayer)
                Return pLayerCache
            Else
                Return Nothing
            End If
        End Get
    End Property

    <System.ComponentModel.Browsable(False)> _
    Protected ReadOnly Property LayerManager() As TORTERIOLayerManager
        Get
            If pLayerManagerCache IsNot Nothing Then
                Return pLayerManagerCache
            ElseIf pDocument IsNot Nothing Then
                Return pDocument.LayerManager
            Else
                Return Nothing
            End If
        End Get
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Overridable Property Document() As ISHGDocument
        Get
            Return pDocument
        End Get
        Set(ByVal value As ISHGDocument)
            pDocument = value
        End Set
    End Property

    Protected Friend Property IsGeomGroupSubElement() As Boolean
        Get
            Return pIsGeomGroupSubElement
        End Get
        Set(ByVal value As Boolean)
            pIsGeomGroupSubElement = value
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True)> _
    <System.ComponentModel.DisplayName("RKV ID")> _
    <System.ComponentModel.Category("RKV Informationen")> _
    Public Property RKVId() As String
        Get
            ' A Nothing value is normalized and stored as an empty string on the first read, so
            ' callers never receive Nothing here.
            If pRKVId Is Nothing Then
                pRKVId = ""
            End If
            Return pRKVId
        End Get
        Set(ByVal value As String)
            pRKVId = value
            SetAEInfo()
        End Set
    End Property

    <System.ComponentModel.DisplayName("Hierachischer Schlüssel")> _
    <System.ComponentModel.Category("RKV Informationen")> _
    Public Property HID() As String
        Get
            Return pHID
        End Get
        Set(ByVal value As String)
            pHID = value
            SetAEInfo()
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True)> _
    <System.ComponentModel.DisplayName("ACAD Handle")> _
    <System.ComponentModel.Category("ACAD Informationen")> _
    Public Property AcadHandle() As String
        Get
            Return pAcadHandle
        End Get
        Set(ByVal value As String)
            pAcadHandle = value
            SetAEInfo()
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True)> _
    <System.ComponentModel.DisplayName("ACAD Blockhandle")> _
    <System.ComponentModel.Category("ACAD Informationen")> _
    Public Property AcadBlockHandle() As String
        Get
            Return pAcadBlockHandle
        End Get
        Set(ByVal value As String)
            pAcadBlockHandle = value
            SetAEInfo()
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True)> _
    <System.ComponentModel.DisplayName("ACAD Layer")> _
    <System.ComponentModel.Category("ACAD Informationen")> _
    Public Property AcadLayer() As String
        Get
            Return pAcadLayer
        End Get
        Set(ByVal value As String)
            pAcadLayer = value
            SetAEInfo()
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True)> _
    <System.ComponentModel.DisplayName("ACAD Element Farbe")> _
    <System.ComponentModel.Category("ACAD Informationen")> _
    Public ReadOnly Property AcadElementColor() As System.Drawing.Color
        Get
            If pAcadElementColorInt <> String.Empty Then
                Return System.Drawing.Color.FromArgb(CInt(pAcadElementColorInt))
            Else
                Return System.Drawing.Color.Empty
            End If
        End Get
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Property AcadElementColorInt() As String
        Get
            Return pAcadElementColorInt
        End Get
        Set(ByVal value As String)
            pAcadElementColorInt = value
            SetAEInfo()
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True)> _
    <System.ComponentModel.DisplayName("ACAD XRef Pfad")> _
    <System.ComponentModel.Category("ACAD XRef Informationen")> _
    Public Property AcadXRefPath() As String
        Get
            Return pAcadXRefPath
        End Get
        Set(ByVal value As String)
            pAcadXRefPath = value
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True)> _
    <System.ComponentModel.DisplayName("ACAD XRef Element")> _
    <System.ComponentModel.Category("ACAD XRef Informationen")> _
    Public ReadOnly Property IsXRefElement() As Boolean
        Get
            Return pAcadXRefPath <> String.Empty
        End Get
    End Property

    <System.ComponentModel.ReadOnly(True)> _
    <System.ComponentModel.DisplayName("ACAD XRef Zeichnungsname")> _
    <System.ComponentModel.Category("ACAD XRef Informationen")> _
    Public ReadOnly Property AcadXRefDrawingName() As String
        Get
            If IsXRefElement Then
                Return System.IO.Path.GetFileNameWithoutExtension(pAcadXRefPath)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public Property MarkupElementId() As String
        Get
            Return pMarkupElementId
        End Get
        Set(ByVal value As String)
            pMarkupElementId = value
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True)> _
    <System.ComponentModel.DisplayName("Config ID")> _
    <System.ComponentModel.Category("RKV Informationen")> _
    Public Property ConfigId() As Integer
        Get
            Return CInt(pConfigID)
        End Get
        Set(ByVal value As Integer)
            pConfigID = CStr(value)
            SetAEInfo()
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True)> _
    <System.ComponentModel.DisplayName("Gewerk ID")> _
    <System.ComponentModel.Category("RKV Informationen")> _
    Public Property GewerkID() As Integer
        Get
            Return CInt(pGewerkID)
        End Get
        Set(ByVal value As Integer)
            pGewerkID = CStr(value)
            SetAEInfo()
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True)> _
    <System.ComponentModel.DisplayName("Blockname")> _
    <System.ComponentModel.Category("ACAD Informationen")> _
    Public Property BlockName() As String
        Get
            Return pBlockName
        End Get
        Set(ByVal value As String)
            pBlockName = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Property UpdateProcedure() As Object
        Get
            Return pUpdateProcedure
        End Get
        Set(ByVal value As Object)
            pUpdateProcedure = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Property AttachedObjects() As Object
        Get
            Return pAttachedObjects
        End Get
        Set(ByVal value As Object)
            SetAEInfo()
            pAttachedObjects = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Property Parent() As ISHGBase
        Get
            Return pParent
        End Get
        Set(ByVal value As ISHGBase)
            If pParent IsNot Nothing Then
                pParent.RemoveChild(Me)
            End If
            If value IsNot Nothing Then
                pParent = value
                pParent.AddChild(Me)
                SetAEInfo()
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Property Annotations() As TORTERIOHashArrayList
        Get
            Return pAnnotations
        End Get
        Set(ByVal value As TORTERIOHashArrayList)
            SetAEInfo()
            pAnnotations = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property Selected() As Boolean
        Get
            Return pSelected
        End Get
    End Property

    <System.ComponentModel.DisplayName("Elementname")> _
    <System.ComponentModel.Category("Objektinfo")> _
    Public Property Name() As String
        Get
            Return pName
        End Get
        Set(ByVal value As String)
            pName = value
        End Set
    End Property

    <System.ComponentModel.DisplayName("Ebene")> _
    <System.ComponentModel.Category("Objektinfo")> _
    Public Property LayerName() As String
        Get
            If Layer IsNot Nothing Then
                Return Layer.Name
            Else
                Return pLayerName
            End If
        End Get
        Set(ByVal value As String)
            ' With a document, the object is moved between the layers' object lists. Removal from
            ' the old layer happens only when both the old name and the new value are non-Nothing,
            ' and a new name is added only if the layer exists in AllLayers. A Nothing value with
            ' a document leaves both membership and pLayerName unchanged. Without a document, only
            ' the name is recorded.
            Dim changed As Boolean = False
            If pLayer IsNot Nothing AndAlso value <> pLayer.Name Then
                changed = True
            ElseIf pLayer Is Nothing Then
                changed = True
            End If
            If pDocument IsNot Nothing AndAlso changed Then
                Dim oldLayer As TORTERIOLayer
                If pLayerName IsNot Nothing AndAlso value IsNot Nothing Then
                    oldLayer = CType(pDocument.LayerManager.AllLayers(pLayerName), TORTERIOLayer)
                    If oldLayer IsNot Nothing Then
                        oldLayer.RemoveGraphObj(Me)
                    End If
                End If
                If value IsNot Nothing Then
                    Dim newLayer As TORTERIOLayer = CType(pDocument.LayerManager.AllLayers(value), TORTERIOLayer)
                    If newLayer IsNot Nothing Then
                        newLayer.AddGraphObj(Me)
                    End If
                    pLayerName = value
                End If
            ElseIf changed Then
                pLayerName = value
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Property Alpha() As Short
        Get
            Return pAlpha
        End Get
        Set(ByVal value As Short)
            pAlpha = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Property Color() As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromArgb(pColorInt)
        End Get
        Set(ByVal value As System.Drawing.Color)
            pColor = value
            pColorInt = value.ToArgb()
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Property ColorInt() As Integer
        Get
            Return pColorInt
        End Get
        Set(ByVal value As Integer)
            pColorInt = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Property LineWidth() As Single
        Get
            Return pLineWidth
        End Get
        Set(ByVal value As Single)
            pLineWidth = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Property LineWidthCAD() As Single
        Get
            Return pLineWidthCAD
        End Get
        Set(ByVal value As Single)
            pLineWidthCAD = value
        End Set
    End Property

    <System.ComponentModel.DisplayName("Matrix")> _
    <System.ComponentModel.Category("")> _
    Public Overridable Property Matrix() As Matrix3
        Get
            Return pMatrix
        End Get
        Set(ByVal value As Matrix3)
            pMatrix = value
        End Set
    End Property

    <System.ComponentModel.DisplayName("Farbe von Block übernehmen")> _
    <System.ComponentModel.Category("RKV Informationen")> _
    Public Property UseAcadInstColor() As Boolean
        Get
            Return pUseAcadInstColor
        End Get
        Set(ByVal value As Boolean)
            pUseAcadInstColor = value
            SetAEInfo()
        End Set
    End Property

    <System.ComponentModel.DisplayName("Layer druckbar")> _
    <System.ComponentModel.Category("RKV Informationen")> _
    Public Property LayerPlotable() As Boolean
        Get
            Return pLayerPlotable
        End Get
        Set(ByVal value As Boolean)
            pLayerPlotable = value
            SetAEInfo()
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Overridable ReadOnly Property ShowGripPoints() As Object
        Get
            Dim isLocked As Boolean = IsReadonly Or (Layer Is Nothing OrElse Layer.Locked)
            Dim editMode As Boolean = Document IsNot Nothing AndAlso Document.GraphEditmode
            Dim editDisabled As Boolean = Document IsNot Nothing AndAlso Document.GraphEditmodeDisabled
            Return editMode And Not isLocked And Not editDisabled
        End Get
    End Property

#End Region

#Region "Methoden"


#Region "Drawing Functions"

    Public MustOverride Sub Draw(ByVal g As System.Drawing.Graphics)
    Public MustOverride Function PointOnObject(ByVal Point As TORTERIOGeometrics.TORTERIOPoint) As Integer
    Public MustOverride Function PointInObject(ByVal Point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
    Public MustOverride Function AreaIntersects(ByVal area() As TORTERIOPoint) As Boolean
    Public MustOverride Function GetBounds() As System.Drawing.RectangleF
#End Region


#Region "Sel & Desel"

    Public MustOverride Sub SelectMe(Optional ByVal MultiSelect As Boolean = False)
    Public MustOverride Sub DeselectMe()

#End Region

    Public MustOverride Sub AddChild(ByVal Child As ISHGBase)
    Public MustOverride Sub RemoveChild(ByVal Child As ISHGBase)
    Public MustOverride Sub UpdateChilds()

    Public MustOverride Sub MoveDelta(ByVal Point As TORTERIOGeometrics.TORTERIOPoint)
    Public MustOverride Sub MoveEnd()
    Public MustOverride Sub RotateDelta(ByVal degree As Double)
    Public MustOverride Sub RotateEnd(ByVal abort As Boolean)

    Public MustOverride Function Copy() As Object

#End Region


#Region "New"


    ''' <summary>
    ''' Name must not be Nothing because its Length is read. An empty name becomes GObjName plus "_"
    ''' plus a new GUID. Create and modification info are stamped before any document is attached,
    ''' so the stamp stays on the object itself.
    ''' </summary>
    Sub New(ByVal Name As String, ByVal GObjName As String)
        SetCreateInfo()
        If Name.Length = 0 Then
            pName = GObjName & "_" & Guid.NewGuid.ToString
        Else
            pName = Name
        End If
        pCount += 1
    End Sub

    ''' <summary>
    ''' Leaves the name, sync info and shared counter untouched.
    ''' </summary>
    Sub New()
    End Sub
    ''' <summary>
    ''' Empty hook that subclasses may override; nothing here calls it.
    ''' </summary>
    Public Overridable Sub CleanAbort()
    End Sub

#End Region

#Region "Functions"

    ''' <summary>
    ''' The name is the key, which is why CopyName checks it against the document's GraphObjects
    ''' keys.
    ''' </summary>
    Public Function GetKey() As Object Implements IKeyValue.GetKey
        Return pName
    End Function

    ''' <summary>
    ''' After this, the next Layer read looks up again, and LayerManager falls back to the
    ''' document's manager until then.
    ''' </summary>
    Public Sub ResetCache()
        pLayerCache = Nothing
        pLayerManagerCache = Nothing
    End Sub

    ''' <summary>
    ''' With no matrix or an identity matrix, the same array instance is returned untransformed.
    ''' </summary>
    Protected Overridable Function ApplyMatrix(points() As TORTERIOPoint) As TORTERIOPoint()
        Return If(Matrix IsNot Nothing AndAlso Not Matrix.IsIdentity, Matrix.ConvertPoints(points), points)
    End Function

    ''' <summary>
    ''' Recurses until the name is not a key in the document's GraphObjects; without a document, the
    ''' name comes back unchanged. Example: "Obj" taken gives "Obj_Kopie" (count 1); if that is
    ''' taken, "Obj_Kopie_1" (count 2); if taken, the last "_" suffix is cut and "_2" added, giving
    ''' "Obj_Kopie_2", and so on.
    ''' </summary>
    Protected Friend Function CopyName(ByVal name As String, Optional ByVal count As Integer = 0) As String
        Dim tString As String = name
        Dim icount As Integer
        If Not Document Is Nothing AndAlso Document.GraphObjects.ContainsKey(name) Then
            If count = 0 Then
                tString = tString & "_Kopie"
            Else
                If count > 1 Then
                    tString = tString.Substring(0, tString.LastIndexOf("_"))
                End If
                tString = tString & "_" & count
            End If
            icount = count + 1
            tString = CopyName(tString, icount)
        End If

        CopyName = tString
    End Function

    ''' <summary>
    ''' Copies shared base state onto a freshly built copy. Document is assigned before LayerName,
    ''' so the LayerName setter registers the copy on its layer. Assigning Parent adds the copy as a
    ''' child of the same parent, and Annotations is the same list reference, not a copy. Attached
    ''' objects are the only deep copy here.
    ''' </summary>
    Protected Sub CopyBase(ByRef element As ISHGBase)
        If Not element Is Nothing Then
            element.FixedScreen = FixedScreen
            element.IsReadonly = IsReadonly
            element.Document = Document
            element.IsGeomGroupSubElement = IsGeomGroupSubElement
            element.RKVId = RKVId
            element.HID = HID
            element.AcadHandle = AcadHandle
            element.AcadBlockHandle = AcadBlockHandle
            element.AcadLayer = AcadLayer
            element.pAcadElementColorInt = pAcadElementColorInt
            element.AcadElementColorInt = AcadElementColorInt
            element.AcadXRefPath = AcadXRefPath
            element.ConfigId = ConfigId
            element.GewerkID = GewerkID
            element.BlockName = BlockName
            element.UpdateProcedure = UpdateProcedure
            If Not pAttachedObjects Is Nothing Then
                element.AttachedObjects = DirectCast(pAttachedObjects, ICopyAble).Copy
            End If
            element.Parent = Parent
            element.Annotations = Annotations
            ' A copy created without a name gets the runtime type name plus a new GUID, which
            ' keeps keys unique.
            If element.Name = String.Empty Then
                element.Name = Me.GetType.Name.ToString & "_" & Guid.NewGuid.ToString
            End If
            element.LayerName = LayerName
            element.Alpha = Alpha

            element.Color = Color
            element.ColorInt = ColorInt
            element.LineWidth = LineWidth
            element.LineWidthCAD = LineWidthCAD
            element.Matrix = Matrix
            element.UseAcadInstColor = UseAcadInstColor
        End If
    End Sub

#End Region


#Region "Informations"
    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property ObjCount() As Long
        Get
            Return pCount
        End Get
    End Property
    <System.ComponentModel.Browsable(False)> _
   Public Shared ReadOnly Property Count() As Long
        Get
            Return pCount
        End Get
    End Property


    ''' <summary>
    ''' Overwrites the shared counter for all subclasses, for example to restore a running total.
    ''' </summary>
    Public Shared Sub SetCount(ByVal Number As Long)
        pCount = Number
    End Sub

#End Region

#Region "Sync Info"

    ''' <summary>
    ''' When not suspended, it writes a 14-digit local timestamp in yyyyMMddHHmmss format, the
    ''' current user and the machine name, then lets the attached document stamp itself too. It is
    ''' called from most identity setters and from CopyBase through them.
    ''' </summary>
    Public Sub SetAEInfo() Implements IObjectSyncInfo.SetAEInfo
        If Not _AESuspended Then
            _AEDateTime = Format(Now, "yyyyMMddHHmmss")
            _AEUser = My.User.Name
            _AEComputer = My.Computer.Name
            If Document IsNot Nothing Then
                Document.SetAEInfo()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Always overwrites the creation fields, then also stamps modification info, which suspension
    ''' can suppress.
    ''' </summary>
    Public Sub SetCreateInfo() Implements IObjectSyncInfo.SetCreateInfo
        _CreateDateTime = Format(Now, "yyyyMMddHHmmss")
        _CreateUser = My.User.Name
        _CreateComputer = My.Computer.Name
        SetAEInfo()
    End Sub

    ''' <summary>
    ''' Not affected by suspension; the comment is stored as given.
    ''' </summary>
    Public Sub SetAEComment(ByVal Comment As String) Implements IObjectSyncInfo.SetAEComment
        _AEComment = Comment
    End Sub

    ''' <summary>
    ''' Goes through _AESuspended, so with a document attached this resumes stamping for the whole
    ''' document; SuspendAE mirrors this.
    ''' </summary>
    Public Sub ResumeAE() Implements IObjectSyncInfo.ResumeAE
        _AESuspended = False
    End Sub

    Public Sub SuspendAE() Implements IObjectSyncInfo.SuspendAE
        _AESuspended = True
    End Sub

#End Region

#Region "IConvertible"

    ''' <summary>
    ''' Every conversion in this region returns the default value of its result type (Nothing here
    ''' gives TypeCode.Empty, 0 or False), and ToString returns an empty string. Only ToType returns
    ''' something meaningful.
    ''' </summary>
    Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
        Return Nothing
    End Function

    Public Function ToBoolean(ByVal provider As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
        Return Nothing
    End Function

    Public Function ToByte(ByVal provider As IFormatProvider) As Byte Implements IConvertible.ToByte
        Return Nothing
    End Function

    Public Function ToChar(ByVal provider As IFormatProvider) As Char Implements IConvertible.ToChar
        Return Nothing
    End Function

    Public Function ToDateTime(ByVal provider As IFormatProvider) As DateTime Implements IConvertible.ToDateTime
        Return Nothing
    End Function

    Public Function ToDecimal(ByVal provider As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
        Return Nothing
    End Function

    Public Function ToDouble(ByVal provider As IFormatProvider) As Double Implements IConvertible.ToDouble
        Return Nothing
    End Function

    Public Function ToInt16(ByVal provider As IFormatProvider) As Short Implements IConvertible.ToInt16
        Return Nothing
    End Function

    Public Function ToInt32(ByVal provider As IFormatProvider) As Integer Implements IConvertible.ToInt32
        Return Nothing
    End Function

    Public Function ToInt64(ByVal provider As IFormatProvider) As Long Implements IConvertible.ToInt64
        Return Nothing
    End Function

    Private Function ToSByte(ByVal provider As IFormatProvider) As SByte Implements IConvertible.ToSByte
        Return Nothing
    End Function

    Public Function ToSingle(ByVal provider As IFormatProvider) As Single Implements IConvertible.ToSingle
        Return Nothing
    End Function

    Public Overloads Function ToString(ByVal provider As IFormatProvider) As String Implements IConvertible.ToString
        Return ""
    End Function

    Public Function ToType(ByVal conversionType As System.Type, ByVal provider As IFormatProvider) As Object Implements IConvertible.ToType
        ' Matches by simple type name only, checking the runtime type and its direct base type;
        ' namespaces are ignored. Example: a subclass derived directly from ISHGBase answers a
        ' request for ISHGBase with itself, but a deeper subclass does not.
        If Me.GetType.Name = conversionType.Name OrElse Me.GetType.BaseType.Name = conversionType.Name Then
            Return Me
        Else
            Return Nothing
        End If
    End Function

    Private Function ToUInt16(ByVal provider As IFormatProvider) As UShort Implements IConvertible.ToUInt16
        Return Nothing
    End Function

    Private Function ToUInt32(ByVal provider As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
        Return Nothing
    End Function

    Private Function ToUInt64(ByVal provider As IFormatProvider) As ULong Implements IConvertible.ToUInt64
        Return Nothing
    End Function

#End Region

#Region "Serialization"

    Protected ReadOnly Property m_TypeFieldInfo() As Dictionary(Of String, FieldInfo)
        Get
            Dim objType As System.Type = Me.GetType
            If Not m_TypeFieldInfoDict.ContainsKey(objType) Then
                m_TypeFieldInfoDict.Add(objType, Me.GetClassTypeInfos())
            End If
            Return m_TypeFieldInfoDict(objType)
        End Get
    End Property

    Protected Overridable Sub GetObjectDataInternal(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Passing a typed Nothing selects the overload without a custom writer, so each field is
        ' written with AddValue.
        GetObjectDataInternal(info, context, CType(Nothing, CustomGetObjectDataInternal))
    End Sub

    ''' <summary>
    ''' Writes each cached field under its own name. A supplied delegate takes over writing for
    ''' every field, and the DontSaveGraphNode filter still applies first.
    ''' </summary>
    Protected Overridable Sub GetObjectDataInternal(ByVal info As SerializationInfo, ByVal context As StreamingContext, ByVal customAddDelegate As CustomGetObjectDataInternal)
        FillClassTypeInfos()
        For Each fi As FieldInfo In m_TypeFieldInfo.Values
            Dim save As Boolean = True
            If DontSaveGraphNode AndAlso fi.Name = "pAttachedObjects" Then
                save = False
            End If
            If save Then
                If customAddDelegate Is Nothing Then
                    info.AddValue(fi.Name, fi.GetValue(Me))
                Else
                    customAddDelegate.Invoke(fi, info, context)
                End If
            End If
        Next
    End Sub

    Protected Overridable Sub SetObjectDataInternal(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' The typed Nothing selects the default reading path, in which every matching entry is
        ' assigned by reflection.
        SetObjectDataInternal(info, context, CType(Nothing, CustomSetObjectDataInternal))
    End Sub

    ''' <summary>
    ''' Stream entries whose names match no current field are skipped, so removed fields do not
    ''' break loading. When the stored type's simple name equals the field type's, the value is
    ''' assigned directly; otherwise info.GetValue converts it to the field type first.
    ''' </summary>
    Protected Overridable Sub SetObjectDataInternal(ByVal info As SerializationInfo, ByVal context As StreamingContext, ByVal customAddDelegate As CustomSetObjectDataInternal)
        FillClassTypeInfos()
        Dim entries As SerializationInfoEnumerator = info.GetEnumerator()
        While entries.MoveNext()
            Dim entry As SerializationEntry = entries.Current
            If m_TypeFieldInfo.ContainsKey(entry.Name) Then
                Dim fi As FieldInfo = m_TypeFieldInfo(entry.Name)
                If customAddDelegate Is Nothing Then
                    If entry.ObjectType.Name = fi.FieldType.Name Then
                        fi.SetValue(Me, entry.Value)
                    Else
                        Dim value As Object = info.GetValue(entry.Name, fi.FieldType)
                        fi.SetValue(Me, value)
                    End If
                Else
                    customAddDelegate.Invoke(fi, info, entry, context)
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' Creates the shared dictionary on first use and adds the runtime type's field table once;
    ''' later calls for the same type do nothing.
    ''' </summary>
    Protected Overridable Sub FillClassTypeInfos()
        If m_TypeFieldInfoDict Is Nothing Then
            m_TypeFieldInfoDict = New Dictionary(Of System.Type, Dictionary(Of String, FieldInfo))
        End If
        Dim objType As System.Type = Me.GetType
        If Not m_TypeFieldInfoDict.ContainsKey(objType) Then
            m_TypeFieldInfoDict.Add(objType, Me.GetClassTypeInfos())
        End If
    End Sub

    ''' <summary>
    ''' Overridable so a subclass can choose its own field set, which then becomes the cached table
    ''' for its type.
    ''' </summary>
    Public Overridable Function GetClassTypeInfos() As Dictionary(Of String, FieldInfo)
        Return GetClassTypeInfos(Me.GetType)
    End Function

    Public Shared Function GetClassTypeInfos(ByVal type As System.Type) As Dictionary(Of String, FieldInfo)
        ' Type.GetFields on a type returns its own instance fields and inherited non-private ones;
        ' private fields declared on base classes are not included. Static fields and fields
        ' marked NonSerialized are then filtered out.
        Dim fields() As FieldInfo = type.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        Dim result As New Dictionary(Of String, FieldInfo)
        For i As Integer = 0 To fields.Length - 1
            If Not fields(i).IsNotSerialized AndAlso Not fields(i).IsStatic Then
                result.Add(fields(i).Name, fields(i))
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Per-field hooks: the writer receives each field for output, and the reader receives each
    ''' matching entry for input, in place of the default AddValue and SetValue calls.
    ''' </summary>
    Public Delegate Sub CustomGetObjectDataInternal(ByVal fieldinfo As FieldInfo, ByVal info As SerializationInfo, ByVal context As StreamingContext)
    Public Delegate Sub CustomSetObjectDataInternal(ByVal fieldinfo As FieldInfo, ByVal info As SerializationInfo, ByVal entry As SerializationEntry, ByVal context As StreamingContext)

#End Region

    ''' <summary>
    ''' Takes the object off its resolved layer's object list and then calls Finalize; any exception
    ''' along the way is caught and discarded, so Dispose never throws.
    ''' </summary>
    Public Overridable Sub Dispose() Implements System.IDisposable.Dispose
        Try
            If Layer IsNot Nothing Then
                Layer.RemoveGraphObj(Me)
            End If
            Finalize()
        Catch ex As Exception
        End Try
    End Sub

End Class

End Namespace
