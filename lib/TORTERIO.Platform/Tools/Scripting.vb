Imports IronPython.Hosting
Imports Microsoft.Scripting.Hosting

Namespace TORTERIO.Scripting.Irony

    ''' <summary>Führt Skripte aus (Python über IronPython); Variablen werden dem Skript vorher übergeben.</summary>
    Public Class ScriptHost

        Public Enum ScriptLanguage
            Python
        End Enum

        Private ReadOnly m_Variables As New Dictionary(Of String, Object)

        ''' <summary>Variable, die das Skript unter diesem Namen sieht.</summary>
        Public Property Variable(name As String) As Object
            Get
                Dim value As Object = Nothing
                m_Variables.TryGetValue(name, value)
                Return value
            End Get
            Set(value As Object)
                m_Variables(name) = value
            End Set
        End Property

        ''' <summary>Führt das Skript aus; danach enthalten die Variablen die Werte, die das Skript gesetzt hat.</summary>
        Public Sub RunScript(code As String, language As ScriptLanguage)
            Dim engine As ScriptEngine = Python.CreateEngine()
            Dim scope As ScriptScope = engine.CreateScope()
            For Each v In m_Variables
                scope.SetVariable(v.Key, v.Value)
            Next
            engine.Execute(If(code, ""), scope)
            For Each name In scope.GetVariableNames()
                If m_Variables.ContainsKey(name) Then m_Variables(name) = scope.GetVariable(name)
            Next
        End Sub

    End Class

End Namespace
