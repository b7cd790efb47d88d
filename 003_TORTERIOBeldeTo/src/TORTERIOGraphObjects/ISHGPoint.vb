' A serializable point graph object that hooks into the document's drawing, selection, move and
' copy handling by overriding its base class. Drawing maps the point through the document's
' transform and marks it in the layer color. Selecting adds one grip point to the document's grip
' collection under a key made from the name plus "_POINT_0", and deselecting removes that same
' key, so both must build it the same way. Moving only records a delta and asks the document to
' repaint, and MoveEnd clears that delta.
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.TORTERIOCollections

Namespace TORTERIOGraphObjects

    <Serializable> Public Class ISHGPoint
        Inherits ISHGBase
        Implements System.Runtime.Serialization.ISerializable
        Implements System.Runtime.Serialization.IDeserializationCallback

#Region "Constructor"
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Deserialization constructor required by ISerializable: the base is built empty first,
        ''' then the stored fields are restored through the shared helper.
        ''' </summary>
        Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New()
            SetObjectDataInternal(info, context)
        End Sub

#End Region

#Region "Override Properties"
        <System.NonSerialized> Private Shared m_TypeFieldInfo As Dictionary(Of String, System.Reflection.FieldInfo)
        <System.ComponentModel.Browsable(False)> Overrides ReadOnly Property GraphObjectType As GraphObjectType
            Get
                Return GraphObjectType.Point
            End Get
        End Property
#End Region

#Region "Draw Routine"
        Public Overrides Sub Draw(ByVal g As System.Drawing.Graphics)
            ' Drawing happens only when the document has a graph and the layer is plottable.
            If Document.Graph IsNot Nothing And LayerPlotable = True Then
                Dim p1 As PointF = Document.TransformPoint(Me)
                ' A line from a point to itself marks a single spot, using the layer's color.
                g.DrawLine(New Pen(Layer.Color), p1, p1)
            End If
        End Sub
#End Region

#Region "Methods"
        Public Overrides Function PointInObject(ByVal Point As TORTERIOPoint) As Boolean
        End Function

        Public Overrides Function PointOnObject(ByVal Point As TORTERIOPoint) As Integer
            ' Returns -1 whatever point is passed.
            Return -1
        End Function

        Public Overrides Function AreaIntersects(ByVal area() As TORTERIOPoint) As Boolean
        End Function

#End Region

#Region "Overridable Methods"

        Public Sub New(ByVal Name As String)
            MyBase.New(Name, "POINT")
        End Sub

        Public Overrides Sub DeselectMe()
            ' The key must match the one built in SelectMe; for a point named "P1" it is
            ' "P1_POINT_0".
            Document.GripPoints.Remove(Me.Name & "_POINT_" & 0)
            Document.NotifySelectionChangedSubscribers()
        End Sub

        Public Overrides Sub SelectMe(Optional ByVal MultiSelect As Boolean = False)
            ' Selecting an object that is already selected does nothing, so no duplicate grip
            ' point or notification is produced.
            If Document.SelectedObjects.ContainsKey(Name) = False Then
                ' The grip sits at the point's X and Y with Z set to 0, uses index -1, and takes
                ' the read-only flag from this object.
                If Me.ShowGripPoints Then Document.GripPoints.Add(New ISHGGripPoint(New TORTERIOPoint(Me.X, Me.Y, 0), Document, -1, Me, pIsReadonly), Name & "_POINT_" & 0)
                Document.Add2SelectedObject(Me, , MultiSelect)
                pSelected = True
                Document.NotifySelectionChangedSubscribers()
            End If
        End Sub

        Public Overrides Function GetBounds() As System.Drawing.RectangleF
        End Function

        Public Overrides Sub AddChild(ByVal Child As ISHGBase)
            ' Children are stored by name, with the name as both key and value.
            pChilds.Add(Child.Name, Child.Name)
        End Sub

        Public Overrides Sub RemoveChild(ByVal Child As ISHGBase)
            pChilds.Remove(Child.Name)
        End Sub

        Public Overrides Sub UpdateChilds()
        End Sub

        Public Overrides Sub MoveDelta(ByVal Point As TORTERIOGeometrics.TORTERIOPoint)
            ' Only the delta is stored here; X and Y are left unchanged.
            pMoveDelta = Point
            Document.NotifySubscribers(New System.Drawing.RectangleF, Nothing)
        End Sub

        Public Overrides Sub MoveEnd()
            pMoveDelta = Nothing
        End Sub

        Public Overrides Sub RotateDelta(ByVal radDegree As Double)
        End Sub

        Public Overrides Sub RotateEnd(ByVal abort As Boolean)
        End Sub


        Public Overrides Function Copy() As Object

            ' The new object gets a derived name, and CopyBase then copies the base-class state
            ' onto it.
            Dim nObjekt As New ISHGPoint(CopyName(Name, 0))

            Dim pObjekt As ISHGBase = nObjekt
            CopyBase(pObjekt) : nObjekt = CType(pObjekt, ISHGPoint)

            Return nObjekt
        End Function

#End Region

        Overridable Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
            GetObjectDataInternal(info, context)
        End Sub

        ' Implement this method to reinitialize the object's state.           
        Overridable Sub OnDeserialization(sender As Object) Implements System.Runtime.Serialization.IDeserializationCallback.OnDeserialization
            ' After deserialization, LayerName is set again from the restored layer object when
            ' one exists.
            If pLayer IsNot Nothing Then LayerName = pLayer.Name
        End Sub


    End Class

End Namespace
