Namespace Attributes
    ''' <summary>
    ''' Marks the property of a PM event parameter that holds the key of the object the event
    ''' belongs to.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class ELDATIAId
        Inherits Attribute
    End Class
End Namespace
