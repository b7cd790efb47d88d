''' <summary>
''' Document word (WID) of a module within its category: Bau is the word of the construction
''' documentation photos (category 4000, see Baudoku.Base.DocWordId).
''' </summary>
Public Enum FMSystem
    Bau = 1
End Enum
