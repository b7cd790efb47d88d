' Returns the replacement for an empty string; VB's = also treats Nothing as empty, so Nothing is
' replaced too.
Namespace Extensions
Public Module StringExtensions

    <System.Runtime.CompilerServices.Extension()>
    Public Function IfEmpty(str As String, replacementString As String) As String
        Return If(str = String.Empty, replacementString, str)
    End Function

End Module
End Namespace
