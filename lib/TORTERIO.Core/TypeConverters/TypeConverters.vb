' Provides property-grid converters that show and accept Booleans as the German words for yes and
' no, and that edit point and rectangle values as one semicolon-separated line of numbers.
' DoubleListConverter parses and formats that line with the given culture, or the current one if
' none is given. It hands the numbers to two abstract hooks, ToValues and FromValues, which each
' geometry subclass fills with its own field order. Because it derives from
' ExpandableObjectConverter, the grid can also expand the value into its sub-properties.
Imports System.ComponentModel
Imports System.Globalization
Imports TORTERIO.TORTERIOGeometrics

Namespace TORTERIO.TypeConverters

    ''' <summary>Zeigt Wahrheitswerte im Eigenschaftenfenster als "Ja"/"Nein".</summary>
    Public Class BooleanConverter
        Inherits System.ComponentModel.BooleanConverter

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
            If destinationType Is GetType(String) AndAlso TypeOf value Is Boolean Then
                ' Only a Boolean shown as text is translated. Other values and destination types
                ' fall through to the base converter.
                Return If(CBool(value), "Ja", "Nein")
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            If TypeOf value Is String Then
                ' Matching ignores case and surrounding blanks, so " JA " gives True. Any other
                ' text is passed to the base converter, which parses standard Boolean strings such
                ' as "True".
                Select Case CStr(value).Trim().ToLowerInvariant()
                    Case "ja" : Return True
                    Case "nein" : Return False
                End Select
            End If
            Return MyBase.ConvertFrom(context, culture, value)
        End Function
    End Class

    ''' <summary>Gemeinsamer Teil: Text "a; b; c" aus Zahlen und zurück, Unterobjekte aufklappbar.</summary>
    Public MustInherit Class DoubleListConverter
        Inherits ExpandableObjectConverter

        Protected MustOverride Function ToValues(value As Object) As Double()
        Protected MustOverride Function FromValues(values As Double()) As Object

        Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
            Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            If TypeOf value Is String Then
                ' The decimal separator follows this culture. Under a German culture "1,5; 2"
                ' parses as 1.5 and 2, which is why the list separator is ";" and not ",".
                Dim c As CultureInfo = If(culture, CultureInfo.CurrentCulture)
                Dim parts() As String = CStr(value).Split(";"c)
                ' Every part must be a number. An empty or non-numeric part, such as one left by a
                ' trailing ";", makes Double.Parse throw FormatException.
                Return FromValues(parts.Select(Function(p) Double.Parse(p.Trim(), c)).ToArray())
            End If
            Return MyBase.ConvertFrom(context, culture, value)
        End Function

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
            ' Text is excluded so a value that is already a string reaches the base converter
            ' unchanged.
            If destinationType Is GetType(String) AndAlso value IsNot Nothing AndAlso Not TypeOf value Is String Then
                Dim c As CultureInfo = If(culture, CultureInfo.CurrentCulture)
                ' For example, point (1.5, 2, 0) under a German culture becomes "1,5; 2; 0".
                Return String.Join("; ", ToValues(value).Select(Function(d) d.ToString(c)))
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class

    ''' <summary>TORTERIOPoint als "X; Y; Z".</summary>
    Public Class TORTERIOPointConverter
        Inherits DoubleListConverter

        Protected Overrides Function ToValues(value As Object) As Double()
            Dim p As TORTERIOPoint = CType(value, TORTERIOPoint)
            Return New Double() {p.X, p.Y, p.Z}
        End Function

        Protected Overrides Function FromValues(values As Double()) As Object
            ' Missing Y and Z default to 0, so "3" gives point (3, 0, 0). Values after the third
            ' are ignored.
            Return New TORTERIOPoint(values(0), If(values.Length > 1, values(1), 0), If(values.Length > 2, values(2), 0))
        End Function
    End Class

    ''' <summary>TORTERIORectangle als "Links; Unten; Rechts; Oben".</summary>
    Public Class TORTERIORectangleConverter
        Inherits DoubleListConverter

        Protected Overrides Function ToValues(value As Object) As Double()
            Dim r As TORTERIORectangle = CType(value, TORTERIORectangle)
            Return New Double() {r.Left, r.Bottom, r.Right, r.Top}
        End Function

        Protected Overrides Function FromValues(values As Double()) As Object
            ' All four values are required, in the order Left, Bottom, Right, Top. Fewer raise
            ' IndexOutOfRangeException, and extra values are ignored.
            Return New TORTERIORectangle(values(0), values(1), values(2), values(3))
        End Function
    End Class

End Namespace
