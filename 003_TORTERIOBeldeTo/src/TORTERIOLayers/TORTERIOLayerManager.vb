' Keeps a name-keyed collection of layers whose root, "TORTERIO", is made by the constructor, with
' each parent's SubLayers name collection recording the tree. Adding, renaming and removing layers
' keep the collection keys, the parents' SubLayers entries and the LayerName of graph objects in
' the attached document in step. The current layer is held by name, and setting it notifies a
' delegate and an event. Serialization copies fields by reflection and can narrow the saved layers
' to one named by Layer2Save. OnDeserialization and RepairLayerStructure rebuild the collection
' and the parent links after loading. The sync-info members stamp the create and change user,
' computer and time and pass change stamps on to the document.
Imports System.Runtime.Serialization
Imports System.Windows.Forms

Namespace TORTERIOLayers
<Serializable()> Public Class TORTERIOLayerManager
    Implements ISerializable
    Implements IDeserializationCallback
    Implements TORTERIOGeneral.IObjectSyncInfo

    ''' <summary>
    ''' Callback shape shared by the CurLayerChangedEv delegate property and the public event; both
    ''' receive the new current layer object.
    ''' </summary>
    Delegate Sub CurrentLayerChanged(ByVal CurLayer As TORTERIOLayer)

#Region "Layer Manager Classen Variable"
    ''' <summary>
    ''' Cached root layer; it is not serialized, so StdLayer and OnDeserialization look it up again
    ''' from pAllLayers by RootLayer.
    ''' </summary>
    <NonSerialized()> Private pStdLayer As TORTERIOLayer = Nothing
    ''' <summary>
    ''' Sole storage of layers, keyed by layer name; GetObjectData writes it whole, or narrowed to
    ''' one layer when pLayer2Save is set.
    ''' </summary>
    Private pAllLayers As New TORTERIOCollections.TORTERIOHashArrayList
    ''' <summary>
    ''' Set only through SetDocument; while it is Nothing, renames and deletes leave graph objects
    ''' alone and SetAEInfo forwards nothing.
    ''' </summary>
    <NonSerialized()> Private pDocument As TORTERIODocuments.ISHGDocument
    <NonSerialized()> Private pCurrentLayer As TORTERIOLayer
    ''' <summary>
    ''' The current layer is serialized as a name, and CurrentLayer resolves it again on every read.
    ''' </summary>
    Private pCurrentLayerName As String
    ''' <summary>
    ''' When not empty, GetObjectData writes just the layer with this name in place of the full
    ''' collection; the field itself is never saved.
    ''' </summary>
    <NonSerialized()> Private pLayer2Save As String = ""
    ''' <summary>
    ''' One delegate, set through CurLayerChangedEv; SetCurrentLayer calls it before it raises
    ''' CurrentLayerChangedEvent.
    ''' </summary>
    <NonSerialized()> Private pCurrentLayerChangedEvent As CurrentLayerChanged
#End Region

    'CurrentLayerChangedEvent is raised by changing the current layer
    <NonSerialized()> Public Event CurrentLayerChangedEvent As CurrentLayerChanged

#Region "Layer Manager Classen External Variables"
    ''' <summary>
    ''' Key of the standard layer; RepairLayerStructure recreates a layer under this name if none
    ''' exists.
    ''' </summary>
    Public Const RootLayer As String = "TORTERIO"
    Public Property CurLayerChangedEv() As CurrentLayerChanged
        Get
            Return pCurrentLayerChangedEvent
        End Get
        Set(value As CurrentLayerChanged)
            pCurrentLayerChangedEvent = value
        End Set
    End Property

#End Region

#Region "Layer Manager Standard Layer Management"
    Public ReadOnly Property StdLayer() As TORTERIOLayer 'Standard Layer 
        Get
            ' Lazy lookup, so the property still works once pStdLayer has been cleared by
            ' deserialization.
            If pStdLayer Is Nothing Then
                pStdLayer = pAllLayers.Item(RootLayer)
            End If
            Return pStdLayer
        End Get
    End Property

    Public ReadOnly Property CurrentLayer() As TORTERIOLayer
        Get
            ' Not cached: each read does a new lookup of pCurrentLayerName in the collection.
            Return pAllLayers.Item(pCurrentLayerName)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Layers, AllLayers and GetLayers all hand out the same live collection object, not a copy.
    ''' </summary>
    Public ReadOnly Property Layers() As TORTERIOCollections.TORTERIOHashArrayList
        Get
            Return pAllLayers
        End Get
    End Property

    Public ReadOnly Property AllLayers() As TORTERIOCollections.TORTERIOHashArrayList
        Get
            Return pAllLayers
        End Get
    End Property

    Public Property Layer2Save() As String
        Get
            Return pLayer2Save
        End Get
        Set(value As String)
            pLayer2Save = value
        End Set
    End Property

