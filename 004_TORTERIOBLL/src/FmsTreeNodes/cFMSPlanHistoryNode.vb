' Tree node for a past plan whose drawing file path is set from outside through SetDWFFile and
' read through DWFFile. The path is serialized under m_DWFFile after the base TreeNode state.
Imports System.Runtime.Serialization

Namespace FmsTreeNodes

    <System.Serializable()> _
    Public Class cFMSPlanHistoryNode
        Inherits cFMSTreeNodeBase

        Private m_DWFFile As String

        Public Overrides ReadOnly Property DWFFile As String
            Get
                Return m_DWFFile
            End Get
        End Property

        Public Sub New()
        End Sub

        Protected Sub New(ByVal si As SerializationInfo, ByVal context As StreamingContext)
            MyBase.Deserialize(si, context)

            ' The m_DWFFile key must exist in the stored data, or GetValue throws.
            m_DWFFile = si.GetValue("m_DWFFile", GetType(String))
        End Sub

        Public Sub SetDWFFile(ByVal DWFFile As String)
            m_DWFFile = DWFFile
        End Sub

        Protected Overrides Sub Serialize(si As SerializationInfo, context As StreamingContext)
            MyBase.Serialize(si, context)

            si.AddValue("m_DWFFile", m_DWFFile, GetType(String))
        End Sub
    End Class

End Namespace
