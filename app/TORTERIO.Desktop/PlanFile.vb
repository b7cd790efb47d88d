Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.VisualBasic.CompilerServices
Imports TORTERIO.BeldeTo.TORTERIODocuments

''' <summary>
''' Zeichnungsdatei: das ISHGDocument, wie es sich selbst serialisiert (ISerializable), mit dem
''' BinaryFormatter; nach dem Laden InitAfterDeserialize. Grafikobjekte speichern alle ihre Felder,
''' auch die Merker ihrer Static-Variablen (StaticLocalInitFlag). Unter .NET Framework ist dieser
''' Typ serialisierbar, in Monos Microsoft.VisualBasic nicht: ein Surrogat schreibt und liest dort
''' sein einziges Feld State, wie es die Serialisierung des Typs selbst tut.
''' </summary>
Public Module PlanFile

    Public Sub Save(doc As ISHGDocument, path As String)
        Using fs As New FileStream(path, FileMode.Create)
            Formatter().Serialize(fs, doc)
        End Using
    End Sub

    Public Function Open(path As String) As ISHGDocument
        Dim doc As ISHGDocument
        Using fs As New FileStream(path, FileMode.Open, FileAccess.Read)
            doc = CType(Formatter().Deserialize(fs), ISHGDocument)
        End Using
        doc.InitAfterDeserialize()
        Return doc
    End Function

    Private Function Formatter() As BinaryFormatter
        Dim selector As New SurrogateSelector()
        selector.AddSurrogate(GetType(StaticLocalInitFlag), New StreamingContext(StreamingContextStates.All), New InitFlagSurrogate())
        Return New BinaryFormatter() With {.SurrogateSelector = selector}
    End Function

    Private Class InitFlagSurrogate
        Implements ISerializationSurrogate

        Public Sub GetObjectData(obj As Object, info As SerializationInfo, context As StreamingContext) Implements ISerializationSurrogate.GetObjectData
            info.AddValue("State", CType(obj, StaticLocalInitFlag).State)
        End Sub

        Public Function SetObjectData(obj As Object, info As SerializationInfo, context As StreamingContext, selector As ISurrogateSelector) As Object Implements ISerializationSurrogate.SetObjectData
            CType(obj, StaticLocalInitFlag).State = info.GetInt16("State")
            Return obj
        End Function
    End Class

End Module
