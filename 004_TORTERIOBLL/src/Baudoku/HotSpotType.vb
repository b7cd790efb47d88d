Namespace Baudoku
    ''' <summary>
    ''' KAMERA: the hot spot leads to another 360° camera; MANGEL: it shows a defect.
    ''' </summary>
    Public Enum HotSpotType
        KAMERA
        MANGEL
    End Enum
End Namespace
