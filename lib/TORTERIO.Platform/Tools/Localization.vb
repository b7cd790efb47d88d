' Resolves translated texts by key. A ResourceManager holds the current and fallback language and
' hands every lookup to a DataProviderBase; the JSON provider searches a file parsed once for the
' key under several language names. The manager then fills placeholders from the given parameters,
' and each new manager replaces the shared Instance.
Imports Newtonsoft.Json.Linq

Namespace TORTERIO.Localization

    ''' <summary>Quelle der übersetzten Texte eines ResourceManager.</summary>
    Public MustInherit Class DataProviderBase
        ''' <summary>Text zum Schlüssel in der Sprache (sonst Ersatzsprache) des ResourceManager.</summary>
        Public MustOverride Function GetResource(resourceManager As ResourceManager, resourceKey As String, ParamArray params() As String) As String
    End Class

    ''' <summary>Texte aus einer JSON-Datei: { "de-AT": { "Schlüssel": "Text", ... }, "en": { ... } }.</summary>
    Public Class DataProviderJson
        Inherits DataProviderBase

        ''' <summary>
        ''' The whole file is parsed once in the constructor; later edits to the file are not seen.
        ''' </summary>
        Private ReadOnly m_Texts As JObject

        Public Sub New(jsonFile As String)
            m_Texts = JObject.Parse(IO.File.ReadAllText(jsonFile))
        End Sub

        Public Overrides Function GetResource(resourceManager As ResourceManager, resourceKey As String, ParamArray params() As String) As String
            ' E.g. Language "de-AT" with fallback "en" tries "de-AT", then "en", then "de"; a
            ' Nothing language is looked up under the empty name.
            For Each lang In {resourceManager.Language, resourceManager.FallBackLanguage, resourceManager.RootLanguage}
                Dim text = m_Texts(If(lang, ""))?(resourceKey)
                ' Empty texts count as missing, so the next language is tried.
                If text IsNot Nothing AndAlso text.ToString() <> "" Then Return text.ToString()
            Next
            ' If no language has the key, the key itself is shown.
            Return resourceKey
        End Function
    End Class

    ''' <summary>Liefert übersetzte Texte über einen DataProvider; Platzhalter {0}, {1} ... werden mit params gefüllt.</summary>
    Public Class ResourceManager

        Protected Shared m_Instance As ResourceManager
        Private ReadOnly m_Provider As DataProviderBase

        ''' <summary>Der zuletzt angelegte ResourceManager des Programms.</summary>
        Public Shared ReadOnly Property Instance As ResourceManager
            Get
                Return m_Instance
            End Get
        End Property

        Public Sub New(provider As DataProviderBase, language As String, fallbackLanguage As String)
            m_Provider = provider
            Me.Language = language
            Me.FallBackLanguage = fallbackLanguage
            ' The most recently constructed manager becomes Instance, replacing any earlier one.
            m_Instance = Me
        End Sub

        Public Property Language As String
        Public Property FallBackLanguage As String

        ''' <summary>Die neutrale Sprache zu Language, z.B. "de" zu "de-AT".</summary>
        Public ReadOnly Property RootLanguage As String
            Get
                ' E.g. "de-AT" gives "de", "de" stays "de", Nothing gives "".
                Return If(Language, "").Split("-"c)(0)
            End Get
        End Property

        Public Function GetResource(resourceKey As String, ParamArray params() As String) As String
            Dim text As String = If(m_Provider.GetResource(Me, resourceKey, params), resourceKey)
            ' Without params the text is returned unformatted, so braces in it need no escaping;
            ' with params, braces that are not placeholders make String.Format throw a
            ' FormatException.
            If params IsNot Nothing AndAlso params.Length > 0 Then text = String.Format(text, params)
            Return text
        End Function

    End Class

End Namespace