#Region "Layer Manager Addnew Layer Subroutine"
    ' Add a new Layer
    Public Function AddLayer(ByVal Name As String) As TORTERIOLayer
        ' Parent is the standard layer, and any exception turns the result into Nothing. Unlike
        ' the other overloads, this one does not add the name to the parent's SubLayers.
        Try
            Dim NewLayer As New TORTERIOLayer(Name, pStdLayer, Me)
            pAllLayers.Add(NewLayer, NewLayer.Name)
            Return NewLayer
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function AddLayer(ByVal Name As String, ByVal Parent As String) As TORTERIOLayer
        Dim ParentLayer As TORTERIOLayer
        ' A parent name not in the collection makes the function return Nothing with nothing
        ' added.
        ParentLayer = pAllLayers.Item(Parent)
        AddLayer = Nothing
        Try
            If ParentLayer IsNot Nothing Then
                Dim NewLayer = New TORTERIOLayer(Name, ParentLayer, Me)
                If NewLayer IsNot Nothing Then
                    ' An existing layer with the same name is replaced under its key, not
                    ' rejected.
                    If pAllLayers.ContainsKey(Name) Then
                        pAllLayers.Item(NewLayer.Name) = NewLayer
                    Else
                        pAllLayers.Add(NewLayer, NewLayer.Name)
                    End If

                    If ParentLayer.SubLayers Is Nothing Then
                        ParentLayer.SubLayers = New Specialized.NameValueCollection
                    End If
                    ' NameValueCollection.Add on a key that already exists appends a value instead
                    ' of a second key, so a replaced layer still shows up once in the parent's
                    ' Keys.
                    ParentLayer.SubLayers.Add(String.Copy(NewLayer.Name), "")

                    Return NewLayer
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub AddLayer(ByRef layer As TORTERIOLayer, parent As TORTERIOLayer)
        ' The parent is looked up again by name, so the SubLayers list that gets updated belongs
        ' to the registered instance; nothing happens if either that lookup or layer is Nothing.
        Dim ParentLayer = pAllLayers.Item(parent.Name)
        If (ParentLayer IsNot Nothing) AndAlso (layer IsNot Nothing) Then
            If pAllLayers.ContainsKey(layer.Name) Then
                pAllLayers.Item(layer.Name) = layer
            Else
                pAllLayers.Add(layer, layer.Name)
            End If

            If ParentLayer.SubLayers Is Nothing Then
                ParentLayer.SubLayers = New Specialized.NameValueCollection
            End If
            ParentLayer.SubLayers.Add(String.Copy(layer.Name), "")
        End If
    End Sub

#End Region


