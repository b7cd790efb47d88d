Imports System.Runtime.Serialization

Namespace TORTERIO.TORTERIOCollections

    ''' <summary>Zuordnung Name → Text (z.B. Themenfeld → Wert); ein fehlender Schlüssel löst KeyNotFoundException aus.</summary>
    <Serializable()>
    Public Class TORTERIOStringDictonary
        Inherits Dictionary(Of String, String)

        Public Sub New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

    End Class

End Namespace
