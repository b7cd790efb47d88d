Imports TORTERIO.XMLStructure

Partial Public Class LLMExtensions

    ''' <summary>
    ''' Removes the assignment of the given type from a prompt (T_AI_Prompts_Assign).
    ''' </summary>
    Private Shared Sub DeleteAssign(ds As TORTERIODataSource, promptId As String, assignType As Integer)
        ds.ExcecuteNonQuery("DELETE FROM T_AI_Prompts_Assign WHERE PromptID=@promptid AND ASSIGN_TYPE=@type",
                            ds.GetNewParameter("@promptid", promptId), ds.GetNewParameter("@type", assignType.ToString))
    End Sub

End Class