#Region "Layer Manager Remove Layer and Relationship Management Subroutine"

    Public Function RemoveLayer(ByVal Name As String, Optional deleteGrapObjects As Boolean = False) As Boolean
        Dim myLayer As TORTERIOLayer
        RemoveLayer = False
        Try
            myLayer = pAllLayers.Item(Name)
            ' A layer that still holds graph elements is kept unless deleteGrapObjects is True;
            ' e.g. ContainsGraphElements True with the default False returns False and changes
            ' nothing.
            If myLayer IsNot Nothing AndAlso (Not myLayer.ContainsGraphElements Or deleteGrapObjects) Then
                If myLayer.ParentLayer IsNot Nothing Then
                    myLayer.ParentLayer.RemoveSubLayer(myLayer)
                End If
                If deleteGrapObjects Then
                    ' Graph objects are matched by the layer's name, so this must run while the
                    ' name is unchanged; the removed layer's own sub-layers stay in the
                    ' collection.
                    DeleteGraphObjectByLayerName(myLayer.Name)
                End If
                pAllLayers.Remove(myLayer.Name)
                myLayer = Nothing
                RemoveLayer = True
            End If
        Catch ex As Exception
            RemoveLayer = False
        End Try
    End Function

    Public Function ChangeLayerName(ByVal OldName As String, ByVal NewName As String) As TORTERIOLayer
        Dim myLayer As TORTERIOLayer
        ChangeLayerName = Nothing
        ' Equal names, or an OldName not in the collection, return Nothing.
        If OldName <> NewName Then
            myLayer = pAllLayers.Item(OldName)
            If myLayer IsNot Nothing Then

                Try
                    ' The key changes first, so if it throws, nothing else (parent list, graph
                    ' objects, layer name) has been touched yet.
                    pAllLayers.ChangeKey(OldName, NewName)
                Catch ex As Exception
                    ChangeLayerName = Nothing
                    Exit Function
                End Try

                If myLayer.ParentLayer IsNot Nothing Then
                    ' Removing the old key and then adding the new one moves the name to the end
                    ' of its parent's keys, so in GetLayersAsTree a renamed first child among A,
                    ' B, C comes after C.
                    myLayer.ParentLayer.SubLayers.Remove(OldName)
                    myLayer.ParentLayer.SubLayers.Add(String.Copy(NewName), "")
                End If
                ChangeGraphObjectLayer(OldName, NewName)
                myLayer.SetNewName(NewName)
                ChangeLayerName = myLayer

            End If
        End If
    End Function

    Private Sub ChangeGraphObjectLayer(oldName As String, newName As String)
        If pDocument IsNot Nothing Then
            For Each Member In pDocument.GraphObjects
                ' Only ISHGBase members that have a Layer and whose LayerName equals oldName are
                ' relabelled; all other members are skipped.
                If TypeOf Member Is TORTERIOGraphObjects.ISHGBase Then
                    Dim myElement = CType(Member, TORTERIOGraphObjects.ISHGBase)
                    If myElement.Layer IsNot Nothing AndAlso myElement.LayerName = oldName Then
                        myElement.LayerName = newName
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub DeleteGraphObjectByLayerName(name As String)
        If pDocument IsNot Nothing Then
            'by delete the grap objects the arraylist changes, so a copy is needed
            For Each obj In CType(pDocument.GraphObjects, ArrayList).ToArray
                If TypeOf obj Is TORTERIOGraphObjects.ISHGBase Then
                    Dim myElement = CType(obj, TORTERIOGraphObjects.ISHGBase)
                    ' Same match as ChangeGraphObjectLayer: by LayerName string, and only for
                    ' elements whose Layer is set.
                    If myElement.Layer IsNot Nothing AndAlso myElement.LayerName = name Then
                        pDocument.RemoveGraphObject(myElement)
                    End If
                End If
            Next
        End If
    End Sub

