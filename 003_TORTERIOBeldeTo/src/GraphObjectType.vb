''' <summary>
''' Enumerates sixteen drawing object kinds, implicitly numbered 0 to 15 in declaration order, so
''' inserting a member renumbers all later ones.
''' </summary>
Public Enum GraphObjectType
    Arc
    Attribute
    Circle
    Ellipse
    EllipticalArc
    GroupDefinition
    GroupInstance
    Hatch
    Icon

    Linie
    Point
    PolyLine
    ScriptIcon
    SingleText
    Text
    View
End Enum
