' Abstract TreeNode base that makes every FMS node type report its drawing file path.
Namespace FmsTreeNodes

    Public MustInherit Class cFMSTreeNodeBase
        Inherits TreeNode

        Public MustOverride ReadOnly Property DWFFile() As String

        Protected Sub New()
            MyBase.New()
        End Sub
    End Class

End Namespace
