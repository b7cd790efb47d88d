' Reads and writes energy-management data through a TORTERIODataSource: consumption units (EBB)
' and their types, meters, reference quantities, web-entered readings and meter swaps. Each shared
' method builds SQL text, runs it with RunQuery or an InsertUpateManager, and returns a DataTable,
' a row, a number or a typed list. The query helpers without the WebFunction attribute catch
' exceptions and report them through LogHandler.ShowError. GetAblesungLetztenMonats first calls
' FindeNachFolgeZaehler to reach the newest meter in a successor chain. GetEEBTreeType depends on
' convertInteger and convertBoolean to map raw column values. Nothing is shared between calls
' except the data source passed in.
Imports System.Data.Common
Imports TORTERIO.Framework
Imports TORTERIO.Interfaces
Imports TORTERIO.Persistence
Imports TORTERIO.XMLStructure
Imports Secure.Interface
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.BLL.Basic


Public Class FMEnergiemanagement

    Public Const ProvidedName As String = "FMSBaum"
    ''' <summary>
    ''' Returns the menge of reference quantity 1 that applies in the given year. Rows come sorted
    ''' by datumvon and the loop keeps the last one, so the newest start year that is not after Jahr
    ''' wins. For example, with rows starting in 2019 (100) and 2021 (120), Jahr "2020" yields 100.
    ''' </summary>
    Public Shared Function GetM2ByJahr(ds As TORTERIODataSource, tEbbID As Integer, Jahr As String, LIEGID As String) As Integer

        Try
            Dim SQL = "select menge,datumvon from t_em_zuw_bezgr_ebb" & vbNewLine
            Dim parameters As New List(Of DbParameter)

            ' A non-empty LIEGID makes tEbbID irrelevant. The rows then come from every EBB linked
            ' to that property in T_EM_EBB_RKV, and the last one by datumvon wins across all of
            ' them.
            If LIEGID <> String.Empty Then
                SQL &= " where ebb_id in (select ebb_id from T_EM_EBB_RKV where LIEG_ID=@LIEGID)" & vbNewLine
                parameters.Add(ds.GetNewParameter("@LIEGID", LIEGID))
            Else
                SQL &= " where ebb_id = " & tEbbID & vbNewLine
            End If

            SQL &= " and bezgr_id = 1" & vbNewLine

            ' The year is compared as text on the first four characters of datumvon, which orders
            ' correctly only for four-digit years. A Nothing Jahr is sent as an empty string,
            ' which only rows with an empty datumvon prefix satisfy.
            SQL &= " and substring(datumvon,1,4)  <= @Jahr order by datumvon"
            parameters.Add(ds.GetNewParameter("@Jahr", If(Jahr, String.Empty)))

            Dim dt = ds.RunQuery(SQL, parameters.ToArray())

            Dim m2 = 0
            If dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    m2 = row("menge")

                Next
            Else
                m2 = 0
            End If
            Return m2
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEnergiemanagement), "Fehler beim Auslesen der m2 " & vbNewLine & ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' An EBBID of 0 means no EBB filter in the overload below.
    ''' </summary>
    Public Shared Function GetAlleZaehler(ds As TORTERIODataSource) As DataTable
        Return GetAlleZaehler(ds, 0)
    End Function

    Public Shared Function GetAlleZaehler(ds As TORTERIODataSource, EBBID As Integer) As DataTable
        Try

            Dim SQL As String = ""
            SQL &= "select zae.*,ebb.BEZEICHNUNG as EBBBez,ebb.BEZEICHNUNG + ' -- ' + zae.ZAEHLER_NAME as EBBZae,ebbtyp.TYPBEZEICHNUNG" & vbNewLine
            SQL &= ",zae.zaehler_nr + ' -- ' + zae.ZAEHLER_NAME as ZaeBez" & vbNewLine
            SQL &= "From t_em_zaehler zae" & vbNewLine
            SQL &= "left Join T_EM_EBB ebb on ebb.EBB_ID = zae.EBB_ID" & vbNewLine
            SQL &= "left join T_EM_EBBTYP ebbtyp on ebbtyp.TYP_ID = ebb.TYP_ID" & vbNewLine

            'Es werden nur Zähler angezeigt welche noch nicht gekündigt wurden
            SQL &= "where (len(zae.DATUM_ENDE) = 0 Or zae.DATUM_ENDE > substring(dbo.tox14Date(getdate()), 1, 12))" & vbNewLine

            If EBBID <> 0 Then SQL &= "and ebb.ebb_id =" & EBBID & vbNewLine
            SQL &= "Order By ebb.BEZEICHNUNG, zae.ZAEHLER_NAME" & vbNewLine


            Dim dt = ds.RunQuery(SQL)

            Return dt


        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEnergiemanagement), "Fehler beim Auslesen der Zähler " & vbNewLine & ex.Message, ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the meters whose nachfolgezaehler points at ZaehlerID, that is, its predecessors.
    ''' The table is empty when none exist.
    ''' </summary>
    Public Shared Function GetZaehlerVomVorgaengerZaehler(ds As TORTERIODataSource, ZaehlerID As Integer) As DataTable
        Try

            Dim SQL As String = ""
            SQL = "select * from t_em_zaehler where nachfolgezaehler=" & ZaehlerID

            Dim dt = ds.RunQuery(SQL)

            Return dt

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEnergiemanagement), "Fehler beim Auslesen der Zähler(Vorgänger) " & vbNewLine & ex.Message, ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Get the EBB List Data
    ''' </summary>
    ''' <param name="ds">Datasource</param>
    ''' <returns>DataTable</returns>
    Public Shared Function GetEBBsUndTypen(ds As TORTERIODataSource) As DataTable
        Try
            Dim SQL As String = ""
            SQL &= "Select ebb_id, bezeichnung  As EBBBezeichnung,ebb.TYP_ID,typ.TYPBEZEICHNUNG from t_em_ebb ebb" & vbNewLine
            SQL &= "left join T_EM_EBBTYP typ On ebb.TYP_ID=typ.TYP_ID" & vbNewLine
            SQL &= " order by TYPBEZEICHNUNG" & vbNewLine

            Dim dt = ds.RunQuery(SQL)
            Return dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEnergiemanagement), "Fehler beim Auslesen der EBB " & ex.Message, ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Get the EBB List Data
    ''' </summary>
    ''' <param name="ds">Datasource</param>
    ''' <returns>DataTable</returns>
    Public Shared Function GetEBBsUndTypenmitBezugsgroessen(ds As TORTERIODataSource) As DataTable
        ' The left join yields one row per reference-quantity assignment, and an EBB without any
        ' assignment appears once with null columns. Each date takes its first 8 characters. Blank
        ' or unparsable text becomes NULL, 1900-01-01 is turned into NULL, and the rest is
        ' formatted, so '20230115' becomes '15.01.2023'.
        Try
            Dim SQL As String = "Select ebb.ebb_id, bezeichnung  As EBBBezeichnung,ebb.TYP_ID,typ.TYPBEZEICHNUNG,bezeichnung + ' (' + isnull(bezug.kommentar,'') + ')' as EBBBezeichnungMitKommentar,bezug.ID,bezug.kommentar,
								  FORMAT(NULLIF(TRY_CAST(NULLIF(LEFT(datumvon, 8), '') AS DATE), '1900-01-01'), 'dd.MM.yyyy') AS datumvon,
								  FORMAT(NULLIF(TRY_CAST(NULLIF(LEFT(datumbis, 8), '') AS DATE), '1900-01-01'), 'dd.MM.yyyy') AS datumbis
								  from t_em_ebb ebb
								  left join T_EM_EBBTYP typ On ebb.TYP_ID=typ.TYP_ID
								  left join T_EM_ZUW_BEZGR_EBB bezug on bezug.ebb_id = ebb.EBB_ID
								  order by TYPBEZEICHNUNG"

            Dim dt = ds.RunQuery(SQL)
            Return dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEnergiemanagement), "Fehler beim Auslesen der EBB " & ex.Message, ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the reference quantity of the given type that is valid on Datum (datumvon up to Datum,
    ''' datumbis open or later) and returns its menge, or 0 when no row matches. Rows are sorted by
    ''' datumbis descending and the loop keeps the last one. SQL Server puts NULLs last in
    ''' descending order, so an open-ended row with NULL datumbis is the one returned.
    ''' </summary>
    Public Shared Function GetBezugsgroesseByAutoid(ds As TORTERIODataSource, BezgrID As Integer, AutoID As Integer, Datum As Date) As Double
        Try
            Dim CurDate As String = FMCommon.ToX14DateNulled(Datum)
            Dim SQL As String = "Select * from t_em_zuw_bezgr_ebb where bezgr_id =" & BezgrID & vbNewLine
            ' CurDate is compared to datumvon and datumbis as text, so the stored dates must share
            ' its character layout for the range test to hold.
            SQL &= " And datumvon  <= '" & CurDate & "' and  (datumbis >= '" & CurDate & "' or datumbis is null or len(datumbis) = 0)" & vbNewLine

            ' When the configured customer property matches this value, any row sharing both the
            ' ebb_id and the kommentar of the AutoID row qualifies. This lets a later assignment
            ' with another validity period be found, instead of only the AutoID row itself.
            If PropertyService.Get("RKVView.Costumer", "") = "VELDATEC" Then
                SQL &= "and  ebb_id in (Select ebb_id from t_em_zuw_bezgr_ebb where id = " & AutoID & ")" & vbNewLine
                SQL &= "and  kommentar in (Select kommentar from t_em_zuw_bezgr_ebb where id = " & AutoID & ")" & vbNewLine
            Else
                SQL &= "and id =" & AutoID & vbNewLine
            End If


            SQL &= "order by datumbis desc"


            Dim dt = ds.RunQuery(SQL)
            Dim m2 As Double = 0
            For Each row As DataRow In dt.Rows
                m2 = row("menge")

            Next

            Return m2
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMEnergiemanagement), "Fehler beim Auslesen der Bezugsgröße " & ex.Message, ex)
            Return 0.0
        End Try
    End Function
    ''' <summary>
    ''' Removes the first row whose zaehler_id matches and returns the same table instance.
    ''' AcceptChanges keeps the removal from being tracked as a pending delete. If no row matches,
    ''' Select returns an empty array and indexing it throws IndexOutOfRangeException.
    ''' </summary>
    Public Shared Function RemoveCurrentZaehler(dt As DataTable, zaehlerid As Integer)
        dt.Rows.Remove(dt.Select("zaehler_id = '" & zaehlerid & "'")(0))
        dt.AcceptChanges()
        Return dt
    End Function

    <WebFunction("energie")>
    Public Shared Function GetTemplate(ds As TORTERIODataSource, security As SecurityProviderBase)
        Return Nothing
    End Function


    ''' <summary>
    ''' Builds a two-level tree. A type whose Bezeichnung equals its gruppe acts as the group head,
    ''' and only heads are returned. Each head gets the other types of its group (with their EBBs)
    ''' as children, plus the EBBs of the heads of that group. For example, types Heat/Heat and
    ''' Boiler/Heat give one Heat node holding the Boiler node and Heat's own EBBs. Types in a group
    ''' without a head are not returned. A duplicate TYP_ID makes Dictionary.Add throw.
    ''' </summary>
    <WebFunction("energie")>
    Public Shared Function GetEEBTreeType(ds As TORTERIODataSource, security As SecurityProviderBase)

        Dim SQL2 = "select * from T_EM_EBBTYP order by typbezeichnung"
        Dim SQL = "select * from T_EM_EBB order by BEZEICHNUNG"

        Dim ebbs = ds.RunQuery(SQL)
        Dim ebbtyps = ds.RunQuery(SQL2)
        Dim ebbtyplist = New Dictionary(Of Integer, EBBType)

        For Each ebbtyprow As DataRow In ebbtyps.Rows
            Dim newTyp As New EBBType(ebbtyprow("TYP_ID"), ebbtyprow("typbezeichnung").ToString(), ebbtyprow("typgruppe").ToString(), ebbtyprow("typkommentar").ToString())
            ebbtyplist.Add(newTyp.ID, newTyp)
            If newTyp.Bezeichnung = newTyp.gruppe Then

            Else

            End If
        Next

        Dim ebbdatalist As New List(Of EBBData)
        For Each ebbrow As DataRow In ebbs.Rows
            ' convertInteger and convertBoolean turn DBNull or unconvertible values into 0 and
            ' False, so missing columns do not stop the mapping.
            Dim newEbbData As New EBBData(convertInteger(ebbrow("EBB_ID")), convertInteger(ebbrow("LIEGID")), convertInteger(ebbrow("TYP_ID")), convertInteger(ebbrow("BEREICH_M")), convertInteger(ebbrow("BEREICH_E")), convertInteger(ebbrow("BEREICH_T")), convertBoolean(ebbrow("AUSBLENDEN")), ebbrow("BEZEICHNUNG").ToString(), ebbrow("STRASSE").ToString(), ebbrow("PLZ").ToString(), ebbrow("ORT").ToString(), ebbrow("TELEFON").ToString(), ebbrow("EMAIL").ToString(), ebbrow("VERANTWORTLICH1").ToString(), ebbrow("VERANTWORTLICH2").ToString(), ebbrow("DWV1").ToString(), ebbrow("DWV2").ToString(), ebbrow("ADRHG").ToString(), ebbrow("GEB_ABK1").ToString(), ebbrow("BAUTEIL_E").ToString(), ebbrow("BAUTEIL_T").ToString(), ebbrow("SUBKOST").ToString(), ebbrow("KOSTST").ToString(), ebbrow("Abteilung").ToString(), ebbrow("ObjID").ToString(), ebbrow("pnr1").ToString(), ebbrow("pnr2").ToString(), ebbrow("Datenlieferant").ToString(), ebbrow("DatenlieferantPNR").ToString(), ebbrow("TelDatenlieferant").ToString(), ebbrow("Datenlieferant2").ToString(), ebbrow("DatenlieferantPNR2").ToString(), ebbrow("TelDatenlieferant2").ToString(), ebbrow("Datenlieferant3").ToString(), ebbrow("DatenlieferantPNR3").ToString(), ebbrow("TelDatenlieferant3").ToString(), ebbrow("ExterneUserID").ToString(), ebbrow("ExternePNR").ToString(), ebbrow("HGT_Station").ToString())
            ebbdatalist.Add(newEbbData)

        Next

        For Each ebbdata As EBBData In ebbdatalist
            ' EBBs whose TYP_ID matches no type row are left out of the tree.
            If ebbtyplist.ContainsKey(ebbdata.TYP_ID) = True Then
                ebbtyplist(ebbdata.TYP_ID).ChildNodes.Add(ebbdata)
            End If
        Next


        Dim returnlist = New List(Of EBBType)
        For Each test In ebbtyplist
            If test.Value.Bezeichnung = test.Value.gruppe Then
                ' A fresh EBBType is built so that the head stored in the dictionary keeps its own
                ' ChildNodes unchanged while the group node is filled.
                Dim testType As New EBBType(test.Value.ID, test.Value.Bezeichnung, test.Value.gruppe, test.Value.comment)
                For Each fill In ebbtyplist
                    If testType.gruppe = fill.Value.gruppe And fill.Value.gruppe <> fill.Value.Bezeichnung Then
                        testType.ChildNodes.Add(fill.Value)
                    End If
                    ' This branch also matches the head itself, which adds its own EBBs. If two
                    ' heads share one gruppe, each resulting node receives the EBBs of both.
                    If testType.gruppe = fill.Value.gruppe And fill.Value.gruppe = fill.Value.Bezeichnung Then
                        testType.ChildNodes.AddRange(fill.Value.ChildNodes)

                    End If
                Next
                returnlist.Add(testType)
            End If
        Next

        Return returnlist
    End Function



    ''' <summary>
    ''' Inserts one web-entered reading stamped with the current user and Now. It then returns a
    ''' table holding the EBB_ID of that meter so the caller can locate the unit.
    ''' </summary>
    <WebFunction("energie")>
    Public Shared Function AddNewDataRowToZaehler(ds As TORTERIODataSource, security As SecurityProviderBase, zaehlerID As Integer, verbrauchswert As Single, zeit_von As String, zeit_bis As String)

        Dim InsUpManager = New InsertUpateManager(ds, "T_EM_WEBEINGABE")

        InsUpManager.AddDataParameter("zaehler_id", zaehlerID)
        InsUpManager.AddDataParameter("verbrauchswert", verbrauchswert)
        InsUpManager.AddDataParameter("cruid", security.CurrentUser.ID)
        InsUpManager.AddDataParameter("crdat", Now)
        ' Dots are stripped from the period dates, which reverses ChangeStringToDate: "2023.01.15"
        ' becomes "20230115".
        InsUpManager.AddDataParameter("zeit_von", zeit_von.Replace(".", ""))
        InsUpManager.AddDataParameter("zeit_bis", zeit_bis.Replace(".", ""))
        InsUpManager.PerformInsert()


        Dim SQL = "select EBB_ID from t_em_zaehler where  ZAEHLER_ID= " & zaehlerID
        Dim dt = ds.RunQuery(SQL)

        Return dt
    End Function

    <WebFunction("energie")>
    Public Shared Function GetLetzteAblesungDatum(ds As TORTERIODataSource, Zaehler_ID As Integer)
        ' Zeit_bis is sorted as stored, so "latest" depends on the dates sharing one digit layout.
        ' The first row is returned as a DataRow.
        Dim SQL = "select top(1) Zeit_von,Zeit_bis,CRDAT,Verbrauchswert,zaehler_id from T_EM_WEBEINGABE where zaehler_id = " & Zaehler_ID & "  order by Zeit_bis desc"
        Dim dt = ds.RunQuery(SQL)

        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else

        End If

    End Function

    ''' <summary>
    ''' Starting from the newest successor of the meter, this returns ZaehlerData for every sibling
    ''' meter that has the same number stem and EBB, no successor (-1), and external entry enabled.
    ''' It returns False when the meter row cannot be found.
    ''' </summary>
    <WebFunction("energie")>
    Public Shared Function GetAblesungLetztenMonats(ds As TORTERIODataSource, Zaehler_ID As Integer)
        Dim NeuererZaehler = FindeNachFolgeZaehler(ds, Zaehler_ID)

        Dim sqlZaehler As String = "SELECT ZAEHLER_NR,ebb_id FROM T_EM_ZAEHLER WHERE ZAEHLER_ID = @ZaehlerID"
        Dim dtZaehler = ds.RunQuery(sqlZaehler, {ds.GetNewParameter("@ZaehlerID", NeuererZaehler)})
        If dtZaehler?.Rows.Count <= 0 Then Return False

        Dim currentZaehlerNr As String = dtZaehler.Rows(0).Item("ZAEHLER_NR")
        'ZaehlerNr enthält evt. Laufnummern wie z.B: ZAEHLERNR: 105-5 -> Für Jedes Monat wird dann ein neuer Zähler angelegt und die Zählernummer um eine Zahl erweitert!
        Dim sqlZaehlerList As String = "select * from T_EM_ZAEHLER where ZAEHLER_NR "
        Dim returnZaehlerList As New List(Of ZaehlerData)

        If currentZaehlerNr.Contains("-") Then
            ' Only the text before the first hyphen is kept, so "105-5-2" also becomes "105-%" and
            ' matches through LIKE.
            currentZaehlerNr = currentZaehlerNr.Split("-")(0) & "-%"
            sqlZaehlerList &= " LIKE "
        Else
            sqlZaehlerList &= " = "
        End If

        sqlZaehlerList &= "@ZaehlerNum and nachfolgezaehler = -1 and ebb_id = @ebb_id and ExterneZaehlerEingabe = 1 "

        Dim dtNewZaehlerList = ds.RunQuery(sqlZaehlerList, {ds.GetNewParameter("@ZaehlerNum", currentZaehlerNr), ds.GetNewParameter("@ebb_id", dtZaehler.Rows(0).Item("ebb_id"))})
        If dtNewZaehlerList?.Rows.Count > 0 Then


            For Each TempZaehlerRow In dtNewZaehlerList.Rows
                Dim tempZaehler As New ZaehlerData(ds, TempZaehlerRow("ZAEHLER_ID"))

                returnZaehlerList.Add(tempZaehler)
            Next
        End If

        Return returnZaehlerList
    End Function

    ''' <summary>
    ''' Follows nachfolgezaehler recursively while it is greater than 0 and returns the last ID
    ''' reached. An unknown ID, or one without a successor, is returned unchanged. The chain must be
    ''' free of cycles, or the recursion never ends.
    ''' </summary>
    Public Shared Function FindeNachFolgeZaehler(ds As TORTERIODataSource, ZaehlerID As Integer) As Integer
        Dim SQL = "select ZAEHLER_ID,nachfolgezaehler from T_EM_ZAEHLER where ZAEHLER_ID = " & ZaehlerID
        Dim dt = ds.RunQuery(SQL)
        If dt?.Rows.Count > 0 Then
            If dt.Rows(0)("nachfolgezaehler") > 0 Then
                Return FindeNachFolgeZaehler(ds, dt.Rows(0)("nachfolgezaehler"))
            Else
                Return ZaehlerID
            End If
        End If
        Return ZaehlerID
    End Function
    <WebFunction("energie")>
    Public Shared Function SaveZaehlerChangeData(ds As TORTERIODataSource, DatumDesTausches As String, ZaehlerStandAlt As Integer, ZaehlerStandNeu As Integer, ZaehlerNummerAlt As Integer, ZaehlerNummerNeu As Integer, ZaehlerKonstante As String)
        ' Convert.ToDateTime parses the text with the current culture. The method returns True
        ' whenever the insert does not throw.
        Dim DateofTausch As Date = Convert.ToDateTime(DatumDesTausches)

        Dim InsUpManager = New InsertUpateManager(ds, "T_EM_ZaehlerTausch")
        InsUpManager.AddDataParameter("ZaehlerTauschDatum", DateofTausch)
        InsUpManager.AddDataParameter("AlteZaehlerStand", ZaehlerStandAlt)
        InsUpManager.AddDataParameter("NeuerZaehlerStand", ZaehlerStandNeu)
        InsUpManager.AddDataParameter("AlteZaehlerNummer", ZaehlerNummerAlt)
        InsUpManager.AddDataParameter("NeuerZaehlerNummer", ZaehlerNummerNeu)
        InsUpManager.AddDataParameter("NeuerZaehlerKonstante", ZaehlerKonstante)
        InsUpManager.PerformInsert()


        Return True
    End Function
    ''' <summary>
    ''' Turns a yyyyMMdd-style string into dotted form, so "20230115" becomes "2023.01.15". Input
    ''' shorter than 8 characters throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Shared Function ChangeStringToDate(IntDate As String)
        Dim year = IntDate.Substring(0, 4)
        Dim month = IntDate.Substring(4, 2)
        Dim day = IntDate.Substring(6, 2)
        Dim datumsum = year & "." & month & "." & day
        Return datumsum
    End Function

    <WebFunction("energie")>
    Public Shared Function GetZaehlerByID(ds As TORTERIODataSource, EBBID As Integer)

        ' The parameter is used as an EBB id. first_value picks the reading with the newest CRDAT
        ' for each meter, and DISTINCT then collapses the per-reading join rows to one row per
        ' meter. Meters without readings show 0 and a null CRDAT. The inner join drops meters
        ' without a tariff group.
        Dim checkSQL = "select DISTINCT
		t_em_zaehler.ZAEHLER_ID,zaehler_nr,zaehler_name,gruppe,tarifgruppe,nachfolgezaehler, 
		ISNULL(first_value(Verbrauchswert) over (partition by t_em_zaehler.zaehler_id order by CRDAT desc) , 0 ) as Verbrauchswert, EBB_ID,
		first_value(CRDAT) over (partition by t_em_zaehler.zaehler_id order by CRDAT desc)  as CRDAT
		from t_em_zaehler 
		INNER JOIN T_EM_TARIF_GRUPPE ON gruppe=tgru_id  
		left JOIN T_EM_WEBEINGABE ON T_EM_WEBEINGABE.ZAEHLER_ID = t_em_zaehler.zaehler_id

		where ebb_id = " & EBBID & "
		and (DATUM_ENDE = '' OR DATUM_ENDE is Null) and (ExterneZaehlerEingabe is NULL OR ExterneZaehlerEingabe = 1 )"

        Dim dt As DataTable = ds.RunQuery(checkSQL)

        ' An empty result is returned as Nothing rather than as an empty table.
        If dt?.Rows.Count > 0 Then
            Return dt
        Else
            Return Nothing
        End If
    End Function

    <WebFunction("energie")>
    Public Shared Function GetAllEBBZaehlerGroup(ds As TORTERIODataSource)

        Dim SQL = "select * from T_EM_TARIF_GRUPPE"
        Dim dt As DataTable = ds.RunQuery(SQL)

        Return dt
    End Function

    ''' <summary>
    ''' Integers pass through unchanged and anything else goes through CInt. DBNull or non-numeric
    ''' text yields 0, and CInt rounds half to even, so 2.5 becomes 2.
    ''' </summary>
    Public Shared Function convertInteger(intInteger As Object) As Object
        If intInteger.GetType() Is GetType(Integer) Then
            Return intInteger
        Else
            Try
                Return CInt(intInteger)
            Catch ex As Exception
                Return 0
            End Try
        End If
    End Function

    ''' <summary>
    ''' Only a real Boolean is kept. Every other value, including DBNull and numeric flags, becomes
    ''' False.
    ''' </summary>
    Public Shared Function convertBoolean(TBoolean As Object) As Object
        If TBoolean.GetType() Is GetType(Boolean) Then
            Return TBoolean
        Else
            Return False
        End If
    End Function

End Class
