Imports System.Data.Common
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports TORTERIO.XMLStructure

Namespace TORTERIO.LLMConnector

    ''' <summary>
    ''' Gespeicherte KI-Prompts: T_AI_Prompts (UID, DisplayName, Prompt) und ihre Zuordnungen
    ''' T_AI_Prompts_ASSIGN (PromptID, ASSIGN_TYPE = TypeKeys, ASSIGN_VALUE).
    ''' </summary>
    Public Class Prompts

        Public Enum TypeKeys
            Modul
            Bereich
            SubBereich
        End Enum

        Public Enum ModulKeys
            WebPlan
            Dokumente
        End Enum

        Public Enum BereichKeys
            Mangel
            Dokument
        End Enum

        Public Enum SubBereichKeys
            Mangelbeschreibung
            Kategorisierung
        End Enum

        Public Shared Function GetPromptList(ds As TORTERIODataSource) As DataTable
            Return ds.RunQuery("SELECT UID, DisplayName FROM T_AI_Prompts ORDER BY DisplayName")
        End Function

        Public Shared Function GetPromptByID(ds As TORTERIODataSource, promptId As String) As String
            Dim value As Object = ds.GetValue("SELECT Prompt FROM T_AI_Prompts WHERE UID = @uid", ds.GetNewParameter("@uid", promptId))
            Return If(value Is Nothing OrElse IsDBNull(value), Nothing, value.ToString())
        End Function

        ''' <summary>
        ''' Der Prompt mit gefüllten Platzhaltern: jeder Schlüssel von propDict (z.B. "$Schlagwörter$") wird durch die
        ''' Auswahl ersetzt, ein Paar "Schlüssel;Wert" je Zeile.
        ''' </summary>
        Public Shared Function GetPromptByID(ds As TORTERIODataSource, promptId As String, propDict As Dictionary(Of String, Dictionary(Of String, String))) As String
            Dim prompt As String = GetPromptByID(ds, promptId)
            If prompt Is Nothing OrElse propDict Is Nothing Then Return prompt
            For Each placeholder In propDict
                Dim values As String = String.Join(vbLf, placeholder.Value.Select(Function(kv) kv.Key & ";" & kv.Value))
                prompt = prompt.Replace(placeholder.Key, values)
            Next
            Return prompt
        End Function

        ''' <summary>Die Prompts (PromptID, DisplayName), denen alle Paare "Typ|Wert" des Filters (mit ";" getrennt) zugeordnet sind.</summary>
        Public Shared Function GetPromptAssignsByBereich(ds As TORTERIODataSource, filter As String) As DataTable
            Dim sql As String = "SELECT p.UID AS PromptID, p.DisplayName FROM T_AI_Prompts p WHERE 1 = 1"
            Dim params As New List(Of DbParameter)
            For Each pair In If(filter, "").Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim kv = pair.Split("|"c)
                If kv.Length <> 2 Then Continue For
                Dim n As Integer = params.Count
                sql &= String.Format(" AND EXISTS (SELECT 1 FROM T_AI_Prompts_ASSIGN a WHERE a.PromptID = p.UID AND a.ASSIGN_TYPE = @t{0} AND a.ASSIGN_VALUE = @v{1})", n, n + 1)
                params.Add(ds.GetNewParameter("@t" & n, kv(0).Trim()))
                params.Add(ds.GetNewParameter("@v" & (n + 1), kv(1).Trim()))
            Next
            Return ds.RunQuery(sql & " ORDER BY p.DisplayName", params.ToArray())
        End Function

        ''' <summary>Beschreibt, wo ein Prompt mit diesen Zuordnungen verwendet wird.</summary>
        Public Shared Function GetAssignDocumentation(ds As TORTERIODataSource, assigns As Dictionary(Of String, String)) As String
            If assigns Is Nothing OrElse assigns.Count = 0 Then Return "Keine Zuordnung: der Prompt wird nur über seine Id verwendet."
            Dim lines = [Enum].GetNames(GetType(TypeKeys)).Where(Function(k) assigns.ContainsKey(k)).Select(Function(k) k & ": " & assigns(k))
            Return "Verwendet in" & vbCrLf & String.Join(vbCrLf, lines)
        End Function

    End Class

    ''' <summary>
    ''' KI-Auswertung von Fotos im WebPlan (Mängel): Prompt mit den Auswahllisten (BGH.RG_LOOKUP, Bereich BauDokuMangel)
    ''' und Zuordnung der Antworten zu deren Ids.
    ''' </summary>
    Public Class WebPlan

        ''' <summary>Antwortfeld → SUBBEREICH der Auswahlliste.</summary>
        Private Shared ReadOnly LookupFields As New Dictionary(Of String, String) From {
            {"Gewerk", "Gewerke"}, {"Dringlichkeit", "Dringlichkeiten"}, {"Art", "Art"}, {"Gefaehrdung", "Gefaehrdungen"}}

        ''' <summary>Der Prompt; für jeden Platzhalter $Feld$ im Text wird die Auswahl als "(Wert;Id)," angehängt.</summary>
        Public Shared Function MakeWebPlanPrompt(ds As TORTERIODataSource, promptId As String) As String
            Dim prompt As String = If(Prompts.GetPromptByID(ds, promptId), "")
            For Each field In LookupFields
                If prompt.IndexOf("$" & field.Key & "$", StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                Dim values As New Text.StringBuilder("Auswahl " & field.Value & ":" & vbNewLine)
                For Each r As DataRow In ds.RunQuery("SELECT ID, VALUE_STR FROM BGH.RG_LOOKUP WHERE Bereich = 'BauDokuMangel' AND SUBBEREICH = @sub ORDER BY Sort, VALUE_STR", ds.GetNewParameter("@sub", field.Value)).Rows
                    values.AppendFormat("({0};{1}),", r("VALUE_STR"), r("ID"))
                Next
                prompt &= vbNewLine & values.ToString()
            Next
            Return prompt
        End Function

        ''' <summary>
        ''' Die Antwort der KI als JSON für den Client: Auswahlfelder als Paar "(Wert;Id)" werden zur Id, ein einzelner
        ''' Wert wird in der Auswahlliste gesucht. Eine Antwort, die kein JSON ist, wird als Fehler gemeldet.
        ''' </summary>
        Public Shared Function PrepareDataForClient(ds As TORTERIODataSource, analyze As String) As String
            Dim cleared = GeneralUtils.ClearOutput(analyze)
            If Not cleared.Item2 Then
                Return If(analyze IsNot Nothing AndAlso analyze.Contains("""error"""), analyze, New JObject From {{"error", "Invalid Answer"}, {"answer", If(analyze, "")}}.ToString(Formatting.None))
            End If
            Dim obj As JObject = CType(cleared.Item1(0), JObject)
            For Each field In LookupFields
                Dim token As JToken = obj.GetValue(field.Key, StringComparison.OrdinalIgnoreCase)
                If token Is Nothing Then Continue For
                Dim parts = token.ToString().Trim("("c, ")"c).Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length = 2 Then
                    obj(CType(token.Parent, JProperty).Name) = parts(1).Trim()
                ElseIf parts.Length = 1 Then
                    Dim id As Object = ds.GetValue("SELECT TOP 1 ID FROM BGH.RG_LOOKUP WHERE Bereich = 'BauDokuMangel' AND SUBBEREICH = @sub AND VALUE_STR = @value ORDER BY Sort",
                                                   ds.GetNewParameter("@sub", field.Value), ds.GetNewParameter("@value", parts(0).Trim()))
                    If id IsNot Nothing AndAlso Not IsDBNull(id) Then obj(CType(token.Parent, JProperty).Name) = JToken.FromObject(id)
                End If
            Next
            Return obj.ToString(Formatting.None)
        End Function

        ''' <summary>Die Auswertungen mehrerer Fotos als JSON-Liste [{ "name": Dateiname, "analysis": Auswertung }].</summary>
        Public Shared Function PrepareOutputsForClient(analyses As List(Of String), names As List(Of String)) As String
            Dim result As New JArray
            For i As Integer = 0 To analyses.Count - 1
                Dim analysis As JToken
                Try
                    analysis = JToken.Parse(analyses(i))
                Catch ex As JsonException
                    analysis = New JValue(analyses(i))
                End Try
                result.Add(New JObject From {{"name", If(i < names.Count, names(i), "")}, {"analysis", analysis}})
            Next
            Return result.ToString(Formatting.None)
        End Function

    End Class

End Namespace
