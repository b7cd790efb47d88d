Namespace Persons
    ''' <summary>
    ''' A person picker (FPersauswahl, Forms.FIPASelect, Persons.PersonSelector): PNRs and Names
    ''' are ";"-separated lists of the chosen persons.
    ''' </summary>
    Public Interface IPersonSelector
        Property PNRs As String
        Property Names As String
        Property ShowVirtuellePersonen As Boolean
        Function ShowSelector(Optional parent As System.Windows.Forms.IWin32Window = Nothing) As System.Windows.Forms.DialogResult
    End Interface
End Namespace
