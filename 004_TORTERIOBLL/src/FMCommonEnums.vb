Partial Public Class FMCommon
    ''' <summary>
    ''' Group levels (ISecurityPolicy.GroupLevel) of the IT user groups that get project rights
    ''' through their role: Liegenschaftsreferate (500), Immobiliencenter (600), Projektleiter (700),
    ''' 800, and the Referatsleiter, who see the projects of their Bauleiter.
    ''' </summary>
    Public Enum EDVGruppenLevel
        Gruppe_500 = 500
        Gruppe_600 = 600
        Gruppe_700 = 700
        Gruppe_800 = 800
        Referatsleiter = 900
    End Enum
End Class

Partial Public Class FMPerson
    ''' <summary>
    ''' Person types (PersType) that the person picker checks row by row: company persons and
    ''' contact persons of a company (their property comes from the company) and internal persons
    ''' (checked by their Dienstort).
    ''' </summary>
    Public Enum PersonType
        Kundenberater = 10
        Firma = PerstypeFirmenPerson
        Liegenschaft = PerstypeFirmenAnsprPerson
    End Enum
End Class
