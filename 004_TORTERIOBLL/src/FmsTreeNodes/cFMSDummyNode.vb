' Tree node with no drawing of its own that carries only two free string tags. Its state is
' written by the base TreeNode serialization followed by m_Tag2 and m_Tag3, and the protected
' constructor reads the same keys back in that order.
Imports System.Runtime.Serialization

Namespace FmsTreeNodes

    <System.Serializable()> _
    Public Class cFMSDummyNode
        Inherits cFMSTreeNodeBase

        Private m_Tag2 As String
        Private m_Tag3 As String


        Public Sub New()
        End Sub

        ''' <summary>
        ''' Both tag keys must be present in the stored data, because SerializationInfo.GetValue
        ''' throws when one is missing.
        ''' </summary>
        Protected Sub New(ByVal si As SerializationInfo, ByVal context As StreamingContext)
            MyBase.Deserialize(si, context)

            m_Tag2 = si.GetValue("m_Tag2", GetType(String))
            m_Tag3 = si.GetValue("m_Tag3", GetType(String))
        End Sub

        Public Property Tag2() As String
            Get
                Return m_Tag2
            End Get
            Set(ByVal value As String)
                m_Tag2 = value
            End Set
        End Property

        Public Property Tag3() As String
            Get
                Return m_Tag3
            End Get
            Set(ByVal value As String)
                m_Tag3 = value
            End Set
        End Property

        Protected Overrides Sub Serialize(si As SerializationInfo, context As StreamingContext)
            MyBase.Serialize(si, context)
            si.AddValue("m_Tag2", m_Tag2, GetType(String))
            si.AddValue("m_Tag3", m_Tag3, GetType(String))
        End Sub

        ''' <summary>
        ''' Always empty, so this node never points to a drawing file.
        ''' </summary>
        Public Overrides ReadOnly Property DWFFile As String
            Get
                Return String.Empty
            End Get
        End Property
    End Class

End Namespace
