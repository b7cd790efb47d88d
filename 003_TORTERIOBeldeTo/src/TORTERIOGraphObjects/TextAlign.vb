' Defines text alignment values with explicit numbers that do not follow declaration order. The
' Top, Middle and Bottom rows with Left, Center and Right take 1 to 9, and the remaining members
' take 10 to 24.
Namespace TORTERIOGraphObjects

Public Enum TextAlign
    BottomLeft = 7
    BottomCenter = 8
    BottomRight = 9
    BaseLeft = 10
    BaseCenter = 11
    BaseRight = 12
    BaseAlign = 13
    BottomAlign = 14
    MiddleAlign = 15
    TopAlign = 16
    BaseFit = 17
    BottomFit = 18
    MiddleFit = 19
    TopFit = 20

    MiddleLeft = 4
    MiddleCenter = 5
    MiddleRight = 6

    TopLeft = 1
    TopCenter = 2
    TopRight = 3

    BaseMid = 21
    BottomMid = 22
    MiddleMid = 23
    TopMid = 24

End Enum
End Namespace
