Namespace TORTERIO.Software.FM.Web
    ''' <summary>Hilfen zu Planelementen des WebPlans.</summary>
    Public Class Plan
        ''' <summary>Attribute "SCHLÜSSEL:Wert" getrennt durch "\n" (als Text oder Zeilenumbruch) als Wörterbuch; der erste Wert eines Schlüssels gilt.</summary>
        Public Shared Function AttributesToDictonary(attributes As String) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            For Each entry In If(attributes, "").Split({"\n", vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim pos As Integer = entry.IndexOf(":"c)
                If pos <= 0 Then Continue For
                Dim key As String = entry.Substring(0, pos).Trim()
                If Not result.ContainsKey(key) Then result.Add(key, entry.Substring(pos + 1))
            Next
            Return result
        End Function
    End Class
End Namespace
