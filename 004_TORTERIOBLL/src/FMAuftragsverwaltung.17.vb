' Holds the data shapes and string constants for order management, nested in the partial class
' FMAuftragsverwaltung; none of it runs logic. CalenderPlanning groups CalenderAppointments under
' a name and keeps their dates as strings. PlanningCalendarRow groups CalendarAppointment entries,
' which carry typed dates, display text and a link to a base element by type and ID. Enums give
' numeric order status codes, a private set of workflow status codes and a ranking of calendar
' groups. The structures serve only as holders of constants for table names, column names,
' assignment type keys and configuration key names, so callers can share one spelling instead of
' repeating literal strings.
Imports TORTERIO.BLL.WebApiBase

Partial Public Class FMAuftragsverwaltung

    ''' <summary>
    ''' Kalenderplanung
    ''' </summary>
    Partial Public Class CalenderPlanning
        ''' <summary>
        ''' Initialised inline with an empty list, so appointments can be added to a new
        ''' CalenderPlanning at once without a null check; it is Nothing only if a caller assigns
        ''' Nothing.
        ''' </summary>
        Public Property Appointments As New List(Of CalenderAppointments)
        Public Property Name As String
    End Class

    ''' <summary>
    ''' A lighter counterpart of CalendarAppointment that keeps only a start and an end.
    ''' </summary>
    Public Class CalenderAppointments
        ''' <summary>
        ''' Start and end are plain strings here, unlike the Date properties of CalendarAppointment;
        ''' nothing in this class checks their format or that StartDate lies before EndDate.
        ''' </summary>
        Public Property StartDate As String
        Public Property EndDate As String
    End Class

    ''' <summary>
    ''' One row of a planning calendar with its own icon, title and text; both lists start empty and
    ''' hold the same CalendarAppointment type, so interval headers are stored as appointment
    ''' entries with their own dates and texts.
    ''' </summary>
    Public Class PlanningCalendarRow
        Public Property Icon As String
        Public Property Title As String
        Public Property Text As String
        Public Property Appointments As New List(Of CalendarAppointment)
        Public Property IntervalHeaders As New List(Of CalendarAppointment)
    End Class

    ''' <summary>
    ''' Unlike the other calendar types here, this one is marked with the WebDataType attribute.
    ''' </summary>
    <WebDataType>
    Public Class CalendarAppointment
        ''' <summary>
        ''' Date properties left unset keep Date's default value of midnight on 1 January of year 1,
        ''' so an unfilled appointment does not show up as Nothing.
        ''' </summary>
        Public Property StartDate As Date
        Public Property EndDate As Date
        ''' <summary>
        ''' The week, month and year end dates are separate settable values; no code here derives
        ''' them from EndDate, so each must be set by the code that fills the object.
        ''' </summary>
        Public Property EndDateWeek As Date
        Public Property EndDateMonth As Date
        Public Property EndDateYear As Date
        Public Property Icon As String
        Public Property Title As String
        Public Property Text As String
        Public Property Description As String
        ''' <summary>
        ''' Type is free text with no enum behind it, so any string is accepted.
        ''' </summary>
        Public Property Type As String
        ''' <summary>
        ''' Defaults to False when not set.
        ''' </summary>
        Public Property Tentative As Boolean
        Public Property StatusColor As String
        ''' <summary>
        ''' BaseElementType and BaseElementID together identify a base element by type name and
        ''' integer ID; the ID is 0 when it is not set.
        ''' </summary>
        Public Property BaseElementType As String
        Public Property BaseElementID As Integer
    End Class


    ''' <summary>
    ''' Der Status eines Auftrags
    ''' </summary>
    Public Enum AuftragStatus As Integer
        ''' <summary>
        ''' Offen, Status 10
        ''' </summary>
        Offen = 10
        ''' <summary>
        ''' Wartend, Status 30
        ''' </summary>
        Wartend = 30
        ''' <summary>
        ''' Abgeschlossen, Status 50
        ''' </summary>
        Abgeschlossen = 50
        ''' <summary>
        ''' Gelöscht, Status 70
        ''' </summary>
        Geloescht = 70
        ''' <summary>
        ''' Permanent Gelöscht
        ''' </summary>
        PermanentGeloescht = 700
        ''' <summary>
        ''' Reserviert
        ''' </summary>
        Reserviert = 999
    End Enum

    ''' <summary>
    ''' Private, so these codes are usable only inside FMAuftragsverwaltung; being Integer-backed, a
    ''' value converts to and from Integer with a cast, and an Integer outside the listed values
    ''' still converts without error.
    ''' </summary>
    Private Enum BAStatus As Integer
        ''' <summary>
        ''' HA_ codes run from 6010 to 6091 in steps of ten, with 6021, 6031 and 6091 placed between
        ''' those steps next to the code before them.
        ''' </summary>
        HA_inAuftragserstellung = 6010
        HA_inAngebotserstellung = 6020
        HA_FreigabeAngebot = 6021
        HA_PruefungdurchAntragsteller = 6030
        HA_inKostenfreigabe = 6031
        HA_Durchfuehrung = 6040
        HA_Durchgefuehrt = 6050
        HA_Fakturiert = 6060
        HA_SAPVerbucht = 6070
        HA_Abgeschlossen = 6080
        HA_Vorlage = 6090
        HA_abgelehnt = 6091
        ''' <summary>
        ''' Each prefix has its own block: SubAng 6101 to 6102, PosAng 6110 to 6114, SubGen 6201 to
        ''' 6203, PosGen 6211 to 6214, SubAus 6301 to 6302, PosAus 6310 to 6314 and SubGenZHS 6401
        ''' to 6405; for example 6213 lies in the PosGen block.
        ''' </summary>
        SubAng_Offen = 6101
        SubAng_Abgeschlossen = 6102
        PosAng_nichtbearbeitet = 6110
        PosAng_nichtbeteiligt = 6111
        PosAng_inbearbeitung = 6112
        PosAng_erledigt = 6113
        PosAng_abgelehnt = 6114
        ''' <summary>
        ''' The SubGenZHS codes are declared before the SubGen codes, but every member has an
        ''' explicit value, so the order of declaration changes no value.
        ''' </summary>
        SubGenZHS_Offen = 6401
        SubGenZHS_Genehmigt = 6402
        SubGenZHS_abgelehnt = 6403
        SubGenZHS_Geschlossen = 6404
        SubGenZHS_Ruecksprache = 6405
        SubGen_Offen = 6201
        SubGen_Genehmigt = 6202
        SubGen_abgelehnt = 6203
        PosGen_Offen = 6211
        PosGen_Genehmigt = 6212
        PosGen_abgelehnt = 6213
        PosGen_Geschlossen = 6214
        SubAus_Offen = 6301
        SubAus_Abgeschlossen = 6302
        PosAus_nichtbearbeitet = 6310
        PosAus_nichtbeteiligt = 6311
        PosAus_inDurchfuehrung = 6312
        PosAus_Durchfuehrungabgeschlossen = 6313
        PosAus_fakturiert = 6314
    End Enum

    ''' <summary>
    '''  Rang der Gruppen im Kalender
    ''' </summary>
    Public Enum CalendarResourceGroupEnum As Integer
        ''' <summary>
        ''' Keine Gruppe
        ''' </summary>
        Keine = 0
        ''' <summary>
        ''' Standort
        ''' </summary>
        Standort = 1
        ''' <summary>
        ''' Auftraggeber
        ''' </summary>
        Auftraggeber = 2
        ''' <summary>
        ''' Bearbeiter
        ''' </summary>
        Bearbeiter = 3
        ''' <summary>
        ''' Ausführende
        ''' </summary>
        Ausfuehrende = 4
        ''' <summary>
        ''' Kurztitel
        ''' </summary>
        Kurztitel = 5
    End Enum


    ''' <summary>
    ''' Konstanten für Tabellennamen der Auftragsverwaltung
    ''' </summary>
    Public Structure AtvUniTableNames
        ''' <summary>
        ''' A Visual Basic structure must declare at least one instance field or event, and
        ''' constants do not count, so this unused field lets the structure compile; the same holds
        ''' for the other structures here.
        ''' </summary>
        Private i As Integer
        ''' <summary>
        ''' Aufträge
        ''' </summary>
        Public Const Auftraege As String = "Aufträge"
        ''' <summary>
        ''' Positionen
        ''' </summary>
        Public Const Positionen As String = "Positionen"
        ''' <summary>
        ''' Subaufträge
        ''' </summary>
        Public Const Subauftraege As String = "Subaufträge"
        ''' <summary>
        ''' Gesamtaufträge
        ''' </summary>
        Public Const Gesamtauftraege As String = "Gesamtaufträge"
    End Structure

    ''' <summary>
    ''' Constant column names; every value spells its own identifier exactly, so
    ''' ATVFields.Beginndatum and the literal "Beginndatum" are interchangeable.
    ''' </summary>
    Public Structure ATVFields
        Public Const ID As String = "ID"
        Public Const Auftragsnummer As String = "Auftragsnummer"
        Public Const Kurztitel As String = "Kurztitel"
        Public Const Langtitel As String = "Langtitel"
        Public Const Bemerkung As String = "Bemerkung"
        Public Const Auftraggeber As String = "Auftraggeber"
        Public Const Bearbeiter As String = "Bearbeiter"
        Public Const CRDAT As String = "CRDAT"
        Public Const CRUID As String = "CRUID"
        Public Const CHDAT As String = "CHDAT"
        Public Const CHUID As String = "CHUID"
        Public Const Beginndatum As String = "Beginndatum"
        Public Const Endedatum As String = "Endedatum"
        Public Const Erledigungsdatum As String = "Erledigungsdatum"
        Public Const StatusNum As String = "StatusNum"
        Public Const StatusBem As String = "StatusBem"
        Public Const GenPfl As String = "GenPfl"
        Public Const ParentID As String = "ParentID"
        Public Const IsPos As String = "IsPos"
        Public Const Kategorie As String = "Kategorie"
        Public Const OKategorie As String = "OKategorie"
        Public Const Dienststelle As String = "Dienststelle"
        Public Const Kostenstelle As String = "Kostenstelle"
        Public Const Standort As String = "Standort"
        Public Const NummerIntern As String = "NummerIntern"
        Public Const Genehmigungspflicht As String = "Genehmigungspflicht"
        Public Const DION As String = "DION"
        Public Const IAntrag As String = "IAntrag"
        Public Const gendat As String = "gendat"
        Public Const Antragnr As String = "Antragnr"
        Public Const GenTyp As String = "GenTyp"
        Public Const Firma As String = "Firma"
        Public Const FirmaAnsprechId As String = "FirmaAnsprechId"
        Public Const FirmaPostId As String = "FirmaPostId"
        Public Const Prioritaet As String = "Prioritaet"
        Public Const Bereich As String = "Bereich"
        Public Const Wiedervorlagedatum As String = "Wiedervorlagedatum"
        Public Const Anlage As String = "Anlage"
        Public Const AddRooms As String = "AddRooms"
        Public Const Schadensfeststeller As String = "Schadensfeststeller"
        Public Const TechBemerkung As String = "TechBemerkung"
        Public Const IsPrinted As String = "IsPrinted"
        Public Const Meldedatum As String = "Meldedatum"
        Public Const Ausfuehrende As String = "Ausfuehrende"
        Public Const InterneVerrechnung As String = "InterneVerrechnung"
        Public Const VergabeTyp As String = "VergabeTyp"
        Public Const Projekt As String = "Projekt"
        Public Const ZeitGesch As String = "ZeitGesch"
        Public Const KostenGesch As String = "KostenGesch"
        Public Const Anweisungen As String = "Anweisungen"
        Public Const GewaehrEnde As String = "GewaehrEnde"
        Public Const FolgeAuftrag As String = "FolgeAuftrag"
        Public Const Organisationseinheit As String = "Organisationseinheit"
        Public Const Vertragsleistung As String = "Vertragsleistung"
        Public Const MaxVergabe As String = "MaxVergabe"
        Public Const Color As String = "Color"
        Public Const EditID As String = "EditID"
        ''' <summary>
        ''' These two are upper case, unlike most names here, so they match only where the string is
        ''' written the same way in a case-sensitive comparison.
        ''' </summary>
        Public Const AUFTRAGSNUMMER_JAHR As String = "AUFTRAGSNUMMER_JAHR"
        Public Const AUFTRAGSNUMMER_NUMMER As String = "AUFTRAGSNUMMER_NUMMER"
        ''' <summary>
        ''' The same required instance field as in AtvUniTableNames; placing it after the constants
        ''' makes no difference.
        ''' </summary>
        Private i As Integer
    End Structure

    Public Structure ATVAssignTypes
        Private i As Integer
        Public Const MTID As String = "MTID"
        ''' <summary>
        ''' Unlike the other members here, these two values differ from their identifiers (upper
        ''' case, and MANGEL_UID has an underscore), so code must use the constant and not the
        ''' member name as a string.
        ''' </summary>
        Public Const MTAssignUid As String = "MTASSIGNUID"
        Public Const MangelUid As String = "MANGEL_UID"
        Public Const Brandschutzrundgangmangel As String = "Brandschutzrundgangmangel"
        Public Const Brandschutzeigenkontrollmangel As String = "Brandschutzeigenkontrollmangel"
        ''' <summary>
        ''' Has the same value as ATVFields.Projekt, so the two constants compare equal.
        ''' </summary>
        Public Const Projekt As String = "Projekt"
    End Structure

    ''' <summary>
    ''' Key names kept as constants; most values equal their identifiers, so each member can be used
    ''' wherever that string key is expected.
    ''' </summary>
    Public Structure BereichAssignTypeNames
        Private i As Integer
        ''' <summary>
        ''' Square brackets escape an identifier; only [Default] needs them because Default is a
        ''' reserved word in Visual Basic, and the other bracketed names compile the same with or
        ''' without them.
        ''' </summary>
        Public Const [CreateATV] As String = "CreateATV"
        Public Const FillDefaultValues As String = "FillDefaultValues"
        Public Const [SetDefaultValues] As String = "SetDefaultValues"
        Public Const AllowDocumentsOnClosedAuftrag As String = "AllowDocumentsOnClosedAuftrag"
        Public Const CheckSubStatusBeforeClose As String = "CheckSubStatusBeforeClose"
        Public Const CopyValuesToSubAuftrag As String = "CopyValuesToSubAuftrag"
        Public Const SubAuftragEdit As String = "SubAuftragEdit"
        Public Const ShowSubAuftraege As String = "ShowSubAuftraege"
        Public Const Bereich As String = "Bereich"
        Public Const Column As String = "Column"
        Public Const Kategorie As String = "Kategorie"
        Public Const Status As String = "Status"
        Public Const NewStatus As String = "NewStatus"
        Public Const ClosedStatus As String = "ClosedStatus"
        Public Const IgnoreStatusNumOnCopy As String = "IgnoreStatusNumOnCopy"
        Public Const [Default] As String = "Default"
        Public Const ValidateColumn As String = "ValidateColumn"
        Public Const SubValidateColumn As String = "SubValidateColumn"
        Public Const ValidatePosColumn As String = "ValidateColumn"
        Public Const SubValidatePosColumn As String = "SubValidateColumn"
        Public Const DefaultSchlagwort As String = "DefaultSchlagwort"
        Public Const [TemplateAuftragId] As String = "TemplateAuftragId"
        Public Const [ZuIgnorierenDerStatusNummerBeimKopierentxt] As String = "ZuIgnorierenDerStatusNummerBeimKopierentxt"
        Public Const [ActualDateAuftragsverwaltung] As String = "ActualDateAuftragsverwaltung"
        Public Const [MailPrefix] As String = "MailPrefix"
        Public Const [MailSuffix] As String = "MailSuffix"
        Public Const [MailFooter] As String = "MailFooter"
        Public Const [DefaultOKategorie] As String = "DefaultOKategorie"
        Public Const [DefaultUKategorie] As String = "DefaultUKategorie"
        Public Const [DefaultOKategorieFromTicket] As String = "DefaultOKategorieFromTicket"
        Public Const [DefaultUKategorieFromTicket] As String = "DefaultUKategorieFromTicket"
        Public Const [SetDateOnClose] As String = "SetDateOnClose"
        Public Const [SetEndDateOnClose] As String = "SetEndDateOnClose"
        Public Const [AssignCompanyFromGewerkStandort] As String = "AssignCompanyFromGewerkStandort"
        Public Const KategorieDefaultText As String = "KategorieDefaultText"
        Public Const StandortDefaultText As String = "StandortDefaultText"
        Public Const StandortLiegDefaultText As String = "StandortLiegDefaultText"
        Public Const ShowObjektFilter As String = "ShowObjektFilter"
        Public Const ShowGeschossFilter As String = "ShowGeschossFilter"
        Public Const AllowAlwaysSave As String = "AllowAlwaysSave"
        Public Const SaveColumnForNewAuftrag As String = "SaveColumnForNewAuftrag"
        Public Const SendMailState As String = "SendMailState"
        Public Const YearFilterIgnoreCurrent As String = "YearFilterIgnoreCurrent"
        Public Const MaxRowCount As String = "MaxRowCount"
        Public Const AutoCalcPosNr As String = "AutoCalcPosNr"
        Public Const PosKostSum As String = "PosKostSum"
        Public Const PosPMSaved As String = "PosPMSaved"
        Public Const GetAuftraegeGroupColumnFunctionName As String = "GetAuftraegeGroupColumnFunctionName"
        Public Const EnableAuftraegeInPlan As String = "EnableAuftraegeInPlan"
        Public Const WebListenAnsicht As String = "WebListenAnsicht"
    End Structure

    ''' <summary>
    ''' Key type names, kept like the other structures as constants plus the required private field;
    ''' their values equal their identifiers.
    ''' </summary>
    Public Structure BereichAssignKeyTypes
        Private i As Integer
        Public Const ID As String = "ID"
        Public Const StatusNum As String = "StatusNum"
        Public Const StatusMitMangel As String = "StatusMitMangel"
        Public Const ActivatedCustomValidationRules As String = "ActivatedCustomValidationRules"
        Public Const TickettypeId As String = "TickettypeId"
        Public Const WebListType As String = "WebListType"
    End Structure

End Class
