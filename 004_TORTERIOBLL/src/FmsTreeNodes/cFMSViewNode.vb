' Saved view of a drawing shown as a tree node. It holds an id, the id of the node it belongs to,
' and a rectangle X, Y, DX, DY that UpdateViewCoords replaces. It derives from TreeNode directly,
' so it has no DWFFile, and serialization adds the six numbers after the TreeNode state.
Imports System.Runtime.Serialization

Namespace FmsTreeNodes


    <System.Serializable()> _
    Public Class cFMSViewNode
        Inherits TreeNode

        Private m_Id As Integer
        Private m_NodeId As Integer
        Private m_X As Double
        Private m_Y As Double
        Private m_DX As Double
        Private m_DY As Double

        Public Sub New(ByVal Id As Integer, ByVal NodeId As Integer, ByVal Name As String, ByVal Desc As String, ByVal X As Double, ByVal Y As Double, ByVal DX As Double, ByVal DY As Double)
            Me.m_Id = Id
            Me.m_NodeId = NodeId
            ' Name keeps the raw value for lookups, and Desc becomes the tooltip.
            Me.Name = Name
            Me.ToolTipText = Desc
            m_X = X
            m_Y = Y
            m_DX = DX
            m_DY = DY
            Me.ImageKey = "View"
            Me.SelectedImageKey = "View"
            ' The reserved name $$STD$$ is displayed as Standard, and an empty name falls through
            ' to (kein Name) on the next line.
            Me.Text = IIf(Name = "$$STD$$", "Standard", Name)
            If Me.Text = String.Empty Then Me.Text = "(kein Name)"
        End Sub

        Protected Sub New(ByVal si As SerializationInfo, ByVal context As StreamingContext)
            MyBase.Deserialize(si, context)
            ' The id is read under m_ID, the key Serialize writes, so both must change together.
            m_Id = si.GetValue("m_ID", GetType(Integer))
            m_NodeId = si.GetValue("m_NodeId", GetType(Integer))

            m_X = si.GetValue("m_X", GetType(Double))
            m_Y = si.GetValue("m_Y", GetType(Double))
            m_DX = si.GetValue("m_DX", GetType(Double))
            m_DY = si.GetValue("m_DY", GetType(Double))
        End Sub

        Public ReadOnly Property Id() As Integer
            Get
                Return m_Id
            End Get
        End Property

        Public ReadOnly Property NodeId() As Integer
            Get
                Return m_NodeId
            End Get
        End Property

        Public ReadOnly Property X() As Double
            Get
                Return m_X
            End Get
        End Property

        Public ReadOnly Property Y() As Double
            Get
                Return m_Y
            End Get
        End Property

        Public ReadOnly Property DX() As Double
            Get
                Return m_DX
            End Get
        End Property

        Public ReadOnly Property DY() As Double
            Get
                Return m_DY
            End Get
        End Property

        ''' <summary>
        ''' Replaces all four values at once without checks, so zero or negative extents are kept as
        ''' given.
        ''' </summary>
        Public Sub UpdateViewCoords(ByVal X As Double, ByVal Y As Double, ByVal DX As Double, ByVal DY As Double)
            m_X = X
            m_Y = Y
            m_DX = DX
            m_DY = DY
        End Sub

        Protected Overrides Sub Serialize(ByVal si As SerializationInfo, ByVal context As StreamingContext)
            MyBase.Serialize(si, context)
            si.AddValue("m_ID", m_Id, GetType(Integer))
            si.AddValue("m_NodeId", m_NodeId, GetType(Integer))
            si.AddValue("m_X", m_X, GetType(Double))
            si.AddValue("m_Y", m_Y, GetType(Double))
            si.AddValue("m_DX", m_DX, GetType(Double))
            si.AddValue("m_DY", m_DY, GetType(Double))
        End Sub

    End Class

End Namespace
