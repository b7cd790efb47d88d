Imports System.ComponentModel

''' <summary>
''' Text of an enum value: its Description attribute, otherwise its name.
''' </summary>
Public Module EnumDescription
    Public Function GetEnumDescription(Of T)(value As T) As String
        Dim field = value.GetType().GetField(value.ToString())
        Dim attr = If(field Is Nothing, Nothing, CType(Attribute.GetCustomAttribute(field, GetType(DescriptionAttribute)), DescriptionAttribute))
        Return If(attr Is Nothing, value.ToString(), attr.Description)
    End Function
End Module
