Namespace WebApiBase

    ''' <summary>
    ''' Marks a class or enum that web functions hand to the web client, so the web server exports
    ''' its shape together with the functions.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Enum Or AttributeTargets.Struct)>
    Public Class WebDataType
        Inherits Attribute
    End Class

    ' The Securable* attributes mark the parameter of a web function that holds the key of the
    ' object the security function checks (an order, an area, a property, ...).
    <AttributeUsage(AttributeTargets.Parameter)> Public Class SecurableAuftragID : Inherits WebFunction.SecurableID : End Class
    <AttributeUsage(AttributeTargets.Parameter)> Public Class SecurableBereichID : Inherits WebFunction.SecurableID : End Class
    <AttributeUsage(AttributeTargets.Parameter)> Public Class SecurableBuchID : Inherits WebFunction.SecurableID : End Class
    <AttributeUsage(AttributeTargets.Parameter)> Public Class SecurableGUID : Inherits WebFunction.SecurableID : End Class
    <AttributeUsage(AttributeTargets.Parameter)> Public Class SecurableLiegID : Inherits WebFunction.SecurableID : End Class
    <AttributeUsage(AttributeTargets.Parameter)> Public Class SecurableObject : Inherits WebFunction.SecurableID : End Class
    <AttributeUsage(AttributeTargets.Parameter)> Public Class SecurableProjectID : Inherits WebFunction.SecurableID : End Class
    <AttributeUsage(AttributeTargets.Parameter)> Public Class SecurableRkvID : Inherits WebFunction.SecurableID : End Class
    <AttributeUsage(AttributeTargets.Parameter)> Public Class SecurableVersionID : Inherits WebFunction.SecurableID : End Class
    <AttributeUsage(AttributeTargets.Parameter)> Public Class SecurableTicketUID : Inherits WebFunction.SecurableID : End Class
    <AttributeUsage(AttributeTargets.Parameter)> Public Class SecurableTypeUID : Inherits WebFunction.SecurableID : End Class

    ''' <summary>
    ''' MIME type of a file extension (with or without the dot).
    ''' </summary>
    Public Class MimeTypeMappings
        Public Shared Function GetMimeForFile(ext As String) As String
            Return System.Web.MimeMapping.GetMimeMapping("x." & If(ext, "").TrimStart("."c))
        End Function
    End Class

End Namespace
