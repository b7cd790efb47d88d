' Supplies the data access and permission checks behind process documents (rows of T_PM_DOC with
' their contract data) and behind the property overview web sections. GetVertraege is the central
' builder: it assembles one SQL batch from its filter arguments, runs it, and stamps every row
' with a G or A status. IsAllowedPMDoc, GetProzessDokumente and GetVertragDetail consume that
' table and filter it further. The property overview functions first ask
' GetLiegenschaftsuebersichtRightByName for their area and run their query only when it is
' granted; otherwise, or when nothing is found, they return Nothing. The Universe functions
' sanitize an id string with ToIdList and return flat, prefix-typed column sets that
' GetVertragUniverse bundles into one DataSet; no state is kept between calls.
Imports System.Data.Common
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure
Imports Secure.Interface


''' <summary>
''' Contains only constants, nested data classes, a structure of names and Shared methods, so
''' callers use it without creating an instance and every method works only through the
''' TORTERIODataSource it receives.
''' </summary>
Public Class FMProzessDokumente

    ''' <summary>
    ''' Security area name for process documents; IsAllowedPMDoc and GetProzessDokumente pass it
    ''' together with an rkvid or LIEGID to resolve project-dependent policies.
    ''' </summary>
    Public Const ProvidedName As String = "ProzessDokumente"
    Public Const ProviderNameLUE As String = "Liegenschaftsuebersicht"

    ''' <summary>
    ''' Category and WID pair for the documents lookup: the WebFunction GetDokumente passes 1350 and
    ''' 10 to the five-argument GetDokumente. The SQL in GetVertraege, GetVertragUniverseData and
    ''' GetVertragDokumenteUniverseData repeats 1350 as a literal, so changing this value means
    ''' changing those strings as well.
    ''' </summary>
    Public Const ProzessDokumente_DOC_CAT As Integer = 1350
    Public Const ProzessDokumente_DOC_WID_ITEM As Integer = 10

    ''' <summary>
    ''' Category and WID pair used by the WebFunction GetVertraege overload (1360 with WID 11); like
    ''' 1350, the literal 1360 is also written directly into the SQL of the count and universe
    ''' queries.
    ''' </summary>
    Public Const ProzessDokumente_DOC_CAT_Vertrag As Integer = 1360
    Public Const ProzessDokumente_DOC_WID_ITEM_Vertrag As Integer = 11

    ''' <summary>
    ''' Security area names for the property overview sections, handed to
    ''' GetLiegenschaftsuebersichtRightByName; a setVisible function and its Get function(s) check
    ''' the same name, for example Energie is checked by setVisibleEnergie, GetEnergieInfo and
    ''' GetEnergieBeheiztflaecheInfo.
    ''' </summary>
    Public Const Liegenschaftsuebersicht_Web_Allgemein As String = "Liegenschaftsuebersicht_Web_Allgemein"
    Public Const Liegenschaftsuebersicht_Web_Belegung As String = "Liegenschaftsuebersicht_Web_Belegung"
    Public Const Liegenschaftsuebersicht_Web_Bestandsplaene As String = "Liegenschaftsuebersicht_Web_Bestandsplaene"
    Public Const Liegenschaftsuebersicht_Web_Energie As String = "Liegenschaftsuebersicht_Web_Energie"
    Public Const Liegenschaftsuebersicht_Web_Flaechenaufstellung As String = "Liegenschaftsuebersicht_Web_Flaechenaufstellung"
    Public Const Liegenschaftsuebersicht_Web_Flaechennutzung As String = "Liegenschaftsuebersicht_Web_Flaechennutzung"
    Public Const Liegenschaftsuebersicht_Web_Kennzahlen As String = "Liegenschaftsuebersicht_Web_Kennzahlen"
    Public Const Liegenschaftsuebersicht_Web_Vertrag As String = "Liegenschaftsuebersicht_Web_Vertrag"

    Public Const ProvidedNameIndexeingabe As String = "ProzessDokumenteIndexeingabe"
    Public Const ProvidedNameAuflagenEinmalig As String = "ProzessDokumenteAuflagenEinmalig"
    Public Const ProvidedNameAuflagenWiederkehrend As String = "ProzessDokumenteAuflagenWiederkehrend"
    Public Const ProvidedNameAuflagenVorschrift As String = "ProzessDokumenteAuflagenVorschrift"
    Public Const ProvidedNameNettoBrutto As String = "ProzessDokumenteNettoBrutto"
    Public Const ProvidedNameShowVersicherung As String = "ProzessDokumenteShowVersicherung"
    Public Const ProvidedNameTabVersicherung As String = "ProzessDokumenteTabVersicherung"
    Public Const ProvidedNameBKDocSwitch As String = "ProzessDokumente_BK_DocZuLieg"

    Public Const ProvidedNameTabVersicherungsevidenz As String = "ProzessDokumenteTabVersicherungsevidenz"
    Public Const ProvidedNameTabBetriebskosten As String = "ProzessDokumenteTabBetriebskosten"
    Public Const ProvidedNameTabVersicherungEditierbar As String = "ProzessDokumenteTabVersicherungEditierbar"

    Public Const ProvidedNameTabMiete As String = "ProzessDokumenteTabMiete"

    ''' <summary>
    ''' Result of GetAllgemeinInfo: the property's Wirtschaftskoerper and one address line built in
    ''' SQL; a DBNull from the query becomes an empty string.
    ''' </summary>
    <WebDataType>
    Public Class LiegUeberAllgemein
        Public Property liegenschaft As String
        Public Property adresse As String
    End Class

    Public Class LiegUeberAllgemeinImages
        Public Property docid As Integer
    End Class

    ''' <summary>
    ''' Result of GetKennzahlenInfo. Every member is a string because the SQL already formats the
    ''' ratios with German grouping, so 1234.5 arrives as "1.234,50"; the three counts arrive as
    ''' numbers and are turned into text. bueroflaechepronetto receives the office area per
    ''' workplace column.
    ''' </summary>
    <WebDataType>
    Public Class LiegUeberKennzahlen
        Public Property verhaeltnisbruttonetto As String
        Public Property energiekostenpronetto As String
        Public Property abfallkostenpronetto As String
        Public Property bueroflaechepronetto As String
        Public Property arbeitsplaetze As String
        Public Property dienststellen As String
        Public Property direktionen As String
    End Class

    ''' <summary>
    ''' Result of GetFlaechenaufstellungInfo, with net, gross and office area already formatted in
    ''' SQL as German numbers.
    ''' </summary>
    <WebDataType>
    Public Class LiegUeberFlaechenaufstellung
        Public Property nettoflaeche As String
        Public Property bruttoflaeche As String
        Public Property bueroflaeche As String
    End Class

    ''' <summary>
    ''' Result of GetEnergieBeheiztflaecheInfo: the formatted heated area, or an empty string when
    ''' the sum is NULL.
    ''' </summary>
    <WebDataType>
    Public Class LiegUeberBeheizteflaeche
        Public Property beheizteflaeche As String
    End Class

    ''' <summary>
    ''' Links a process document to an HID, optionally to a particular assignment UID as well, in
    ''' one batch that inserts only when the same link does not yet exist, so repeated calls leave a
    ''' single row. Quotes in hid and assignUid are doubled before they are embedded in the
    ''' statement; vertragId is an Integer and goes in directly.
    ''' </summary>
    Public Shared Sub AssignPMDocToHID(ds As TORTERIODataSource, vertragId As Integer, hid As String, Optional assignUid As String = Nothing)

        Dim sql As String
        ' In VB a Nothing string compares equal to String.Empty, so leaving assignUid at its
        ' default takes the second branch and neither checks nor writes ASSIGN_UID.
        If assignUid <> String.Empty Then
            ' With a UID the existence check includes it, so the same document and HID can be
            ' linked once per distinct UID.
            sql = "if not exists( select id from T_PM_DOC_ASSIGN where doc_id = " & vertragId & " and hid='" & Replace(hid, "'", "''") & "' and assign_uid = '" & Replace(assignUid, "'", "''") & "')" & vbNewLine
            sql += "insert into t_pm_doc_assign (DOC_ID,HID,ASSIGN_UID) values(" & vertragId & ",'" & Replace(hid, "'", "''") & "', '" & Replace(assignUid, "'", "''") & "')" & vbNewLine
        Else
            ' Without a UID the check ignores ASSIGN_UID entirely: an existing link with any UID
            ' for this document and HID already suppresses the insert.
            sql = "if not exists( select id from T_PM_DOC_ASSIGN where doc_id = " & vertragId & " and hid='" & Replace(hid, "'", "''") & "')" & vbNewLine
            sql += "insert into t_pm_doc_assign (DOC_ID,HID) values(" & vertragId & ",'" & Replace(hid, "'", "''") & "')" & vbNewLine
        End If
        ds.ExcecuteNonQuery(sql)
    End Sub

    ''' <summary>
    ''' Returns the raw scalar from GetValue, the number of HID links held by the document in
    ''' T_PM_DOC_ASSIGN; the caller does the conversion.
    ''' </summary>
    Public Shared Function SelectMDocHIDAssignCount(ds As TORTERIODataSource, vertragsId As Integer) As Object
        Return ds.GetValue("SELECT Count(DOC_ID) FROM T_PM_DOC_ASSIGN WHERE DOC_ID=" & vertragsId)
    End Function

    ''' <summary>
    ''' Deletes every link between the document and this exact HID whatever its ASSIGN_UID, whereas
    ''' AssignPMDocToHID can keep several links apart by UID.
    ''' </summary>
    Public Shared Sub DeletePMDocToHIDAssign(ds As TORTERIODataSource, vertragId As Integer, hid As String)

        Dim sql As String = "delete from T_PM_DOC_ASSIGN where doc_id = " & vertragId & " and hid='" & Replace(hid, "'", "''") & "'"

        ds.ExcecuteNonQuery(sql)
    End Sub

    ''' <summary>
    ''' Reads the FromWI flag of one document; IsNull maps a NULL flag to 0, which CBool turns into
    ''' False.
    ''' </summary>
    Public Shared Function IsWIDocument(ds As TORTERIODataSource, vertragsId As Integer) As Boolean
        Return CBool(ds.GetValue("SELECT IsNull(FromWI,0) FROM T_PM_DOC WHERE AutoID=" & vertragsId))
    End Function

    ''' <summary>
    ''' Checks one document id by loading its row through GetVertraege, with a one-element id list
    ''' as the only narrowing filter, and handing the first row to the DataRow overload. The row
    ''' overload receives Nothing for both fromWI and filterVertragsArt, so the check always runs
    ''' against the ProvidedName area and without a contract-type filter.
    ''' </summary>
    Public Shared Function IsAllowedPMDoc(ds As TORTERIODataSource, secure As Secure.Interface.ISecurityProvider, pmDocID As Integer, fromWI As Boolean?, filterVertragsArt As HashSet(Of String)) As Boolean
        Dim l As New List(Of Integer)
        l.Add(pmDocID)
        ' Apart from the id list the arguments match a plain unfiltered call: no type restriction,
        ' no HID or UID join, no date or price filter. ShowVersicherungsEvidenz is False, so a
        ' document of type Versicherungsevidenz is not returned and the check ends in False.
        Dim dt As DataTable = GetVertraege(ds,
                                             "Bitte wählen",
                                             True,
                                             False,
                                             False,
                                             False,
                                             False,
                                             False,
                                             String.Empty,
                                             True,
                                             Nothing,
                                             Nothing,
                                             False,
                                             0,
                                             0,
                                             False,
                                             False,
                                             False,
                                             Nothing,
                                             l)

        ' GetVertraege returns Nothing after a logged error, and that case also ends here as
        ' False, the same as an id that does not exist.
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Return IsAllowedPMDoc(ds, secure, dt.Rows(0), Nothing, Nothing)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Decides read access for one row shaped like a GetVertraege result. Order: a missing rkvid
    ''' denies; a non-empty filter denies contract types it does not contain; then the policy for
    ''' the rkvid is resolved; if it denies reading, any additional property listed in zusLiegIDs
    ''' that grants reading still admits the row.
    ''' </summary>
    Public Shared Function IsAllowedPMDoc(ds As TORTERIODataSource, secure As Secure.Interface.ISecurityProvider, pmDocRow As DataRow, fromWI As Boolean?, filterVertragsArt As HashSet(Of String)) As Boolean
        ' DBNull is tested first because a late-bound comparison of DBNull with "" throws an
        ' InvalidCastException in VB.
        If IsDBNull(pmDocRow("rkvid")) OrElse pmDocRow("rkvid") = "" Then
            Return False
        End If

        ' An empty or Nothing set lets every contract type through; membership is decided by the
        ' set's own comparer against the text of vertragsart, and a DBNull type becomes "" here.
        If Not filterVertragsArt Is Nothing AndAlso filterVertragsArt.Count > 0 Then
            If Not filterVertragsArt.Contains(pmDocRow("vertragsart").ToString()) Then
                Return False
            End If
        End If

        Dim sp As ISecurityPolicy
        ' A Nothing fromWI counts as False in this If, so callers passing Nothing take the
        ' ProvidedName branch.
        If fromWI Then
            sp = secure.GetInheritedSecPolicyProjectDependend(
                 "ProzessDokumente_DOX",
                 pmDocRow("rkvid").ToString())
        Else
            sp = secure.GetInheritedSecPolicyProjectDependend(
             ProvidedName,
             pmDocRow("rkvid").ToString())
            ' When the full rkvid yields no read, no write and GroupLevel 9999, the lookup is
            ' retried with its first six characters, the same prefix GetVertraege joins to
            ' t_liegenschaft. rkvid must have at least six characters at this point or Substring
            ' throws.
            If Not sp.AllowRead AndAlso Not sp.AllowWrite AndAlso sp.GroupLevel = 9999 Then
                sp = secure.GetInheritedSecPolicyProjectDependend(
                 ProvidedName,
                 pmDocRow("rkvid").ToString().Substring(0, 6))
            End If
        End If

        ' On denied reading the comma-joined LIEGIDs of zusLiegIDs, built by GetVertraege, are
        ' checked one by one; the first id whose policy grants reading ends the loop and keeps the
        ' row.
        If Not sp.AllowRead Then
            If Not IsDBNull(pmDocRow("zusLiegIDs")) Then
                Dim arr As String() = pmDocRow("zusLiegIDS").ToString.Split(",")
                ' allowread means still denied here: it starts True and becomes False as soon as
                ' one additional property grants reading.
                Dim allowread As Boolean = True
                For Each id In arr
                    sp = secure.GetInheritedSecPolicyProjectDependend(
                 ProvidedName,
                 id)
                    If sp.AllowRead Then
                        allowread = False
                        Exit For
                    End If
                Next
                If allowread Then
                    Return False
                End If
            Else
                Return False
            End If
        End If


        ' Reached when either the rkvid policy or an additional property grants reading; the WI
        ' branch has no additional-property fallback beyond zusLiegIDs either.
        Return True
    End Function

    ''' <summary>
    ''' Returns the price of the history entry valid today for the contract: PreisVon not after now
    ''' and PreisBis in the future or open. A NULL PreisBis is replaced by a far-future date and the
    ''' order is descending, so an open-ended entry wins over bounded ones and otherwise the latest
    ''' end wins. No row or a NULL price gives "0", because the Integer 0 is converted to the String
    ''' return type; no price type filter is applied.
    ''' </summary>
    Public Shared Function GetLetztePreishistorieVertragsID(m_ds As TORTERIODataSource, VertragID As Integer) As String
        Try
            Dim sqlPrHist = "select *,ISNULL(preisbis,'2060-12-12 00:00:00') as sortbis" & vbNewLine
            sqlPrHist += " from T_PM_VERTRAG_PREISHISTORIE" & vbNewLine
            sqlPrHist += "where vertragrefid=" & VertragID & vbNewLine
            sqlPrHist += " and PreisVon <= GETDATE()" & vbNewLine
            sqlPrHist += "and (PreisBis > GETDATE() or PreisBis is null)" & vbNewLine
            sqlPrHist += " order by sortbis desc "
            Dim dtprHist = m_ds.RunQuery(sqlPrHist)

            If dtprHist.Rows.Count = 0 OrElse IsDBNull(dtprHist.Rows(0)("preis")) Then
                Return 0
            Else
                Return dtprHist.Rows(0)("preis")

            End If
        Catch ex As Exception
            ' Errors are reported through MsgBox, a modal desktop dialog, and the caller then gets
            ' Nothing instead of an exception.
            MsgBox("Fehler beim Auslesen der aktuellen Preishistorie. " + ex.Message, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps each document linked to exactly this HID to its NrExtern. Dictionary.Add throws
    ''' ArgumentException on a repeated key, which happens when one document is linked to the HID
    ''' twice, for example under two assignment UIDs.
    ''' </summary>
    Public Shared Function GetAssignedPMDocFromHID(ds As TORTERIODataSource, hid As String) As Dictionary(Of Integer, String)
        Dim sql As String = "SELECT asg.DOC_ID,doc.NrExtern FROM T_PM_DOC_ASSIGN asg" & vbNewLine
        sql += "inner join T_PM_DOC doc on asg.DOC_ID = doc.AutoID" & vbNewLine
        sql += "WHERE HID=@hid"

        ' The HID is bound as a parameter, so it needs no quote doubling, unlike the string-built
        ' statements above.
        Dim dt As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@hid", hid))
        Dim result As New Dictionary(Of Integer, String)

        For Each row As DataRow In dt.Rows
            result.Add(row("DOC_ID"), row("NrExtern"))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns the AutoID only when exactly one document carries that NrExtern; none or several
    ''' fall through to Nothing, which the Integer return type turns into 0.
    ''' </summary>
    Public Shared Function GetVertragIDFromNrExtern(ds As TORTERIODataSource, nrExtern As String) As Integer
        Dim sql As String = "SELECT AutoID FROM T_PM_DOC WHERE NrExtern=@nr"
        Dim dt As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@nr", nrExtern))

        If dt.Rows.Count = 1 Then
            Return dt.Rows(0)("AutoID")
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' All documents with their contract columns where present (left join), sorted by type and then
    ''' by document title.
    ''' </summary>
    Public Shared Function GetVertragsDaten(ds As TORTERIODataSource) As DataTable
        Dim sql As String
        sql = "select * from t_pm_doc doc " & vbNewLine
        sql += "Left join t_pm_vertrag ver on doc.autoid = ver.VertragsID" & vbNewLine
        sql += "order by typ,doc.bezeichnung" & vbNewLine

        Return ds.RunQuery(sql)
    End Function

    Public Shared Function GetVertraege(ds As TORTERIODataSource,
                                        Typ As String,
                                        Aktuelle As Boolean,
                                        Inaktive As Boolean,
                                        Bearbeitung As Boolean,
                                        Neuausschreibung As Boolean,
                                        Laufen As Boolean,
                                        FromWI As Boolean,
                                        AssignHID As String,
                                        chkAlleVertraege As Boolean,
                                        DatumVon As DateTime,
                                        DatumBis As DateTime,
                                        DatumFilterAktiv As Boolean,
                                        PreisFrom As Double,
                                        PreisTo As Double,
                                        PreisFilterAktiv As Boolean,
                                        LaufzeitendeNichtBestaetigt As Boolean,
                                        ShowVersicherungsEvidenz As Boolean,
                                        assignUID As String,
                                        pmDocIdsFilter As List(Of Integer)) As DataTable
        Dim sql As String = ""
        Try

            ' @tab resolves every distinct person key once through dbo.PnrsToNames, falling back
            ' to the raw value when the function returns NULL, so the main select joins ready
            ' names instead of calling the function per row.
            sql += "declare @tab as table (pnr  nvarchar(max),Ident  nvarchar(max))" & vbNewLine
            sql += "insert into @tab" & vbNewLine
            sql += "select zustaendigePerson,  ISNULL(dbo.PnrsToNames(zustaendigePerson, ';',',',''),zustaendigePerson) as ident " & vbNewLine
            sql += "from" & vbNewLine
            sql += "	(select distinct  zustaendigePerson from T_PM_VERTRAG left join T_FMS_Person pers on pers.PNR = zustaendigePerson) as xx" & vbNewLine

            ' Columns of a, b and c come in through wildcards; a.autoid is repeated as reportid,
            ' which GetVertragDetail matches on, and c.autoid as firmenid. Both company names get
            ' ' (gelöscht)' appended when the company's geloescht flag is 1; CONCAT treats the
            ' missing CASE result as empty.
            sql += "select distinct b.datumvertrag as datevertrag, a.*,b.*,c.*, Concat(c.firma, case when c.geloescht=1 then ' (gelöscht)' end) as Auftragnehmer, Concat(Auftraggeber.firma, case when Auftraggeber.geloescht=1 then ' (gelöscht)' end)  as Auftraggeber,a.autoid as reportid,c.autoid as firmenid," & vbNewLine
            sql += "case when len(Liefertermin) > 0 then convert(nvarchar(20),Liefertermin) else liefertermintext end as liefertermin1,"
            ' ident falls back to the raw Bearbeiter when no person matches. statusneu is selected
            ' as an empty string only to create the column that the loop after the query fills.
            sql += "case when pers.ident is null then a.bearbeiter else rtrim(pers.ident) end as ident,'' as statusneu, convert(varchar(20),b.neuausschreibung,102) as neuausschreibung_filter," & vbNewLine
            ' optionbis is the latest end date among options with optiongezogen=1; cntFaerbung
            ' counts the contract's options whose optiongezogen is NULL or -1.
            sql += "(select top 1 optionbis from T_PM_OPTION where a.autoid=T_PM_OPTION.VertragsID and optiongezogen=1 order by optionbis desc) as optionbis," & vbNewLine
            sql += "(select count(*) from t_pm_option where vertragsid=a.autoid and (optiongezogen is null or optiongezogen=-1)) as cntFaerbung" & vbNewLine
            sql += ",pmmiete.AKS, pmmiete.GS, pmmiete.MietflaecheMV, pmmiete.KuendigungsfristFuer, pmmiete.KuendigungsverzichtVM" & vbNewLine
            sql += ",pmmiete.KuendigungsverzichtVM_2, pmmiete.KuendigungsverzichtM, pmmiete.KuendigungsverzichtM_2, " & vbNewLine
            sql += "pmmiete.Betriebskosten, pmmiete.Waehrung, pmmiete.UST,pmmiete.Parkplaetze, pmmiete.zusaetzlicheM2, pmmiete.Kaution, pmmiete.Bauskostenzuschuss" & vbNewLine
            sql += ",pmmiete.Pauschalmiete, pmmiete.BaukostenzuschussDatum, pmmiete.Kuendigungsfrist, pmmiete.Kuendigungsfristzum, pmmiete.DatumKuevVM, pmmiete.DatumKuevM," & vbNewLine
            sql += "pmmiete.Anwendungsbereich,	pmmiete.Bestandsrecht, pmmiete.Indexregelung, pmmiete.IndexBerechnung,pmmiete.kostenparkplatz, pmmiete.verkaufsorganisation, pmmiete.vertriebsweg, pmmiete.sparte" & vbNewLine
            ' lieg_adresse wraps every part in isnull, so a missing part leaves a gap rather than
            ' turning the whole address NULL as in GetAllgemeinInfo.
            sql += ",b.LaufzeitendeBestaetigt,pmmiete.BKAkonto,lieg.Wirtschaftskoerper," & vbNewLine
            sql += "isnull(lieg.plz,'') + ' ' + isnull(lieg.ort,'') + ', ' + isnull(lieg.strasse,'') + ' ' + isnull(lieg.hausnr,'') as lieg_adresse,"
            sql += "lieg.sapnr as lieg_sapnr,"
            sql += "'' as Vgekuendigt,pmmiete.ust as pmUst" & vbNewLine
            ' aktuellerWert and versicherungswert use the same current-entry rule as
            ' GetLetztePreishistorieVertragsID, but each is restricted to the price type passed as
            ' @preistyp or @VersicherungsTyp.
            sql += ",(select top 1 preis from T_PM_VERTRAG_PREISHISTORIE where vertragrefid=a.AutoID and PreisVon <= GETDATE() and (PreisBis > GETDATE() or PreisBis is null) and preistypid=@preistyp order by ISNULL(preisbis,'2060-12-12 00:00:00') desc) as aktuellerWert" & vbNewLine
            sql += ", (select COUNT(*) from t_pm_vertrag_auftrag where VertragsID = a.autoid) as AuflagenCount"
            sql += ",(select top 1 preis from T_PM_VERTRAG_PREISHISTORIE where vertragrefid=a.AutoID and PreisVon <= GETDATE() and (PreisBis > GETDATE() or PreisBis is null) and preistypid=@VersicherungsTyp order by ISNULL(preisbis,'2060-12-12 00:00:00') desc) versicherungswert" & vbNewLine
            sql += ",pmmiete.SaleLeaseBack,pmmiete.instandhaltung,pmmiete.anzahlParkplatz,Versicherung.*" & vbNewLine
            sql += ",ixuser.Name as Username" & vbNewLine

            ' STUFF over FOR XML PATH('') concatenates the linked rows into one string and STUFF
            ' removes the leading separator: LIEGIDs A and B give ',A,B', which becomes 'A,B'.
            ' zusLiegIDs strips one character for its ',' separator, the name and address lists
            ' strip two for ', '.
            sql += ",stuff((select  ',' + LIEGID as [text()] from T_PM_DOC_LIEGZUW as Liegzuw where liegzuw.vertragrefid = a.AutoID FOR XML path('') ),1,1,'') as zusLiegIDs" & vbNewLine
            sql += ",stuff((select ', ' + lieg.Wirtschaftskoerper  as [text()] from T_PM_DOC_LIEGZUW as Liegzuw " & vbNewLine
            sql += "		inner join T_LIEGENSCHAFT lieg on Liegzuw.LiegID = lieg.LIEGID where liegzuw.vertragrefid = a.AutoID order by lieg.Wirtschaftskoerper FOR XML path('') ),1,2,'') as zusLiegNames " & vbNewLine
            sql += ",stuff((select ', ' + isnull(lieg.plz,'') + ' ' + isnull(lieg.ort,'') + ', ' + isnull(lieg.strasse,'') + ' ' + isnull(lieg.hausnr,'')  as [text()] from T_PM_DOC_LIEGZUW as Liegzuw " & vbNewLine
            sql += "		inner join T_LIEGENSCHAFT lieg on Liegzuw.LiegID = lieg.LIEGID where liegzuw.vertragrefid = a.AutoID order by lieg.Wirtschaftskoerper FOR XML path('') ),1,2,'') as zusLiegAddr " & vbNewLine
            sql += ",stuff((select ';' + isnull(lieg.SAPNR,'') as [text()] from T_PM_DOC_LIEGZUW as Liegzuw " & vbNewLine
            sql += "		inner join T_LIEGENSCHAFT lieg on Liegzuw.LiegID = lieg.LIEGID where liegzuw.vertragrefid = a.AutoID order by lieg.Wirtschaftskoerper FOR XML path('') ),1,2,'') as zusLiegSapNr " & vbNewLine

            ' AnzDoc and AnzDocVertrag come from the doccnt subquery joined below; a document with
            ' no files there gets NULL in both.
            sql += ",doccnt.AnzDoc,doccnt.AnzDocVertrag," & vbNewLine
            sql += "tab.Ident as FachabteilungZustaendigePerson,tab.pnr, b.KostenstelleID, kost.name + ' (' + b.KostenstelleID + ')' kostenstelleName, b.Kundmachung" & vbNewLine
            ' ass.HID is selected under the same condition that adds the HID filter; the join
            ' itself is also added when only assignUID is set.
            If AssignHID <> String.Empty AndAlso Not FromWI Then
                sql += ", ass.HID" & vbNewLine
            End If
            sql += " from t_pm_doc a" & vbNewLine

            ' Without an HID or UID filter the assignment table is not joined, so a document with
            ' several assignments still yields one row.
            If (AssignHID <> String.Empty OrElse assignUID <> String.Empty) AndAlso Not FromWI Then
                sql += "left join t_pm_doc_assign as ass on ass.DOC_ID=a.AutoID" & vbNewLine
            End If

            sql += "left join t_pm_vertrag b on a.autoid = b.vertragsid" & vbNewLine
            sql += "left join t_kosten kost on kost.id = b.KostenstelleID" & vbNewLine
            sql += "left join t_firmenverwaltung c on a.Auftragnehmerid = c.autoid " & vbNewLine
            sql += "left join t_firmenverwaltung Auftraggeber on a.AuftraggeberID = Auftraggeber.autoid " & vbNewLine
            ' Bearbeiter may carry semicolons; they are removed before the value is matched
            ' against a person number.
            sql += "left join T_FMS_Person pers on pers.PNR = replace(a.Bearbeiter,';','')" & vbNewLine
            sql += "left join t_pm_doc_miete pmmiete on pmmiete.vertragsid = a.AutoID" & vbNewLine
            ' The first six characters of rkvid serve as the property id for this join, the same
            ' prefix IsAllowedPMDoc falls back to.
            sql += "left join t_liegenschaft lieg on lieg.LIEGID = left(a.rkvid,6)" & vbNewLine
            sql += "left join T_PM_DOC_Versicherung Versicherung on Versicherung.VertragRefID = a.AutoID" & vbNewLine
            sql += "left join ixuser on ixUser.id = a.CHUID" & vbNewLine
            ' doccnt counts T_DOC_EXT files per RKV_ID for categories 1350 and 1360 and converts
            ' characters 7 to 16 of RKV_ID into a document id when they are numeric, else 0. For
            ' an RKV_ID of 'PMDoc-42' the part from position 7 is '42', so those counts join to
            ' document 42.
            sql += "left join (" & vbNewLine
            sql += "	select " & vbNewLine
            sql += "	case when isnumeric(substring(rkv_id,7,10)) = 1 then convert(int,substring(rkv_id,7,10)) else 0 end  as docId," & vbNewLine
            sql += "	count(case when CategoryID = 1350 then 1 else NULL end) as AnzDoc," & vbNewLine
            sql += "	count(case when CategoryID = 1360 then 1 else NULL end) as AnzDocVertrag" & vbNewLine
            sql += "	from t_doc_ext where CategoryID in (1350,1360)" & vbNewLine
            sql += "	group by RKV_ID" & vbNewLine
            sql += ") as doccnt on a.AutoID = doccnt.DocId" & vbNewLine

            ' @tab holds one row per distinct zustaendigePerson, so this join adds names without
            ' multiplying rows.
            sql += "left join @tab tab on tab.pnr = b.zustaendigePerson" & vbNewLine

            ' 'where 1=1' lets every optional filter below begin with 'and' no matter which of
            ' them are active.
            sql += "where 1=1 " & vbNewLine
            ' The literal 'Bitte wählen' is the placeholder meaning no type filter; the callers in
            ' this class pass it; any other value is matched exactly after quote doubling.
            If Typ <> "Bitte wählen" Then
                sql += " and typ='" & Replace(Typ, "'", "''") & "'" & vbNewLine
            End If

            ' The HID filter is a prefix match, so a value finds documents linked to any HID that
            ' starts with it. A Nothing AssignHID equals String.Empty in VB and adds no filter.
            If AssignHID <> String.Empty AndAlso Not FromWI Then
                sql += "and ass.HID like '" & Replace(AssignHID, "'", "''") & "%'" & vbNewLine
            End If

            ' The UID filter is an exact match on the joined assignment row; with FromWI True
            ' neither the join nor these filters are added.
            If assignUID <> String.Empty AndAlso Not FromWI Then
                sql += "and ass.ASSIGN_UID = '" & Replace(assignUID, "'", "''") & "'" & vbNewLine
            End If

            ' DatumVon and DatumBis are inserted in their VB string form and read with style 104
            ' (dd.mm.yyyy); the range keeps contracts whose whole runtime, laufzeitvon to
            ' laufzeitbis, lies inside it.
            If DatumFilterAktiv Then
                sql += " and convert(datetime,laufzeitvon,104) >= convert(datetime,'" & DatumVon & "',104) and convert(datetime,laufzeitbis,104) <= convert(datetime,'" & DatumBis & "',104)" & vbNewLine
            End If

            ' Both price bounds are exclusive: with 100 and 500 a value of exactly 500 or exactly
            ' 100 is dropped.
            If PreisFilterAktiv Then
                sql += "and auftragswert > " & PreisFrom & " and auftragswert < " & PreisTo & vbNewLine
            End If

            ' Keeps contracts whose runtime end is not confirmed, treating NULL like 0.
            If LaufzeitendeNichtBestaetigt Then
                sql += "and (laufzeitendebestaetigt is null or laufzeitendebestaetigt = 0)" & vbNewLine
            End If

            ' Documents of type Versicherungsevidenz appear only when ShowVersicherungsEvidenz is
            ' True.
            If Not ShowVersicherungsEvidenz Then
                sql += "and a.typ<>'Versicherungsevidenz'" & vbNewLine
            End If

            ' The ids are Integers, so joining them needs no quoting; an empty or Nothing list
            ' adds no filter.
            If Not pmDocIdsFilter Is Nothing AndAlso pmDocIdsFilter.Count > 0 Then
                Dim ls As String = String.Join(",", pmDocIdsFilter.ToArray())
                sql += "and a.AutoId in (" & ls & ")" & vbNewLine
            End If

            sql += " order by a.bezeichnung "

            ' The two price type ids are bound as parameters and feed the aktuellerWert and
            ' versicherungswert subqueries.
            Dim dt As DataTable = ds.RunQuery(sql,
                                 ds.GetNewParameter("@preistyp", "77EBD3C9-7ACE-4D2D-873A-0871FB395024"),
                                 ds.GetNewParameter("@VersicherungsTyp", "5FDBC687-469F-47B3-8250-7557027DEFA4"))

            ' Status rule per row: an exercised option decides first, G when its end lies in the
            ' future, else A. Without one, a future laufzeitbis gives G unless vertraggekuendigt
            ' is True; a past laufzeitbis gives A; with no laufzeitbis only vertraggekuendigt
            ' decides. Example: no option, laufzeitbis next month, vertraggekuendigt NULL gives G;
            ' the same row with vertraggekuendigt True gives A.
            For Each row As DataRow In dt.Rows
                If row("optionbis").ToString() <> String.Empty Then
                    ' ToString is empty for DBNull, so the late-bound date comparison with Now
                    ' only runs on real values.
                    If row("optionbis") > Now Then
                        row("statusneu") = "G"
                    Else
                        row("statusneu") = "A"
                    End If
                Else
                    If row("laufzeitbis").ToString() <> String.Empty Then
                        If row("laufzeitbis") > Now Then
                            If Not IsDBNull(row("vertraggekuendigt")) AndAlso row("vertraggekuendigt") = True Then
                                row("statusneu") = "A"
                            Else
                                row("statusneu") = "G"
                            End If
                        Else
                            row("Statusneu") = "A"
                        End If
                    Else
                        If Not IsDBNull(row("vertraggekuendigt")) AndAlso row("vertraggekuendigt") = True Then
                            row("statusneu") = "A"
                        Else
                            row("statusneu") = "G"
                        End If
                    End If

                End If
            Next

            Return dt
        Catch ex As Exception
            ' The exception is logged with the exception object and not rethrown; execution
            ' continues to the Return Nothing below.
            LogHandler.LogError(GetType(FMProzessDokumente), "Fehler beim Auslesen der Verträge " + ex.Message, ex)
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Lists document assignments that carry a non-empty ASSIGN_UID, with company names, contract
    ''' type, option end and runtime, keeping only rows whose derived status is G. The status rule
    ''' is the same as in GetVertraege, written out again here because this query does not go
    ''' through it, so a change to one belongs in the other as well.
    ''' </summary>
    Public Shared Function GetDoc_AssignDoc(m_ds As TORTERIODataSource) As DataTable
        Dim sql As String
        sql = "select " & vbNewLine
        sql += "pmdoc.AutoID as [AutoID]," & vbNewLine
        sql += "pmdoc.Bezeichnung as [Bezeichnung]," & vbNewLine
        sql += "firPMDocGeber.Firma as [Auftraggeber]," & vbNewLine
        sql += "firPMDocNehmer.Firma as [Auftragnehmer]," & vbNewLine
        sql += "pmver.Vertragsart as [Vertragsart]," & vbNewLine

        sql += "(select top 1 optionbis from T_PM_OPTION opt where opt.VertragsID = pmdoc.AutoId and opt.optiongezogen=1 order by optionbis desc) as optionbis," & vbNewLine
        sql += "pmdoc.LaufzeitBis,pmver.VertragGekuendigt," & vbNewLine
        sql += "assign_uid,hid" & vbNewLine
        sql += "from T_PM_DOC_ASSIGN pmasg" & vbNewLine
        sql += "inner join T_PM_DOC pmdoc on pmdoc.AutoID=pmasg.DOC_ID" & vbNewLine
        sql += "left join T_PM_VERTRAG pmver on pmdoc.AutoID = pmver.VertragsID" & vbNewLine
        sql += "left join T_FIRMENVERWALTUNG firPMDocGeber on pmdoc.AuftraggeberID = firPMDocGeber.AutoId" & vbNewLine
        sql += "left join T_FIRMENVERWALTUNG firPMDocNehmer on pmdoc.AuftragnehmerID = firPMDocNehmer.AutoId" & vbNewLine
        ' lower() does not affect emptiness; together with isnull it excludes both NULL and ''
        ' UIDs.
        sql += "where isnull(lower(ASSIGN_UID),'') <> ''" & vbNewLine

        Dim resDT As DataTable = m_ds.RunQuery(sql)

        ' statusneu is added as a new column because this query does not select one; it starts as
        ' DBNull in every row.
        resDT.Columns.Add("statusneu")

        For Each row As DataRow In resDT.Rows
            If row("optionbis").ToString() <> String.Empty Then
                If row("optionbis") > Now Then
                    row("statusneu") = "G"
                Else
                    row("statusneu") = "A"
                End If
            Else
                If row("laufzeitbis").ToString() <> String.Empty Then
                    If row("laufzeitbis") > Now Then
                        If Not IsDBNull(row("vertraggekuendigt")) AndAlso row("vertraggekuendigt") = True Then
                            row("statusneu") = "A"
                        Else
                            row("statusneu") = "G"
                        End If
                    Else
                        row("Statusneu") = "A"
                    End If
                Else
                    If Not IsDBNull(row("vertraggekuendigt")) AndAlso row("vertraggekuendigt") = True Then
                        row("statusneu") = "A"
                    Else
                        row("statusneu") = "G"
                    End If
                End If

            End If
        Next

        ' AcceptChanges commits the status values; the DataView over the current rows then copies
        ' only rows with statusneu 'G' into a fresh table, which replaces resDT.
        resDT.AcceptChanges()
        resDT = New DataView(resDT, "statusneu='G'", "", DataViewRowState.CurrentRows).ToTable

        Return resDT
    End Function

    ''' <summary>
    ''' True when GetLiegenschaftsuebersichtRightByName grants the Allgemein area; GetAllgemeinInfo
    ''' and GetImagesInfo repeat the same check themselves.
    ''' </summary>
    <WebFunction("liegenschaftsuebersicht")>
    Public Shared Function setVisibleAllgemein(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As Boolean

        ' DisbleField holds True when the area is granted and is returned unchanged.
        Dim DisbleField As Boolean = FMProzessDokumente.GetLiegenschaftsuebersichtRightByName(ds, security, Liegenschaftsuebersicht_Web_Allgemein)

        Return DisbleField

    End Function

    ''' <summary>
    ''' Loads name and address of one property when the Allgemein area is granted; without access,
    ''' or for an unknown LIEGID, it returns Nothing.
    ''' </summary>
    <WebFunction("liegenschaftsuebersicht")>
    Public Shared Function GetAllgemeinInfo(ds As TORTERIODataSource, liegid As String, security As Secure.Interface.SecurityProviderBase) As LiegUeberAllgemein

        Dim DisbleField As Boolean = FMProzessDokumente.GetLiegenschaftsuebersichtRightByName(ds, security, Liegenschaftsuebersicht_Web_Allgemein)

        If DisbleField = True Then

            ' Plain + concatenation yields NULL when any address part is NULL, and that NULL
            ' becomes an empty Adresse in the object below.
            Dim sql As String = "select Wirtschaftskoerper as Liegenschaft,  
									strasse + ' ' + Hausnr + ', ' + PLZ + ' ' + Ort as Adresse
									from T_LIEGENSCHAFT where LIEGID = @liegid"

            Dim dt As DataTable = ds.RunQuery(sql,
                                             ds.GetNewParameter("@liegid", liegid))

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Dim row As DataRow = dt.Rows(0)
                Dim tmp As New LiegUeberAllgemein
                tmp.liegenschaft = If(IsDBNull(row("Liegenschaft")), String.Empty, row("Liegenschaft").ToString())
                tmp.adresse = If(IsDBNull(row("Adresse")), String.Empty, row("Adresse").ToString())
                Return tmp
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the ids of documents in category 5 with WID 15 whose rkv_id starts with the LIEGID,
    ''' gated by the Allgemein area like the general info. An empty result gives Nothing, not an
    ''' empty list.
    ''' </summary>
    <WebFunction("liegenschaftsuebersicht")>
    Public Shared Function GetImagesInfo(ds As TORTERIODataSource, liegid As String, security As Secure.Interface.SecurityProviderBase) As List(Of Integer)

        Dim DisbleField As Boolean = FMProzessDokumente.GetLiegenschaftsuebersichtRightByName(ds, security, Liegenschaftsuebersicht_Web_Allgemein)

        If DisbleField = True Then

            ' Only the inner join to ixDoc can drop rows; the other joins are left joins and leave
            ' the set of rows unchanged, unless one of them matches several rows for a document.
            Dim sql As String = "SELECT 
ext.DocID,
left(ext.rkv_id,6) as liegid,
ext.categoryid,
ext.WID,
ix.label, 
ix.Name, 
ix.ext
FROM T_DOC_EXT ext
INNER JOIN ixDoc ix ON ext.DocID = ix.ID 
left join T_DOC_CAT cat on ext.CategoryID = cat.CategoryID
left join t_doc_wordtocat wcat on wcat.categoryid=cat.categoryid  and ext.WID = wcat.WID
left join T_FIRMENVERWALTUNG fir on fir.AutoId = ext.FirmenID
left join t_liegenschaft lieg on lieg.liegid=left(ext.rkv_id,6)
left join T_OBJEKT obj on obj.liegid = left(ext.rkv_id,6) and obj.OBJID = SUBSTRING(ext.rkv_id,8,3)
left join t_fms_person fms on fms.pnr = ext.RKV_ID
where ext.categoryid=5 and ext.wid= 15
and ext.rkv_id like @liegid+'%'"

            Dim dt As DataTable = ds.RunQuery(sql,
                                             ds.GetNewParameter("@liegid", liegid))

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Dim liste As New List(Of Integer)
                For Each row As DataRow In dt.Rows
                    ' row(0) is ext.DocID, the first selected column, added as an Integer by
                    ' late-bound conversion.
                    liste.Add(row(0))
                Next
                Return liste
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Grants an overview area when the inherited policy's GroupLevel is 500 or lower: GroupLevel
    ''' 500 returns True, 501 returns False.
    ''' </summary>
    Public Shared Function GetLiegenschaftsuebersichtRightByName(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, AreaName As String) As Boolean

        Dim sp As ISecurityPolicy = security.GetInheritedSecPolicy(AreaName)

        If sp.GroupLevel > 500 Then

            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' True when the Kennzahlen area is granted; GetKennzahlenInfo performs the same check itself.
    ''' </summary>
    <WebFunction("liegenschaftsuebersicht")>
    Public Shared Function setVisibleKennzahlen(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As Boolean

        Dim DisbleField As Boolean = FMProzessDokumente.GetLiegenschaftsuebersichtRightByName(ds, security, Liegenschaftsuebersicht_Web_Kennzahlen)

        Return DisbleField

    End Function

    <WebFunction("liegenschaftsuebersicht")>
    Public Shared Function GetKennzahlenInfo(ds As TORTERIODataSource, liegid As String, security As Secure.Interface.SecurityProviderBase) As LiegUeberKennzahlen

        Dim DisbleField As Boolean = FMProzessDokumente.GetLiegenschaftsuebersichtRightByName(ds, security, Liegenschaftsuebersicht_Web_Kennzahlen)

        If DisbleField = True Then

            ' @jahr is the previous year from month 4 on and two years back in months 1 to 3, so
            ' in February the energy data comes from two years earlier. Workplaces count distinct
            ' (department, room, desk, area) tuples. Energy costs use only the first EBB that is
            ' neither hidden nor named like Gesamtmessung; waste costs fall back to 0 via isnull.
            ' Ratios divide by net area or workplace count: gross 1500 over net 1200 gives 1.25,
            ' shown as '1,25'. A NULL operand leaves the ratio NULL.
            Dim sql As String = "	declare @NettoFlaeche float = 0;
declare @BruttoFlaeche float = 0;
declare @CntArbeitsplatz int = 0;
declare @Bueroflaeche float = 0;
declare @CntDienststellen int = 0;
declare @CntDirektion int = 0;
declare @Energiekosten float;
declare @Abfallkosten float;
declare @versionid as int = 0;
select @versionid = ID from T_FM_VERSION where RKV_ID like '%' + @liegid +'%' and BER_ID = 2 and Bestand = 1
declare @jahr int = 0;
Select @jahr = (select case when MONTH(GETDATE()) >= 4 then YEAR(GetDate())-1 else year(getdate())-2 end)

select @NettoFlaeche =  SUM(summe) from(
select sum(flaeche) as summe from qrr_raum where left(rkv_id,6) = @liegid 
union 
select sum(convert( float,flaeche)) as summe from qrr_luftraum where left(rkv_id,6) = @liegid) as x

select @BruttoFlaeche = sum(cast(geschossflaeche as float)) from qrr_Geschossflaeche where left(rkv_id,6)=@liegid

select @Bueroflaeche = SUM(flaeche_ap)
from QRR_BELEG_APTFL
where RKV_ID like @liegid +'%' and VERSION_ID in (select ID from T_FM_VERSION where rkv_id like '%' +@liegid+ '%' and BER_ID = 2 and Bestand = 1)

select @CntArbeitsplatz = COUNT(*)
from (
select distinct abt_name_lang, raumnr, desk, flaeche_ap from QRR_BELEG_APTFL
where RKV_ID like @liegid +'%' and VERSION_ID in (select ID from T_FM_VERSION where rkv_id like '%' +@liegid+ '%' and BER_ID = 2 and Bestand = 1)) x

select @CntDienststellen = COUNT(*) from (
select distinct ABT_NAME_LANG from QRR_BELEG_APTFL
where RKV_ID like @liegid +'%' and VERSION_ID in (select ID from T_FM_VERSION where rkv_id like '%' +@liegid+ '%' and BER_ID = 2 and Bestand = 1) and ISNULL(abt_name_lang,'')<>'') as x

select @CntDirektion = COUNT(*) from (
select distinct Direktion from QRR_BELEG_APTFL
where RKV_ID like @liegid +'%' and VERSION_ID in (select ID from T_FM_VERSION where rkv_id like '%' +@liegid+ '%' and BER_ID = 2 and Bestand = 1) and ISNULL(direktion,'') <> '' ) as x

 Select @Energiekosten = 
Sum(Q_SU_VB.GMKO) 
FROM T_EM_ZAEHLER 
INNER JOIN T_EM_ENERGIE ON T_EM_ZAEHLER.ENERGIETRAEGER = T_EM_ENERGIE.ENT_ID 
INNER JOIN Q_SU_VB ON T_EM_ZAEHLER.ZAEHLER_ID = Q_SU_VB.ZAEHLER_ID 
INNER JOIN T_EM_TARIF ON T_EM_ZAEHLER.TARIF_ID = T_EM_TARIF.TARIF_ID  
inner join T_EM_TARIF_GRUPPE gruppe on T_EM_ZAEHLER.gruppe = gruppe.tgru_id
WHERE Q_SU_VB.EBB_ID in (select top 1 EBB_ID from T_EM_EBB where LIEGID = @liegid and BEZEICHNUNG not like '%Gesamtmessung%' and ISNULL(ausblenden,0)=0) and jahr = @jahr
GROUP BY Q_SU_VB.EBB_ID, Q_SU_VB.JAHR

select @Abfallkosten = isnull(SUM(gruppenpreis),0) from (
select distinct 
Kurzzeichen, gruppenpreis
from t_abm_abfallarten
left join t_abm_stoffgruppen on t_abm_Abfallarten.grpid = t_abm_stoffgruppen.id 
left join t_abm_zuw on t_abm_zuw.abfallartid = t_abm_abfallarten.id and t_abm_zuw.jahr=YEAR(GETDATE()) and t_abm_zuw.rkv_id like '%' + @liegid + '%'
left join T_ABM_EINZELEINGABE einzel on einzel.RKV_ID like '%' + @liegid + '%' and einzel.jahr=YEAR(GETDATE()) and unterscheidung='Summe'
inner join t_abm_objekttypabfallartzuw on t_abm_abfallarten.id = t_abm_objekttypabfallartzuw.abfallartid and objekttyp='28'
and zuweisung=1 and startdate <= YEAR(GETDATE()) and enddate >= YEAR(GETDATE())) as x

Select 
format(round(@BruttoFlaeche/@NettoFlaeche,2), 'N', 'de-de') as 'VerhaeltnisBruttoNetto',
format(round(@Energiekosten/@NettoFlaeche,2), 'N', 'de-de') as 'EnergiekostenProNetto',
format(ROUND(@Abfallkosten/@Nettoflaeche,2), 'N', 'de-de') as 'AbfallkostenProNetto',
format(round(@Bueroflaeche/@CntArbeitsplatz,2), 'N', 'de-de') as 'BueroflaecheProArbeitsplatz',
@CntArbeitsplatz as 'Arbeitsplaetze', 
@CntDienststellen as 'Dienststellen', 
@CntDirektion as 'Direktionen', 
format(@Abfallkosten, 'N', 'de-de') as Abfallkosten,
format(@Energiekosten, 'N', 'de-de') as Energiekosten,
format(@NettoFlaeche, 'N', 'de-de') as Nettoflaeche,
format(@Bueroflaeche, 'N', 'de-de') as Bueroflaeche 
"


            ' The @liegid parameter serves every statement of the batch; the variable assignments
            ' return no rows, so the final select is the result set read below.
            Dim dt As DataTable = ds.RunQuery(sql,
                                             ds.GetNewParameter("@liegid", liegid))

            ' The final select has no FROM and no filter, so it returns one row whenever the batch
            ' succeeds; missing values surface as DBNull and then as empty strings.
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Dim row As DataRow = dt.Rows(0)
                Dim tmp As New LiegUeberKennzahlen
                tmp.verhaeltnisbruttonetto = If(IsDBNull(row("VerhaeltnisBruttoNetto")), String.Empty, row("VerhaeltnisBruttoNetto").ToString())
                tmp.energiekostenpronetto = If(IsDBNull(row("EnergiekostenProNetto")), String.Empty, row("EnergiekostenProNetto").ToString())
                tmp.abfallkostenpronetto = If(IsDBNull(row("AbfallkostenProNetto")), String.Empty, row("AbfallkostenProNetto").ToString())
                tmp.bueroflaechepronetto = If(IsDBNull(row("BueroflaecheProArbeitsplatz")), String.Empty, row("BueroflaecheProArbeitsplatz").ToString())
                tmp.arbeitsplaetze = If(IsDBNull(row("Arbeitsplaetze")), String.Empty, row("Arbeitsplaetze").ToString())
                tmp.dienststellen = If(IsDBNull(row("Dienststellen")), String.Empty, row("Dienststellen").ToString())
                tmp.direktionen = If(IsDBNull(row("Direktionen")), String.Empty, row("Direktionen").ToString())
                Return tmp
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' True when the Flaechenaufstellung area is granted; GetFlaechenaufstellungInfo repeats the
    ''' check.
    ''' </summary>
    <WebFunction("liegenschaftsuebersicht")>
    Public Shared Function setVisibleFlaechenaufstellung(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As Boolean

        Dim DisbleField As Boolean = FMProzessDokumente.GetLiegenschaftsuebersichtRightByName(ds, security, Liegenschaftsuebersicht_Web_Flaechenaufstellung)

        Return DisbleField

    End Function

    ''' <summary>
    ''' Returns formatted office, net and gross area for a property when the Flaechenaufstellung
    ''' area is granted. Office area sums flaeche_ap of occupancy rows in the stock version (BER_ID
    ''' 2, Bestand 1); net and gross area come from scalar subqueries with the same sources as
    ''' GetKennzahlenInfo. The outer aggregate has no GROUP BY, so one row comes back even without
    ''' occupancy data, and missing sums become empty strings.
    ''' </summary>
    <WebFunction("liegenschaftsuebersicht")>
    Public Shared Function GetFlaechenaufstellungInfo(ds As TORTERIODataSource, liegid As String, security As Secure.Interface.SecurityProviderBase) As LiegUeberFlaechenaufstellung

        Dim DisbleField As Boolean = FMProzessDokumente.GetLiegenschaftsuebersichtRightByName(ds, security, Liegenschaftsuebersicht_Web_Flaechenaufstellung)

        If DisbleField = True Then

            Dim sql As String = "--declare @versionid as int = 0;

--select @versionid = ID from T_FM_VERSION where RKV_ID like '%' + @liegid +'%' and BER_ID = 2 and Bestand = 1


select 
format(SUM(flaeche_ap), 'N', 'de-de') as 'Bueroflaeche',
-- Nettofläche
(select format(SUM(summe), 'N', 'de-de') from(
select sum(flaeche) as summe from qrr_raum where left(rkv_id,6) = @liegid 
union 
select sum(convert( float,flaeche)) as summe from qrr_luftraum where left(rkv_id,6) = @liegid) as x) as Nettoflaeche,

-- Bruttofläche
(select format(sum(cast(geschossflaeche as float)), 'N', 'de-de') as summe from qrr_Geschossflaeche where left(rkv_id,6)=@liegid) as Bruttoflaeche

from QRR_BELEG_APTFL
where RKV_ID like @liegid +'%' and VERSION_ID in (select ID from T_FM_VERSION where rkv_id like '%' +@liegid+ '%' and BER_ID = 2 and Bestand = 1)

"

            Dim dt As DataTable = ds.RunQuery(sql,
                                             ds.GetNewParameter("@liegid", liegid))

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Dim row As DataRow = dt.Rows(0)
                Dim tmp As New LiegUeberFlaechenaufstellung
                tmp.nettoflaeche = If(IsDBNull(row("Nettoflaeche")), String.Empty, row("Nettoflaeche").ToString())
                tmp.bruttoflaeche = If(IsDBNull(row("Bruttoflaeche")), String.Empty, row("Bruttoflaeche").ToString())
                tmp.bueroflaeche = If(IsDBNull(row("Bueroflaeche")), String.Empty, row("Bueroflaeche").ToString())
                Return tmp
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' True when the Flaechennutzung area is granted; GetFlaechennutzungInfo repeats the check.
    ''' </summary>
    <WebFunction("liegenschaftsuebersicht")>
    Public Shared Function setVisibleFlaechennutzung(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As Boolean

        Dim DisbleField As Boolean = FMProzessDokumente.GetLiegenschaftsuebersichtRightByName(ds, security, Liegenschaftsuebersicht_Web_Flaechennutzung)


        Return DisbleField

    End Function

    <WebFunction("liegenschaftsuebersicht")>
    Public Shared Function GetFlaechennutzungInfo(ds As TORTERIODataSource, liegid As String, security As Secure.Interface.SecurityProviderBase) As DataTable

        Dim DisbleField As Boolean = FMProzessDokumente.GetLiegenschaftsuebersichtRightByName(ds, security, Liegenschaftsuebersicht_Web_Flaechennutzung)

        If DisbleField = True Then

            Dim sql As String = "declare @flnormid int = 9;
declare @VersionID int = 0;

select @VersionID = ID from T_FM_VERSION where Bestand = 1 and RKV_ID like '%' + @LiegID + '%' and BER_ID = 3

SELECT 
T_FLNUTZ.FLNUTZ_TEXT,
T_GSUM.GSUM,
format(SUM(QRR_RAUM.FLAECHE), 'N', 'de-de') AS SUMFL,
round((SUM(QRR_RAUM.FLAECHE)/T_GSUM.GSUM)*100,2) AS PERC

From t_items_area
INNER JOIN QRR_RAUM ON t_items_area.RKV_ID = QRR_RAUM.RKV_ID
LEFT JOIN T_FM_BELEGFLAECHE ON T_ITEMS_AREA.RKV_ID = T_FM_BELEGFLAECHE.RKV_ID 
	and T_FM_BELEGFLAECHE.ber_id = 3 
	and T_FM_BELEGFLAECHE.vers_id in (@VersionID)

LEFT JOIN T_FLNUTZ ON T_FM_BELEGFLAECHE.Beleg_id = T_FLNUTZ.FLNUTZ_ID 
	and T_FM_BELEGFLAECHE.ber_id = 3 
	and T_FM_BELEGFLAECHE.vers_id in (@VersionID)

	and t_flnutz.flnorm_id = @flnormid 
LEFT JOIN T_FLNUTZKAT ON T_FLNUTZ.FLNUTZ_KAT = T_FLNUTZKAT.FLNUTZKAT_ID  
LEFT JOIN 
(
	SELECT  T_ITEMS_AREA.GEWERK_ID as GWID,sum(qrr_raum.flaeche) as GSUM
	From t_items_area
	INNER JOIN QRR_RAUM ON t_items_area.RKV_ID=QRR_RAUM.RKV_ID
	where T_ITEMS_AREA.RKV_ID in (Select T_ITEMS_AREA.RKV_ID as idx FROM T_ITEMS_AREA Where Left(T_ITEMS_AREA.RKV_ID,6) = @LiegID)
	and T_ITEMS_AREA.GEWERK_ID=49 and end_date is null
	group by T_ITEMS_AREA.GEWERK_ID
) AS T_GSUM

ON T_ITEMS_AREA.GEWERK_ID = T_GSUM.GWID
where T_ITEMS_AREA.RKV_ID in (Select T_ITEMS_AREA.RKV_ID as idx FROM T_ITEMS_AREA Where Left(T_ITEMS_AREA.RKV_ID,6) = @LiegID)
and T_ITEMS_AREA.GEWERK_ID=49 and end_date is null
and  (T_FLNUTZ.FLNORM_ID = @flnormid OR T_FLNUTZ.FLNORM_ID IS NULL) AND 
	 (T_FLNUTZKAT.FLNUTZKAT_NORM = @flnormid OR T_FLNUTZKAT.FLNUTZKAT_NORM IS NULL)
GROUP BY T_FLNUTZKAT.FLNUTZKAT_ID, T_FLNUTZKAT.FLNUTZKAT_NORM_TEXT,T_FLNUTZ.FLNUTZ_TEXT, T_GSUM.GSUM
Order by T_FLNUTZ.FLNUTZ_TEXT;"

            Dim dt As DataTable = ds.RunQuery(sql,
                                             ds.GetNewParameter("@liegid", liegid))

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' True when the Belegung area is granted; GetBelegungInfo repeats the check.
    ''' </summary>
    <WebFunction("liegenschaftsuebersicht")>
    Public Shared Function setVisibleBelegung(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As Boolean

        Dim DisbleField As Boolean = FMProzessDokumente.GetLiegenschaftsuebersichtRightByName(ds, security, Liegenschaftsuebersicht_Web_Belegung)

        Return DisbleField

    End Function

    ''' <summary>
    ''' Per department, with '&lt;BR&gt;' removed from the name, counts distinct workplace entries
    ''' of the stock version (BER_ID 2, Bestand 1) and adds Summe, the formatted office area of that
    ''' department. The count column has no alias, so its name in the DataTable is chosen by the
    ''' data provider.
    ''' </summary>
    <WebFunction("liegenschaftsuebersicht")>
    Public Shared Function GetBelegungInfo(ds As TORTERIODataSource, liegid As String, security As Secure.Interface.SecurityProviderBase) As DataTable

        Dim DisbleField As Boolean = FMProzessDokumente.GetLiegenschaftsuebersichtRightByName(ds, security, Liegenschaftsuebersicht_Web_Belegung)

        If DisbleField = True Then

            Dim sql As String = "
select replace(ABT_NAME_LANG, '<BR>','') as ABT_NAME_LANG, count(abt_name_lang),
(Select format(sum(flaeche_ap), 'N', 'de-de') from QRR_BELEG_APTFL where VERSION_ID in (select ID from T_FM_VERSION where rkv_id like '%'+ @liegid +'%' and BER_ID = 2 and Bestand = 1) and ABT_NAME_LANG = x.ABT_NAME_LANG) as Summe
from (
select distinct abt_name_lang, raumnr, desk, flaeche_ap from QRR_BELEG_APTFL
where RKV_ID like @liegid +'%' and VERSION_ID in (select ID from T_FM_VERSION where rkv_id like '%' +@liegid+ '%' and BER_ID = 2 and Bestand = 1)) as x
group by abt_name_lang"

            Dim dt As DataTable = ds.RunQuery(sql,
                                             ds.GetNewParameter("@liegid", liegid))

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' True when the Bestandsplaene area is granted; GetBestandsplaeneInfo repeats the check.
    ''' </summary>
    <WebFunction("liegenschaftsuebersicht")>
    Public Shared Function setVisibleBestandsplaene(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As Boolean

        Dim DisbleField As Boolean = FMProzessDokumente.GetLiegenschaftsuebersichtRightByName(ds, security, Liegenschaftsuebersicht_Web_Bestandsplaene)

        Return DisbleField

    End Function

    ''' <summary>
    ''' Returns the plans whose RKV_KEY starts with the LIEGID, labelled 'BEZ (Name)' and ordered by
    ''' BEZ. Characters 8 to 10 of RKV_KEY are matched to an object id of the same property, so the
    ''' object columns are NULL for keys without such a part.
    ''' </summary>
    <WebFunction("liegenschaftsuebersicht")>
    Public Shared Function GetBestandsplaeneInfo(ds As TORTERIODataSource, liegid As String, security As Secure.Interface.SecurityProviderBase) As DataTable

        Dim DisbleField As Boolean = FMProzessDokumente.GetLiegenschaftsuebersichtRightByName(ds, security, Liegenschaftsuebersicht_Web_Bestandsplaene)

        If DisbleField = True Then

            Dim sql As String = "select  CONCAT(BEZ, ' (', [Name], ')') as UebersichtBezeichnung,  RKV_KEY, PROJECT_ID, [Name], * from Q_fmsProjectWebPlan
								left join T_OBJEKT obj on substring(RKV_KEY,8,3) = obj.OBJID and obj.LIEGID = @liegid
								where RKV_KEY like @liegid + '%'
								order by BEZ"

            Dim dt As DataTable = ds.RunQuery(sql,
                                             ds.GetNewParameter("@liegid", liegid))

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' True when the Energie area is granted; both energy functions check the same area.
    ''' </summary>
    <WebFunction("liegenschaftsuebersicht")>
    Public Shared Function setVisibleEnergie(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As Boolean

        Dim DisbleField As Boolean = FMProzessDokumente.GetLiegenschaftsuebersichtRightByName(ds, security, Liegenschaftsuebersicht_Web_Energie)


        Return DisbleField

    End Function

    <WebFunction("liegenschaftsuebersicht")>
    Public Shared Function GetEnergieInfo(ds As TORTERIODataSource, liegid As String, security As Secure.Interface.SecurityProviderBase) As DataTable

        Dim DisbleField As Boolean = FMProzessDokumente.GetLiegenschaftsuebersichtRightByName(ds, security, Liegenschaftsuebersicht_Web_Energie)

        If DisbleField = True Then

            Dim sql As String = "declare @jahr int = 0;
Select @jahr = (select case when MONTH(GETDATE()) >= 4 then YEAR(GetDate())-1 else year(getdate())-2 end)

select * from(
SELECT 
concat(
case 
when T_EM_ENERGIE.EN_ART = 'KA' then 'Kanal' 
when T_EM_ENERGIE.EN_ART = 'WA' then 'Wasser' 
else gruppe.tarifgruppe
end , ' (' ,@jahr, ') [', ME_VERGLEICH, ']') as Energietraeger,
format(Sum(Q_SU_VB.GMEH), 'N', 'de-de') AS Verbrauch,
format(Sum(Q_SU_VB.GMKO), 'N', 'de-de') AS Kosten
FROM T_EM_ZAEHLER 
INNER JOIN T_EM_ENERGIE ON T_EM_ZAEHLER.ENERGIETRAEGER = T_EM_ENERGIE.ENT_ID 
INNER JOIN Q_SU_VB ON T_EM_ZAEHLER.ZAEHLER_ID = Q_SU_VB.ZAEHLER_ID 
INNER JOIN T_EM_TARIF ON T_EM_ZAEHLER.TARIF_ID = T_EM_TARIF.TARIF_ID  
inner join T_EM_TARIF_GRUPPE gruppe on T_EM_ZAEHLER.gruppe = gruppe.tgru_id
WHERE Q_SU_VB.EBB_ID in (select top 1 EBB_ID from T_EM_EBB where LIEGID = @liegid and BEZEICHNUNG not like '%Gesamtmessung%' and ISNULL(ausblenden,0)=0) and jahr = @jahr
GROUP BY Q_SU_VB.EBB_ID, Q_SU_VB.JAHR, T_EM_TARIF.ME_VERGLEICH, T_EM_ENERGIE.EN_ART, gruppe.tarifgruppe) as x
order by Energietraeger
"

            Dim dt As DataTable = ds.RunQuery(sql,
                                             ds.GetNewParameter("@liegid", liegid))

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Sums the heated area of the property's energy areas with bereichsid 1: each RKV_ID adds its
    ''' room area, or the air space area when the room has none, times its percent over 100, so a
    ''' 120 m² room at 50 percent adds 60. The outer select over an aggregate returns one row even
    ''' without matches, giving an empty string rather than Nothing.
    ''' </summary>
    <WebFunction("liegenschaftsuebersicht")>
    Public Shared Function GetEnergieBeheiztflaecheInfo(ds As TORTERIODataSource, liegid As String, security As Secure.Interface.SecurityProviderBase) As LiegUeberBeheizteflaeche

        Dim DisbleField As Boolean = FMProzessDokumente.GetLiegenschaftsuebersichtRightByName(ds, security, Liegenschaftsuebersicht_Web_Energie)

        If DisbleField = True Then

            Dim sql As String = "select format(BeheizteFlaeche, 'N', 'de-de') as BeheizteFlaeche from (
								 select sum(case when LEN(qrr_raum.flaeche) > 0 then qrr_raum.flaeche * [percent]/100
								else convert(float,QRR_LUFTRAUM.flaeche) * [percent]/100 end) as BeheizteFlaeche
								from t_em_energieFlaechen embf  left join t_em_energieflaechen_bereiche embfb on embf.bereichsid=embfb.autoid
								left join qrr_raum on qrr_raum.rkv_id = embf.rkv_id
								left join QRR_LUFTRAUM on QRR_LUFTRAUM.RKV_ID = embf.RKV_ID
								where embf.rkv_id like @liegid + '%'
								and bereichsid=1) as x"


            Dim dt As DataTable = ds.RunQuery(sql,
                                             ds.GetNewParameter("@liegid", liegid))

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Dim row As DataRow = dt.Rows(0)
                Dim tmp As New LiegUeberBeheizteflaeche
                tmp.beheizteflaeche = If(IsDBNull(row("BeheizteFlaeche")), String.Empty, row("BeheizteFlaeche").ToString())

                Return tmp
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' True when the Vertrag area is granted; GetVertraegeInfo repeats the check.
    ''' </summary>
    <WebFunction("liegenschaftsuebersicht")>
    Public Shared Function setVisibleVertraege(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase) As Boolean

        Dim DisbleField As Boolean = FMProzessDokumente.GetLiegenschaftsuebersichtRightByName(ds, security, Liegenschaftsuebersicht_Web_Vertrag)

        Return DisbleField

    End Function

    ''' <summary>
    ''' Lists contracts tied to the property either through an RKVID containing the LIEGID anywhere
    ''' or through a link in T_PM_DOC_LIEGZUW, keeping those whose LaufzeitBis lies in the future or
    ''' is NULL (isnull maps NULL to the zero date, which then equals 0). The inner join keeps only
    ''' documents that have a T_PM_VERTRAG row; distinct removes repeats.
    ''' </summary>
    <WebFunction("liegenschaftsuebersicht")>
    Public Shared Function GetVertraegeInfo(ds As TORTERIODataSource, liegid As String, security As Secure.Interface.SecurityProviderBase) As DataTable

        Dim DisbleField As Boolean = FMProzessDokumente.GetLiegenschaftsuebersichtRightByName(ds, security, Liegenschaftsuebersicht_Web_Vertrag)

        If DisbleField = True Then

            Dim sql As String = "Select distinct doc.Bezeichnung as Vertrag, vertrag.Vertragsart, firma.Firma as Vertragspartner, doc.AutoID as AutoId  from T_PM_DOC doc
								inner join T_PM_VERTRAG vertrag on doc.AutoID = vertrag.VertragsID
								left join T_FIRMENVERWALTUNG firma on doc.AuftragnehmerID = firma.AutoId
								where (doc.AutoID in (select AutoID from T_PM_DOC where RKVID like '%' + @liegid +'%')
								or doc.AutoID in (Select VertragRefID from T_PM_DOC_LIEGZUW where LiegID = @liegid)) and (LaufzeitBis > GETDATE() or ISNULL(laufzeitbis,0) = 0)
								order by doc.Bezeichnung"

            Dim dt As DataTable = ds.RunQuery(sql,
                                             ds.GetNewParameter("@liegid", liegid))

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the contract list for the web process documents view. Rows whose status is not G are
    ''' dropped unless showall is True, and kept rows get TypUndVertragsart. For users whose
    ''' CurrentUser.Group is above 100 a per-row read check follows that mirrors the non-WI path of
    ''' IsAllowedPMDoc; groups of 100 or less see every remaining row.
    ''' </summary>
    <WebFunction("prozessdokumente")>
    Public Shared Function GetProzessDokumente(ds As TORTERIODataSource, showall As Boolean, security As Secure.Interface.SecurityProviderBase) As DataTable
        Dim sp As Secure.Interface.ISecurityPolicy = security.GetInheritedSecPolicy("ProzessDokumente")
        Dim removeItems As New ArrayList
        Dim datatable = GetVertraege(ds,
                                        "Bitte wählen",
                                        True,
                                        False,
                                        False,
                                        False,
                                        False,
                                        False,
                                        String.Empty,
                                        showall,
                                        Nothing,
                                        Nothing,
                                        False,
                                        0,
                                        0,
                                        False,
                                        False,
                                        False,
                                        Nothing,
                                        Nothing)

        ' The column is added before the loop; only kept rows get a value, removed ones are
        ' discarded with theirs empty.
        datatable.Columns.Add("TypUndVertragsart", GetType(String))

        ' Rows are collected in removeItems and removed afterwards, because removing from
        ' DataTable.Rows while enumerating it throws.
        For Each row In datatable.Rows
            If Not showall AndAlso Not row("statusneu").ToString = "G" Then
                removeItems.Add(row)
            Else
                ' A DBNull vertragsart leaves only the type; otherwise type X and contract type Y
                ' become X, a line break and Y.
                Dim _typundvart As String = row("Typ").ToString() & If(IsDBNull(row("vertragsart")), "", vbNewLine & row("vertragsart").ToString())
                row("TypUndVertragsart") = _typundvart
            End If
        Next

        For Each row As DataRow In removeItems
            datatable.Rows.Remove(row)
        Next

        ' Only users with CurrentUser.Group above 100 go through the row-level permission filter.
        If security.CurrentUser.Group > 100 Then

            removeItems = New ArrayList

            For Each row As DataRow In datatable.Rows

                Try
                    ' Rows without rkvid are removed, the same outcome as the first test of
                    ' IsAllowedPMDoc.
                    If IsDBNull(row("rkvid")) OrElse row("rkvid") = "" Then
                        removeItems.Add(row)
                        Continue For
                    End If

                    Dim sp2 As ISecurityPolicy = security.GetInheritedSecPolicyProjectDependend(ProvidedName, row("rkvid"))

                    ' Same fallback to the six-character prefix as in IsAllowedPMDoc, but only
                    ' when rkvid is at least six characters long; shorter ids skip the retry
                    ' instead of throwing.
                    If Not sp2.AllowRead AndAlso Not sp2.AllowWrite AndAlso sp2.GroupLevel = 9999 AndAlso row("rkvid").ToString.Length >= 6 Then
                        sp2 = security.GetInheritedSecPolicyProjectDependend(ProvidedName, row("rkvid").ToString.Substring(0, 6))
                    End If

                    If Not sp2.AllowRead Then
                        If Not IsDBNull(row("zusLiegIDs")) Then
                            Dim arr As String() = row("zusLiegIDS").ToString.Split(",")
                            Dim allowread2 As Boolean = True
                            ' The loop does not stop at the first grant, but the outcome is the
                            ' same as in IsAllowedPMDoc: any granting additional property keeps
                            ' the row.
                            For Each id In arr
                                sp2 = security.GetInheritedSecPolicyProjectDependend(ProvidedName, id)
                                If sp2.AllowRead Then
                                    allowread2 = False
                                End If
                            Next
                            If allowread2 Then
                                removeItems.Add(row)
                            End If
                        Else
                            removeItems.Add(row)
                        End If
                    End If

                Catch ex As Exception
                    ' A failure during the check is logged and rethrown wrapped, so the caller
                    ' never receives a partly filtered list.
                    LogHandler.LogError(GetType(FMProzessDokumente), "Fehler beim überprüfen der Rechte", ex)
                    Throw New Exception("Fehler beim überprüfen der Rechte", ex)
                End Try
            Next

            For Each row2 As DataRow In removeItems
                datatable.Rows.Remove(row2)
            Next


        End If

        Return datatable
    End Function

    ''' <summary>
    ''' Runs the full GetVertraege query and returns the row whose reportid equals the argument, or
    ''' Nothing. With repeated rows for one id the last match wins. Versicherungsevidenz documents
    ''' are excluded by the call, so their ids return Nothing.
    ''' </summary>
    <WebFunction("prozessdokumente")>
    Public Shared Function GetVertragDetail(ds As TORTERIODataSource, reportid As Integer, security As Secure.Interface.SecurityProviderBase) As DataRow
        Dim datatable As DataTable

        datatable = GetVertraege(ds,
                                    "Bitte wählen",
                                    True,
                                    True,
                                    True,
                                    True,
                                    False,
                                    False,
                                    String.Empty,
                                    True,
                                    Nothing,
                                    Nothing,
                                    False,
                                    0,
                                    0,
                                    False,
                                    False,
                                    False,
                                    Nothing,
                                    Nothing)

        Dim result As DataRow = Nothing

        For Each row In datatable.Rows
            If row("reportid") = reportid Then
                result = row
            End If
        Next

        Return result
    End Function


    ''' <summary>
    ''' Delegates to the five-argument GetDokumente with category 1350 and WID 10 for the contract
    ''' reportid and its rkvid.
    ''' </summary>
    <WebFunction("prozessdokumente")>
    Public Shared Function GetDokumente(ds As TORTERIODataSource, reportid As Integer, rkvid As String, security As Secure.Interface.SecurityProviderBase) As DataTable
        Dim datatable As DataTable

        datatable = GetDokumente(ds,
                                    ProzessDokumente_DOC_CAT,
                                    rkvid,
                                    ProzessDokumente_DOC_WID_ITEM,
                                    reportid)

        Return datatable
    End Function


    ''' <summary>
    ''' Shares its name with the list builder but has a different signature; it returns the files of
    ''' category 1360 with WID 11 through the five-argument GetDokumente.
    ''' </summary>
    <WebFunction("prozessdokumente")>
    Public Shared Function GetVertraege(ds As TORTERIODataSource, reportid As Integer, rkvid As String, security As Secure.Interface.SecurityProviderBase) As DataTable
        Dim datatable As DataTable

        datatable = GetDokumente(ds,
                                    ProzessDokumente_DOC_CAT_Vertrag,
                                    rkvid,
                                    ProzessDokumente_DOC_WID_ITEM_Vertrag,
                                    reportid)

        Return datatable
    End Function


    <WebFunction("prozessdokumente")>
    Public Shared Function GetAnlagen(ds As TORTERIODataSource, autoid As Integer, security As Secure.Interface.SecurityProviderBase) As DataTable
        Dim datatable As DataTable

        ' Delegates to GetDatenAnlagen, which rethrows any query error to the caller.
        datatable = GetDatenAnlagen(ds, autoid)

        Return datatable
    End Function


    <WebFunction("prozessdokumente")>
    Public Shared Function GetZusLiegenschaften(ds As TORTERIODataSource, reportid As Integer, security As Secure.Interface.SecurityProviderBase) As DataTable
        Dim datatable As DataTable

        ' Delegates to GetZusaetzlicheLiegenschaftenByVertragsID for the contract's additional
        ' property links.
        datatable = GetZusaetzlicheLiegenschaftenByVertragsID(ds, reportid)

        Return datatable
    End Function

    Public Shared Function GetVertragUniverseData(ds As TORTERIODataSource, ids As String) As DataTable

        Dim listParameter As New List(Of DbParameter)

        ' The base URL is written into every HYPERLINK formula together with the document id and
        ' file name, so the exported links depend on the URL configured for this data source.
        Dim BaseUrlPath As String = FMWebLayer.GetRKVViewWebURL(ds)
        ' ToIdList reduces ids to parsed integers; only that normalized list is concatenated into
        ' the where clause.
        ids = ToIdList(ids)

        ' Example for @tabDoc: three category 1350 files under 'PMDoc-7' get rowcnt 1 to 3,
        ' ordered by bezeichnung and docid, and fill zus_lnk_Dokument1 to 3 of contract 7; an
        ' eleventh file gets no column but still counts in zus_num_DokumenteAnz. pmdoc_txt_Status
        ' is computed here in SQL and ignores options, unlike the GetVertraege loop. Several
        ' current history rows of one price type each produce a separate output row.
        Dim sql = "declare @tabDoc table (link nvarchar(max), rowcnt int, categoryid int, rkv_id nvarchar(300),
       PRIMARY KEY (rowcnt, categoryid, rkv_id))

insert into @tabDoc

select '=HYPERLINK(""" & BaseUrlPath & "CloudServices/CloudServices/DownloadDocument?docid=' + convert(nvarchar(20),ixdoc.id) + '"";""' + ixdoc.Name + '"")'
,ROW_NUMBER() OVER(PARTITION BY docext.CategoryID, docext.rkv_id ORDER BY CategoryID, docext.rkv_id,docext.bezeichnung, docext.docid ASC) as rowcnt,
CategoryID,
docext.rkv_id
from ixDoc ixdoc 
inner join T_DOC_EXT docext on ixdoc.id=docext.DocID 
where docext.CategoryID in (1360,1350) 

select distinct pmdoc.autoid as vertragsid,
 
pmdoc.[AutoID] as [pmdoc_num_AutoID], 
pmdoc.[Typ] as [pmdoc_txt_Typ], 
case when (isnull(pmdoc.[LaufzeitBis],'') = '' or pmdoc.[LaufzeitBis] > GETDATE()) and ISNULL(pmver.[VertragGekuendigt],'') = '' then 'G' else 'A' end as [pmdoc_txt_Status], 
pmdoc.[Bezeichnung] as [pmdoc_txt_Bezeichnung], 
pmdoc.[LaufzeitVon] as [pmdoc_dat_LaufzeitVon], 
pmdoc.[LaufzeitBis] as [pmdoc_dat_LaufzeitBis], 
pmdoc.[RKVID] as [pmdoc_txt_RKVID], 
pmdoc.[Inaktiv] as [pmdoc_wahr_Inaktiv], 
pmdoc.[AuftragnehmerID] as [pmdoc_num_AuftragnehmerID], 
pmdoc.[Bemerkung] as [pmdoc_txt_Bemerkung], 
pmdoc.[Bearbeiter] as [pmdoc_txt_Bearbeiter], 
pmdoc.[SichtbarFuerAlle] as [pmdoc_wahr_SichtbarFuerAlle], 
pmdoc.[FromWI] as [pmdoc_wahr_FromWI], 
pmdoc.[Projektleiter] as [pmdoc_txt_Projektleiter], 
pmdoc.[CHUID] as [pmdoc_num_CHUID], 
pmdoc.[CHDAT] as [pmdoc_dat_CHDAT], 
pmdoc.[CRUID] as [pmdoc_num_CRUID], 
pmdoc.[CRDAT] as [pmdoc_dat_CRDAT], 
pmdoc.[WasserDaten] as [pmdoc_txt_WasserDaten], 
pmdoc.[LaufzeitAnzahl] as [pmdoc_num_LaufzeitAnzahl], 
pmdoc.[LaufzeitText] as [pmdoc_txt_LaufzeitText], 
pmdoc.[Mindestlaufzeit] as [pmdoc_dat_Mindestlaufzeit], 
pmdoc.[NrExtern] as [pmdoc_txt_NrExtern], 
pmdoc.[AuftraggeberID] as [pmdoc_num_AuftraggeberID], 
pmver.[AutoID] as [pmver_num_AutoID], 
pmver.[VertragsID] as [pmver_num_VertragsID], 
pmver.[Verfahrensart] as [pmver_txt_Verfahrensart], 
pmver.[Auftragswert] as [pmver_dez_Auftragswert], 
pmver.[Zuschlag] as [pmver_dat_Zuschlag], 
pmver.[Verlaengerung] as [pmver_txt_Verlaengerung], 
pmver.[OptionGezogen] as [pmver_wahr_OptionGezogen], 
pmver.[Neuausschreibung] as [pmver_dat_Neuausschreibung], 
pmver.[Kuendigungsmoeglichkeit] as [pmver_txt_Kuendigungsmoeglichkeit], 
pmver.[Liefertermin] as [pmver_dat_Liefertermin], 
pmver.[InBearbeitung] as [pmver_wahr_InBearbeitung], 
pmver.[Erinnerungsdatum] as [pmver_dat_Erinnerungsdatum], 
pmver.[LieferterminText] as [pmver_txt_LieferterminText], 
pmver.[Leistungsempfaenger] as [pmver_txt_Leistungsempfaenger], 
pmver.[Preisanpassung] as [pmver_dat_Preisanpassung], 
pmver.[Vertragsart] as [pmver_txt_Vertragsart], 
pmver.[Vertragsbereich] as [pmver_txt_Vertragsbereich], 
pmver.[Jahresvolumen] as [pmver_txt_Jahresvolumen], 
pmver.[wiederkehrendeZahlung] as [pmver_txt_wiederkehrendeZahlung], 
case when isnull(pmver.[zustaendigePerson],'') <> '' then isnull(dbo.ResolvePNRs(pmver.[zustaendigePerson],';'),pmver.[zustaendigePerson]) else NULL end as [pmver_txt_zustaendigePerson],
pmver.[zustaendigePerson] as [pmver_pnr_zustaendigePerson],
pmver.[AuftragswertNetto] as [pmver_dez_AuftragswertNetto], 
pmver.[Beendigungsgrund] as [pmver_txt_Beendigungsgrund], 
pmver.[az] as [pmver_txt_az], 
pmver.[DatumVertrag] as [pmver_dat_DatumVertrag], 
pmver.[Zahlungsmodalitaet] as [pmver_txt_Zahlungsmodalitaet], 
pmver.[VertragGekuendigt] as [pmver_wahr_VertragGekuendigt], 
pmver.[GekuendigtZum] as [pmver_dat_GekuendigtZum], 
pmver.[GekuendigtVon] as [pmver_txt_GekuendigtVon], 
pmver.[LaufzeitendeBestaetigt] as [pmver_wahr_LaufzeitendeBestaetigt], 
pmver.[GekuendigtAm] as [pmver_dat_GekuendigtAm], 
pmver.[zustaendigeAbteilung] as [pmver_txt_zustaendigeAbteilung], 
pmver.[KuendigungWann] as [pmver_num_KuendigungWann], 
pmver.[KuendigungWannText] as [pmver_txt_KuendigungWannText], 
pmver.[KuendigungWannZum] as [pmver_txt_KuendigungWannZum], 
pmver.[VertragBefristet] as [pmver_wahr_VertragBefristet], 
FirmaNehmer.[AutoId] as [FirmaNehmer_num_AutoId], 
FirmaNehmer.[Gewerk] as [FirmaNehmer_txt_Gewerk], 
FirmaNehmer.[Firma] as [FirmaNehmer_txt_Firma], 
FirmaNehmer.[UIDNummer] as [FirmaNehmer_txt_UIDNummer], 
FirmaNehmer.[PLZ] as [FirmaNehmer_txt_PLZ], 
FirmaNehmer.[Ort] as [FirmaNehmer_txt_Ort], 
FirmaNehmer.[Adresse] as [FirmaNehmer_txt_Adresse], 
FirmaNehmer.[Handy] as [FirmaNehmer_txt_Handy], 
FirmaNehmer.[Tel] as [FirmaNehmer_txt_Tel], 
FirmaNehmer.[Fax] as [FirmaNehmer_txt_Fax], 
FirmaNehmer.[Email] as [FirmaNehmer_txt_Email], 
FirmaNehmer.[Ansp1] as [FirmaNehmer_txt_Ansp1], 
FirmaNehmer.[Funktion1] as [FirmaNehmer_txt_Funktion1], 
FirmaNehmer.[Tel1] as [FirmaNehmer_txt_Tel1], 
FirmaNehmer.[Handy1] as [FirmaNehmer_txt_Handy1], 
FirmaNehmer.[Email1] as [FirmaNehmer_txt_Email1], 
FirmaNehmer.[Fax1] as [FirmaNehmer_txt_Fax1], 
FirmaNehmer.[Ansp2] as [FirmaNehmer_txt_Ansp2], 
FirmaNehmer.[Funktion2] as [FirmaNehmer_txt_Funktion2], 
FirmaNehmer.[Tel2] as [FirmaNehmer_txt_Tel2], 
FirmaNehmer.[Handy2] as [FirmaNehmer_txt_Handy2], 
FirmaNehmer.[Email2] as [FirmaNehmer_txt_Email2], 
FirmaNehmer.[Fax2] as [FirmaNehmer_txt_Fax2], 
FirmaNehmer.[Zahlungsbedingungen] as [FirmaNehmer_txt_Zahlungsbedingungen], 
FirmaNehmer.[Homepage] as [FirmaNehmer_txt_Homepage], 
FirmaNehmer.[Bemerkung] as [FirmaNehmer_txt_Bemerkung], 
FirmaNehmer.[geloescht] as [FirmaNehmer_wahr_geloescht], 
FirmaNehmer.[Kommentar] as [FirmaNehmer_txt_Kommentar], 
FirmaNehmer.[CHUID] as [FirmaNehmer_num_CHUID], 
FirmaNehmer.[CHDAT] as [FirmaNehmer_dat_CHDAT], 
FirmaNehmer.[LiegID] as [FirmaNehmer_txt_LiegID], 
FirmaNehmer.[Projekt] as [FirmaNehmer_wahr_Projekt], 
FirmaNehmer.[Firmenbuchnr] as [FirmaNehmer_txt_Firmenbuchnr], 
FirmaNehmer.[AraNr] as [FirmaNehmer_txt_AraNr], 
FirmaNehmer.[AnkoNr] as [FirmaNehmer_txt_AnkoNr], 
FirmaNehmer.[tel2Firma] as [FirmaNehmer_txt_tel2Firma], 
FirmaNehmer.[Kundennr] as [FirmaNehmer_txt_Kundennr], 
FirmaNehmer.[Betreuer] as [FirmaNehmer_txt_Betreuer], 
FirmaNehmer.[AktiveBeziehung] as [FirmaNehmer_wahr_AktiveBeziehung], 
FirmaNehmer.[FirmenUID] as [FirmaNehmer_txt_FirmenUID], 
FirmaGeber.[AutoId] as [FirmaGeber_num_AutoId], 
FirmaGeber.[Gewerk] as [FirmaGeber_txt_Gewerk], 
FirmaGeber.[Firma] as [FirmaGeber_txt_Firma], 
FirmaGeber.[UIDNummer] as [FirmaGeber_txt_UIDNummer], 
FirmaGeber.[PLZ] as [FirmaGeber_txt_PLZ], 
FirmaGeber.[Ort] as [FirmaGeber_txt_Ort], 
FirmaGeber.[Adresse] as [FirmaGeber_txt_Adresse], 
FirmaGeber.[Handy] as [FirmaGeber_txt_Handy], 
FirmaGeber.[Tel] as [FirmaGeber_txt_Tel], 
FirmaGeber.[Fax] as [FirmaGeber_txt_Fax], 
FirmaGeber.[Email] as [FirmaGeber_txt_Email], 
FirmaGeber.[Ansp1] as [FirmaGeber_txt_Ansp1], 
FirmaGeber.[Funktion1] as [FirmaGeber_txt_Funktion1], 
FirmaGeber.[Tel1] as [FirmaGeber_txt_Tel1], 
FirmaGeber.[Handy1] as [FirmaGeber_txt_Handy1], 
FirmaGeber.[Email1] as [FirmaGeber_txt_Email1], 
FirmaGeber.[Fax1] as [FirmaGeber_txt_Fax1], 
FirmaGeber.[Ansp2] as [FirmaGeber_txt_Ansp2], 
FirmaGeber.[Funktion2] as [FirmaGeber_txt_Funktion2], 
FirmaGeber.[Tel2] as [FirmaGeber_txt_Tel2], 
FirmaGeber.[Handy2] as [FirmaGeber_txt_Handy2], 
FirmaGeber.[Email2] as [FirmaGeber_txt_Email2], 
FirmaGeber.[Fax2] as [FirmaGeber_txt_Fax2], 
FirmaGeber.[Zahlungsbedingungen] as [FirmaGeber_txt_Zahlungsbedingungen], 
FirmaGeber.[Homepage] as [FirmaGeber_txt_Homepage], 
FirmaGeber.[Bemerkung] as [FirmaGeber_txt_Bemerkung], 
FirmaGeber.[geloescht] as [FirmaGeber_wahr_geloescht], 
FirmaGeber.[Kommentar] as [FirmaGeber_txt_Kommentar], 
FirmaGeber.[CHUID] as [FirmaGeber_num_CHUID], 
FirmaGeber.[CHDAT] as [FirmaGeber_dat_CHDAT], 
FirmaGeber.[LiegID] as [FirmaGeber_txt_LiegID], 
FirmaGeber.[Projekt] as [FirmaGeber_wahr_Projekt], 
FirmaGeber.[Firmenbuchnr] as [FirmaGeber_txt_Firmenbuchnr], 
FirmaGeber.[AraNr] as [FirmaGeber_txt_AraNr], 
FirmaGeber.[AnkoNr] as [FirmaGeber_txt_AnkoNr], 
FirmaGeber.[tel2Firma] as [FirmaGeber_txt_tel2Firma], 
FirmaGeber.[Kundennr] as [FirmaGeber_txt_Kundennr], 
FirmaGeber.[Betreuer] as [FirmaGeber_txt_Betreuer], 
FirmaGeber.[AktiveBeziehung] as [FirmaGeber_wahr_AktiveBeziehung], 
FirmaGeber.[FirmenUID] as [FirmaGeber_txt_FirmenUID], 
per.[PNR] as [per_txt_PNR], 
per.[DVERNR] as [per_txt_DVERNR], 
per.[VONDAT] as [per_txt_VONDAT], 
per.[IDENT] as [per_txt_IDENT], 
per.[FNAM] as [per_txt_FNAM], 
per.[VNAM] as [per_txt_VNAM], 
per.[AKGRK] as [per_txt_AKGRK], 
per.[AKGRL] as [per_txt_AKGRL], 
per.[ATITK] as [per_txt_ATITK], 
per.[ATITL] as [per_txt_ATITL], 
per.[GEBDAT] as [per_txt_GEBDAT], 
per.[GESCHL] as [per_txt_GESCHL], 
per.[AKTPEN] as [per_txt_AKTPEN], 
per.[BEXALSK] as [per_txt_BEXALSK], 
per.[BEXALSL] as [per_txt_BEXALSL], 
per.[DSTNR] as [per_txt_DSTNR], 
per.[DSTNRK] as [per_txt_DSTNRK], 
per.[ORGBEZ] as [per_txt_ORGBEZ], 
per.[PLZ] as [per_txt_PLZ], 
per.[ORT] as [per_txt_ORT], 
per.[STR] as [per_txt_STR], 
per.[DSTNRZ] as [per_txt_DSTNRZ], 
per.[DSTNRZK] as [per_txt_DSTNRZK], 
per.[ORGBEZZ] as [per_txt_ORGBEZZ], 
per.[PLZ2] as [per_txt_PLZ2], 
per.[ORT2] as [per_txt_ORT2], 
per.[STR2] as [per_txt_STR2], 
per.[BEXAUSM] as [per_dez_BEXAUSM], 
per.[BEXARTK] as [per_txt_BEXARTK], 
per.[DVERWG] as [per_txt_DVERWG], 
per.[DPOABWE] as [per_txt_DPOABWE], 
per.[ABWVON] as [per_txt_ABWVON], 
per.[ABWBIS] as [per_txt_ABWBIS], 
per.[EINDAT] as [per_txt_EINDAT], 
per.[AUSDAT] as [per_txt_AUSDAT], 
per.[PENSDT] as [per_txt_PENSDT], 
per.[PKR] as [per_txt_PKR], 
per.[PKRK] as [per_txt_PKRK], 
per.[DZWK] as [per_txt_DZWK], 
per.[DORT] as [per_txt_DORT], 
per.[AKGR2K] as [per_txt_AKGR2K], 
per.[AKGR2L] as [per_txt_AKGR2L], 
per.[BTITK] as [per_txt_BTITK], 
per.[BTITL] as [per_txt_BTITL], 
per.[FTITK] as [per_txt_FTITK], 
per.[FTITL] as [per_txt_FTITL], 
per.[PersType] as [per_int_PersType], 
per.[NAONR] as [per_txt_NAONR], 
per.[NAONR2K] as [per_txt_NAONR2K], 
per.[NAONR2L] as [per_txt_NAONR2L], 
per.[KNAM] as [per_txt_KNAM], 
per.[PNRExtern] as [per_txt_PNRExtern], 
per.[ExternalContactID] as [per_txt_ExternalContactID], 
per.[FromSystem] as [per_txt_FromSystem], 
lig.[LIEGID] as [lig_txt_LIEGID], 
lig.[LFNR] as [lig_txt_LFNR], 
lig.[MAPPEN_NR] as [lig_txt_MAPPEN_NR], 
lig.[Wirtschaftskoerper] as [lig_txt_Wirtschaftskoerper], 
lig.[Strasse] as [lig_txt_Strasse], 
lig.[PLZ] as [lig_txt_PLZ], 
lig.[Ort] as [lig_txt_Ort], 
lig.[SAP_ANLAGEN_NR] as [lig_txt_SAP_ANLAGEN_NR], 
lig.[Objekttyp] as [lig_txt_Objekttyp], 
lig.[Eigentuemer] as [lig_txt_Eigentuemer], 
lig.[BBA] as [lig_txt_BBA], 
lig.[Verkehrswert] as [lig_dez_Verkehrswert], 
lig.[SACHWERTSCHAETZUNG] as [lig_dez_SACHWERTSCHAETZUNG], 
lig.[GRUNDWERT] as [lig_dez_GRUNDWERT], 
lig.[Besonderes] as [lig_txt_Besonderes], 
lig.[Bauleiter_Hochbau] as [lig_txt_Bauleiter_Hochbau], 
lig.[Bauleiter_Haustechnik] as [lig_txt_Bauleiter_Haustechnik], 
lig.[CAD_PLAN_VORHANDEN] as [lig_txt_CAD_PLAN_VORHANDEN], 
lig.[Bauaufnahme] as [lig_txt_Bauaufnahme], 
lig.[ixfms] as [lig_txt_ixfms], 
lig.[PAPIER_PLAN_VORHANDEN] as [lig_txt_PAPIER_PLAN_VORHANDEN], 
lig.[PLAN_VERSENDET_AM] as [lig_txt_PLAN_VERSENDET_AM], 
lig.[Datum] as [lig_txt_Datum], 
lig.[x_Koord] as [lig_txt_x_Koord], 
lig.[y_Koord] as [lig_txt_y_Koord], 
lig.[ID] as [lig_num_ID], 
lig.[Anmerkung] as [lig_txt_Anmerkung], 
lig.[Datum_erinnerung] as [lig_txt_Datum_erinnerung], 
lig.[Pol_referent] as [lig_txt_Pol_referent], 
lig.[Hausnr] as [lig_txt_Hausnr], 
lig.[Strasse_1] as [lig_txt_Strasse_1], 
lig.[Hausnr_1] as [lig_txt_Hausnr_1], 
lig.[Strasse_2] as [lig_txt_Strasse_2], 
lig.[Hausnr_2] as [lig_txt_Hausnr_2], 
lig.[Strasse_3] as [lig_txt_Strasse_3], 
lig.[Hausnr_3] as [lig_txt_Hausnr_3], 
lig.[Strasse_4] as [lig_txt_Strasse_4], 
lig.[Hausnr_4] as [lig_txt_Hausnr_4], 
lig.[Strasse_5] as [lig_txt_Strasse_5], 
lig.[Hausnr_5] as [lig_txt_Hausnr_5], 
lig.[Datum_verk] as [lig_txt_Datum_verk], 
lig.[Datum_sach] as [lig_txt_Datum_sach], 
lig.[Datum_grund] as [lig_txt_Datum_grund], 
lig.[VER_BEMERKUNG] as [lig_txt_VER_BEMERKUNG], 
lig.[DORIS_LINK] as [lig_txt_DORIS_LINK], 
lig.[SAPNr] as [lig_txt_SAPNr], 
lig.[Aufgelassen] as [lig_dat_Aufgelassen], 
lig.[Homepage] as [lig_txt_Homepage], 
lig.[Name_Bezirk] as [lig_txt_Name_Bezirk], 
lig.[Name_Gemeinde] as [lig_txt_Name_Gemeinde], 
lig.[Name_KG] as [lig_txt_Name_KG], 
lig.[Nummer_KG] as [lig_num_Nummer_KG], 
lig.[KBEZ] as [lig_txt_KBEZ], 
lig.[GFZ] as [lig_txt_GFZ], 
lig.[EZNR] as [lig_txt_EZNR], 
lig.[GSTNR] as [lig_txt_GSTNR], 
lig.[GSTFL] as [lig_dez_GSTFL], 
lig.[LiegWidmung] as [lig_txt_LiegWidmung], 
lig.[KontaktLiegenschaft] as [lig_txt_KontaktLiegenschaft], 
pmverm.[Autoid] as [pmverm_num_Autoid], 
pmverm.[VertragsID] as [pmverm_num_VertragsID], 
pmverm.[AKS] as [pmverm_txt_AKS], 
pmverm.[GS] as [pmverm_txt_GS], 
pmverm.[MietflaecheMV] as [pmverm_txt_MietflaecheMV], 
pmverm.[KuendigungsfristFuer] as [pmverm_txt_KuendigungsfristFuer], 
pmverm.[KuendigungsverzichtVM] as [pmverm_txt_KuendigungsverzichtVM], 
pmverm.[KuendigungsverzichtVM_2] as [pmverm_txt_KuendigungsverzichtVM_2], 
pmverm.[KuendigungsverzichtM] as [pmverm_txt_KuendigungsverzichtM], 
pmverm.[KuendigungsverzichtM_2] as [pmverm_txt_KuendigungsverzichtM_2], 
pmverm.[Betriebskosten] as [pmverm_txt_Betriebskosten], 
pmverm.[Waehrung] as [pmverm_txt_Waehrung], 
pmverm.[UST] as [pmverm_txt_UST], 
pmverm.[Parkplaetze] as [pmverm_txt_Parkplaetze], 
pmverm.[zusaetzlicheM2] as [pmverm_txt_zusaetzlicheM2], 
pmverm.[Kaution] as [pmverm_txt_Kaution], 
pmverm.[Bauskostenzuschuss] as [pmverm_txt_Bauskostenzuschuss], 
pmverm.[Pauschalmiete] as [pmverm_txt_Pauschalmiete], 
pmverm.[Kuendigungsfrist] as [pmverm_txt_Kuendigungsfrist], 
pmverm.[Kuendigungsfristzum] as [pmverm_txt_Kuendigungsfristzum], 
pmverm.[DatumKuevVM] as [pmverm_dat_DatumKuevVM], 
pmverm.[DatumKuevM] as [pmverm_dat_DatumKuevM], 
pmverm.[Anwendungsbereich] as [pmverm_txt_Anwendungsbereich], 
pmverm.[Bestandsrecht] as [pmverm_txt_Bestandsrecht], 
pmverm.[Indexregelung] as [pmverm_txt_Indexregelung], 
pmverm.[IndexBerechnung] as [pmverm_txt_IndexBerechnung], 
pmverm.[BaukostenzuschussDatum] as [pmverm_dat_BaukostenzuschussDatum], 
pmverm.[BKAkonto] as [pmverm_txt_BKAkonto], 
pmverm.[SaleLeaseBack] as [pmverm_wahr_SaleLeaseBack], 
pmverm.[Instandhaltung] as [pmverm_txt_Instandhaltung], 
pmverm.[AnzahlParkplatz] as [pmverm_txt_AnzahlParkplatz], 
pmverm.[KostenParkplatz] as [pmverm_txt_KostenParkplatz], 
 pmzus.[AutoID] as [pmzus_num_AutoID], 
pmzus.[VertragsID] as [pmzus_num_VertragsID], 
pmzus.[Anschrift] as [pmzus_txt_Anschrift], 
pmzus.[PLZ] as [pmzus_txt_PLZ], 
pmzus.[Ort] as [pmzus_txt_Ort], 
pmzus.[Unterzeichnung] as [pmzus_txt_Unterzeichnung], 
pmzus.[Kuendigungsverzicht] as [pmzus_txt_Kuendigungsverzicht], 
pmzus.[Index] as [pmzus_txt_Index], 
pmzus.[Steigerung] as [pmzus_txt_Steigerung], 
pmzus.[SchwellenwertPlus] as [pmzus_txt_SchwellenwertPlus], 
pmzus.[SchwellenwertMinus] as [pmzus_txt_SchwellenwertMinus], 
pmzus.[Indexueberpruefung] as [pmzus_txt_Indexueberpruefung], 
pmzus.[Faszikelnummer] as [pmzus_txt_Faszikelnummer], 
pmzus.[MonatUeberpruefung] as [pmzus_num_MonatUeberpruefung], 
pmzus.[Anpassungsjahr] as [pmzus_num_Anpassungsjahr], 
pmzus.[Anpassungsmonat] as [pmzus_num_Anpassungsmonat], 
pmzus.[MonatUeberpruefungManuell] as [pmzus_txt_MonatUeberpruefungManuell], 
pmzus.[Ueberpruefung] as [pmzus_wahr_Ueberpruefung]
, STUFF((    SELECT ', ' + lieg_inzuw.Wirtschaftskoerper AS [text()]     
						 FROM T_PM_DOC_LIEGZUW liegzuw
						 inner join t_liegenschaft lieg_inzuw on lieg_inzuw.liegid = liegzuw.LiegID
						 WHERE liegzuw.VertragRefID = pmdoc.AutoID
						 order by lieg_inzuw.Wirtschaftskoerper
						 FOR XML PATH('') 
						 ), 1, 1, '' )
 AS [zus_txt_ZusaetzlicheLiegenschaften]
, STUFF((    SELECT ', ' + lieg_inzuw.Wirtschaftskoerper AS [text()]     
						 FROM T_PM_DOC_LIEGZUW liegzuw
						 inner join t_liegenschaft lieg_inzuw on lieg_inzuw.liegid = liegzuw.LiegID
						 WHERE liegzuw.VertragRefID = pmdoc.AutoID and not lieg_inzuw.Aufgelassen is NULL
						 order by lieg_inzuw.Wirtschaftskoerper
						 FOR XML PATH('') 
						 ), 1, 1, '' )
 AS [zus_txt_ZusaetzlicheLiegenschaftenAufgelassen]
,(select count(*) FROM T_PM_DOC_LIEGZUW liegzuw where liegzuw.VertragRefID=pmdoc.AutoID ) [zus_num_ZusaetzlicheLiegenschaftenAnz]

, STUFF((    SELECT ', ' + p.NAME + ' (' + p.HID + ')' + isnull(' [' + convert(nvarchar(20),def.INTERVALL) + ' x ' + itype.IntervallName + ' ' + def.NAME + isnull(', ' + def.comment,'') + ']','') AS [text()]
                        
                        FROM T_PM_DOC_ASSIGN asg
                                        inner join torterio_dox.PIDX p on asg.HID=p.HID
                                        left join torterio_dox.OT_MT_ASSIGN mtasg on asg.ASSIGN_UID = mtasg.ASSIGN_UID
                                        left join torterio_dox.OT_MT_DEFINITIONS def on mtasg.DEF_UID = def.DEF_UID
                                        left join torterio_dox.OT_MT_INTERVALLTYPES itype on def.INTERVALL_TYPE_ID=itype.ID
                        WHERE asg.DOC_ID=pmdoc.AutoID
                                        order by p.NAME, p.HID
                        FOR XML PATH('') 
                        ), 1, 1, '' )
                   
            AS [zus_txt_Anlagenzuweisungen],

                    (select count(*) FROM T_PM_DOC_ASSIGN asg where asg.DOC_ID=pmdoc.autoid) as [zus_num_AnlagenzuweisungenAnz]

,(select link from @tabDoc where categoryid=1360 and rowcnt=1 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Vertrag1
,(select link from @tabDoc where categoryid=1360 and rowcnt=2 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Vertrag2
,(select link from @tabDoc where categoryid=1360 and rowcnt=3 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Vertrag3
,(select link from @tabDoc where categoryid=1360 and rowcnt=4 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Vertrag4
,(select link from @tabDoc where categoryid=1360 and rowcnt=5 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Vertrag5
,(select link from @tabDoc where categoryid=1360 and rowcnt=6 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Vertrag6
,(select link from @tabDoc where categoryid=1360 and rowcnt=7 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Vertrag7
,(select link from @tabDoc where categoryid=1360 and rowcnt=8 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Vertrag8
,(select link from @tabDoc where categoryid=1360 and rowcnt=9 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Vertrag9
,(select link from @tabDoc where categoryid=1360 and rowcnt=10 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Vertrag10

,(select count(*) from ixDoc ixdoc 
                    inner join T_DOC_EXT docext on ixdoc.id=docext.DocID 
                    where docext.CategoryID in (1360) and docext.RKV_ID = 'PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_num_VertraegeAnz             
,(select link from @tabDoc where categoryid=1350 and rowcnt=1 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Dokument1
,(select link from @tabDoc where categoryid=1350 and rowcnt=2 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Dokument2
,(select link from @tabDoc where categoryid=1350 and rowcnt=3 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Dokument3
,(select link from @tabDoc where categoryid=1350 and rowcnt=4 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Dokument4
,(select link from @tabDoc where categoryid=1350 and rowcnt=5 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Dokument5
,(select link from @tabDoc where categoryid=1350 and rowcnt=6 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Dokument6
,(select link from @tabDoc where categoryid=1350 and rowcnt=7 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Dokument7
,(select link from @tabDoc where categoryid=1350 and rowcnt=8 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Dokument8
,(select link from @tabDoc where categoryid=1350 and rowcnt=9 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Dokument9
,(select link from @tabDoc where categoryid=1350 and rowcnt=10 and rkv_id='PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_lnk_Dokument10


,(select count(*) from ixDoc ixdoc 
                    inner join T_DOC_EXT docext on ixdoc.id=docext.DocID 
                    where docext.CategoryID in (1350) and docext.RKV_ID = 'PMDoc-' + convert(nvarchar(100), pmdoc.AutoID)) as zus_num_DokumenteAnz,
(select top 1 preis from T_PM_VERTRAG_PREISHISTORIE where PreisTypID = '77EBD3C9-7ACE-4D2D-873A-0871FB395024' and vertragrefid=pmdoc.AutoID and PreisVon <= GETDATE() and (PreisBis > GETDATE() or PreisBis is null)  order by ISNULL(preisbis,'2060-12-12 00:00:00') desc) as [pmPreisHist_num_aktuellerWert]

-- ,pmdoc.autoid as reportid,firmaNehmer.autoid as FirmenIDNehmer,
--case when len(Liefertermin) > 0 then convert(nvarchar(20),Liefertermin) else liefertermintext end as liefertermin1,
--(select top 1 optionbis from T_PM_OPTION where pmdoc.autoid=T_PM_OPTION.VertragsID and optiongezogen=1 order by optionbis desc) as optionbis
--,rtrim(pers.ident) as ident,'' as statusneu, convert(varchar(20),ver.neuausschreibung,102) as neuausschreibung_filter
--,lieg.wirtschaftskoerper,miet.*,mZusatz.*

,hist.[Autoid] as [hist_num_Autoid]
,hist.[VertragRefID] as [hist_num_VertragRefID]
,hist.[Preis] as [hist_dez_Preis]
,hist.[PreisVon] as [hist_dat_PreisVon]
,hist.[PreisBis] as [hist_dat_PreisBis]
,hist.[CHUID] as [hist_num_CHUID]
,hist.[CHDAT] as [hist_dat_CHDAT]
,hist.[CRUID] as [hist_num_CRUID]
,hist.[CRDAT] as [hist_dat_CRDAT]
,hist.[Anmerkung] as [hist_txt_Anmerkung]
,hist.[typ] as [hist_txt_typ]
,hist.[typWert] as [hist_dez_typWert]
,histBetriebskosten.[Preis] as [histBetriebskosten_Preis]
,histBetriebskosten.[PreisVon] as [histBetriebskosten_PreisVon]
,histBetriebskosten.[PreisBis] as [histBetriebskosten_PreisBis]
,histBetriebskosten.[Anmerkung] as [histBetriebskosten_Anmerkung]
,histHeizkosten.[Preis] as [histHeizkosten_Preis]
,histHeizkosten.[PreisVon] as [histHeizkosten_PreisVon]
,histHeizkosten.[PreisBis] as [histHeizkosten_PreisBis]
,histHeizkosten.[Anmerkung] as [histHeizkosten_Anmerkung]
,histVersicherungWert.[Preis] as [histVersicherungWert_Preis]
,histVersicherungWert.[PreisVon] as [histVersicherungWert_PreisVon]
,histVersicherungWert.[PreisBis] as [histVersicherungWert_PreisBis]
,histVersicherungWert.[Anmerkung] as [histVersicherungWert_Anmerkung]
,histVersicherungZugang.[Preis] as [histVersicherungZugang_Preis]
,histVersicherungZugang.[PreisVon] as [histVersicherungZugang_PreisVon]
,histVersicherungZugang.[PreisBis] as [histVersicherungZugang_PreisBis]
,histVersicherungZugang.[Anmerkung] as [histVersicherungZugang_Anmerkung]
,histVersicherungAbgang.[Preis] as [histVersicherungAbgang_Preis]
,histVersicherungAbgang.[PreisVon] as [histVersicherungAbgang_PreisVon]
,histVersicherungAbgang.[PreisBis] as [histVersicherungAbgang_PreisBis]
,histVersicherungAbgang.[Anmerkung] as [histVersicherungAbgang_Anmerkung]
,histVersicherungFlaeche.[Preis] as [histVersicherungFlaeche_Preis]
,histVersicherungFlaeche.[PreisVon] as [histVersicherungFlaeche_PreisVon]
,histVersicherungFlaeche.[PreisBis] as [histVersicherungFlaeche_PreisBis]
,histVersicherungFlaeche.[Anmerkung] as [histVersicherungFlaeche_Anmerkung]
,(select COUNT(*) from t_pm_vertrag_auftrag where VertragsID = pmdoc.autoid) as [AuflagenAnzahl]
,histVersicherungInvest.[Preis] as     [histVersicherungInvest_Preis]
,histVersicherungInvest.[PreisVon] as  [histVersicherungInvest_PreisVon]
,histVersicherungInvest.[PreisBis] as  [histVersicherungInvest_PreisBis]
,histVersicherungInvest.[Anmerkung] as [histVersicherungInvest_Anmerkung]
,pmver.[VersicherungArt] as [pmver_txt_VersicherungArt]
,pmver.[VersicherungKategorie] as [pmver_txt_VersicherungKategorie]
,pmver.[VersicherungPolizze] as [VersicherungPolizze]
,pmver.[Bankgarantie_Von] as [pmver_dat_Bankgarantie_Von]
,pmver.[Bankgarantie_Bis] as [pmver_dat_Bankgarantie_Bis]
,pmver.[Bankgarantie_Hoehe] as [pmver_dez_Bankgarantie_Hoehe]
,pmver.[Bankgrantie_Anmerkung] as [pmver_txt_Bankgrantie_Anmerkung]

,obj.ALARM_AUFZUEGE as [obj_pnr_ALARM_AUFZUEGE] 
,obj.ALARM_HEIZUNG as [obj_pnr_ALARM_HEIZUNG] 
,obj.ALARM_ZUTRITT as [obj_pnr_ALARM_ZUTRITT] 
,obj.AufgelassenDatum as [obj_dat_AufgelassenDatum] 
,obj.BETR_HAUSTECH as [obj_pnr_BETR_HAUSTECH] 
,obj.BETR_HOCHBAU as [obj_pnr_BETR_HOCHBAU] 
,obj.BETREUUNG_EXT as [obj_pnr_BETREUUNG_EXT] 
,obj.BETREUUNG_INT as [obj_pnr_BETREUUNG_INT] 
,obj.BEZ as [obj_txt_BEZ] 
,obj.BRAND_BEAUF as [obj_pnr_BRAND_BEAUF] 
,obj.BRAND_VERTRET as [obj_pnr_BRAND_VERTRET] 
,obj.CAFM_BETR as [obj_pnr_CAFM_BETR] 
,obj.CAFM_BETR_STV as [obj_pnr_CAFM_BETR_STV] 
,obj.CAFM_TECHN as [obj_pnr_CAFM_TECHN] 
,obj.CAFM_TECHN_STV as [obj_pnr_CAFM_TECHN_STV] 
,obj.DenkmalGeschuetzt as [obj_wahr_DenkmalGeschuetzt] 
,obj.EDVADMIN as [obj_txt_EDVADMIN] 
,obj.EIGENREINIGUNG as [obj_wahr_EIGENREINIGUNG] 
,obj.EIGENSCHNEERAEUM as [obj_wahr_EIGENSCHNEERAEUM] 
,obj.eigentuemer as [obj_txt_eigentuemer] 
,obj.EigentumText as [obj_txt_EigentumText] 
,obj.EnBereichId as [obj_num_EnBereichId] 
,obj.Errichtungsjahr as [obj_txt_Errichtungsjahr] 
,obj.Gebaeudeverantwortung as [obj_txt_Gebaeudeverantwortung] 
,obj.HAUSNR as [obj_txt_HAUSNR] 
,obj.Instandhaltung as [obj_txt_Instandhaltung] 
,obj.InstandhaltungText as [obj_txt_InstandhaltungText] 
,obj.KBEZ as [obj_txt_KBEZ] 
,obj.LIEGID as [obj_txt_LIEGID] 
,obj.MANAGEMENT_EXT as [obj_pnr_MANAGEMENT_EXT] 
,obj.MANAGEMENT_INT as [obj_pnr_MANAGEMENT_INT] 
,obj.MEDTECHN as [obj_pnr_MEDTECHN] 
,obj.NUTZ as [obj_txt_NUTZ] 
,obj.OBJID as [obj_txt_OBJID] 
,obj.POLREFERENT as [obj_txt_POLREFERENT] 
,obj.PORTIER as [obj_txt_PORTIER] 
,obj.REIN_ANSPRECH as [obj_txt_REIN_ANSPRECH] 
,obj.REIN_FIRMA as [obj_txt_REIN_FIRMA] 
,obj.REIN_FLAECHE as [obj_dez_REIN_FLAECHE] 
,obj.SCHNEE_ANSPRECH as [obj_txt_SCHNEE_ANSPRECH] 
,obj.SCHNEE_FIRMA as [obj_txt_SCHNEE_FIRMA] 
,obj.SCHNEE_FLAECHE as [obj_dez_SCHNEE_FLAECHE] 
,obj.Sicherheitsbeauftragter as [obj_txt_Sicherheitsbeauftragter] 
,obj.STRASSE as [obj_txt_STRASSE] 
,obj.Verwaltung as [obj_txt_Verwaltung] 
,obj.VerwaltungText as [obj_txt_VerwaltungText]
,obj.VST as [obj_txt_VST]
,obj.Behindertengerecht as [obj_txt_Behindertengerecht]
,obj.Behindertengerecht_Bemerkung as [obj_txt_Behindertengerecht_Bemerkung]

,kost.[ID] as [kost_txt_ID]
,kost.[UGROUP] as [kost_txt_UGROUP]
,kost.[OGROUP] as [kost_txt_OGROUP]
,kost.[NAME] as [kost_txt_NAME]
,kost.[VERWANTWORTLICHE] as [kost_txt_VERWANTWORTLICHE]
,kost.[BESCHREIBUNG] as [kost_txt_BESCHREIBUNG]
,kost.[GÜLTIGAB] as [kost_dat_GÜLTIGAB]
,kost.[GÜLTIGBIS] as [kost_dat_GÜLTIGBIS]
,kost.[BEREICH] as [kost_txt_BEREICH]

 from t_pm_doc pmdoc
left join t_pm_vertrag pmver on pmdoc.autoid = pmver.vertragsid
left join t_firmenverwaltung firmaNehmer on pmdoc.Auftragnehmerid = firmaNehmer.autoid 
left join T_FIRMENVERWALTUNG firmaGeber on pmdoc.AuftraggeberID = firmaGeber.AutoId 
left join T_FMS_Person per on per.PNR + ';' = pmdoc.Bearbeiter
left join t_liegenschaft lig on lig.liegid=left(rkvid,6)
left join T_OBJEKT obj on obj.LIEGID + '-' + obj.OBJID = left(rkvid,10)
left join T_PM_DOC_MIETE pmverm on pmverm.VertragsID = pmver.VertragsID
left join T_PM_DOC_ZUSATZ pmzus on pmzus.VertragsID = pmver.VertragsID
left join T_KOSTEN kost on pmver.KostenstelleID = kost.ID
left join
( 
	select *
	from T_PM_VERTRAG_PREISHISTORIE
	where PreisVon <= GETDATE()
	and (PreisBis > GETDATE() or PreisBis is null)
  and PreisTypID = '77EBD3C9-7ACE-4D2D-873A-0871FB395024'
) hist on pmver.vertragsid = hist.VertragRefID
left join 
(
	select *
	from T_PM_VERTRAG_PREISHISTORIE
	where PreisVon <= GETDATE()
	and (PreisBis > GETDATE() or PreisBis is null)
  and PreisTypID = 'EC8C0AAC-D671-47A3-B8AF-8D79E59FEE3A'
) histBetriebskosten on pmver.vertragsid = histBetriebskosten.VertragRefID
left join 
(
	select *
	from T_PM_VERTRAG_PREISHISTORIE
	where PreisVon <= GETDATE()
	and (PreisBis > GETDATE() or PreisBis is null)
  and PreisTypID = '6C8FB599-F942-4B8E-873D-77B835B45715'
) histHeizkosten on pmver.vertragsid = histHeizkosten.VertragRefID
left join 
(
	select *
	from T_PM_VERTRAG_PREISHISTORIE
	where PreisVon <= GETDATE()
	and (PreisBis > GETDATE() or PreisBis is null)
  and PreisTypID = '5FDBC687-469F-47B3-8250-7557027DEFA4'
) histVersicherungWert on pmver.vertragsid = histVersicherungWert.VertragRefID
left join 
(
	select *
	from T_PM_VERTRAG_PREISHISTORIE
	where PreisVon <= GETDATE()
	and (PreisBis > GETDATE() or PreisBis is null)
  and PreisTypID = 'FBEFD9E2-194A-4228-B25A-C91929D7ED1E'
) histVersicherungZugang on pmver.vertragsid = histVersicherungZugang.VertragRefID
left join 
(
	select *
	from T_PM_VERTRAG_PREISHISTORIE
	where PreisVon <= GETDATE()
	and (PreisBis > GETDATE() or PreisBis is null)
  and PreisTypID = '6ECACD0F-1712-4491-AE08-D7750AC20B50'
) histVersicherungAbgang on pmver.vertragsid = histVersicherungAbgang.VertragRefID
left join 
(
	select *
	from T_PM_VERTRAG_PREISHISTORIE
	where PreisVon <= GETDATE()
	and (PreisBis > GETDATE() or PreisBis is null)
  and PreisTypID = '92BBE4AF-DFD7-4B05-8819-7A388EF4383B'
) histVersicherungFlaeche on pmver.vertragsid = histVersicherungFlaeche.VertragRefID

left join 
(
	select *
	from T_PM_VERTRAG_PREISHISTORIE
	where PreisVon <= GETDATE()
	and (PreisBis > GETDATE() or PreisBis is null)
  and PreisTypID = '4F37D3E0-E334-4F0B-814D-DBCBFF5B42BD'
) histVersicherungInvest on pmver.vertragsid = histVersicherungInvest.VertragRefID


"


        ' The joins above use rkvid prefixes: six characters for the property, ten for property,
        ' hyphen and object id; the person join matches only when Bearbeiter is one person number
        ' followed by ';'. The validated id list is the statement's only where condition.
        sql &= "where pmdoc.autoid in (" & ids & ")"

        listParameter.Add(ds.GetNewParameter("@ids", ids))

        ' Runs through RunQueryTimeOut with 600 as its timeout argument, not the plain RunQuery
        ' used by the other queries.
        Dim dt As DataTable = ds.RunQueryTimeOut(sql, 600, listParameter.ToArray)

        Return dt

    End Function


    ''' <summary>
    ''' Lists file metadata for the given contracts with dcx_ and doc_ prefixed columns. The first
    ''' branch takes T_DOC_EXT entries whose rkv_id, with 'PMDoc-' removed, is in the id list, for
    ''' category 1350 with WID 10 or 1360 with WID 11, the same pairs as the class constants. UNION
    ''' appends the t_pm_doc_zuw branch with an identical column layout and removes duplicate rows.
    ''' </summary>
    Public Shared Function GetVertragDokumenteUniverseData(ds As TORTERIODataSource, ids As String) As DataTable
        ids = ToIdList(ids)
        Dim sql As String = "select  
dcx.[CategoryID] as [dcx_num_CategoryID], 
dcx.[WID] as [dcx_num_WID], 
dcx.[RKV_ID] as [dcx_txt_RKV_ID], 
dcx.[DocID] as [dcx_num_DocID], 
dcx.[Bezeichnung] as [dcx_txt_Bezeichnung], 
dcx.[AZ] as [dcx_txt_AZ], 
dcx.[Datum_Vertrag] as [dcx_txt_Datum_Vertrag], 
dcx.[Datum_Beginn] as [dcx_txt_Datum_Beginn], 
dcx.[Datum_Ende] as [dcx_txt_Datum_Ende], 
dcx.[Datum_Erinnerung] as [dcx_txt_Datum_Erinnerung], 
dcx.[FirmenID] as [dcx_num_FirmenID], 
dcx.[Schlagwoerter] as [dcx_txt_Schlagwoerter], 
dcx.[LaufzeitVon] as [dcx_dat_LaufzeitVon], 
dcx.[LaufzeitBis] as [dcx_dat_LaufzeitBis], 
dcx.[Schlagwoerter2] as [dcx_txt_Schlagwoerter2], 
doc.[ID] as [doc_num_ID], 
doc.[ObjId] as [doc_num_ObjId], 
doc.[RKV] as [doc_txt_RKV], 
doc.[RKVID] as [doc_txt_RKVID], 
doc.[Name] as [doc_txt_Name], 
doc.[Label] as [doc_txt_Label], 
doc.[Tooltip] as [doc_txt_Tooltip], 
doc.[Path] as [doc_txt_Path], 
doc.[Ext] as [doc_txt_Ext], 
doc.[Type] as [doc_txt_Type], 
doc.[Words] as [doc_txt_Words], 
doc.[Categories] as [doc_txt_Categories], 
doc.[UId] as [doc_num_UId], 
doc.[ContextId] as [doc_num_ContextId], 
doc.[HID] as [doc_txt_HID], 
doc.[CRUID] as [doc_num_CRUID], 
doc.[CRDAT] as [doc_dat_CRDAT], 
doc.[CHUID] as [doc_num_CHUID], 
doc.[CHDAT] as [doc_dat_CHDAT], 
doc.[KEY_TYPE] as [doc_txt_KEY_TYPE], 
doc.[KEY_VALUE] as [doc_txt_KEY_VALUE]


from T_DOC_EXT dcx
inner join ixDoc doc on dcx.DocID = doc.id
where ((CategoryID = 1350 and WID = 10) or (CategoryID = 1360 and WID=11))
and REPLACE(rkv_id,'PMDoc-','') in (" + ids + ") 



		union 
select  
dcx.[CategoryID] as [dcx_num_CategoryID], 
dcx.[WID] as [dcx_num_WID], 
dcx.[RKV_ID] as [dcx_txt_RKV_ID], 
dcx.[DocID] as [dcx_num_DocID], 
dcx.[Bezeichnung] as [dcx_txt_Bezeichnung], 
dcx.[AZ] as [dcx_txt_AZ], 
dcx.[Datum_Vertrag] as [dcx_txt_Datum_Vertrag], 
dcx.[Datum_Beginn] as [dcx_txt_Datum_Beginn], 
dcx.[Datum_Ende] as [dcx_txt_Datum_Ende], 
dcx.[Datum_Erinnerung] as [dcx_txt_Datum_Erinnerung], 
dcx.[FirmenID] as [dcx_num_FirmenID], 
dcx.[Schlagwoerter] as [dcx_txt_Schlagwoerter], 
dcx.[LaufzeitVon] as [dcx_dat_LaufzeitVon], 
dcx.[LaufzeitBis] as [dcx_dat_LaufzeitBis], 
dcx.[Schlagwoerter2] as [dcx_txt_Schlagwoerter2], 
doc.[ID] as [doc_num_ID], 
doc.[ObjId] as [doc_num_ObjId], 
doc.[RKV] as [doc_txt_RKV], 
doc.[RKVID] as [doc_txt_RKVID], 
doc.[Name] as [doc_txt_Name], 
doc.[Label] as [doc_txt_Label], 
doc.[Tooltip] as [doc_txt_Tooltip], 
doc.[Path] as [doc_txt_Path], 
doc.[Ext] as [doc_txt_Ext], 
doc.[Type] as [doc_txt_Type], 
doc.[Words] as [doc_txt_Words], 
doc.[Categories] as [doc_txt_Categories], 
doc.[UId] as [doc_num_UId], 
doc.[ContextId] as [doc_num_ContextId], 
doc.[HID] as [doc_txt_HID], 
doc.[CRUID] as [doc_num_CRUID], 
doc.[CRDAT] as [doc_dat_CRDAT], 
doc.[CHUID] as [doc_num_CHUID], 
doc.[CHDAT] as [doc_dat_CHDAT], 
doc.[KEY_TYPE] as [doc_txt_KEY_TYPE], 
doc.[KEY_VALUE] as [doc_txt_KEY_VALUE] 
 
 from t_pm_doc_zuw zuw 
left join t_doc_ext dcx on dcx.docid = zuw.docid 
INNER JOIN ixDoc doc ON dcx.DocID = doc.ID
where (zuw.CategoryId=1350 AND zuw.WID=10 and vertragsid  in (" & ids & ") )
and (zuw.CategoryId=1360 AND zuw.WID=10 and vertragsid  in (" & ids & ") )



"

        ' Only the sanitized ids are embedded in the text; no parameters are passed.
        Dim dt As DataTable = ds.RunQueryTimeOut(sql, 600)

        Return dt

    End Function


    ''' <summary>
    ''' Lists the T_PM_VERTRAG_AUFTRAG rows of the given contracts ordered by contract, GZ and
    ''' Punkt, with the person resolved to a trimmed ident. Erledigt NULL or 0 becomes 'Nein', any
    ''' other value 'Ja'; AuflagenTyp 1, 2 and 3 become 'Einmalig', 'Wiederkehrend' and
    ''' 'Vorschrift', other values NULL.
    ''' </summary>
    Public Shared Function GetVertragAuflagenUniverseData(ds As TORTERIODataSource, ids As String) As DataTable
        ids = ToIdList(ids)
        Dim sql As String = ""
        sql &= "select" & vbNewLine
        sql &= "auf.VertragsID as [VertragsID]," & vbNewLine
        sql &= "auf.GZ as [Auflagen_GZ]," & vbNewLine
        sql &= "auf.Punkt as [Auflagen_Punkt]," & vbNewLine
        sql &= "auf.Auftrag as [Auflagen_Name]," & vbNewLine
        sql &= "auf.DatumAuflage as [Auflagen_DatumAuflage]," & vbNewLine
        sql &= "auf.DatumLetztePruefung as [Auflagen_DatumLetztePruefung]," & vbNewLine
        sql &= "rtrim(pers.ident) as [Auflagen_Person]," & vbNewLine
        sql &= "auf.Email as [Auflagen_Email]," & vbNewLine
        sql &= "auf.Erinnerung as [Auflagen_Faelligkeitsdatum]," & vbNewLine
        sql &= "auf.GueltigVon as [Auflagen_GueltigVon]," & vbNewLine
        sql &= "auf.GueltigBis as [Auflagen_GueltigBis]," & vbNewLine
        sql &= "case when ISNULL(auf.Erledigt,0) = 0 then 'Nein' else 'Ja' end as [Auflagen_Erledigt]," & vbNewLine
        sql &= "case when auf.AuflagenTyp = 1 then 'Einmalig' when auf.AuflagenTyp = 2 then 'Wiederkehrend' when auf.AuflagenTyp = 3 then 'Vorschrift' end as [Auflagen_Typ]" & vbNewLine

        sql &= "from T_PM_VERTRAG_AUFTRAG auf" & vbNewLine
        sql &= "left join t_fms_person pers on pers.pnr= auf.pnr" & vbNewLine
        sql &= "where auf.vertragsid in (" & ids & ")" & vbNewLine
        sql &= "order by auf.VertragsID,gz,punkt" & vbNewLine

        Dim dt As DataTable = ds.RunQuery(sql)

        Return dt

    End Function

    ''' <summary>
    ''' Turns a comma-separated id string into a normalized integer list for SQL in-lists. Quotes
    ''' and surrounding spaces are stripped and empty parts skipped, so " 12, '7',,3" becomes
    ''' "12,7,3". A token that is not an integer, or lies outside the Long range, makes Long.Parse
    ''' throw and aborts the calling query builder; Nothing input throws on Split. Input without
    ''' tokens returns an empty string.
    ''' </summary>
    Private Shared Function ToIdList(ids As String) As String
        Dim values As New List(Of String)
        For Each part As String In ids.Split(","c)
            Dim token As String = part.Replace("'", "").Trim()
            If token = String.Empty Then Continue For
            ' Parsing and reformatting with the invariant culture leaves only an optional minus
            ' sign and digits in the SQL text; "007" is written as "7".
            values.Add(Long.Parse(token, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", values)
    End Function

    ''' <summary>
    ''' Table names that GetVertragUniverse assigns to the parts of its DataSet.
    ''' </summary>
    Public Structure VertragUniTableNames
        Public Const Vertrag As String = "Vertragsdaten"
        Public Const Dokumente As String = "Dokumente"
        Public Const Auflagen As String = "Auflagen"
    End Structure


    ''' <summary>
    ''' Bundles the three universe queries for the same id string into a DataSet named PMDOC; each
    ''' query sanitizes the ids on its own. A table is added only when it has rows, so consumers
    ''' must look up each name rather than assume all three tables exist.
    ''' </summary>
    Public Shared Function GetVertragUniverse(ds As TORTERIODataSource, VertragsID As String) As DataSet

        Dim ds_final As New DataSet("PMDOC")
        Dim dt_Vertrag As DataTable = GetVertragUniverseData(ds, VertragsID)

        If Not dt_Vertrag Is Nothing AndAlso dt_Vertrag.Rows.Count > 0 Then
            ds_final.Tables.Add(dt_Vertrag)
            ' The name is set after adding; consumers find the tables by the names in
            ' VertragUniTableNames.
            dt_Vertrag.TableName = VertragUniTableNames.Vertrag
        End If

        Dim dt_Dokumente As DataTable = GetVertragDokumenteUniverseData(ds, VertragsID)

        If Not dt_Dokumente Is Nothing AndAlso dt_Dokumente.Rows.Count > 0 Then
            ds_final.Tables.Add(dt_Dokumente)
            dt_Dokumente.TableName = VertragUniTableNames.Dokumente
        End If

        Dim dt_Auflagen As DataTable = GetVertragAuflagenUniverseData(ds, VertragsID)

        If Not dt_Auflagen Is Nothing AndAlso dt_Auflagen.Rows.Count > 0 Then
            ds_final.Tables.Add(dt_Auflagen)
            dt_Auflagen.TableName = VertragUniTableNames.Auflagen
        End If

        Return ds_final

    End Function



    ''' <summary>
    ''' Counts distinct document and HID pairs whose HID starts with the given prefix, so a document
    ''' linked to two matching HIDs counts twice. The aggregate always yields one row, so Rows(0)
    ''' exists even when nothing matches and the count is 0.
    ''' </summary>
    Public Shared Function GetHeaderForVertrag(ds As TORTERIODataSource, hid As String) As Integer
        Dim sql As String = "select COUNT(*) as Count from (" & vbNewLine
        sql += "select distinct AutoID, hid from T_PM_DOC a" & vbNewLine
        sql += "Join t_pm_doc_assign as ass on ass.DOC_ID=a.AutoID" & vbNewLine
        sql += "where HID like ('" & Replace(hid, "'", "''") & "%')" & vbNewLine
        sql += ") as Test" & vbNewLine

        Dim dt = ds.RunQuery(sql)
        Return dt.Rows(0)("Count")
    End Function

    ''' <summary>
    ''' Returns the files of one category and WID for a contract: entries filed directly under
    ''' rkv_id or under 'PMDoc-' plus the contract id, united with files assigned through
    ''' t_pm_doc_zuw, whose title gets ' (Zuweisung von anderer Kategorie)' appended. Unterscheidung
    ''' marks the source, 'Doc' or 'Zuweisung', and CRUID is 0 for direct entries; the DT*Sort
    ''' columns read the text dates with style 104 (dd.mm.yyyy) as real dates for sorting.
    ''' </summary>
    Public Shared Function GetDokumente(ds As TORTERIODataSource, categoryID As Integer, rkv_id As String, wid As Integer, VertragsID As Integer) As DataTable
        Try
            Dim sql As String = ""
            sql = "SELECT T_DOC_EXT.CategoryId,T_DOC_EXT.WID,T_DOC_EXT.DocId,T_DOC_EXT.AZ,T_DOC_EXT.Bezeichnung, T_DOC_EXT.Datum_Vertrag, T_DOC_EXT.Datum_Beginn, T_DOC_EXT.Datum_Ende, T_DOC_EXT.Datum_Erinnerung, ixDoc.Name, ixDoc.Path, ixDoc.Ext, ixDoc.Tooltip " & vbNewLine
            sql += ",t_doc_ext.Schlagwoerter,t_doc_ext.Schlagwoerter2,'Doc' as Unterscheidung,0 as CRUID,convert(date,T_DOC_EXT.Datum_Vertrag,104) as DTVertragSort, convert(date,T_DOC_EXT.Datum_Beginn, 104) as DTBeginnSort, convert(date,T_DOC_EXT.Datum_Ende,104) as DTEndeSort, convert(date,T_DOC_EXT.Datum_Erinnerung,104) as DTErinnerungSort" & vbNewLine
            sql += " FROM T_DOC_EXT INNER JOIN ixDoc ON T_DOC_EXT.DocID = ixDoc.ID " & vbNewLine
            ' rkv_id has its quotes doubled; categoryID, wid and VertragsID are Integers and are
            ' inserted as numbers.
            sql += " WHERE (T_DOC_EXT.RKV_ID='" & Replace(rkv_id, "'", "''") & "' or t_doc_ext.rkv_id='PMDoc-" & VertragsID & "') AND T_DOC_EXT.CategoryId=" & categoryID & " AND T_DOC_EXT.WID=" & wid & vbNewLine

            sql += "union select" & vbNewLine
            sql += "ext.CategoryId,ext.WID,ext.DocId,ext.AZ,ext.Bezeichnung + ' (Zuweisung von anderer Kategorie)', ext.Datum_Vertrag, ext.Datum_Beginn, ext.Datum_Ende, ext.Datum_Erinnerung, ixDoc.Name, ixDoc.Path, ixDoc.Ext, ixDoc.Tooltip " & vbNewLine
            sql += ",ext.Schlagwoerter,ext.Schlagwoerter2,'Zuweisung' as Unterscheidung,zuw.cruid,convert(date,ext.Datum_Vertrag,104) as DTVertragSort, convert(date,ext.Datum_Beginn, 104) as DTBeginnSort, convert(date,ext.Datum_Ende,104) as DTEndeSort, convert(date,ext.Datum_Erinnerung,104) as DTErinnerungSort" & vbNewLine
            sql += " from t_pm_doc_zuw zuw " & vbNewLine
            sql += "left join t_doc_ext ext on ext.docid = zuw.docid " & vbNewLine
            sql += "INNER JOIN ixDoc ON ext.DocID = ixDoc.ID" & vbNewLine
            sql += "where zuw.CategoryId=" & categoryID & " AND zuw.WID=" & wid
            sql += "and vertragsid=" & VertragsID & vbNewLine
            ' The order by applies to the whole union and uses the first branch's column name
            ' bezeichnung, which the second branch's suffixed title also fills.
            sql += "order by bezeichnung " & vbNewLine

            Dim result As DataTable = ds.RunQuery(sql)

            Dim rkvid As String = "'" + rkv_id + "'"

            If rkv_id.Contains(";") Then
                rkvid = rkvid.Replace(";", "','")
            End If

            Return result
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Lists the HID links of a document with element names built by TORTERIO_DOX functions and,
    ''' when an assignment UID resolves to a definition, a Verpflichtung text of the form 'NAME
    ''' COMMENT / INTERVALL IntervallName'. Because string plus NULL gives NULL, a missing COMMENT
    ''' or interval type leaves the whole Verpflichtung NULL.
    ''' </summary>
    Private Shared Function GetDatenAnlagen(ds As TORTERIODataSource, autoid As Integer) As DataTable
        Try
            Dim sql As String
            sql = ""

            sql += "select doca.doc_id,Id2,doca.hid" & vbNewLine
            sql += ",TORTERIO_DOX.GetFullElementName(docA.HID,'-',0) as Fullname" & vbNewLine
            sql += ",TORTERIO_DOX.GetFullElementName(docA.HID,'-',1) as Fullname" & vbNewLine
            sql += ",TORTERIO_DOX.GetHIDPart(docA.HID,0,0)" & vbNewLine
            sql += ",def.NAME  +' ' + def.COMMENT + ' / '+ convert(nvarchar(max),def.INTERVALL) + ' '+  iTypes.IntervallName as Verpflichtung" & vbNewLine

            sql += " from T_PM_DOC_ASSIGN docA" & vbNewLine
            sql += " left join TORTERIO_DOX.PIDX pidx on pidx.HID = TORTERIO_DOX.GetHIDPart(docA.HID,0,0)" & vbNewLine
            sql += " left join TORTERIO_DOX.SEC_ASSIGN SAss  on SAss.Id1 =convert(nvarchar(max),pidx.UID)" & vbNewLine
            sql += "Left Join torterio_dox.OT_MT_ASSIGN assign on docA.ASSIGN_UID = assign.ASSIGN_UID" & vbNewLine
            sql += "Left Join TORTERIO_dox.OT_MT_DEFINITIONS def on assign.DEF_UID = def.DEF_UID" & vbNewLine
            sql += "Left Join TORTERIO_dox.OT_MT_INTERVALLTYPES iTypes on def.INTERVALL_TYPE_ID = iTypes.id" & vbNewLine
            sql += "where doca.doc_id=" & autoid
            Dim result As DataTable = ds.RunQuery(sql)
            Return result
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the additional property links of a contract with each property's Wirtschaftskoerper;
    ''' a link to an unknown LIEGID keeps a NULL name because of the left join.
    ''' </summary>
    Private Shared Function GetZusaetzlicheLiegenschaftenByVertragsID(ds As TORTERIODataSource, VertragsID As Integer) As DataTable
        Try
            Dim sql As String
            sql = ""
            sql += "select liegzuw.*,lieg.Wirtschaftskoerper from t_pm_doc_liegzuw liegzuw" & vbNewLine
            sql += "left join T_LIEGENSCHAFT lieg on lieg.LIEGID = liegzuw.liegid" & vbNewLine
            sql += "where vertragrefid=" & VertragsID & vbNewLine
            Dim result As DataTable = ds.RunQuery(sql)

            Return result
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
