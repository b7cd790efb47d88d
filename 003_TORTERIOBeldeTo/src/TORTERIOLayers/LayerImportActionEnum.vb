' Lists three action values, None, AttachNew and DeleteOld, implicitly numbered 0, 1 and 2.
Namespace TORTERIOLayers

Public Enum LayerImportActionEnum
    None
    AttachNew
    DeleteOld
End Enum
End Namespace
