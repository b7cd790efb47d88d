Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports TORTERIO.TORTERIOGeometrics
''' <summary>
''' Point is a drawing-coordinate TORTERIOPoint, the type that TransformMatrix maps.
''' </summary>
Public Interface IGripPointMove

    Sub MoveGripPoint(GripPoint As ISHGGripPoint, Point As TORTERIOPoint)
End Interface
