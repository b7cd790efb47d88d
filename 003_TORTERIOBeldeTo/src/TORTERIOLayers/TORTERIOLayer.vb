' Models one drawing layer: its look (ARGB color, alpha, line width, dash and hatch settings, draw
' order), its freeze, lock, select and print flags, its parent (held by name and looked up through
' the layer manager), and the names of its sublayers and graphic objects. Color, Frozen, Alpha and
' LineWidth return the parent's value when InheritFromParent is set and a parent resolves. Most
' setters call SetAEInfo, which stamps change time, user and machine and passes the change on to
' the layer manager. Pens and brushes are built on first read and thrown away when color, alpha or
' width change. Reference images are stored as Base64 PNG and decoded into a lazy cache.
' Serialization writes and reads fields by name through a shared reflection map, and every load
' assigns a new GUID.
Imports System.Drawing.Drawing2D
Imports System.Runtime.Serialization

Namespace TORTERIOLayers

    ''' <summary>
    ''' Stellt die Ebenen-Klasse zur Verfuegung
    ''' </summary>
    <Serializable()> Public Class TORTERIOLayer
        Implements ISerializable
        Implements IDeserializationCallback
        Implements TORTERIO.TORTERIOObjectLibrary.IObjectSyncInfo
        Implements TORTERIOObjectLibrary.IKeyValue

        ''' <summary>
        ''' Kept as a packed ARGB integer; the Color getter turns it back with Color.FromArgb.
        ''' </summary>
        Private pColor As Integer
        Private pName As String
        Private pFrozen As Boolean
        Private pAlpha As Byte
        Private pLineWidth As Single
        Private pOutLineFullAlpha As Boolean = True
        Private pLineStyle As DashStyle
        Private pLineCap As DashCap
        Private pHatchStyle As HatchStyle
        Private pHatchSolid As Boolean = True
        ''' <summary>
        ''' Holds the parent's Name, which is the key into LayerManager.AllLayers; ParentLayer looks
        ''' it up again on every read.
        ''' </summary>
        Private pParentLayerID As String
        ''' <summary>
        ''' Keys are sublayer names and every value is an empty string. RemoveSubLayer sets this to
        ''' Nothing once the last entry is gone, and AddSubLayer creates it again.
        ''' </summary>
        Private pSubLayers As New Specialized.NameValueCollection
        Private pInheritFromParent As Boolean
        ''' <summary>
        ''' Only names are kept, as keys with empty values, so this records membership and not the
        ''' objects themselves; StringDictionary compares keys without regard to case.
        ''' </summary>
        Private pGraphObjectsStr As New Specialized.StringDictionary  'die Enthaltenen Grafikobjekte innerhalb dieser Ebene
        Private pSystemLayer As Boolean = False
        Private pLocked As Boolean = False
        ''' <summary>
        ''' Used to find the parent layer and to pass change stamps upward; GetObjectData leaves it
        ''' out when the document flag DontSaveInnerLayermanager is set.
        ''' </summary>
        Private pLayerManager As TORTERIOLayerManager
        Private pDrawOrder As Short = 100
        Private pSelectable As Boolean = True
        Private pPrintable As Boolean = True
        ''' <summary>
        ''' Marked NonSerialized, so after loading it is always False.
        ''' </summary>
        <NonSerialized()> Private pIsVirtual As Boolean

        ''' <summary>
        ''' The serialized form of the reference images; pRefImagesDic holds the decoded Image
        ''' objects at runtime.
        ''' </summary>
        Private pRefImages() As RefImage
        Private pImportAction As LayerImportActionEnum = LayerImportActionEnum.None
        ''' <summary>
        ''' Shared map from field name to FieldInfo for every serializable instance field;
        ''' GetClassTypeInfos fills it on the first serialize or deserialize.
        ''' </summary>
        <NonSerialized()> Private Shared m_TypeFieldInfo As Generic.Dictionary(Of String, Reflection.FieldInfo)
        ''' <summary>
        ''' Every constructor, the deserialization one included, assigns a fresh GUID, so it only
        ''' tells instances apart in memory and changes after each reload.
        ''' </summary>
        <NonSerialized()> Private pGUID As String


        Private Property LayerGUID As String
            Get
                Return pGUID
            End Get
            Set(value As String)
                pGUID = value
            End Set
        End Property

        ''' <summary>
        ''' Shared by all layers.
        ''' </summary>
        Private Shared pSelectAlpha As Integer = 100

        ''' <summary>
        ''' Alpha-Wert, mit dem die Linienbreite beim Selektion der Grafikobjekte eingenfaerbt wird
        ''' </summary>
        Public Shared Property SelectAlpha As Integer
            Get
                Return pSelectAlpha
            End Get
            Set(value As Integer)
                pSelectAlpha = value
            End Set
        End Property

        ''' <summary>
        ''' Gibt an, ob die Eigenschaften von der Ueberebene uebernommen werden
        ''' </summary>
        Public Property InheritFromParent As Boolean
            Get
                Return pInheritFromParent
            End Get
            Set(Value As Boolean)
                ' The change is stamped even when the new value equals the old one.
                SetAEInfo()
                pInheritFromParent = Value
            End Set
        End Property

        ''' <summary>
        ''' Gibt an ob die Grafikobjekte der Ebene selektiert werden können
        ''' </summary>
        Public Property SelectAble As Boolean
            Get
                Return pSelectable
            End Get
            Set(Value As Boolean)
                pSelectable = Value
            End Set
        End Property

        ''' <summary>
        ''' Gibt die Farbe der Ebene zurueck. Wenn die Eigenschaft InheritFromParent gestetzt ist, wird die Farbe der Überlayer-Ebene zurückgegeben
        ''' </summary>
        Public Property Color As Color
            Get
                ' When inheriting, the parent's getter may inherit in turn, so the value comes
                ' from the first ancestor that does not inherit or has no parent.
                If pInheritFromParent AndAlso ParentLayer IsNot Nothing Then Return ParentLayer.Color
                Return Drawing.Color.FromArgb(pColor)
            End Get
            Set(Value As Color)
                ' Stamp the change, store the color as ARGB, then drop cached pens and brushes so
                ' the next read rebuilds them in the new color.
                SetAEInfo()
                pColor = Value.ToArgb
                ClearTempPensBrush()
            End Set
        End Property

        ''' <summary>
        ''' Gibt die Anzeigeebene der Ebene an. Wert sollte zwischen -32767 und 32767 liegen
        ''' </summary>
        Public Property DrawOrder As Short
            Get
                Return pDrawOrder
            End Get
            Set(Value As Short)
                pDrawOrder = Value
            End Set
        End Property

        ''' <summary>
        ''' Gibt an ob die Ebene eingefroren ist. Wenn die Eigenschaft InheritFromParent gestetzt ist, wird die Eigenschaft der Überlayer-Ebene zurückgegeben
        ''' </summary>
        Public Property Frozen As Boolean
            Get
                If pInheritFromParent AndAlso ParentLayer IsNot Nothing Then Return ParentLayer.Frozen
                Return pFrozen
            End Get
            Set(Value As Boolean)
                ' Unlike most setters, a change is only stamped when the value actually differs.
                If Value <> pFrozen Then
                    SetAEInfo()
                    pFrozen = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gibt den Transparentwert der Ebene an. Wenn die Eigenschaft InheritFromParent gestetzt ist, wird der Wert der Überlayer-Ebene zurückgegeben
        ''' </summary>
        Public Property Alpha As Byte
            Get
                If pInheritFromParent AndAlso ParentLayer IsNot Nothing Then Return ParentLayer.Alpha
                Return pAlpha
            End Get
            Set(Value As Byte)
                SetAEInfo()
                pAlpha = Value
                ClearTempPensBrush()
            End Set
        End Property

        ''' <summary>
        ''' Gibt die Linienbreite der Ebene an. Wenn die Eigenschaft InheritFromParent gestetzt ist, wird der Wert der Überlayer-Ebene zurückgegeben
        ''' </summary>
        Public Property LineWidth As Single
            Get
                If pInheritFromParent AndAlso ParentLayer IsNot Nothing Then Return ParentLayer.LineWidth
                Return pLineWidth
            End Get
            Set(Value As Single)
                ' Cached pens are dropped so the next PenAlpha or PenSolid read uses the new
                ' width.
                ClearTempPensBrush()
                SetAEInfo()
                pLineWidth = Value
            End Set
        End Property

        Public Property OutLineFullAlpha As Boolean

            Get
                Return pOutLineFullAlpha
            End Get
            Set(Value As Boolean)
                pOutLineFullAlpha = Value
            End Set
        End Property

        ''' <summary>
        ''' Gibt an ob die Ebene als Systemlayer benötigt wird.
        ''' Eine Ebene dieser Art kann nicht entfernt werden.
        ''' </summary>
        Public Property SystemLayer As Boolean
            Get
                Return pSystemLayer
            End Get
            Set(Value As Boolean)
                SetAEInfo()
                pSystemLayer = Value
            End Set
        End Property

        ''' <summary>
        ''' Sperrt die Ebene. Es können keine Änderungen der Layer-Attribute oder an den  Grafikobjekten, die sich in der Ebene befinden durchgeführt werden 
        ''' </summary>
        Public Property Locked As Boolean
            Get
                Return pLocked
            End Get
            Set(Value As Boolean)
                SetAEInfo()
                pLocked = Value
            End Set
        End Property

        ''' <summary>
        ''' Gibt an, ob die Objekte der Ebene gedruckt werden, oder nicht.
        ''' </summary>
        Public Property PrintAble As Boolean
            Get
                Return pPrintable
            End Get
            Set(Value As Boolean)
                pPrintable = Value
            End Set
        End Property

        ''' <summary>
        ''' Gibt die Aktion an, wie die Ebene importiert wird
        ''' </summary>
        <System.ComponentModel.Browsable(False)> Public Property ImportAction As LayerImportActionEnum
            Get
                Return pImportAction
            End Get
            Set(Value As LayerImportActionEnum)
                pImportAction = Value
            End Set
        End Property

        ''' <summary>
        ''' Gibt den Namen der Layer an. Wird als Schlüssel bei der Layermanagerklasse verwendet
        ''' </summary>
        <System.ComponentModel.ReadOnly(True)> Public Property Name() As String
            Get
                Return pName
            End Get
            Set(Value As String)
                pName = Value
            End Set
        End Property

        ''' <summary>
        ''' Gibt die Überebene als Layerobjekt zurück
        ''' </summary>
        Public ReadOnly Property ParentLayer() As TORTERIOLayer
            Get
                ' Returns Nothing when there is no parent name or no manager to resolve it.
                If pParentLayerID Is Nothing OrElse pParentLayerID.Length = 0 OrElse pLayerManager Is Nothing Then Return Nothing
                Return pLayerManager.AllLayers(pParentLayerID)
            End Get
        End Property

        ''' <summary>
        ''' Gibt den Namen des Überlayers zurück
        ''' </summary>
        Public ReadOnly Property ParentLayerID As String
            Get
                Return pParentLayerID
            End Get
        End Property

        ''' <summary>
        ''' Gibt einen String mit allen übergeordneten Layer-Namen zurück. Trennzeichen __
        ''' </summary>
        Public ReadOnly Property ParentLayersStr() As String
            Get
                ' Names are gathered from the direct parent up to the root, then joined root first
                ' with "__" as separator.
                Dim tSC As New Specialized.StringCollection
                Dim retStr As String = ""
                Dim tL As TORTERIOLayer
                If pParentLayerID IsNot Nothing Then
                    tL = pLayerManager.AllLayers(pParentLayerID)
                Else
                    tL = Nothing
                End If

                ' Example: for layer C whose parent is B, whose parent is A, tSC becomes [B, A]
                ' and the reverse loop builds "A__B__".
                Do While tL IsNot Nothing
                    tSC.Add(tL.Name)
                    tL = tL.ParentLayer
                Loop
                If tSC.Count > 0 Then
                    For i As Integer = tSC.Count - 1 To 0 Step -1
                        retStr &= tSC(i) & "__"
                    Next
                End If

                ' Strips the trailing "__", so "A__B__" becomes "A__B"; with no parent the result
                ' is an empty string.
                If retStr.Length > 0 Then retStr = retStr.Substring(0, retStr.Length - 2)

                Return retStr
            End Get
        End Property

        ''' <summary>
        ''' Gibt die Unterebenen zurück
        ''' </summary>
        Public Property SubLayers() As Specialized.NameValueCollection
            Get
                Return pSubLayers
            End Get
            Set(Value As Specialized.NameValueCollection)
                pSubLayers = Value
            End Set
        End Property

        ''' <summary>
        ''' Gibt an, ob die Ebene Grafikobjekte enthaelt
        ''' </summary>
        Public ReadOnly Property ContainsGraphElements() As Boolean
            Get
                ' True once at least one graphic object name is registered.
                Dim veg As Boolean = False
                If pGraphObjectsStr.Count > 0 Then veg = True
                Return veg
            End Get
        End Property

        ''' <summary>
        ''' Gibt an, ob das Grafikobjekt mit dem betreffenden Key in der Ebene enthalten ist, oder nicht
        ''' </summary>
        Default Public ReadOnly Property ContainsGraphElement(ByVal Key As String) As Boolean
            Get
                ' Default indexer, so layer(key) tells whether a graphic object with that name
                ' belongs to this layer.
                Dim veg As Boolean = False
                If pGraphObjectsStr.Count > 0 Then
                    If pGraphObjectsStr.ContainsKey(Key) Then veg = True
                End If
                Return veg
            End Get
        End Property

        ''' <summary>
        ''' Verweis auf den Layer-Manager
        ''' </summary>
        <System.ComponentModel.Browsable(False)> Public Property LayerManager() As TORTERIOLayerManager
            Get
                Return pLayerManager
            End Get
            Set(Value As TORTERIOLayerManager)
                pLayerManager = Value
            End Set
        End Property

        Public Property RefImages() As RefImage()
            Get
                Return pRefImages
            End Get
            Set(value As RefImage())
                pRefImages = value
            End Set
        End Property

        ''' <summary>
        ''' Decoded images by key, built by FillRefImageCache on the first AddImage, GetImage or
        ''' RemoveImage call; NonSerialized, so it is rebuilt after loading.
        ''' </summary>
        <NonSerialized()> Private pRefImagesDic As Generic.Dictionary(Of String, Drawing.Image)

        <NonSerialized()> Private pPenAlpha As Pen
        Public ReadOnly Property PenAlpha() As Pen
            Get
                If pPenAlpha Is Nothing Then
                    ' Uses the own pAlpha and pLineWidth but the Color property, which may be
                    ' inherited; FromArgb(alpha, color) swaps only the alpha channel. The pen
                    ' stays cached until ClearTempPensBrush.
                    pPenAlpha = New Pen(System.Drawing.Color.FromArgb(CInt(pAlpha), Color), pLineWidth)
                End If
                Return pPenAlpha
            End Get
        End Property
        <NonSerialized()> Private pPenSolid As Pen
        Public ReadOnly Property PenSolid() As Pen
            Get
                If pPenSolid Is Nothing Then
                    ' Same color and width as PenAlpha, but fully opaque.
                    pPenSolid = New Pen(System.Drawing.Color.FromArgb(255, Color), pLineWidth)
                End If
                Return pPenSolid
            End Get
        End Property

        <NonSerialized()> Private pBrushAlpha As SolidBrush
        <NonSerialized()> Private pBrushSolid As SolidBrush

        Public ReadOnly Property BrushAlpha() As SolidBrush
            Get
                If pBrushAlpha Is Nothing Then
                    ' Built once with the layer's own alpha and kept until ClearTempPensBrush.
                    pBrushAlpha = New SolidBrush(System.Drawing.Color.FromArgb(CInt(pAlpha), Color))
                End If
                Return pBrushAlpha

            End Get
        End Property
        Public ReadOnly Property BrushSolid() As SolidBrush
            Get
                ' The brush alpha is Alpha times 4.3, capped at 230. Example: Alpha 40 gives 40 +
                ' 132 = 172; Alpha 60 gives 258, which is not below 255, so 230; the default 128
                ' also gives 230. The value is worked out on every read but only used when the
                ' brush is first built.
                Dim tA As Byte = pAlpha
                If Alpha + Alpha * 3.3 < 255 Then
                    tA = CByte(Alpha + Alpha * 3.3)
                Else
                    tA = 230
                End If
                If pBrushSolid Is Nothing Then
                    pBrushSolid = New SolidBrush(System.Drawing.Color.FromArgb(CInt(tA), Color))
                End If
                Return pBrushSolid

            End Get
        End Property

        Public Property IsVirtual As Boolean
            Get
                Return pIsVirtual
            End Get
            Set(value As Boolean)
                pIsVirtual = value
            End Set
        End Property

        ''' <summary>
        ''' Disposes and clears all four cached GDI+ objects; the Color, Alpha and LineWidth setters
        ''' call it so the next property read creates fresh ones.
        ''' </summary>
        Private Sub ClearTempPensBrush()
            If pPenAlpha IsNot Nothing Then pPenAlpha.Dispose()
            If pPenSolid IsNot Nothing Then pPenSolid.Dispose()
            If pBrushAlpha IsNot Nothing Then pBrushAlpha.Dispose()
            If pBrushSolid IsNot Nothing Then pBrushSolid.Dispose()
            pPenAlpha = Nothing
            pPenSolid = Nothing
            pBrushAlpha = Nothing
            pBrushSolid = Nothing

        End Sub

        ''' <summary>
        ''' Leaves all fields at their defaults (color 0, alpha 0) and stamps neither creation nor
        ''' change; only the GUID is set.
        ''' </summary>
        Public Sub New()
            LayerGUID = Guid.NewGuid.ToString()
        End Sub

        ''' <summary>
        ''' Defaults to opaque black with layer alpha 128 and no inheritance; only the parent's name
        ''' is kept. SetCreateInfo runs after pLayerManager is set, so the manager also receives the
        ''' change stamp.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal Parent As TORTERIOLayer, ByVal LayerManager As TORTERIOLayerManager)
            pName = Name
            pColor = Color.Black.ToArgb
            pFrozen = False
            If Parent IsNot Nothing Then pParentLayerID = String.Copy(Parent.Name)
            pInheritFromParent = False
            pAlpha = 128
            pLayerManager = LayerManager
            SetCreateInfo()
            LayerGUID = Guid.NewGuid.ToString()

        End Sub

        ''' <summary>
        ''' Same as the other constructor, but the caller chooses the color.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal Color As Color, ByVal Parent As TORTERIOLayer, ByVal LayerManager As TORTERIOLayerManager)
            pName = Name
            pColor = Color.ToArgb
            pFrozen = False
            If Parent IsNot Nothing Then pParentLayerID = String.Copy(Parent.Name)
            pInheritFromParent = False
            pAlpha = 128
            pLayerManager = LayerManager
            SetCreateInfo()
            LayerGUID = Guid.NewGuid.ToString()
        End Sub

        ''' <summary>
        ''' Creates the collection again if RemoveSubLayer dropped it. NameValueCollection.Add on an
        ''' existing key adds a value under the same key, so a name is never listed twice.
        ''' </summary>
        Public Sub AddSubLayer(ByVal Layer As TORTERIOLayer)
            If pSubLayers Is Nothing Then pSubLayers = New Specialized.NameValueCollection
            pSubLayers.Add(String.Copy(Layer.Name), "")
            SetAEInfo()
        End Sub

        Public Sub RemoveSubLayer(ByVal Layer As TORTERIOLayer)
            If SubLayers IsNot Nothing Then
                ' The NameValueCollection indexer returns Nothing for a missing key; stored values
                ' are empty strings, so present names pass this test.
                If SubLayers(Layer.Name) IsNot Nothing Then
                    pSubLayers.Remove(Layer.Name)
                End If
                ' An empty collection is replaced with Nothing; callers reading SubLayers must
                ' allow for that.
                If pSubLayers.Count = 0 Then
                    pSubLayers = Nothing
                End If
                SetAEInfo()
            End If
        End Sub

        Public Sub AddGraphObj(ByRef GObj As BeldeTo.TORTERIOGraphObjects.ISHGBase)
            ' StringDictionary.Add throws on a duplicate key, hence the check first; the change is
            ' stamped even when the name was already present.
            If pGraphObjectsStr.ContainsKey(String.Copy(GObj.Name)) = False Then pGraphObjectsStr.Add(String.Copy(GObj.Name), "")
            SetAEInfo()
        End Sub

        Public Sub RemoveGraphObj(ByRef GObj As BeldeTo.TORTERIOGraphObjects.ISHGBase)
            ' Any exception from the removal is swallowed and the change is still stamped.
            Try
                pGraphObjectsStr.Remove(GObj.Name)
            Catch ex As Exception
            End Try
            SetAEInfo()
        End Sub

        ''' <summary>
        ''' Changes only this layer's name and stamps it; manager keys and parent names held by
        ''' other layers are not touched here.
        ''' </summary>
        Public Sub SetNewName(ByVal Name As String)
            pName = Name
            SetAEInfo()
        End Sub

        ''' <summary>
        ''' Sets the parent name without a change stamp.
        ''' </summary>
        Public Sub SetParentLayer(ByVal Layer As String)
            pParentLayerID = String.Copy(Layer)
        End Sub

        Public Overrides Function ToString() As String
            Return "Name:" & pName & " Farbe: " & Drawing.Color.FromArgb(pColor).ToString & " Frozen: " & pFrozen.ToString & " GUID:" & pGUID
        End Function
        ''' <summary>
        ''' Reads through the public getters, so inherited values are copied as fixed values, and
        ''' writes through the setters, so DestLayer gets change stamps. Reference images are copied
        ''' into new RefImage objects with the same key and Base64 data.
        ''' </summary>
        Public Shared Sub CopyLayerSetting(ByRef SrcLayer As TORTERIOLayer, ByRef DestLayer As TORTERIOLayer)
            If SrcLayer IsNot Nothing AndAlso DestLayer IsNot Nothing Then
                With SrcLayer
                    DestLayer.InheritFromParent = .InheritFromParent
                    DestLayer.Color = .Color
                    DestLayer.Alpha = .Alpha
                    DestLayer.DrawOrder = .DrawOrder
                    DestLayer.Frozen = .Frozen
                    DestLayer.OutLineFullAlpha = .OutLineFullAlpha
                    DestLayer.SystemLayer = .SystemLayer
                    If .RefImages IsNot Nothing Then DestLayer.pRefImages = (From refImage In .RefImages Select New RefImage With {.Image64 = refImage.Image64, .Key = refImage.Key}).ToArray
                End With
            End If
        End Sub

        ''' <summary>
        ''' Gets a unique name from CopyName and the same parent and manager, then adds line width
        ''' and the print, select and lock flags on top of CopyLayerSetting.
        ''' </summary>
        Public Function Copy() As TORTERIOLayer
            Dim NewLayer As New TORTERIOLayer(CopyName(Me.Name), Me.Color, Me.ParentLayer, Me.LayerManager)
            With Me
                TORTERIOLayer.CopyLayerSetting(Me, NewLayer)
                NewLayer.LineWidth = .LineWidth
                NewLayer.PrintAble = .PrintAble
                NewLayer.SelectAble = .SelectAble
                NewLayer.Locked = .Locked
            End With
            Return NewLayer

        End Function

        ''' <summary>
        ''' Like Copy(), but the caller's name is used without a uniqueness check.
        ''' </summary>
        Public Function Copy(LayerName As String) As TORTERIOLayer
            Dim NewLayer As New TORTERIOLayer(LayerName, Me.Color, Me.ParentLayer, Me.LayerManager)
            With Me
                TORTERIOLayer.CopyLayerSetting(Me, NewLayer)
                NewLayer.LineWidth = .LineWidth
                NewLayer.PrintAble = .PrintAble
                NewLayer.SelectAble = .SelectAble
                NewLayer.Locked = .Locked
            End With
            Return NewLayer
        End Function

        ''' <summary>
        ''' Calls itself until it finds a name not in AllLayers. Example: if "Wall" exists it tries
        ''' "Wall_Kopie"; if that exists, count 1 gives "Wall_Kopie_1"; if that exists too, count 2
        ''' cuts back to the last "_" and gives "Wall_Kopie_2". Without a manager the name comes
        ''' back unchanged.
        ''' </summary>
        Public Function CopyName(ByVal name As String, Optional ByVal count As Integer = 0) As String
            Dim cName As String
            cName = name
            If LayerManager IsNot Nothing Then
                If LayerManager.AllLayers.ContainsKey(name) Then
                    If count = 0 Then
                        cName &= "_Kopie"
                    Else
                        If count > 1 Then cName = cName.Substring(0, cName.LastIndexOf("_"))
                        cName &= "_" & count
                    End If
                    cName = CopyName(cName, count + 1)
                End If
            End If

            Return cName
        End Function

        ''' <summary>
        ''' Suggests a unique copy name for this layer.
        ''' </summary>
        Public Function CopyName() As String
            Return CopyName(Me.Name, 0)
        End Function

        ''' <summary>
        ''' The cache is filled first so that images already stored in pRefImages count as existing
        ''' keys. An existing key has its cached image replaced and every matching array entry
        ''' updated; a new key grows the array by one.
        ''' </summary>
        Public Sub AddImage(name As String, image As Drawing.Image)
            If pRefImagesDic Is Nothing Then
                FillRefImageCache()
            End If
            Dim tMem As New IO.MemoryStream
            ' Always re-encoded as PNG, whatever the source format.
            image.Save(tMem, Drawing.Imaging.ImageFormat.Png)
            Dim tS As String = Convert.ToBase64String(tMem.ToArray)

            If pRefImagesDic.ContainsKey(name) Then
                pRefImagesDic(name) = image
                For i As Integer = 0 To pRefImages.Length - 1
                    If pRefImages(i).Key = name Then
                        pRefImages(i).Image64 = tS
                    End If
                Next
            Else
                If pRefImages Is Nothing Then
                    ReDim pRefImages(0)
                Else
                    ' Grows the array by one slot and keeps existing entries.
                    ReDim Preserve pRefImages(pRefImages.Length)

                End If
                pRefImages(pRefImages.Length - 1) = New RefImage
                pRefImages(pRefImages.Length - 1).Key = name
                pRefImages(pRefImages.Length - 1).Image64 = tS
                pRefImagesDic.Add(name, image)
            End If

        End Sub

        ''' <summary>
        ''' Returns the cached decoded Image for the key, the same instance on every call, or
        ''' Nothing if the key is unknown.
        ''' </summary>
        Public Function GetImage(name As String) As Drawing.Image
            Dim imageRet As Drawing.Image
            If pRefImagesDic Is Nothing Then
                FillRefImageCache()
            End If

            If pRefImagesDic.ContainsKey(name) Then
                imageRet = pRefImagesDic(name)
            Else
                imageRet = Nothing
            End If

            Return imageRet
        End Function

        ''' <summary>
        ''' Drops the cached entry, moves the later array entries one slot left over the removed
        ''' one, then cuts the last slot. Example: keys [a, b, c], remove b gives [a, c, c], which
        ''' is trimmed to [a, c]. A one-element array becomes Nothing.
        ''' </summary>
        Public Sub RemoveImage(name As String)
            If pRefImagesDic Is Nothing Then
                FillRefImageCache()
            End If
            If pRefImagesDic.ContainsKey(name) Then
                pRefImagesDic.Remove(name)
            End If
            If pRefImages.Length > 1 Then
                For i As Integer = 0 To pRefImages.Length - 1
                    If pRefImages(i).Key = name Then
                        For n As Integer = i + 1 To pRefImages.Length - 1
                            pRefImages(n - 1) = pRefImages(n)
                        Next
                        Exit For
                    End If
                Next
                ReDim Preserve pRefImages(0 To pRefImages.Length - 2)
            Else
                pRefImages = Nothing
            End If

        End Sub

        ''' <summary>
        ''' Always starts a new dictionary, then decodes each entry's Base64 PNG through a memory
        ''' stream into an Image stored under its key.
        ''' </summary>
        Private Sub FillRefImageCache()
            pRefImagesDic = New Generic.Dictionary(Of String, Drawing.Image)
            If pRefImages IsNot Nothing AndAlso pRefImages.Length > 0 Then
                For i As Integer = 0 To pRefImages.Length - 1
                    Dim tMem As New IO.MemoryStream
                    Dim tB As Byte() = Convert.FromBase64String(pRefImages(i).Image64)
                    tMem.Write(tB, 0, tB.Length)
                    tMem.Position = 0
                    Dim imageRet As Drawing.Image
                    imageRet = Drawing.Image.FromStream(tMem)
                    pRefImagesDic.Add(pRefImages(i).Key, imageRet)
                    tMem.Close()
                    tMem.Dispose()
                Next
            End If
        End Sub

#Region " Implementierung von IObjectSyncInfo "

        Public Property AEComment As String Implements TORTERIO.TORTERIOObjectLibrary.IObjectSyncInfo.AEComment
        Public Property AEComputer As String Implements TORTERIO.TORTERIOObjectLibrary.IObjectSyncInfo.AEComputer
        Public Property AEDateTime As String Implements TORTERIO.TORTERIOObjectLibrary.IObjectSyncInfo.AEDateTime
        Public Property AEUser As String Implements TORTERIO.TORTERIOObjectLibrary.IObjectSyncInfo.AEUser
        Public Property CreateComputer As String Implements TORTERIO.TORTERIOObjectLibrary.IObjectSyncInfo.CreateComputer
        Public Property CreateDateTime As String Implements TORTERIO.TORTERIOObjectLibrary.IObjectSyncInfo.CreateDateTime
        Public Property CreateUser As String Implements TORTERIO.TORTERIOObjectLibrary.IObjectSyncInfo.CreateUser
        ''' <summary>
        ''' While AE stamping is suspended, nothing is recorded and the manager is not notified.
        ''' Otherwise the time, user and machine are stamped and the change is passed on to the
        ''' layer manager.
        ''' </summary>
        Public Sub SetAEInfo() Implements TORTERIO.TORTERIOObjectLibrary.IObjectSyncInfo.SetAEInfo
            If Not _AESuspended Then
                _AEDateTime = Format(Now, "yyyyMMddhhmmss")
                _AEUser = My.User.Name
                _AEComputer = My.Computer.Name
                If pLayerManager IsNot Nothing Then
                    pLayerManager.SetAEInfo()
                End If
            End If

        End Sub

        ''' <summary>
        ''' Also calls SetAEInfo, so a new layer's change stamp starts equal to its creation stamp
        ''' unless stamping is suspended.
        ''' </summary>
        Public Sub SetCreateInfo() Implements TORTERIO.TORTERIOObjectLibrary.IObjectSyncInfo.SetCreateInfo
            _CreateDateTime = Format(Now, "yyyyMMddhhmmss")
            _CreateUser = My.User.Name
            _CreateComputer = My.Computer.Name
            SetAEInfo()
        End Sub

        Public Sub SetAEComment(Comment As String) Implements TORTERIO.TORTERIOObjectLibrary.IObjectSyncInfo.SetAEComment
            _AEComment = Comment
        End Sub

        ''' <summary>
        ''' A simple flag, not a counter: one ResumeAE ends any number of SuspendAE calls.
        ''' </summary>
        Private _AESuspended As Boolean = False
        Public Sub ResumeAE() Implements TORTERIO.TORTERIOObjectLibrary.IObjectSyncInfo.ResumeAE
            _AESuspended = False
        End Sub

        Public Sub SuspendAE() Implements TORTERIO.TORTERIOObjectLibrary.IObjectSyncInfo.SuspendAE
            _AESuspended = True
        End Sub

#End Region

#Region "Serialization"

        ''' <summary>
        ''' Builds the shared field map on first use. Each stream entry whose name matches a field
        ''' is set directly when the type names match; otherwise SerializationInfo converts it to
        ''' the field's type. Unknown entries are ignored, and fields missing from the stream keep
        ''' their declared initial values.
        ''' </summary>
        Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            If m_TypeFieldInfo Is Nothing Then
                GetClassTypeInfos()
            End If

            Dim enumerator As SerializationInfoEnumerator = info.GetEnumerator()
            While enumerator.MoveNext()
                Dim entry As SerializationEntry = enumerator.Current
                If (m_TypeFieldInfo.ContainsKey(entry.Name)) Then
                    Dim fInfo As Reflection.FieldInfo = m_TypeFieldInfo(entry.Name)
                    ' Only the simple type names are compared, not the full type identity.
                    If entry.ObjectType.Name = fInfo.FieldType.Name Then
                        fInfo.SetValue(Me, entry.Value)
                    Else
                        Dim tObject = info.GetValue(entry.Name, fInfo.FieldType)
                        fInfo.SetValue(Me, tObject)
                    End If
                End If
            End While
            ' NonSerialized GUID, so each loaded instance gets a new one.
            LayerGUID = Guid.NewGuid.ToString()
        End Sub

        ''' <summary>
        ''' Writes every field in the shared map by name. The "pGraphObjects" and "pLayerManager"
        ''' fields are skipped when the matching document flag is set, and pSerializedMembers is
        ''' always skipped.
        ''' </summary>
        Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
            If m_TypeFieldInfo Is Nothing Then
                GetClassTypeInfos()
            End If
            For Each fInfo As Reflection.FieldInfo In m_TypeFieldInfo.Values
                Dim tSaveIt As Boolean = True
                If fInfo.Name = "pGraphObjects" AndAlso TORTERIODocuments.ISHGDocument.DontSaveGObj = True Then tSaveIt = False
                If fInfo.Name = "pLayerManager" AndAlso TORTERIODocuments.ISHGDocument.DontSaveInnerLayermanager = True Then tSaveIt = False
                If fInfo.Name = "pSerializedMembers" Then tSaveIt = False
                If tSaveIt Then info.AddValue(fInfo.Name, fInfo.GetValue(Me))
            Next
        End Sub

        ''' <summary>
        ''' Field with serialized Members, Added in Serialization due to downward compatibility
        ''' </summary>
        Private pSerializedMembers As String = ""
        ''' <summary>
        ''' Event because ActiveX Controls can´t deserialize in constructor
        ''' </summary>
        Public Overridable Sub OnDeserialization(ByVal sender As Object) Implements IDeserializationCallback.OnDeserialization
        End Sub

        ''' <summary>
        ''' Ermittelt die zu serialisierenden Felder. Zum runtime-Objekt gehöreden, werden nicht serialisiert.
        ''' </summary>
        Private Sub GetClassTypeInfos()
            ' Uses the runtime type of the first instance that needs the map, and the result is
            ' shared by all layers.
            Dim t As Type = Me.GetType
            Dim fieldInfos As Reflection.FieldInfo() = t.GetFields(Reflection.BindingFlags.NonPublic Or _
                                                                   Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
            m_TypeFieldInfo = New Generic.Dictionary(Of String, Reflection.FieldInfo)
            For i As Integer = 0 To fieldInfos.Length - 1
                ' Drops NonSerialized fields such as the image cache, pens, brushes, GUID and
                ' pIsVirtual, so they are neither written nor read.
                If fieldInfos(i).IsNotSerialized = False Then
                    m_TypeFieldInfo.Add(fieldInfos(i).Name, fieldInfos(i))
                End If
            Next
        End Sub


        ''' <summary>
        ''' Returns the name, the same key the layer manager uses.
        ''' </summary>
        Public Function GetKey() As Object Implements TORTERIOObjectLibrary.IKeyValue.GetKey
            Return pName
        End Function

#End Region

        <NonSerialized()> Public Shared hNot2DeSerialze As New Hashtable
    End Class
End Namespace
