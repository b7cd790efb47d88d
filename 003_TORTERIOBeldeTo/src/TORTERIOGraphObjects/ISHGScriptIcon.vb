' Represents a graph object whose behaviour is supplied entirely by a script handler. Drawing,
' bounds, hit testing, selection, grip-point moves and snap points all go to the handler that
' ISHGScriptIconManager returns for the current ScriptName, looked up again on each call. The
' handler-helper methods let that handler change this icon's selection flag and the document's
' selection list without going through SelectMe. The icon keeps its own X/Y scale, and either
' setter discards Matrix. Serialization goes through the base class's internal routines, and
' LayerName is restored from pLayer once deserialization has finished.
Imports System.Runtime.Serialization
Imports TORTERIO.BeldeTo.Math

Namespace TORTERIOGraphObjects
    <Serializable>
    Public Class ISHGScriptIcon : Inherits ISHGBase : Implements ISerializable : Implements IDeserializationCallback : Implements IGripPointMove : Implements ISnapPointPopulate

        ''' <summary>
        ''' Both scale factors start at 1.0, which means unscaled.
        ''' </summary>
        Private pScaleX As Double = 1.0#
        Private pScaleY As Double = 1.0#

        Public Property ScriptName As String
        <NonSerialized> Private Shared m_TypeFieldInfo As Dictionary(Of String, Reflection.FieldInfo)

        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property ScreenPoint As TORTERIOGeometrics.TORTERIOPoint
            Get
                Return pScreenPoint
            End Get
        End Property

#Region "Public Properties"
        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property ScriptHandler As ISHGScriptIconHandlerBase
            Get
                ' The handler is looked up on every access rather than cached, so assigning a new
                ' ScriptName switches the drawing and hit-test behaviour at once.
                Return ISHGScriptIconManager.GetHandler(ScriptName)
            End Get
        End Property

        <System.ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property GraphObjectType As GraphObjectType
            Get
                Return BeldeTo.GraphObjectType.ScriptIcon
            End Get
        End Property


        <ComponentModel.DisplayName("Skalierung X")>
        <ComponentModel.Category("Geometrie")>
        Public Property ScaleX As Double
            Set(value As Double)
                pScaleX = value
                ' Clearing Matrix discards any transform that was derived from the previous scale,
                ' so the new factor takes effect.
                Matrix = Nothing
            End Set
            Get
                Return pScaleX
            End Get
        End Property

        <ComponentModel.DisplayName("Skalierung Y")>
        <ComponentModel.Category("Geometrie")>
        Public Property ScaleY As Double
            Set(value As Double)
                pScaleY = value
                ' The same as ScaleX: Matrix is reset so the changed Y factor is not masked by an
                ' old transform.
                Matrix = Nothing
            End Set
            Get
                Return pScaleY
            End Get
        End Property

        Public Property AppSpaceUID As Guid

#End Region

#Region "Constructor"
        Public Sub New()
            ' ScriptName stays Nothing here until it is assigned, and every handler-backed
            ' override needs it.
            MyBase.New("", "SCRIPTICON")
        End Sub

        Public Sub New(sriptName As String)
            MyBase.New("", "SCRIPTICON")
            Me.ScriptName = sriptName
        End Sub

        Public Sub New(Name As String, Point As TORTERIOGeometrics.TORTERIOPoint)
            ' Unlike the text objects, this copies Z as well as X and Y.
            MyBase.New(Name, "SCRIPTICON")
            Me.X = Point.X
            Me.Y = Point.Y
            Me.Z = Point.Z
        End Sub

        Public Sub New(Name As String, Point As TORTERIOGeometrics.TORTERIOPoint, scriptName As String)
            MyBase.New(Name, "SCRIPTICON")
            Me.X = Point.X
            Me.Y = Point.Y
            Me.Z = Point.Z
            Me.ScriptName = scriptName
        End Sub
#End Region

#Region "Overrides"

        Public Overrides Sub Draw(g As Drawing.Graphics)
            ScriptHandler.Draw(g, Me)
        End Sub

        Public Overrides Function GetBounds() As RectangleF
            Return ScriptHandler.GetBounds(Me)
        End Function

        Public Overrides Function PointInObject(Point As TORTERIOGeometrics.TORTERIOPoint) As Boolean
            Return ScriptHandler.PointInObject(Point, Me)
        End Function

        Public Overrides Function PointOnObject(Point As TORTERIOGeometrics.TORTERIOPoint) As Integer
            Return ScriptHandler.PointOnObject(Point, Me)
        End Function

        Public Overrides Function AreaIntersects(area() As TORTERIOGeometrics.TORTERIOPoint) As Boolean
            Return ScriptHandler.AreaIntersects(area, Me)
        End Function

        Public Overrides Sub DeselectMe()
            ScriptHandler.DeselectMe(Me)
        End Sub

        Public Overrides Sub SelectMe(Optional MultiSelect As Boolean = False)
            ScriptHandler.SelectMe(Me, MultiSelect)
        End Sub

        Public Overrides Sub AddChild(Child As ISHGBase)
            ' Children are stored by name, with the name as both key and value, and SetAEInfo
            ' records the change.
            pChilds.Add(Child.Name, Child.Name)
            SetAEInfo()
        End Sub

        Public Overrides Sub RemoveChild(Child As ISHGBase)
            pChilds.Remove(Child.Name)
            SetAEInfo()
        End Sub

        Public Overrides Sub UpdateChilds()

        End Sub

        Public Overrides Sub MoveDelta(Point As TORTERIOGeometrics.TORTERIOPoint)
            ' Only the pending delta is stored, and subscribers are notified so the preview
            ' redraws.
            pMoveDelta = Point
            Document.NotifySubscribers(Nothing, Nothing)
        End Sub

        Public Overrides Sub MoveEnd()
            ' The delta is discarded without being added to X or Y.
            pMoveDelta = Nothing
        End Sub

        ''' <summary>
        ''' Rotation has no effect on a script icon, so both rotate hooks are empty.
        ''' </summary>
        Public Overrides Sub RotateDelta(radDegree As Double)
        End Sub

        Public Overrides Sub RotateEnd(abort As Boolean)
        End Sub

        Public Sub MoveGripPoint(GripPoint As ISHGGripPoint, Point As TORTERIOGeometrics.TORTERIOPoint) Implements IGripPointMove.MoveGripPoint
            ScriptHandler.MoveGripPoint(GripPoint, Point, Me)
        End Sub

        Public Overrides Function Copy() As Object
            ' The copy is created through the document so that it is registered there, at (X, Y)
            ' with the same name and script, and CopyBase then copies the shared base state onto
            ' it. Z is not passed.
            Dim retVal As ISHGScriptIcon = Document.AddScriptIcon(Me.Name, New TORTERIOGeometrics.TORTERIOPoint(X, Y), ScriptName)
            CopyBase(retVal)
            Return retVal
        End Function

        Public Sub PopulateSnapPoint(Point As TORTERIOGeometrics.TORTERIOPoint) Implements ISnapPointPopulate.PopulateSnapPoint
            ScriptHandler.PopulateSnapPoint(Point, Me)
        End Sub

