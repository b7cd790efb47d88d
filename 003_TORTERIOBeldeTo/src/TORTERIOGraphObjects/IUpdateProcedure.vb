' Declares UpdateElement, which takes two Object arguments ByRef, so an implementation may replace
' either, and returns a Boolean.
Namespace TORTERIOGraphObjects
Public Interface IUpdateProcedure
    Function UpdateElement(ByRef Base As Object, ByRef Target As Object) As Boolean


End Interface

End Namespace
