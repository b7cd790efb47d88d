Imports System.Runtime.CompilerServices
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects

Public Module GewerkLimitExtensions

    ''' <summary>
    ''' The trade of an element when it is a limit element (test pieces, floors, building parts and the
    ''' outline whose RKV-IDs FMBauDoku.GetBaseRkvIdByPoint takes as the base of new IDs), else -1.
    ''' </summary>
    <Extension>
    Public Function Gewerk_Limit(g As ISHGBase) As Integer
        Select Case g.GewerkID
            Case 49, 61, 208, 62, 207, 88
                Return g.GewerkID
        End Select
        Return -1
    End Function

End Module
