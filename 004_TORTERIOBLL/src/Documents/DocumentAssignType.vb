Namespace Documents
    ''' <summary>
    ''' Kind of object a document is assigned to (T_DOC_ASSIGN.AssignType): a defect, a comment on
    ''' a defect or a comment on a work order.
    ''' </summary>
    Public Enum DocumentAssignType
        None = 0
        Mangel = 1
        MangelComment = 2
        ATVComment = 3
    End Enum
End Namespace
