Namespace TORTERIO.LLMConnector
    Public Class Prompts
        Public Shared Function GetPromptAssignsByBereich(ds As XMLStructure.TORTERIODataSource, filter As String) As DataTable
            Return Nothing
        End Function
    End Class
End Namespace
