' Folder node for plans that holds two free string tags and no drawing file. It serializes the
' base TreeNode state plus m_Tag2 and m_Tag3. On reading it walks the stored entries, so data that
' lacks either tag still loads.
Imports System.Runtime.Serialization

Namespace FmsTreeNodes

    <System.Serializable()> _
    Public Class cFMSPlanFolderNode
        Inherits cFMSTreeNodeBase

        Private m_Tag2 As String
        Private m_Tag3 As String


        Public Sub New()
        End Sub

        Protected Sub New(ByVal si As SerializationInfo, ByVal context As StreamingContext)
            MyBase.Deserialize(si, context)
            ' Enumerating the entries and matching them by name means a missing tag key leaves
            ' that field Nothing instead of throwing, and unknown entries are ignored.
            Dim e As SerializationInfoEnumerator = si.GetEnumerator

            While e.MoveNext
                Dim f = e.Current
                Select Case f.Name
                    Case "m_Tag2" : m_Tag2 = si.GetValue("m_Tag2", GetType(String))
                    Case "m_Tag3" : m_Tag3 = si.GetValue("m_Tag3", GetType(String))
                End Select
            End While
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

        Public Overrides ReadOnly Property DWFFile As String
            Get
                ' Folders have no drawing, so the path is always empty.
                Return String.Empty
            End Get
        End Property
    End Class

End Namespace
