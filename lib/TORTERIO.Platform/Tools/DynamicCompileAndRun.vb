' Compiles Visual Basic or C# source text at run time into an assembly and invokes a method found
' in it. Compile builds the assembly once and caches it, so every RunInstance after the first
' reuses it; UserObjects, however, are read again on each run and injected into the instance
' before the method is called. Compilation errors surface as an InvalidOperationException from
' RunInstance.
Imports System.CodeDom.Compiler
Imports System.Reflection

Namespace TORTERIO.DynamicCompileAndRun

    Public Enum LanguageType
        VisualBasic
        CSharp
    End Enum

    ''' <summary>
    ''' Übersetzt Programmcode zur Laufzeit (CodeDom) und ruft eine Methode einer seiner Klassen auf. Die
    ''' UserObjects werden vorher den gleichnamigen öffentlichen Feldern/Eigenschaften der Instanz zugewiesen.
    ''' </summary>
    Public Class CompileEngine

        Private ReadOnly m_Code As String
        Private ReadOnly m_Language As LanguageType
        Private ReadOnly m_EntryName As String
        Private ReadOnly m_ReferenceLoadedAssemblies As Boolean
        Private ReadOnly m_InMemory As Boolean
        ''' <summary>
        ''' Set by the first successful Compile; stays Nothing after a failed one, so the next call
        ''' compiles again.
        ''' </summary>
        Private m_Assembly As Assembly

        ''' <summary>
        ''' Keys match field and property names regardless of case, and a key differing only in case
        ''' replaces the existing entry.
        ''' </summary>
        Public ReadOnly Property UserObjects As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <param name="entryName">Name der Methode, über die der Code gestartet wird.</param>
        ''' <param name="referenceLoadedAssemblies">Alle geladenen Assemblies des Programms referenzieren.</param>
        ''' <param name="inMemory">Die übersetzte Assembly nur im Speicher erzeugen.</param>
        Public Sub New(code As String, language As LanguageType, entryName As String, referenceLoadedAssemblies As Boolean, inMemory As Boolean)
            m_Code = code
            m_Language = language
            m_EntryName = entryName
            m_ReferenceLoadedAssemblies = referenceLoadedAssemblies
            m_InMemory = inMemory
        End Sub

        Private Function Compile() As Assembly
            ' Code, language and options are fixed in the constructor, so the cached assembly
            ' stays valid for the lifetime of the object.
            If m_Assembly IsNot Nothing Then Return m_Assembly
            Using provider As CodeDomProvider = CodeDomProvider.CreateProvider(If(m_Language = LanguageType.VisualBasic, "VisualBasic", "CSharp"))
                Dim options As New CompilerParameters With {.GenerateInMemory = m_InMemory, .GenerateExecutable = False}
                options.ReferencedAssemblies.AddRange({"System.dll", "System.Core.dll", "System.Data.dll", "System.Xml.dll", "System.Drawing.dll", "System.Windows.Forms.dll", "Microsoft.VisualBasic.dll"})
                If m_ReferenceLoadedAssemblies Then
                    ' Dynamic assemblies and those loaded without a file have no path the compiler
                    ' could reference, so they are left out.
                    For Each asm In AppDomain.CurrentDomain.GetAssemblies().Where(Function(a) Not a.IsDynamic AndAlso Not String.IsNullOrEmpty(a.Location))
                        If Not options.ReferencedAssemblies.Contains(asm.Location) Then options.ReferencedAssemblies.Add(asm.Location)
                    Next
                End If
                Dim result As CompilerResults = provider.CompileAssemblyFromSource(options, m_Code)
                If result.Errors.HasErrors Then
                    ' Only errors are listed, each with its line and message; warnings alone never
                    ' stop compilation.
                    Throw New InvalidOperationException("Fehler beim Übersetzen:" & vbCrLf & String.Join(vbCrLf, result.Errors.Cast(Of CompilerError)().Where(Function(e) Not e.IsWarning).Select(Function(e) String.Format("Zeile {0}: {1}", e.Line, e.ErrorText))))
                End If
                m_Assembly = result.CompiledAssembly
            End Using
            Return m_Assembly
        End Function

        ''' <summary>Legt eine Instanz der Klasse an, die die Methode enthält, übergibt die UserObjects und ruft die Methode auf.</summary>
        Public Function RunInstance(methodName As String, args As Object()) As Object
            ' A null or empty methodName falls back to the entry name given to the constructor.
            Dim name As String = If(String.IsNullOrEmpty(methodName), m_EntryName, methodName)
            ' Classes are searched in the order GetTypes returns them, and the first with a public
            ' method of that name in any case is used; overloads of that name in one class make
            ' GetMethod throw an AmbiguousMatchException.
            For Each t In Compile().GetTypes().Where(Function(x) x.IsClass AndAlso Not x.IsAbstract)
                Dim m As MethodInfo = t.GetMethod(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.IgnoreCase)
                If m Is Nothing Then Continue For
                ' Static methods run without an instance; otherwise the class needs a public
                ' parameterless constructor.
                Dim instance As Object = If(m.IsStatic, Nothing, Activator.CreateInstance(t))
                For Each uo In UserObjects
                    Dim f As FieldInfo = t.GetField(uo.Key, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.IgnoreCase)
                    ' A field wins over a property of the same name; keys matching neither, or
                    ' only a read-only property, are skipped.
                    If f IsNot Nothing Then f.SetValue(instance, uo.Value) : Continue For
                    Dim p As PropertyInfo = t.GetProperty(uo.Key, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.IgnoreCase)
                    If p IsNot Nothing AndAlso p.CanWrite Then p.SetValue(instance, uo.Value)
                Next
                ' args must match the method's parameters in count and type; its return value, or
                ' Nothing for a Sub, is passed on.
                Return m.Invoke(instance, args)
            Next
            Throw New MissingMethodException("Methode " & name & " nicht gefunden")
        End Function

    End Class

End Namespace
