''' <summary>
''' Supplies the text appended to a prompt for an output option. For JSON, it asks in German for
''' bare JSON only, with selection fields given as semicolon-separated value pairs that
''' ReplaceValueStrings splits, and any other option adds nothing.
''' </summary>
Public Class GPTConstants
    Public Const JSON_Prompt As String = "Gib diese Antwort im JSON format zurück und NUR JSON.Formatiere es nicht mit Markdown oder Einrückungen.Nutze keine Escape-Character.Gebe bei Feldern mit Auswahl immer DAS PAAR AN WERTEN MIT getrennt mit Strichpunkten """";"""" und ohne Klammern. Wen ein Feld keine Auswahl hat gebe normal aus."

    Public Shared Function GetProcessingString(procoption As GPTProcessingOption) As String
        Select Case procoption
            Case GPTProcessingOption.JSON
                Return JSON_Prompt
            Case Else
                Return ""
        End Select
    End Function
End Class