#End Region

    Function GetLayer(ByVal Name As String) As TORTERIOLayer
        Return pAllLayers.Item(Name)
    End Function

    Function GetLayers() As TORTERIOCollections.TORTERIOHashArrayList
        Return pAllLayers
    End Function

    ''' <summary>
    ''' The root node is labelled "Top" and tagged with the standard layer; child nodes are built
    ''' from SubLayers keys, each tagged with its layer object.
    ''' </summary>
    Public Function GetLayersAsTree() As TreeNode
        Dim TopNode = New System.Windows.Forms.TreeNode("Top")
        TopNode.Tag = pStdLayer
        If Not pStdLayer.SubLayers Is Nothing Then
            LayersPass(pStdLayer.SubLayers.Keys, TopNode)
        End If
        Return TopNode
    End Function

    Public Function SetCurrentLayer(ByVal Name As String) As Boolean
        ' An unknown name returns False and leaves the current layer and listeners untouched.
        If pAllLayers.Item(Name) Is Nothing Then
            SetCurrentLayer = False
        Else
            pCurrentLayerName = Name
            If Not pCurrentLayerChangedEvent Is Nothing Then
                ' The delegate and then the event both get the layer object looked up under the
                ' new name.
                pCurrentLayerChangedEvent(pAllLayers.Item(pCurrentLayerName))
            End If
            RaiseEvent CurrentLayerChangedEvent(pAllLayers.Item(pCurrentLayerName))
            SetCurrentLayer = True
        End If
    End Function

    Private Sub LayersPass(ByVal LayerNames As System.Collections.Specialized.NameObjectCollectionBase.KeysCollection, ByRef TopNode As System.Windows.Forms.TreeNode)
        ' Depth first: each key becomes a child node, and the recursion descends into that layer's
        ' own SubLayers; the SubLayers links must form a tree, not a cycle, for this to end.
        For Each SubLayerName As String In LayerNames
            Dim NewNode As TreeNode
            Dim myLayer As TORTERIOLayer
            NewNode = TopNode.Nodes.Add(SubLayerName)
            NewNode.Tag = AllLayers.Item(SubLayerName)
            myLayer = AllLayers.Item(SubLayerName)
            If Not myLayer.SubLayers Is Nothing Then
                If myLayer.SubLayers.Count > 0 Then
                    LayersPass(myLayer.SubLayers.Keys, NewNode)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only clears the Sorted flag on the document's graph object list, and does nothing when no
    ''' document is attached.
    ''' </summary>
    Public Sub LayerDrawOrderChanged()
        If pDocument IsNot Nothing Then
            pDocument.GraphObjects.Sorted = False
        End If
    End Sub
#Region "New and Serialisierung"
    ''' <summary>
    ''' Every manager starts with exactly one layer, the black, parentless root, registered under
    ''' RootLayer.
    ''' </summary>
    Public Sub New()
        ' Set Standard Layer 

        pStdLayer = New TORTERIOLayer(RootLayer, System.Drawing.Color.Black, Nothing, Me)
        pAllLayers.Add(pStdLayer, pStdLayer.Name)

        pCurrentLayer = pStdLayer

    End Sub

    ''' <summary>
    ''' Rebuilds every SubLayers list from each layer's ParentLayerID, so stale or duplicated child
    ''' entries from loading are discarded.
    ''' </summary>
    Sub RepairLayerStructure()
        If pAllLayers.Item(RootLayer) Is Nothing Then
            AddLayer(RootLayer).SystemLayer = True
        End If
        For Each p As TORTERIOLayer In pAllLayers
            p.SubLayers.Clear()
        Next
        Dim root = pAllLayers.Item(RootLayer)
        ' The root is marked as a system layer here, so it never takes the no-parent branch below.
        root.SystemLayer = True
        For Each p As TORTERIOLayer In pAllLayers
            If Not p.SystemLayer Then
                ' A non-system layer with no parent ID is pointed at the root through
                ' SetParentLayer, then skipped, so this pass does not add it to root.SubLayers.
                If p.ParentLayerID Is Nothing OrElse p.ParentLayerID.Length = 0 Then
                    p.SetParentLayer(RootLayer)
                    Continue For
                End If
            End If
            Dim ParentLayer = pAllLayers.Item(p.ParentLayerID)
            ' An orphan whose ParentLayerID names no layer is listed under the root; e.g. layer
            ' "A" with parent "X" missing goes below the root.
            If ParentLayer Is Nothing Then
                root.SubLayers.Add(String.Copy(p.Name), "")
            Else
                ParentLayer.SubLayers.Add(String.Copy(p.Name), "")
            End If
        Next
    End Sub

#End Region

