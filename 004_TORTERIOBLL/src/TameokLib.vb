''' <summary>
''' Defines clear-text or JSON processing options and constants holding model identifier strings.
''' </summary>
Public Enum GPTProcessingOption
    ClearText
    JSON
End Enum
Structure GPTModels
    Public Const GPT35 As String = "gpt-3.5-turbo"
    Public Const GPT4O As String = "gpt-4o"
    Public Const GPT4M As String = "gpt-4mini"
End Structure
