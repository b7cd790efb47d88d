Partial Public Class FMBauDoku
    ''' <summary>
    ''' State of a defect or a defect position coming from the documentation app: only Added ones
    ''' are written by ImportMaengelFromDoku.
    ''' </summary>
    Public Enum MangelState
        Unchanged
        Added
    End Enum
End Class