#Region "Implementation von IObjectSyncInfo"

    ''' <summary>
    ''' The sync-info fields below are plain strings, and they are serialized along with the layer
    ''' data.
    ''' </summary>
    Private _AEComment As String

    Public Property AEComment() As String Implements TORTERIOGeneral.IObjectSyncInfo.AEComment
        Get
            Return _AEComment
        End Get
        Set(value As String)
            _AEComment = value
        End Set
    End Property

    Private _AEComputer As String

    Public Property AEComputer() As String Implements TORTERIOGeneral.IObjectSyncInfo.AEComputer
        Get
            Return _AEComputer
        End Get
        Set(value As String)
            _AEComputer = value
        End Set
    End Property

    Private _AEDateTime As String

    Public Property AEDateTime() As String Implements TORTERIOGeneral.IObjectSyncInfo.AEDateTime
        Get
            Return _AEDateTime
        End Get
        Set(value As String)
            _AEDateTime = value
        End Set
    End Property

    Private _AEUser As String

    Public Property AEUser() As String Implements TORTERIOGeneral.IObjectSyncInfo.AEUser
        Get
            Return _AEUser
        End Get
        Set(value As String)
            _AEUser = value
        End Set
    End Property

    Private _CreateComputer As String

    Public Property CreateComputer() As String Implements TORTERIOGeneral.IObjectSyncInfo.CreateComputer
        Get
            Return _CreateComputer
        End Get
        Set(value As String)
            _CreateComputer = value
        End Set
    End Property

    Private _CreateDateTime As String

    Public Property CreateDateTime() As String Implements TORTERIOGeneral.IObjectSyncInfo.CreateDateTime
        Get
            Return _CreateDateTime
        End Get
        Set(value As String)
            _CreateDateTime = value
        End Set
    End Property

    Private _CreateUser As String

    Public Property CreateUser() As String Implements TORTERIOGeneral.IObjectSyncInfo.CreateUser
        Get
            Return _CreateUser
        End Get
        Set(value As String)
            _CreateUser = value
        End Set
    End Property
    Private _AESuspended As Boolean = False
    Public Sub SetAEInfo() Implements TORTERIOGeneral.IObjectSyncInfo.SetAEInfo
        ' While suspended, change stamping does nothing, including the forward to the document.
        If _AESuspended Then Exit Sub
        ' The format gives a 14-digit string with no separators; "hh" is the 12-hour hour field,
        ' so an hour of 14 is written as 02.
        _AEDateTime = Format(Now, "yyyyMMddhhmmss")
        _AEUser = My.User.Name
        _AEComputer = My.Computer.Name
        If pDocument IsNot Nothing Then
            ' Forwarding lets a layer change also refresh the document's change stamp; the
            ' document has to implement IObjectSyncInfo for this cast.
            CType(pDocument, TORTERIOGeneral.IObjectSyncInfo).SetAEInfo()
        End If
    End Sub

    Public Sub SetCreateInfo() Implements TORTERIOGeneral.IObjectSyncInfo.SetCreateInfo
        _CreateDateTime = Format(Now, "yyyyMMddhhmmss")
        _CreateUser = My.User.Name
        _CreateComputer = My.Computer.Name
        ' Creation also records a change; while suspended, the create stamp is still set but the
        ' change stamp is not.
        SetAEInfo()
    End Sub

    Public Sub SetAEComment(Comment As String) Implements TORTERIOGeneral.IObjectSyncInfo.SetAEComment
        _AEComment = Comment
    End Sub

    Public Sub ResumeAE() Implements TORTERIOGeneral.IObjectSyncInfo.ResumeAE
        ' One Boolean flag with no count: a single ResumeAE undoes any number of SuspendAE calls.
        _AESuspended = False
    End Sub

    Public Sub SuspendAE() Implements TORTERIOGeneral.IObjectSyncInfo.SuspendAE
        _AESuspended = True
    End Sub

