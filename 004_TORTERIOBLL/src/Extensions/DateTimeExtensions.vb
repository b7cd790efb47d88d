' Formats an optional date with FMCommon.ToX14Date, and returns "" when there is no value.
Namespace Extensions
Module DateTimeExtensions

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToX14String(d As Date?) As String
        If Not d.HasValue Then Return ""
        Return FMCommon.ToX14Date(d.Value)
    End Function

End Module
End Namespace
