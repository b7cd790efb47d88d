''' <summary>
''' Status of a course booking; the values are the autoid of T_EVM_STATUS.
''' Company bookings are stored with 5 (Teilnehmer, see FMEventmanagement.InsertFirmaZuTermin).
''' </summary>
Public Enum EnumStatusSchulung
    Vormerkung = 1
    Angemeldet = 2
    Warteliste = 3
    WartelisteDirekt = 4
    Teilnehmer = 5
End Enum

''' <summary>
''' Level of the land register data (FMLDB.IsInUse).
''' </summary>
Public Enum EnumArt
    Bundesland
    Bezirk
    Gemeinde
    Katastralgemeinde
    Grundbuch
End Enum

''' <summary>
''' Result of the area assignment over several rooms (FMFlaechenLayer.SetFL/DeleteFL):
''' Undefined (0) when it failed.
''' </summary>
Public Enum ExState
    Undefined = 0
End Enum

''' <summary>
''' Module whose reference quantities (T_LIEGENSCHAFT_BEZUGSGROESSEN.Modulname) are edited.
''' </summary>
Public Enum EnumModulname
    Liegenschaftsmanagement
End Enum

''' <summary>
''' Which list FEintragAdd edits.
''' </summary>
Public Enum Enum_ModulUnterscheidung
    Schlagwoerter
    Brandschutz
End Enum

''' <summary>
''' How FAuswahl returns the selected keys: quoted text, plain numbers, or as the column holds them.
''' </summary>
Public Enum EnumRueckgabeNumericOrString
    beideTypen
    Numerisch
    Text
End Enum
