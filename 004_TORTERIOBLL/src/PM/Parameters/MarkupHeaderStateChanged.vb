' Holds six strings as auto-properties: a header uid, a DWF name, a DWG name, a new state, an old
' state and a path link. Together they form an XML-serializable parameter object.
Namespace PM.Parameters
    ''' <summary>
    ''' Die Parameter-Klasse zum Ändern der DWG-Properties durch FMS.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable(), System.Xml.Serialization.XmlRoot()> Public Class MarkupHeaderStateChanged
        Public Property HeaderUid As String
        Public Property DwfName As String
        Public Property DwgName As String
        Public Property NewState As String
        Public Property OldState As String
        Public Property DwgPathLink As String
        ''' <summary>
        ''' Default Constructor für die Serialisierung
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Parameter names differ from the property names only in case. Because VB ignores case,
        ''' Me. is needed to reach the properties rather than the parameters.
        ''' </summary>
        Public Sub New(ByVal headerUid As String, ByVal dwfName As String, ByVal dwgName As String, ByVal newState As String, ByVal oldState As String, ByVal dwgPathLink As String)
            Me.HeaderUid = headerUid
            Me.DwfName = dwfName
            Me.DwgName = dwgName
            Me.NewState = newState
            Me.OldState = oldState
            Me.DwgPathLink = dwgPathLink
        End Sub
    End Class
End Namespace
