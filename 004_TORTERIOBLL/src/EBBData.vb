' Holds one record of values passed in at construction and hands them back unchanged through
' read-only properties. The constructor is the only place any field is written, copying each
' parameter into its matching private field. No property has a setter, so an instance's values
' stay fixed for its lifetime. A caller must supply every value in one call, in the parameter
' order shown, and then reads them back by name. Nothing is validated, trimmed or converted on the
' way in or out.
Imports TORTERIOObjectLibrary

Public Class EBBData

    ''' <summary>
    ''' Every parameter is positional and required, with long runs of adjacent String parameters. A
    ''' caller that swaps two neighbours, for example TELEFON and EMAIL, still compiles, and the
    ''' values then come back under the wrong property names. Null strings are stored as given and
    ''' returned as null by the matching property.
    ''' </summary>
    Sub New(ByVal EBB_ID As Integer,
                  ByVal LIEGID As Integer,
                  ByVal TYP_ID As Integer,
                  ByVal BEREICH_M As Integer,
                  ByVal BEREICH_E As Integer,
                  ByVal BEREICH_T As Integer,
                  ByVal AUSBLENDEN As Boolean,
                  ByVal BEZEICHNUNG As String,
                  ByVal STRASSE As String,
                  ByVal PLZ As String,
                  ByVal ORT As String,
                  ByVal TELEFON As String,
                  ByVal EMAIL As String,
                  ByVal VERANTWORTLICH1 As String,
                  ByVal VERANTWORTLICH2 As String,
                  ByVal DWV1 As String,
                  ByVal DWV2 As String,
                  ByVal ADRHG As String,
                  ByVal GEB_ABK1 As String,
                  ByVal BAUTEIL_E As String,
                  ByVal BAUTEIL_T As String,
                  ByVal SUBKOST As String,
                  ByVal KOSTST As String,
                  ByVal AbteilungX As String,
                  ByVal ObjID As String,
                  ByVal pnr1 As String,
                  ByVal pnr2 As String,
                  ByVal Datenlieferant As String,
                  ByVal DatenlieferantPNR As String,
                  ByVal TelDatenlieferant As String,
                  ByVal Datenlieferant2 As String,
                  ByVal DatenlieferantPNR2 As String,
                  ByVal TelDatenlieferant2 As String,
                  ByVal Datenlieferant3 As String,
                  ByVal DatenlieferantPNR3 As String,
                  ByVal TelDatenlieferant3 As String,
                  ByVal ExterneUserID As String,
                  ByVal ExternePNR As String,
                  ByVal HGT_Station As String
              )

        ' Assignment order has no effect here, since each line writes a distinct field from its
        ' own parameter and nothing reads a field inside the constructor.
        P_AUSBLENDEN = AUSBLENDEN
        ' P_Header takes no parameter and is set to True for every instance, so IsElement returns
        ' True on any object built through this constructor.
        P_Header = True
        P_EBB_ID = EBB_ID
        P_LIEGID = LIEGID
        P_BEREICH_M = BEREICH_M
        P_BEREICH_E = BEREICH_E
        P_BEREICH_T = BEREICH_T
        P_Bezeichnungen = BEZEICHNUNG
        P_Strasse = STRASSE
        P_PLZ = PLZ
        P_ORT = ORT
        P_Telefon = TELEFON
        P_Email = EMAIL
        P_VerantwortlichEins = VERANTWORTLICH1
        P_VerantwortlichZwei = VERANTWORTLICH2
        P_DWV_Eins = DWV1
        P_DWV_Zwei = DWV2
        ' TYP_ID is the third parameter but is assigned here. When adding a parameter, match the
        ' signature and the assignments by name rather than by position.
        P_TYP_ID = TYP_ID
        P_ADRHG = ADRHG
        P_GEB_ABK1 = GEB_ABK1
        P_BAUTEIL_E = BAUTEIL_E
        P_BAUTEIL_T = BAUTEIL_T
        P_SUBKOST = SUBKOST
        P_KOSTST = KOSTST
        ' The AbteilungX parameter is stored in P_ABTEILUNG and comes back through the AbteilungX
        ' property, so the field name and the property name differ here.
        P_ABTEILUNG = AbteilungX
        P_ObjID = ObjID
        P_pnr1 = pnr1
        P_pnr2 = pnr2
        P_Datenlieferant = Datenlieferant
        P_DatenlieferantPNR = DatenlieferantPNR
        P_TelDatenlieferant = TelDatenlieferant
        P_Datenlieferant2 = Datenlieferant2
        P_DatenlieferantPNR2 = DatenlieferantPNR2
        P_TelDatenlieferant2 = TelDatenlieferant2
        P_Datenlieferant3 = Datenlieferant3
        P_DatenlieferantPNR3 = DatenlieferantPNR3
        P_TelDatenlieferant3 = TelDatenlieferant3
        P_ExterneUserID = ExterneUserID
        P_ExternePNR = ExternePNR
        P_HGT_Station = HGT_Station

    End Sub

    ''' <summary>
    ''' All fields are Private and are written only by the constructor. Until it runs, the Integer
    ''' fields hold 0, the Boolean fields hold False and the String fields hold Nothing.
    ''' </summary>
    Private P_AUSBLENDEN As Boolean
    Private P_Header As Boolean
    Private P_EBB_ID As Integer
    Private P_LIEGID As Integer
    Private P_TYP_ID As Integer
    Private P_BEREICH_M As Integer
    Private P_BEREICH_E As Integer
    Private P_BEREICH_T As Integer
    Private P_Bezeichnungen As String
    Private P_Strasse As String
    Private P_PLZ As String
    Private P_ORT As String
    Private P_Telefon As String
    Private P_Email As String
    Private P_VerantwortlichEins As String
    Private P_VerantwortlichZwei As String
    Private P_DWV_Eins As String
    Private P_DWV_Zwei As String
    Private P_ADRHG As String
    Private P_GEB_ABK1 As String
    Private P_NULLGEB_ABK1 As String
    Private P_BAUTEIL_E As String
    Private P_BAUTEIL_T As String
    Private P_SUBKOST As String
    Private P_KOSTST As String
    Private P_ABTEILUNG As String
    Private P_ObjID As String
    Private P_pnr1 As String
    Private P_pnr2 As String
    Private P_Datenlieferant As String
    Private P_DatenlieferantPNR As String
    Private P_TelDatenlieferant As String
    Private P_Datenlieferant2 As String
    Private P_DatenlieferantPNR2 As String
    Private P_TelDatenlieferant2 As String
    Private P_Datenlieferant3 As String
    Private P_DatenlieferantPNR3 As String
    Private P_TelDatenlieferant3 As String
    Private P_ExterneUserID As String
    Private P_ExternePNR As String
    Private P_HGT_Station As String

    ''' <summary>
    ''' Returns P_Header, which the constructor fixes at True, rather than any value a caller passed
    ''' in.
    ''' </summary>
    ReadOnly Property IsElement As Boolean
        Get
            Return P_Header
        End Get
    End Property

    ''' <summary>
    ''' Each property from here down only returns its backing field. Reading one has no side effects
    ''' and gives the same value on every call.
    ''' </summary>
    ReadOnly Property HGT_Station As String
        Get
            Return P_HGT_Station
        End Get
    End Property

    ReadOnly Property ExternePNR As String
        Get
            Return P_ExternePNR
        End Get
    End Property

    ReadOnly Property ExterneUserID As String
        Get
            Return P_ExterneUserID
        End Get
    End Property

    ReadOnly Property TelDatenlieferant3 As String
        Get
            Return P_TelDatenlieferant3
        End Get
    End Property

    ReadOnly Property DatenlieferantPNR3 As String
        Get
            Return P_DatenlieferantPNR3
        End Get
    End Property

    ReadOnly Property Datenlieferant3 As String
        Get
            Return P_Datenlieferant3
        End Get
    End Property

    ReadOnly Property TelDatenlieferant2 As String
        Get
            Return P_TelDatenlieferant2
        End Get
    End Property

    ReadOnly Property DatenlieferantPNR2 As String
        Get
            Return P_DatenlieferantPNR2
        End Get
    End Property

    ReadOnly Property Datenlieferant2 As String
        Get
            Return P_Datenlieferant2
        End Get
    End Property

    ReadOnly Property TelDatenlieferant As String
        Get
            Return P_TelDatenlieferant
        End Get
    End Property

    ReadOnly Property DatenlieferantPNR As String
        Get
            Return P_DatenlieferantPNR
        End Get
    End Property

    ReadOnly Property Datenlieferant As String
        Get
            Return P_Datenlieferant
        End Get
    End Property

    ReadOnly Property pnr2 As String
        Get
            Return P_pnr2
        End Get
    End Property

    ReadOnly Property pnr1 As String
        Get
            Return P_pnr1
        End Get
    End Property

    ReadOnly Property ObjID As String
        Get
            Return P_ObjID
        End Get
    End Property

    ''' <summary>
    ''' Returns the Boolean passed as AUSBLENDEN, exactly as the caller supplied it.
    ''' </summary>
    ReadOnly Property AUSBLENDEN As Boolean
        Get
            Return P_AUSBLENDEN
        End Get
    End Property

    ReadOnly Property AbteilungX As String
        Get
            Return P_ABTEILUNG
        End Get
    End Property

    ReadOnly Property KOSTST As String
        Get
            Return P_KOSTST
        End Get
    End Property

    ReadOnly Property SUBKOST As String
        Get
            Return P_SUBKOST
        End Get
    End Property

    ReadOnly Property BAUTEIL_T As String
        Get
            Return P_BAUTEIL_T
        End Get
    End Property

    ReadOnly Property BAUTEIL_E As String
        Get
            Return P_BAUTEIL_E
        End Get
    End Property

    ''' <summary>
    ''' BEREICH_T, BEREICH_E and BEREICH_M are Integers and return whatever number was passed,
    ''' including 0 or negative values, since no range is enforced.
    ''' </summary>
    ReadOnly Property BEREICH_T As Integer
        Get
            Return P_BEREICH_T
        End Get
    End Property

    ReadOnly Property BEREICH_E As Integer
        Get
            Return P_BEREICH_E
        End Get
    End Property

    ReadOnly Property BEREICH_M As Integer
        Get
            Return P_BEREICH_M
        End Get
    End Property

    ReadOnly Property GEB_ABK1 As String
        Get
            Return P_GEB_ABK1
        End Get
    End Property

    ReadOnly Property ADRHG As String
        Get
            Return P_ADRHG
        End Get
    End Property

    ReadOnly Property TYP_ID As Integer
        Get
            Return P_TYP_ID
        End Get
    End Property

    ''' <summary>
    ''' DWV2 and DWV1 read P_DWV_Zwei and P_DWV_Eins, whose names do not match the property names.
    ''' Keep that pairing intact when renaming either side.
    ''' </summary>
    ReadOnly Property DWV2 As String
        Get
            Return P_DWV_Zwei
        End Get
    End Property

    ReadOnly Property DWV1 As String
        Get
            Return P_DWV_Eins
        End Get
    End Property

    ''' <summary>
    ''' VERANTWORTLICH2 reads P_VerantwortlichZwei, and VERANTWORTLICH1 below reads
    ''' P_VerantwortlichEins; here too the field and property names differ.
    ''' </summary>
    ReadOnly Property VERANTWORTLICH2 As String
        Get
            Return P_VerantwortlichZwei
        End Get
    End Property

    ReadOnly Property VERANTWORTLICH1 As String
        Get
            Return P_VerantwortlichEins
        End Get
    End Property

    ReadOnly Property EMAIL As String
        Get
            Return P_Email
        End Get
    End Property

    ReadOnly Property TELEFON As String
        Get
            Return P_Telefon
        End Get
    End Property

    ReadOnly Property ORT As String
        Get
            Return P_ORT
        End Get
    End Property

    ''' <summary>
    ''' EBB_ID and LIEGID are plain Integers copied straight from the first two constructor
    ''' parameters, with no check for zero or for uniqueness across instances.
    ''' </summary>
    ReadOnly Property EBB_ID As Integer
        Get
            Return P_EBB_ID
        End Get
    End Property

    ReadOnly Property LIEGID As Integer
        Get
            Return P_LIEGID
        End Get
    End Property

    ''' <summary>
    ''' Bezeichnung, singular, reads P_Bezeichnungen, which the constructor fills from the
    ''' BEZEICHNUNG parameter.
    ''' </summary>
    ReadOnly Property Bezeichnung As String
        Get
            Return P_Bezeichnungen
        End Get
    End Property

    ReadOnly Property STRASSE As String
        Get
            Return P_Strasse
        End Get
    End Property

    ''' <summary>
    ''' PLZ is held as a String, so leading zeros and any other characters passed in are kept
    ''' exactly as given.
    ''' </summary>
    ReadOnly Property PLZ As String
        Get
            Return P_PLZ
        End Get
    End Property

End Class
