Imports TORTERIO.TORTERIOGeometrics
''' <summary>
''' Point is a drawing-coordinate TORTERIOPoint, the type that TransformMatrix maps.
''' </summary>
Public Interface ISnapPointPopulate


    Sub PopulateSnapPoint(Point As TORTERIOPoint)
End Interface
