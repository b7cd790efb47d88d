Namespace TORTERIO.TORTERIOObjectLibrary

    ''' <summary>Anlage- und Änderungsinformationen eines Objekts (wer, wann, an welchem Rechner).</summary>
    Public Interface IObjectSyncInfo
        Property CreateDateTime As String
        Property CreateUser As String
        Property CreateComputer As String
        Property AEDateTime As String
        Property AEUser As String
        Property AEComputer As String
        Property AEComment As String
        ''' <summary>Setzt die Änderungsinformation auf jetzt, aktuellen Benutzer und Rechner.</summary>
        Sub SetAEInfo()
        ''' <summary>Setzt die Anlageinformation auf jetzt, aktuellen Benutzer und Rechner.</summary>
        Sub SetCreateInfo()
        Sub SetAEComment(ByVal Comment As String)
        ''' <summary>Nimmt das mit SuspendAE angehaltene Nachführen der Änderungsinformation wieder auf.</summary>
        Sub ResumeAE()
        Sub SuspendAE()
    End Interface

    ''' <summary>Objekt mit eindeutigem Schlüssel.</summary>
    Public Interface IKeyValue
        Function GetKey() As Object
    End Interface

    ''' <summary>Objekt, das eine eigenständige Kopie von sich liefert.</summary>
    Public Interface ICopyAble
        Function Copy() As Object
    End Interface

End Namespace
