' Wraps a DataRow as a WinForms tree node that carries its own id and parent id, so callers can
' link nodes into a hierarchy. The row's Name column sets both the node key and its label. Its
' ClassId column picks the image key through SetNodeIcon.
Imports System.Windows.Forms

Namespace FmsTreeNodes
    Public Class fmsNode
        Inherits TreeNode
        Private m_ID As Integer
        Private m_PID As Integer
        Private m_row As DataRow

        Public Sub New(ByVal Id As Integer, ByVal PId As Integer, ByVal Row As DataRow)
            MyBase.New()
            m_ID = Id
            m_PID = PId
            m_row = Row
            ' The row must have Name and ClassId columns, and ClassId must convert to Integer for
            ' SetNodeIcon.
            Name = Row("Name")
            Text = Row("Name")

            SetNodeIcon(Row("ClassId"))
        End Sub

        Public ReadOnly Property ID As Integer
            Get
                Return m_ID
            End Get
        End Property
        Public ReadOnly Property PID As Integer
            Get
                Return m_PID
            End Get
        End Property
        Public ReadOnly Property Row As DataRow
            Get
                Return m_row
            End Get
        End Property
        Private Sub SetNodeIcon(ByVal IconId As Integer)
            Dim IconStr As String
            ' Unknown ids fall back to "objekt", the same key as id 3. The chosen key must exist
            ' in the tree's ImageList for an icon to show.
            Select Case IconId
                Case 2
                    IconStr = "lieg"
                Case 3
                    IconStr = "objekt"
                Case 30
                    IconStr = "lieg_ix"
                Case 31
                    IconStr = "land"
                Case 4
                    IconStr = "gesch"
                Case 10
                    IconStr = "aussenpl"
                Case 11
                    IconStr = "schnitt"
                Case 12
                    IconStr = "ansicht"
                Case Else : IconStr = "objekt"
            End Select
            ImageKey = IconStr
            SelectedImageKey = IconStr
        End Sub
    End Class
End Namespace
