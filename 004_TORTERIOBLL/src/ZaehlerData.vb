''' <summary>
''' Loads one meter's current state from the database in the constructor and exposes the results as
''' read-only properties. It runs up to five queries on the given data source. The first reads the
''' meter joined with its latest consumption record and yields period dates, last quantity, number,
''' name and the consumption id. That id drives a detail query for the quantity and article kind.
''' Further queries fetch the energy name and EBB_ID, and the tariff flags. Values not found stay
''' Nothing, 0 or False.
''' </summary>
Public Class ZaehlerData

    Private ReadOnly M_ZaehlerID As Integer
    Private ReadOnly M_Konstante As Integer
    Private ReadOnly M_hasTarifID As Boolean
    Private ReadOnly M_hasVMenge As Boolean
    Private ReadOnly M_EBB_ID As Integer
    Private ReadOnly M_ZaehlerName As String
    Private ReadOnly M_ZaehlerNummer As String
    Private ReadOnly M_Bezeichnung As String
    Private ReadOnly M_LetzteVerbrauchsWert As String
    Private ReadOnly M_LetzteMengeE As String
    Private ReadOnly M_DatumVonAlt As String
    Private ReadOnly M_DatumBisAlt As String
    Private ReadOnly M_DatumVonNew As String
    Private ReadOnly M_DatumBisNew As String
    Private ReadOnly M_ART As String
    Private ReadOnly M_SollAltMitNeuWertVerglaichen As Boolean = False

    ''' <summary>
    ''' ds must run SQL text through RunQuery; zaehlerID is concatenated into every query as a
    ''' number.
    ''' </summary>
    Public Sub New(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, zaehlerID As Integer)

        M_ZaehlerID = zaehlerID


        Dim sqlzaehlernummer As String
        ' The LEFT JOIN keeps a meter that has no consumption rows (ZEIT_BIS is then null). The
        ' subquery limits joined rows to those ending on this meter's latest ZEIT_BIS. Only the
        ' first returned row is read.
        sqlzaehlernummer = "SELECT KONSTANTE,ZAEHLER_NR,VB_ID,ZEIT_BIS,ZEIT_VON,GMEH,ZAEHLER_NAME,ZAEHLER_PERIODE FROM [T_EM_ZAEHLER] LEFT JOIN [T_EM_VERBRAUCH] ON [T_EM_ZAEHLER].[ZAEHLER_ID]= [T_EM_VERBRAUCH].[ZAEHLER_ID] WHERE [T_EM_ZAEHLER].[ZAEHLER_ID]= " & zaehlerID & " AND ( ZEIT_BIS = (select max(ZEIT_BIS) FROM [T_EM_VERBRAUCH] WHERE [T_EM_VERBRAUCH].[ZAEHLER_ID]= " & zaehlerID & "  ) or ZEIT_BIS is null )"
        Dim dtverbrauchdatensaetz As DataTable = ds.RunQuery(sqlzaehlernummer)
        Dim ver As New Dictionary(Of String, String)
        ' -1 means no consumption record was found, which skips the detail query below.
        Dim vb_id As Integer = -1


        If (dtverbrauchdatensaetz.Rows.Count > 0) Then
            ' Both period dates must be present; otherwise the old and new date properties all
            ' stay Nothing.
            If (Not IsDBNull(dtverbrauchdatensaetz.Rows(0).Item("ZEIT_BIS")) And Not IsDBNull(dtverbrauchdatensaetz.Rows(0).Item("ZEIT_VON"))) Then
                Dim dtbis As Object = FMEnergiemanagement.ChangeStringToDate(dtverbrauchdatensaetz.Rows(0).Item("ZEIT_BIS").ToString)
                M_DatumBisAlt = dtbis
                M_DatumVonAlt = FMEnergiemanagement.ChangeStringToDate(dtverbrauchdatensaetz.Rows(0).Item("ZEIT_VON").ToString)
                If (Not IsDBNull(dtverbrauchdatensaetz.Rows(0).Item("ZAEHLER_PERIODE"))) Then

                    Dim dtmax As DateTime = Convert.ToDateTime(dtbis)
                    ' The new period starts one day after the last end and ends ZAEHLER_PERIODE
                    ' days after that start. For example, a last end of day D with a period of 30
                    ' gives D+1 to D+31. The invariant culture keeps the yyyy.MM.dd string
                    ' independent of the current culture.
                    M_DatumVonNew = dtmax.AddDays(1).ToString("yyyy.MM.dd", System.Globalization.CultureInfo.InvariantCulture)
                    M_DatumBisNew = dtmax.AddDays(1 + dtverbrauchdatensaetz.Rows(0).Item("ZAEHLER_PERIODE")).ToString("yyyy.MM.dd", System.Globalization.CultureInfo.InvariantCulture)

                End If
            End If

            If (Not IsDBNull(dtverbrauchdatensaetz.Rows(0).Item("GMEH"))) Then
                ' GMEH of the latest record becomes the last consumption value.
                M_LetzteVerbrauchsWert = dtverbrauchdatensaetz.Rows(0).Item("GMEH")
            End If
            If (Not IsDBNull(dtverbrauchdatensaetz.Rows(0).Item("ZAEHLER_NR"))) Then
                M_ZaehlerNummer = dtverbrauchdatensaetz.Rows(0).Item("ZAEHLER_NR")
            End If

            If (Not IsDBNull(dtverbrauchdatensaetz.Rows(0).Item("ZAEHLER_NAME"))) Then
                M_ZaehlerName = dtverbrauchdatensaetz.Rows(0).Item("ZAEHLER_NAME")
            End If

            If (Not IsDBNull(dtverbrauchdatensaetz.Rows(0).Item("VB_ID"))) Then
                ' VB_ID links the latest consumption record to its detail lines.
                vb_id = dtverbrauchdatensaetz.Rows(0).Item("VB_ID")
            End If

        End If
        If (vb_id > -1) Then

            Dim sqlverbrauchdetail As String = "SELECT MENGE_E, art.ART FROM T_EM_VERBRAUCH_DETAIL za "
            sqlverbrauchdetail += "left join T_EM_ARTIKEL art on art.ARTIKEL_ID = za.ARTIKEL_ID "
            ' Only detail lines with VMENGE = 1 qualify, and the first such line supplies MENGE_E
            ' and the article kind.
            sqlverbrauchdetail += "where vb_id =" & vb_id & " and VMENGE =1"
            Dim dtartikeltypdetail As DataTable = ds.RunQuery(sqlverbrauchdetail)
            If (dtartikeltypdetail.Rows.Count > 0) Then
                If (Not IsDBNull(dtartikeltypdetail.Rows(0).Item("MENGE_E"))) Then
                    M_LetzteMengeE = dtartikeltypdetail.Rows(0).Item("MENGE_E")
                End If
                If (Not IsDBNull(dtartikeltypdetail.Rows(0).Item("ART"))) Then
                    M_ART = dtartikeltypdetail.Rows(0).Item("ART")
                    ' The comparison ignores case, so "ZD" also sets the flag.
                    If M_ART.ToLower = "zd" Then
                        M_SollAltMitNeuWertVerglaichen = True
                    End If
                End If
            End If
        End If
        Dim sqlenergiebez As String
        ' Matches the meter's ENERGIETRAEGER to the energy table's ENT_ID to read the name and
        ' EBB_ID; EBB_ID stays 0 when either is missing.
        sqlenergiebez = "SELECT NAME,EBB_ID FROM T_EM_ENERGIE INNER JOIN T_EM_ZAEHLER ON ENERGIETRAEGER=ENT_ID WHERE ZAEHLER_ID = " & zaehlerID
        Dim dtenergiebez As DataTable = ds.RunQuery(sqlenergiebez)
        If (dtenergiebez.Rows.Count > 0) Then
            If (Not IsDBNull(dtenergiebez.Rows(0).Item("NAME"))) Then
                M_Bezeichnung = dtenergiebez.Rows(0).Item("NAME")
            End If
            If (Not IsDBNull(dtenergiebez.Rows(0).Item("EBB_ID"))) Then
                M_EBB_ID = dtenergiebez.Rows(0).Item("EBB_ID")
            End If
        End If

        Dim sqltarifid As String = "select TARIF_ID,ZAEHLER_NR from T_EM_ZAEHLER where ZAEHLER_ID = " & zaehlerID
        Dim dttarifid As DataTable = ds.RunQuery(sqltarifid)
        If (dttarifid.Rows.Count > 0) Then

            ' A non-null TARIF_ID sets HasTarifID. HasVMenge then shows whether that tariff has
            ' any article with VMENGE = 1. If the meter row is missing, both stay False.
            If (Not IsDBNull(dttarifid.Rows(0).Item("TARIF_ID"))) Then
                M_hasTarifID = True

                Dim sqlz As String = "SELECT VMENGE FROM T_EM_TARIF_ARTIKEL where TARIF_ID = " & dttarifid.Rows(0).Item("TARIF_ID") & " and VMENGE = 1"
                Dim dt_z As DataTable = ds.RunQuery(sqlz)

                If (dt_z.Rows.Count > 0) Then

                    M_hasVMenge = True
                Else
                    M_hasVMenge = False
                End If

            Else
                M_hasTarifID = False
                M_hasVMenge = False
            End If
        End If

    End Sub
    Public ReadOnly Property ZaehlerID As Integer
        Get
            Return (M_ZaehlerID)
        End Get
    End Property

    Public ReadOnly Property HasTarifID As Boolean
        Get
            Return (M_hasTarifID)
        End Get
    End Property
    Public ReadOnly Property HasVMenge As Boolean
        Get
            Return (M_hasVMenge)
        End Get
    End Property
    Public ReadOnly Property EBB_ID As Integer
        Get
            Return (M_EBB_ID)
        End Get
    End Property
    Public ReadOnly Property Konstante As Integer
        Get
            Return (M_EBB_ID)
        End Get
    End Property
    ''' <summary>
    ''' True only when the latest detail line's article kind is "zd" in any letter case.
    ''' </summary>
    Public ReadOnly Property SollAltMitNeuVergleichen As Boolean
        Get
            Return (M_SollAltMitNeuWertVerglaichen)
        End Get
    End Property
    ''' <summary>
    ''' Nothing when there is no consumption record, no VMENGE = 1 detail line, or MENGE_E is null.
    ''' </summary>
    Public ReadOnly Property MengeE As String
        Get
            Return (M_LetzteMengeE)
        End Get
    End Property
    Public ReadOnly Property ART As String
        Get
            Return (M_ART)
        End Get
    End Property
    Public ReadOnly Property ZaehlerNummer As String
        Get
            Return (M_ZaehlerNummer)
        End Get
    End Property
    Public ReadOnly Property ZaehlerName As String
        Get
            Return (M_ZaehlerName)
        End Get
    End Property
    Public ReadOnly Property Bezeichnung As String
        Get
            Return (M_Bezeichnung)
        End Get
    End Property
    Public ReadOnly Property LetzteVerbrauchsWert As String
        Get
            Return (M_LetzteVerbrauchsWert)
        End Get
    End Property
    ''' <summary>
    ''' Holds the ChangeStringToDate result for ZEIT_VON, stored as a string; Nothing unless both
    ''' ZEIT_VON and ZEIT_BIS were present.
    ''' </summary>
    Public ReadOnly Property DatumVonAlt As String
        Get
            Return (M_DatumVonAlt)
        End Get
    End Property
    Public ReadOnly Property DatumBisAlt As String
        Get
            Return (M_DatumBisAlt)
        End Get
    End Property
    ''' <summary>
    ''' Nothing unless both old dates and ZAEHLER_PERIODE were present in the latest record.
    ''' </summary>
    Public ReadOnly Property DatumVonNew As String
        Get
            Return (M_DatumVonNew)
        End Get
    End Property
    Public ReadOnly Property DatumBisNew As String
        Get
            Return (M_DatumBisNew)
        End Get
    End Property
End Class