#End Region

#Region "ScriptHandler Helper"
        Public Sub SetSelection(selected As Boolean)
            ' Sets only the local flag. Grip points and the document's selection list are left
            ' untouched.
            pSelected = selected
        End Sub

        Public Sub Add2SelectedObject(icon As ISHGScriptIcon, Optional notify As Boolean = True, Optional multiSelect As Boolean = False)
            Document.Add2SelectedObject(icon, notify, multiSelect)
        End Sub

        Public Sub RemoveSelectedObject(icon As ISHGScriptIcon, Optional notify As Boolean = True)
            Document.RemoveSelectedObject(icon, notify)
        End Sub
#End Region

#Region "De/Serialisierung"

        ''' <summary>
        ''' Erzeugt ein Icon aus dem Serializationsstream statt des Standard-Konstruktors
        ''' </summary>
        Public Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New()
            ' Starts from the parameterless base constructor and then restores every field from
            ' the stream through SetObjectDataInternal.
            SetObjectDataInternal(info, context)
        End Sub

        ''' <summary>
        ''' Serialisiert eigene Members in den Serializations-Stream
        ''' </summary>
        Public Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            GetObjectDataInternal(info, context)
        End Sub

        Public Overridable Sub OnDeserialization(sender As Object) Implements IDeserializationCallback.OnDeserialization
            ' This runs after the whole object graph is rebuilt, so pLayer is available and
            ' LayerName can be synchronised from it.
            If Not pLayer Is Nothing Then LayerName = pLayer.Name
        End Sub

#End Region

    End Class
End Namespace