#End Region


    ''' <summary>
    ''' Reads every non-NonSerialized instance field by name from info; a missing entry or type
    ''' mismatch is swallowed, so that field keeps the value its initializer gave it, e.g. an empty
    ''' pAllLayers.
    ''' </summary>
    Public Sub New(info As SerializationInfo, context As StreamingContext)
        ' Go through all my Variables
        Dim FieldList() As Reflection.FieldInfo
        Dim FieldIndex As Integer
        ' get Field List
        FieldList = Me.GetType.GetFields(Reflection.BindingFlags.Instance Or
             Reflection.BindingFlags.Public Or
             Reflection.BindingFlags.NonPublic)
        For FieldIndex = 0 To FieldList.Length - 1

            ' NonSerialized fields such as pStdLayer and pDocument are skipped, so pDocument must
            ' be set again through SetDocument after loading.
            If FieldList(FieldIndex).IsNotSerialized = False Then
                Try
                    Dim obj = info.GetValue(FieldList(FieldIndex).Name,
                                                            FieldList(FieldIndex).FieldType)
                    FieldList(FieldIndex).SetValue(Me, obj)
                Catch ex As Exception

                End Try

            End If
        Next

    End Sub

    Public Sub GetObjectData(info As SerializationInfo,
                                 context As StreamingContext) Implements ISerializable.GetObjectData
        ' Go through all my Variables
        Dim FieldList() As Reflection.FieldInfo
        Dim FieldIndex As Integer
        ' get Field List
        FieldList = Me.GetType.GetFields(Reflection.BindingFlags.Instance Or
             Reflection.BindingFlags.Public Or
             Reflection.BindingFlags.NonPublic)

        For FieldIndex = 0 To FieldList.Length - 1
            If FieldList(FieldIndex).IsNotSerialized = False Then

                ' With Layer2Save set, only the first layer of that name is written; if none
                ' matches, an empty collection is saved under the pAllLayers name.
                If pLayer2Save <> "" AndAlso FieldList(FieldIndex).Name = "pAllLayers" Then
                    Dim l_singleLayer As New TORTERIOCollections.TORTERIOHashArrayList
                    For Each Layer As TORTERIOLayer In Me.pAllLayers
                        If Layer.Name = pLayer2Save Then
                            l_singleLayer.Add(Layer, Layer.Name)
                            Exit For
                        End If
                    Next
                    info.AddValue(FieldList(FieldIndex).Name, l_singleLayer)
                ElseIf pLayer2Save = "" AndAlso FieldList(FieldIndex).Name = "pAllLayers" Then
                    ' Both remaining branches store the field's current value unchanged under its
                    ' field name, which is the name the constructor above reads back.
                    Dim l_direkt = FieldList(FieldIndex).GetValue(Me)
                    info.AddValue(FieldList(FieldIndex).Name, l_direkt)
                Else
                    Dim l_direkt = FieldList(FieldIndex).GetValue(Me)
                    info.AddValue(FieldList(FieldIndex).Name, l_direkt)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs after the whole object graph is deserialized, so the layers' names are readable here;
    ''' layers with a Nothing or empty name are dropped.
    ''' </summary>
    Public Sub OnDeserialization(sender As Object) Implements IDeserializationCallback.OnDeserialization
        Dim myLayerList As New TORTERIOCollections.TORTERIOHashArrayList
        Try

            For Each layer As TORTERIOLayer In pAllLayers
                If layer.Name IsNot Nothing AndAlso layer.Name.Length > 0 Then
                    myLayerList.Add(layer, layer.Name)
                End If
            Next
            ' The swap comes only after the loop completes, so an exception keeps the loaded
            ' collection unchanged.
            pAllLayers = myLayerList
            ' Re-caches the root from the rebuilt collection, since pStdLayer is not serialized.
            pStdLayer = pAllLayers.Item(RootLayer)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SetDocument(ByVal doc As TORTERIODocuments.ISHGDocument)
        ' Attaches the document whose graph objects follow layer renames and deletions and which
        ' receives forwarded change stamps.
        pDocument = doc
    End Sub
End Class
End Namespace
