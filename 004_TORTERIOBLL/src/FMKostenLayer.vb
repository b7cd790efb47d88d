' Manages cost centres in T_KOSTEN, their percentage assignments to rkv ids per version in
' T_FM_BELEGKOSTEN, and their links to Liegenschaften in T_KOSTEN_LIEGENSCHAFT. Every member is
' Shared and takes the TORTERIODataSource from the caller, so the class holds no state between
' calls. Methods marked WebFunction are exposed under a provider name; where they name a
' securityFuncName, that check method (IsAllowedKostenstellenEdit, IsAllowedKostenstellenEditDict
' or IsAdmin) sits in this class and works from security policies. Permission decisions compare a
' policy's GroupLevel with fixed thresholds: 100 or less counts as admin, and 500 or more triggers
' per-project filtering. The nested WebDataType classes turn query rows into objects for web
' callers, and Kst_KostenstellenZuweisung and Kst_Kostenstelle also carry edits back in.
Imports TORTERIO.XMLStructure
Imports System.Net.Http
Imports Secure.Interface
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.Shared.FacilityManagement
Imports TORTERIO.XMLStructure.Interfaces
Imports System.Threading.Tasks

Public Class FMKostenLayer

    ''' <summary>
    ''' Provider key used both in the WebFunction attributes and in the policy lookups for listing
    ''' and admin checks.
    ''' </summary>
    Public Const ProvidedName As String = "Kostenstellen"
    Public Const ProvNameVersVW As String = "Kostenstellen_Versionsverwaltung"
    ''' <summary>
    ''' IsAllowedKostenstellenEdit chooses between this key and ProvNamePlanung, depending on
    ''' whether the version is a Bestand version.
    ''' </summary>
    Public Const ProvNameBestand As String = "Kostenstellen_Bestand"
    Public Const ProvNamePlanung As String = "Kostenstellen_Planung"
    Public Const ProvidedNameManuelle As String = "Kostenstellen_ManuelleEingabe"
    Public Const ProvidedNameEdit As String = "Kostenstellen_Bearbeiten"

    ''' <summary>
    ''' Inserts one T_KOSTEN row through InsertUpateManager. The column names, including the umlaut
    ''' date columns and VERWANTWORTLICHE, must match the table exactly. fromSystem defaults to
    ''' False.
    ''' </summary>
    Public Shared Sub InsertKostenstelle(ByVal ds As TORTERIODataSource, KostId As String, ugroup As String, ogroup As String, name As String, verantwortliche As String, beschreibung As String, gueltigab As Date, gueltigbis As Date, bereich As String, Optional fromSystem As Boolean = False)

        Dim upd As InsertUpateManager = New InsertUpateManager(ds, "T_KOSTEN")
        upd.AddDataParameter("ID", KostId)
        upd.AddDataParameter("UGROUP", ugroup)
        upd.AddDataParameter("OGROUP", ogroup)
        upd.AddDataParameter("NAME", name)
        upd.AddDataParameter("VERWANTWORTLICHE", verantwortliche)
        upd.AddDataParameter("BESCHREIBUNG", beschreibung)
        upd.AddDataParameter("GÜLTIGAB", gueltigab)
        upd.AddDataParameter("GÜLTIGBIS", gueltigbis)
        upd.AddDataParameter("BEREICH", bereich)
        upd.AddDataParameter("FromSystem", fromSystem)
        upd.PerformInsert()

    End Sub

    ''' <summary>
    ''' Returns the distinct cost ids in ascending order. A Nothing table or a table with no rows
    ''' yields an empty list rather than Nothing, because dte?.Rows.Count is then Nothing or 0 and
    ''' the If is skipped.
    ''' </summary>
    Public Shared Function GetKostenIDs(ds As TORTERIODataSource) As List(Of String)
        Dim result As List(Of String) = New List(Of String)
        Dim sqlQuery As String = "SELECT distinct ID FROM T_KOSTEN
order by ID"
        Dim dte As DataTable = ds.RunQuery(sqlQuery)
        If dte?.Rows.Count > 0 Then
            For Each row In dte.Rows
                result.Add(row("ID").ToString())
            Next
        End If

        Return result
    End Function

    <WebFunction(ProvidedName, requestType:=WebFunction.RequestTypes.GET)>
    Public Shared Function GetAlleKostenstellen(ds As TORTERIODataSource, ShowISHNR As Boolean) As DataTable
        ' Web callers always get every record regardless of validity, because this overload passes
        ' ShowOnlyAktive = False.
        Return GetAlleKostenstellen(ds, ShowISHNR, False)
    End Function
    Public Shared Function GetAlleKostenstellen(ByVal ds As TORTERIODataSource, ShowISHNR As Boolean, ShowOnlyAktive As Boolean) As DataTable
        Try
            ' bezLang joins id and name for display. For example, id 4711 and name Büro give "4711
            ' - Büro". KostenID duplicates id under a second column name.
            Dim sqlQuery As String = "select *,id + ' - ' + name as bezLang,id as KostenID  from t_kosten" & vbNewLine
            ' The always-true condition lets each optional filter below start with "and" without
            ' tracking whether it is the first one.
            sqlQuery += "where 1=1" & vbNewLine

            If ShowISHNR = False Then
                'Kostenstelle "Alle" nicht auswählen
                sqlQuery += "and id not in ('$ISHNR$')" & vbNewLine
            End If

            If ShowOnlyAktive Then
                ' Both comparisons are strict, so a record whose GÜLTIGAB or GÜLTIGBIS equals the
                ' current server time exactly is treated as inactive.
                sqlQuery += "and GÜLTIGAB < GETDATE() and GÜLTIGBIS > GETDATE()" & vbNewLine
            End If

            sqlQuery += " order by id"

            Dim dte As DataTable = ds.RunQuery(sqlQuery)
            Return dte
        Catch ex As Exception
            ' On any failure the error is logged and Nothing is returned, so callers must check
            ' for Nothing before reading rows.
            LogHandler.ShowError(GetType(FMKostenLayer), "Fehler beim Auslesen der Kostenstellen " & vbNewLine & ex.Message, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the synchronous query on a thread-pool thread. The same ds and secProvider instances
    ''' are used from that thread.
    ''' </summary>
    Public Shared Function SelectKostenstellenListAsync(ds As TORTERIODataSource, secProvider As ISecurityProvider, ogroup As String, inlcudeISHNR As Boolean, orderBySql As String) As Task(Of DataTable)
        Return Task.Run(Function() SelectKostenstellenList(ds, secProvider, ogroup, inlcudeISHNR, orderBySql))
    End Function

    Public Shared Function SelectKostenstellenList(ByVal ds As TORTERIODataSource, secProvider As ISecurityProvider, ogroup As String, inlcudeISHNR As Boolean, orderBySql As String) As DataTable

        ' The inherited policy for ProvidedName decides two things below: whether links are
        ' filtered per project (level 500 or more) and whether the cost list is restricted at all
        ' (level above 100).
        Dim pol As ISecurityPolicy = secProvider.GetInheritedSecPolicy(ProvidedName)
        Dim policy As ISecurityPolicy
        Dim dtgesperrt As New DataTable
        Dim sqlGesperrt As String = "select * from T_KOSTEN_LIEGENSCHAFT"
        ' Loads every cost-to-Liegenschaft link. When links exist, they replace the organisation
        ' filter as the source of which cost ids a restricted user may see.
        Dim dt_gesperrt As DataTable = ds.RunQuery(sqlGesperrt)
        Dim isExisting As Boolean = False
        Dim gesperrteIds As String = ""

        Dim gesperrteKoststId As List(Of String) = New List(Of String)
        If dt_gesperrt.Rows.Count > 0 Then
            isExisting = True
            Dim newRows As ArrayList = New ArrayList()
            ' At level 500 or more, each link is checked against the project-dependent policy
            ' keyed by the first six characters of its rkvid. Links the user cannot read are
            ' collected first and removed after the loop, because removing rows while a For Each
            ' enumerates the same collection would throw.
            If pol.GroupLevel >= 500 Then
                For Each row As DataRow In dt_gesperrt.Rows
                    policy = secProvider.GetInheritedSecPolicyProjectDependend(ProvidedName, If(row("rkvid").ToString().Substring(0, 6), ""))
                    If Not policy.AllowRead Then
                        newRows.Add(row)
                    End If
                Next

                For Each row As DataRow In newRows
                    dt_gesperrt.Rows.Remove(row)
                Next
            End If

            ' Builds a deduplicated, quoted IN list with apostrophes doubled. For example,
            ' kostenid values A, A and B'X give "'A','B''X'" after the trailing comma is trimmed.
            For Each row As DataRow In dt_gesperrt.Rows
                If Not gesperrteKoststId.Contains(row("kostenid")) Then
                    gesperrteIds &= "'" & row("kostenid").ToString().Replace("'", "''") & "',"
                    gesperrteKoststId.Add(row("kostenid"))
                End If
            Next

            gesperrteIds = gesperrteIds.TrimEnd(",")
        End If


        Dim sqlQuery$ = "SELECT ID,NAME,BESCHREIBUNG,GÜLTIGAB,GÜLTIGBIS,bereich FROM T_KOSTEN WHERE " & vbNewLine
        ' Users at level 100 or below skip this block and see all cost ids, subject only to the
        ' resolved and expiry filters below.
        If pol.GroupLevel > 100 Then 'Mandant
            If (dt_gesperrt.Rows.Count > 0) Or (isExisting = True) Then
                ' Links existed but every one was filtered out for this user. A single literal
                ' keeps the IN clause valid while matching none of the linked ids.
                If dt_gesperrt.Rows.Count = 0 And isExisting = True Then
                    sqlQuery &= "id in ('') and" & vbNewLine
                Else
                    sqlQuery &= "id in (" + gesperrteIds + ") and" & vbNewLine
                End If

            Else
                ' Used only when no links exist at all: the user sees their ogroup's entries plus
                ' UGROUP ALLGEMEIN, and optionally the id given in the literal.
                sqlQuery &= $"(OGROUP=@ogroup OR UGROUP='ALLGEMEIN' {If(inlcudeISHNR, "OR id ='$ISHNR'", "")}) AND " & vbNewLine
            End If
        End If
        ' These two filters apply to every user. Ids listed in T_KOSTEN_AUFGELÖST and records
        ' whose GÜLTIGBIS has passed never appear.
        sqlQuery &= "ID NOT IN ( SELECT ID FROM T_KOSTEN_AUFGELÖST )" & vbNewLine
        sqlQuery &= "and GÜLTIGBIS > getdate()" & vbNewLine
        ' orderBySql is inserted verbatim, so it must be a valid ORDER BY column list. An empty
        ' string falls back to NAME.
        sqlQuery &= "ORDER BY " & If(orderBySql = String.Empty, "NAME", orderBySql)
        ' The @ogroup parameter is always supplied, even when the clause using it was not added. A
        ' Nothing ogroup is sent as an empty string.
        Return ds.RunQuery(sqlQuery, ds.GetNewParameter("@ogroup", If(ogroup, "")))

    End Function

    <WebFunction(ProvidedName, requestType:=WebFunction.RequestTypes.GET)>
    Public Shared Function SelectKostenstelleByID(ds As TORTERIODataSource, id As String) As DataRow
        ' The summary expression comes from configuration and is spliced into the SELECT as raw
        ' SQL. With the default, NAME Büro and ID 4711 give "Büro (4711) ".
        Dim nameExp As String = PropertyService.Get("RKVView.Kostmanagement.NameExpression", "NAME + ' (' + ID + ') '")
        Dim dt As DataTable = ds.RunQuery($"select *, {nameExp} as summary from T_KOSTEN where ID=@id", ds.GetNewParameter("@id", id))
        ' Returns the first match, or Nothing when the id is unknown or the query returned no
        ' table.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Expects columns rkv_id and bereich. Rewrites bereich in place so that every row of one
    ''' rkv_id shows all its distinct non-empty bereiche joined by " / ", and returns the same table
    ''' instance.
    ''' </summary>
    Public Shared Function BereicheZusammenfassen(dt As DataTable) As DataTable
        Dim dict As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim tempList As List(Of String) = New List(Of String)

        For Each row As DataRow In dt.Rows
            If row("bereich").ToString() <> String.Empty Then
                ' rkv_id and bereich are packed into one string with the "zzzz" separator so a
                ' single list can deduplicate the pair. The next loop splits them apart again.
                If Not tempList.Contains(row("rkv_id") & "zzzz" & row("bereich")) Then
                    tempList.Add(row("rkv_id") & "zzzz" & row("bereich"))
                End If
            End If
        Next

        For Each str As String In tempList
            Dim splitted As String() = str.Split(New String() {"zzzz"}, StringSplitOptions.None)
            ' Appends in first-seen order. For example, rows (R1,A), (R1,B), (R1,A) and (R2,empty)
            ' give R1 the value "A / B", while R2 never enters the dictionary and keeps its empty
            ' value.
            If dict.ContainsKey(splitted(0)) Then
                Dim old As String = dict(splitted(0))
                dict.Remove(splitted(0))
                dict.Add(splitted(0), old + " / " + splitted(1).ToString)
            Else
                dict.Add(splitted(0), splitted(1).ToString)
            End If

        Next

        ' Every row of a matching rkv_id is overwritten, including rows that originally had an
        ' empty bereich.
        For Each row As DataRow In dt.Rows
            If dict.ContainsKey(row("rkv_id")) Then
                row("bereich") = dict(row("rkv_id"))
            End If
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Ends validity instead of deleting. GÜLTIGBIS becomes the application's current time, so the
    ''' active filters, which compare GÜLTIGBIS &gt; GETDATE(), drop the record from then on.
    ''' </summary>
    Public Shared Sub SetKostenstelleInactive(ds As TORTERIODataSource, kostenid As String)
        Dim upd As InsertUpateManager = New InsertUpateManager(ds, "T_KOSTEN")
        upd.AddDataParameter("GÜLTIGBIS", Now)

        upd.AddWhereParameter("id", kostenid)
        upd.PerformUpdate()

    End Sub

    ''' <summary>
    ''' Removes every cost assignment of one rkv id within one version, whichever cost ids they
    ''' name.
    ''' </summary>
    Public Shared Sub DeleteKostenstellenZuweisung(ds As TORTERIODataSource, rkvid As String, versionId As Integer)
        Dim sql As String = "DELETE FROM T_FM_BELEGKOSTEN WHERE RKV_ID = @rkvid AND VERS_ID=@versid"
        ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@rkvid", rkvid), ds.GetNewParameter("@versid", versionId))
    End Sub

    <WebFunction(ProvidedName, requestType:=WebFunction.RequestTypes.GET, securityFuncName:="IsAllowedKostenstellenEdit")>
    Public Shared Function DeleteEinzelneKostenstelleZuweisung(ds As TORTERIODataSource, kostenId As String, <SecurableVersionID> versid As Integer, <SecurableRkvID> rkvids As List(Of String), security As SecurityProviderBase) As Boolean
        ' The rkvids list is comma-joined here and split back into rows by dbo.spSplitString in
        ' SQL, so the separator on both sides must stay the same.
        Dim sql As String = "DELETE FROM T_FM_BELEGKOSTEN WHERE kosten_id = @kostenid AND vers_id = @versid AND rkv_id in (select * from dbo.spSplitString(@rkvids, ','))"
        Return ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@kostenid", kostenId), ds.GetNewParameter("@versid", versid), ds.GetNewParameter("@rkvids", String.Join(",", rkvids)))
    End Function

    ''' <summary>
    ''' Splits the comma-separated ids and maps each one to the gewerk_id of the first row
    ''' FMCommon.GetItemsAreaByRKVID returns for it. Ids with no rows are left out. A repeated id
    ''' makes Dictionary.Add throw, because the key already exists.
    ''' </summary>
    Public Shared Function GetGewerkeDictionary(ds As TORTERIODataSource, all_rkvid As String) As Dictionary(Of String, Integer)
        Dim result As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)()
        Dim allRkvId As String() = all_rkvid.Split(","c)
        For Each rkvid As String In allRkvId
            Dim dt_gewerk = FMCommon.GetItemsAreaByRKVID(ds, rkvid)
            If dt_gewerk.Rows.Count > 0 Then
                result.Add(rkvid, dt_gewerk.Rows(0)("gewerk_id"))
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Adapter so the dictionary-shaped raumInfo used by KostenstelleZuweisenWeb can be checked by
    ''' the list-based edit rule on its keys.
    ''' </summary>
    Public Shared Function IsAllowedKostenstellenEditDict(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableVersionID> versId As Integer, <SecurableRkvID> raumInfo As Dictionary(Of String, Integer)) As Boolean
        Return IsAllowedKostenstellenEdit(ds, security, versId, raumInfo.Keys.ToList())
    End Function

    ''' <summary>
    ''' Assigns kostenid to every given rkv id, then makes all rooms carry the same set of cost ids
    ''' as the first room. Returns True only if at least one new assignment of kostenid was
    ''' inserted. The first entry is removed from the caller's raumInfo dictionary.
    ''' </summary>
    <WebFunction(ProvidedName, requestType:=WebFunction.RequestTypes.UPDATE, securityFuncName:="IsAllowedKostenstellenEditDict")>
    Public Shared Function KostenstelleZuweisenWeb(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableVersionID> versid As Integer, <SecurableRkvID> raumInfo As Dictionary(Of String, Integer), kostenid As String, prozent As Double) As Boolean
        ' Finds which of the given rkv ids already carry kostenid in this version. The ids are
        ' joined with ';' here, matching the separator passed to spSplitString.
        Dim sql As String = "select RKV_ID, kosten_id from T_FM_BELEGKOSTEN where VERS_ID = @versID and RKV_ID in (select PNR from dbo.spSplitString(@rkvId,';')) and KOSTEN_ID = @kostId"
        Dim dt = ds.RunQuery(sql, ds.GetNewParameter("@versID", versid), ds.GetNewParameter("@rkvId", String.Join(";", raumInfo.Keys)), ds.GetNewParameter("@kostId", kostenid))
        Dim inserted As Integer = 0
        Dim rkvToKost As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))
        For Each row As DataRow In dt.Rows
            Dim r = row("RKV_ID")
            Dim k = row("kosten_id")
            If Not rkvToKost.ContainsKey(r) Then
                rkvToKost.Add(r, New List(Of String))
            End If
            rkvToKost(r).Add(k)
        Next

        For Each raum In raumInfo
            Dim rkvId = raum.Key
            Dim gewerkId = raum.Value
            ' Inserts kostenid only where it is missing. Rooms that already have it keep their
            ' existing prozent, and only new inserts count towards the return value.
            If Not (rkvToKost.ContainsKey(rkvId) AndAlso rkvToKost(rkvId).Contains(kostenid)) Then
                InsertKostenstellenZuweisung(ds, versid, rkvId, gewerkId, kostenid, prozent, security.CurrentUser.ID, Now)
                inserted += 1
            End If
        Next

        ' The first key in the dictionary's enumeration order serves as the template. It is read
        ' after the inserts above, so its list already includes kostenid.
        Dim firstRkvId As String = raumInfo.Keys(0)
        Dim dt_firstRKvId As DataTable = ds.RunQuery("Select * from T_FM_BELEGKOSTEN WHERE rkv_id = @rkvid And vers_id = @versid", ds.GetNewParameter("@rkvid", firstRkvId), ds.GetNewParameter("@versid", versid))
        Dim firstRKvIdList As List(Of String) = New List(Of String)
        For Each row In dt_firstRKvId.Rows
            firstRKvIdList.Add(row("kosten_id"))
        Next

        ' Deletes from every given room any assignment whose cost id is not in the template's
        ' list. For example, with template R1 holding K1 and K, room R2's K2 is removed.
        ds.ExcecuteNonQuery("DELETE FROM T_FM_BELEGKOSTEN WHERE vers_id = @versid AND rkv_id in (select * from dbo.spSplitString(@rkvids, ',')) AND kosten_id not in (select * from dbo.spSplitString(@kostenids, ','))", ds.GetNewParameter("@versid", versid), ds.GetNewParameter("@rkvids", String.Join(",", raumInfo.Keys)), ds.GetNewParameter("@kostenids", String.Join(",", firstRKvIdList)))
        Dim temp As List(Of String) = New List(Of String)(raumInfo.Keys)
        temp.Remove(firstRkvId)
        ' The template is removed so the loop below only fills the other rooms. The caller's
        ' dictionary loses this entry too.
        raumInfo.Remove(firstRkvId)
        For Each item In raumInfo
            Dim rkv_id As String = item.Key
            Dim gewerk_id As Integer = item.Value
            Dim dt_akt As DataTable = ds.RunQuery("Select * from T_FM_BELEGKOSTEN WHERE rkv_id = @rkvid AND vers_id = @versid", ds.GetNewParameter("@rkvid", rkv_id), ds.GetNewParameter("@versid", versid))
            ' Copies each template cost id a room lacks, using the template's prozent. Rooms that
            ' already hold that cost id keep their own prozent, so percentages are not aligned
            ' with the template.
            For Each belegid In firstRKvIdList
                Dim insertRow As DataRow = dt_firstRKvId.Select("kosten_id =" + belegid)(0)
                Dim belegProzent As Object = insertRow("prozent")

                If Not dt_akt.Select("kosten_id =" + belegid).Length > 0 Then
                    ds.ExcecuteNonQuery("INSERT INTO T_FM_BELEGKOSTEN(VERS_ID, RKV_ID, GEWERK_ID, KOSTEN_ID, PROZENT, CRUID, CRDAT, CHUID, CHDAT)
                                             VALUES(@versid, @rkvid, @gewerkid, @kostenid, @prozent, @uid, GETDATE(), @uid, GETDATE())", ds.GetNewParameter("@versid", versid), ds.GetNewParameter("@rkvid", rkv_id), ds.GetNewParameter("@gewerkid", gewerk_id), ds.GetNewParameter("@kostenid", belegid), ds.GetNewParameter("@prozent", belegProzent), ds.GetNewParameter("@uid", security.CurrentUser.ID))
                End If

            Next

        Next
        If inserted >= 1 Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Writes one assignment row. The creation and change stamps both get the same user id and
    ''' date.
    ''' </summary>
    Public Shared Sub InsertKostenstellenZuweisung(ds As TORTERIODataSource, versid As Integer, rkvid As String, gewerkid As Integer, kostenid As String, prozent As Double, uid As Integer, dat As Date)
        Dim upd As InsertUpateManager = New InsertUpateManager(ds, "T_FM_BELEGKOSTEN")

        upd.AddDataParameter("VERS_ID", versid)
        upd.AddDataParameter("RKV_ID", rkvid)
        upd.AddDataParameter("GEWERK_ID", gewerkid)
        upd.AddDataParameter("KOSTEN_ID", kostenid)
        upd.AddDataParameter("PROZENT", prozent)
        upd.AddDataParameter("CRUID", uid)
        upd.AddDataParameter("CRDAT", dat)
        upd.AddDataParameter("CHUID", uid)
        upd.AddDataParameter("CHDAT", dat)

        upd.PerformInsert()
    End Sub

    <WebFunction(ProvidedName, requestType:=WebFunction.RequestTypes.GET)>
    Public Shared Function SelectTopKostenstellen(ByVal ds As TORTERIODataSource) As DataTable

        ' Ranks cost ids by the number of assignment rows across all versions and returns the ten
        ' most used. The inner join drops assignments whose cost id has no T_KOSTEN row.
        Dim sql As String = "SELECT top 10 bel.KOSTEN_ID,kos.NAME,kos.BESCHREIBUNG, count(*) as Anzahl" & vbNewLine
        sql += "FROM T_FM_BELEGKOSTEN as bel" & vbNewLine
        sql += "inner join T_KOSTEN as kos on bel.KOSTEN_ID = kos.ID" & vbNewLine
        sql += "group by bel.KOSTEN_ID,kos.NAME,kos.BESCHREIBUNG" & vbNewLine
        sql += "order by Anzahl desc"

        Dim dt As DataTable = ds.RunQuery(sql)

        Return dt

    End Function

    <WebFunction(ProvidedName, requestType:=WebFunction.RequestTypes.GET)>
    Public Shared Function LoadZugewieseneKostenstellen(ds As TORTERIODataSource, rkvids As List(Of String), versionid As Integer) As DataTable

        ' Returns assignments of the given rooms in one version, enriched with cost and version
        ' data. The inner joins drop assignments whose cost or version row is missing.
        Dim sql As String = "SELECT T_FM_BELEGKOSTEN.KOSTEN_ID,T_FM_BELEGKOSTEN.PROZENT,T_FM_BELEGKOSTEN.CHDAT,T_KOSTEN.[NAME],T_KOSTEN.BESCHREIBUNG, " + vbNewLine
        sql += "T_FM_BELEGKOSTEN.RKV_ID,T_FM_VERSION.ID AS VERS_ID,T_FM_VERSION.VERSION,T_FM_VERSION.NAME AS VERS_NAME, T_FM_BELEGKOSTEN.CRDAT, T_FM_BELEGKOSTEN.CRUID," + vbNewLine
        ' Area comes from QRR_RAUM when the id is a room, otherwise from QRR_PARKPLATZ. It is NULL
        ' when the id is in neither table.
        sql += "isnull(QRR_RAUM.FLAECHE,qrr_parkplatz.flaeche) as flaeche,T_KOSTEN.bereich,UGROUP, OGROUP, T_FM_BELEGKOSTEN.ID as BELEG_ID FROM T_FM_BELEGKOSTEN " + vbNewLine
        sql += "INNER JOIN T_KOSTEN ON T_KOSTEN.ID=T_FM_BELEGKOSTEN.KOSTEN_ID INNER JOIN T_FM_VERSION ON T_FM_BELEGKOSTEN.VERS_ID=T_FM_VERSION.ID " + vbNewLine
        sql += "LEFT JOIN QRR_RAUM ON T_FM_BELEGKOSTEN.RKV_ID=QRR_RAUM.RKV_ID" + vbNewLine
        sql += "left join QRR_PARKPLATZ on T_FM_BELEGKOSTEN.RKV_ID = QRR_PARKPLATZ.RKV_ID" + vbNewLine
        sql += "WHERE T_FM_BELEGKOSTEN.RKV_ID in (select PNR from dbo.spSplitString(@rkvids,',')) AND T_FM_BELEGKOSTEN.VERS_ID=@versid" + vbNewLine
        ' Ordering uses qrr_raum.RKV_ID, which is NULL for parking spaces, so in SQL Server those
        ' rows sort before the rooms.
        sql += "order by qrr_raum.RKV_ID,BEREICH"

        Return ds.RunQuery(sql, ds.GetNewParameter("@rkvids", String.Join(",", rkvids)), ds.GetNewParameter("@versid", versionid))

    End Function

    Public Shared Function IsAllowedKostenstellenEdit(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableVersionID> versId As Integer, <SecurableRkvID> rkvIds As List(Of String)) As Boolean
        ' The policy provider is chosen by version type: Bestand versions check ProvNameBestand,
        ' all others ProvNamePlanung.
        Dim provider = If(FMVersionLayer.IsVersionBestand(versId, ds), ProvNameBestand, ProvNamePlanung)
        For Each rkvid In rkvIds
            ' Policies are looked up per project using the first 14 characters of each rkv id. The
            ' first id without write access denies the whole request, and an empty list is
            ' allowed.
            Dim pol As ISecurityPolicy = security.GetInheritedSecPolicyProjectDependend(provider, rkvid.Substring(0, 14))
            If pol.AllowWrite Or pol.GroupLevel <= 100 Then '100 because the Admingroup has a persolevel<100
            Else
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Replaces the cost split of the given rooms in one version with exactly the entries in
    ''' changeDict. Deletion and the lookup of existing rows use rkvIds, while inserts and updates
    ''' iterate raumInfos, so both should name the same rooms.
    ''' </summary>
    <WebFunction(ProvidedName, requestType:=WebFunction.RequestTypes.UPDATE, securityFuncName:="IsAllowedKostenstellenEdit")>
    Public Shared Function UpdateProzent(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableVersionID> versId As Integer, <SecurableRkvID> rkvIds As List(Of String), raumInfos As Dictionary(Of String, Integer), changeDict As List(Of Kst_KostenstellenZuweisung)) As Boolean

        Dim allKstGeklickt As List(Of String) = New List(Of String)()
        Dim prozent_aktuell As Double = 0
        ' An empty change list clears all assignments of these rooms in this version and counts as
        ' success.
        If changeDict.Count = 0 Then
            ds.ExcecuteNonQuery("DELETE FROM T_FM_BELEGKOSTEN WHERE vers_id = @versid AND rkv_id in (select * from dbo.spSplitString(@rkvids, ','))", ds.GetNewParameter("@versid", versId), ds.GetNewParameter("@rkvids", String.Join(",", rkvIds)))
            Return True
        End If

        For Each item As Kst_KostenstellenZuweisung In changeDict
            prozent_aktuell += item.prozent
            allKstGeklickt.Add(item.kosten_id)
        Next

        ' The sum is compared exactly as a Double, so the parts must add up to precisely 100 in
        ' floating point. Otherwise nothing is changed and False is returned. For example, 60 + 40
        ' passes and 60 + 30 fails.
        If prozent_aktuell <> 100 Then
            Return False
        End If

        ' Removes assignments whose cost id was not submitted before the remaining ones are
        ' updated or inserted.
        ds.ExcecuteNonQuery("DELETE FROM T_FM_BELEGKOSTEN WHERE vers_id = @versid AND rkv_id in (select * from dbo.spSplitString(@rkvids, ',')) AND kosten_id not in (select * from dbo.spSplitString(@kostenids, ','))", ds.GetNewParameter("@versid", versId), ds.GetNewParameter("@rkvids", String.Join(",", rkvIds)), ds.GetNewParameter("@kostenids", String.Join(",", allKstGeklickt)))
        Dim sql_str As String = "SELECT * FROM T_FM_BELEGKOSTEN WHERE vers_id = @versid and rkv_id in (select * from dbo.spSplitString(@rkvids, ','))"
        ' Snapshot of the rows left after the delete. It decides per room and cost id whether to
        ' update or insert, and rows inserted inside the loop are not added to it.
        Dim dt_akt As DataTable = ds.RunQuery(sql_str, ds.GetNewParameter("@versid", versId), ds.GetNewParameter("@rkvids", String.Join(",", rkvIds)))


        For Each row As Kst_KostenstellenZuweisung In changeDict
            For Each raumid As KeyValuePair(Of String, Integer) In raumInfos
                Dim insert As Boolean = True
                Dim rkvid As String = raumid.Key
                Dim gewerkid As Integer = raumid.Value
                If Not (dt_akt Is Nothing OrElse dt_akt.Rows.Count = 0) Then 'Musste insert sein
                    ' For example, changes K1 at 60 and K2 at 40 for room R1 that already has K1:
                    ' the K1 pair updates prozent to 60 with change stamps, and K2 is inserted at
                    ' 40 with creation stamps.
                    Dim rows As DataRow() = dt_akt.Select(String.Format("rkv_id = '{0}' and kosten_id = '{1}'", rkvid, row.kosten_id))

                    If rows IsNot Nothing AndAlso rows.Count > 0 Then
                        insert = False
                    End If
                End If

                Dim upd As InsertUpateManager = New InsertUpateManager(ds, "T_FM_BELEGKOSTEN")

                upd.AddDataParameter("prozent", row.prozent)

                If insert Then
                    upd.AddDataParameter("vers_id", versId)
                    upd.AddDataParameter("rkv_id", rkvid)
                    upd.AddDataParameter("kosten_id", row.kosten_id)
                    upd.AddDataParameter("gewerk_id", gewerkid)
                    upd.AddCRParameters(security.CurrentUser.ID)
                    upd.PerformInsert()

                Else
                    upd.AddCHParameters(security.CurrentUser.ID)
                    upd.AddWhereParameter("vers_id", versId)
                    upd.AddWhereParameter("rkv_id", rkvid)
                    upd.AddWhereParameter("kosten_id", row.kosten_id)
                    upd.PerformUpdate()
                End If
            Next

        Next

        Return True
    End Function

    <WebFunction(ProvidedName, requestType:=WebFunction.RequestTypes.UPDATE)>
    Public Shared Function ClearZugewieseneKostenstellen(ds As TORTERIODataSource, rkvIDs As List(Of String), versid As Integer) As Boolean

        ' Removes all assignments of the given rooms in the version. True is returned regardless
        ' of how many rows were deleted.
        Dim sql As String = "DELETE FROM T_FM_BELEGKOSTEN WHERE VERS_ID = @versid AND RKV_ID in (select PNR from dbo.spSplitString(@rkvids, ','))"

        ds.RunQuery(sql, ds.GetNewParameter("@versid", versid), ds.GetNewParameter("@rkvids", String.Join(",", rkvIDs)))

        Return True

    End Function

    <WebFunction(ProvidedName, requestType:=WebFunction.RequestTypes.GET)>
    Public Shared Function GetRaumInfo(ByVal ds As TORTERIODataSource, rkvIds As List(Of String)) As List(Of Kst_RaumInfo)
        ' Only ids present in QRR_RAUM produce an entry. Other ids are silently skipped.
        Dim sqlQuery As String = "Select RKV_ID, NUTZUNG, TUERSNR FROM QRR_RAUM WHERE RKV_ID in (select PNR from dbo.spSplitString(@rkvids, ','))"
        Dim dt As DataTable = ds.RunQuery(sqlQuery, ds.GetNewParameter("@rkvids", String.Join(",", rkvIds)))
        Dim result As List(Of Kst_RaumInfo) = New List(Of Kst_RaumInfo)()
        For Each row In dt.Rows
            result.Add(New Kst_RaumInfo(row))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Read access to planning costs is granted by the policy's AllowRead or by a GroupLevel of 100
    ''' or less.
    ''' </summary>
    Public Shared Function IsAllowedReadKostPlanung(security As SecurityProviderBase) As Boolean
        Dim pol As ISecurityPolicy = security.GetInheritedSecPolicy(ProvNamePlanung)
        Return pol.AllowRead Or pol.GroupLevel <= 100 'Admin -> 100
    End Function

    ''' <summary>
    ''' Same rule as the read check, using AllowWrite instead.
    ''' </summary>
    Public Shared Function IsAllowedWriteKostPlanung(security As SecurityProviderBase) As Boolean
        Dim pol As ISecurityPolicy = security.GetInheritedSecPolicy(ProvNamePlanung)
        Return pol.AllowWrite Or pol.GroupLevel <= 100
    End Function

    ''' <summary>
    ''' The admin check relies on GroupLevel alone. The policy's read and write flags are not
    ''' consulted.
    ''' </summary>
    Public Shared Function IsAdmin(security As SecurityProviderBase) As Boolean
        Dim pol As ISecurityPolicy = security.GetInheritedSecPolicy(ProvidedName)
        Return pol.GroupLevel <= 100 'Admin -> 100
    End Function

    <WebFunction(ProvidedName, requestType:=WebFunction.RequestTypes.GET, securityFuncName:="IsAdmin")>
    Public Shared Function GetAlleKostenStellenWeb(ds As TORTERIODataSource, security As SecurityProviderBase, displayExpired As Boolean) As List(Of Kst_Kostenstelle)
        ' Scopes the list to the user's organisation. Entries with an empty OGROUP are visible to
        ' every organisation.
        Dim org As String = security.CurrentUser.Organisation
        Dim sql As String = "select kost.id, kost.ugroup, kost.OGROUP, kost.name, kost.VERWANTWORTLICHE, kost.BESCHREIBUNG, kost.GÜLTIGAB as gueltigab, kost.GÜLTIGBIS as gueltigbis, kost.BEREICH, ISNULL(zugewiesene_Liegenschaften, '') as liegenschaft, liegnames.LIEGIDS
	         from T_KOSTEN as kost 
             left join (
	         SELECT kost.kostenID, STRING_AGG(Wirtschaftskoerper, ',') AS zugewiesene_Liegenschaften, STRING_AGG(LIEGID, ',') As LIEGIDS
	         FROM T_KOSTEN_LIEGENSCHAFT as kost
	         inner join T_LIEGENSCHAFT as lieg on kost.RKVID = lieg.LIEGID
	         group by kost.KostenID
             ) as liegnames on liegnames.KostenID = kost.id
             WHERE (OGROUP = @org OR OGROUP = '') 
            "

        If (displayExpired = False) Then
            ' Appended directly after the WHERE clause, whose trailing whitespace keeps the two
            ' parts separated.
            sql += "And GÜLTIGBIS > GETDATE()"
        End If

        Dim dt As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@org", org))

        Dim result As List(Of Kst_Kostenstelle) = New List(Of Kst_Kostenstelle)()
        For Each row In dt.Rows
            result.Add(New Kst_Kostenstelle(row))
        Next

        Return result
    End Function

    <WebFunction(ProvidedName, requestType:=WebFunction.RequestTypes.GET)>
    Public Shared Function LoadZugewieseneKostenstellenWeb(ds As TORTERIODataSource, rkvIds As List(Of String), versId As Integer) As List(Of Kst_KostenstellenZuweisung)
        ' The inner join with QRR_RAUM means only assignments of rooms are returned. Ids found
        ' only elsewhere, such as parking spaces, produce nothing here.
        Dim sql As String = "
            Select beleg.ID, beleg.RKV_ID, kosten.NAME , GEWERK_ID, KOSTEN_ID, PROZENT,OGROUP, CHDAT, CRDAT, TUERSNR
            FROM T_FM_BELEGKOSTEN as beleg INNER JOIN QRR_RAUM as raum
            ON beleg.RKV_ID = raum.RKV_ID
            INNER JOIN  T_KOSTEN as kosten
            ON beleg.kosten_id = kosten.id
            WHERE VERS_ID = @versId AND beleg.RKV_ID in (SELECT * FROM dbo.spSplitString(@rkvids, ','))
            ORDER BY RKV_ID, KOSTEN_ID
            "
        Dim dt_result As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@versId", versId), ds.GetNewParameter("@rkvids", String.Join(",", rkvIds)))
        Dim result As List(Of Kst_KostenstellenZuweisung) = New List(Of Kst_KostenstellenZuweisung)
        For Each row In dt_result.Rows
            result.Add(New Kst_KostenstellenZuweisung(row))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns the current user's organisation, the same value used as OGROUP when creating and
    ''' listing cost centres. ds is not used.
    ''' </summary>
    <WebFunction(ProvidedName, requestType:=WebFunction.RequestTypes.GET)>
    Public Shared Function GetKostGroup(ds As TORTERIODataSource, security As SecurityProviderBase) As String
        Return security.CurrentUser.Organisation
    End Function

    <WebFunction(ProvidedName, requestType:=WebFunction.RequestTypes.GET)>
    Public Shared Function GetUsername(ds As TORTERIODataSource, security As SecurityProviderBase) As String
        Return security.CurrentUser.Name
    End Function

    ''' <summary>
    ''' Does not remove the row. It sets GÜLTIGBIS to the database's current time, which hides the
    ''' record wherever expired entries are filtered out.
    ''' </summary>
    <WebFunction(ProvidedName, requestType:=WebFunction.RequestTypes.UPDATE, securityFuncName:="IsAdmin")>
    Public Shared Sub DeleteKostenstelle(ds As TORTERIODataSource, kostID As String, security As SecurityProviderBase)
        Dim sql As String = "UPDATE T_KOSTEN
                    SET GÜLTIGBIS = GETDATE()
                    WHERE ID = @kostid"

        ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@kostid", kostID))
    End Sub

    <WebFunction(ProvidedName, requestType:=WebFunction.RequestTypes.UPDATE, securityFuncName:="IsAdmin")>
    Public Shared Sub NewKostenstelle(ds As TORTERIODataSource, kostID As String, security As SecurityProviderBase)
        ' A new record is valid from now until 31 December of the year twenty years ahead. For
        ' example, created in year Y, it runs to the end of Y+20. All text fields start empty
        ' except OGROUP.
        Dim sql As String = "INSERT INTO T_KOSTEN(ID, GÜLTIGAB, GÜLTIGBIS, UGROUP, OGROUP, NAME, VERwANTWORTLICHE, BESCHREIBUNG, BEREICH)
                    VALUES(@kostid, GETDATE(), DATEFROMPARTS(YEAR(GETDATE()) + 20, 12, 31), '', @ogroup, '', '', '', '')"
        ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@kostid", kostID), ds.GetNewParameter("@ogroup", security.CurrentUser.Organisation))
    End Sub

    <WebFunction(ProvidedName, requestType:=WebFunction.RequestTypes.UPDATE, securityFuncName:="IsAdmin")>
    Public Shared Sub SaveKostenstellen(ds As TORTERIODataSource, changes As List(Of Kst_Kostenstelle))
        ' Overwrites every editable field, including OGROUP, for the record matching each entry's
        ' id. An entry whose id does not exist updates nothing.
        Dim sql As String = "UPDATE T_KOSTEN SET UGROUP = @ugroup, OGROUP = @ogroup, NAME = @name, VERWANTWORTLICHE = @verwantwortliche, BESCHREIBUNG = @beschreibung, GÜLTIGAB = @gültigab, GÜLTIGBIS = @gültigbis, BEREICH = @bereich WHERE ID = @id"
        ' Each entry runs as its own statement, so entries processed before a failing one stay
        ' saved.
        For Each ediKostenstelle As Kst_Kostenstelle In changes
            ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@ugroup", ediKostenstelle.ugroup), ds.GetNewParameter("@ogroup", ediKostenstelle.ogroup), ds.GetNewParameter("@name", ediKostenstelle.name), ds.GetNewParameter("@verwantwortliche", ediKostenstelle.verwantwortliche), ds.GetNewParameter("@beschreibung", ediKostenstelle.beschreibung), ds.GetNewParameter("@gültigab", ediKostenstelle.gueltigAb), ds.GetNewParameter("@gültigbis", ediKostenstelle.gueltigBis), ds.GetNewParameter("@bereich", ediKostenstelle.bereich), ds.GetNewParameter("@id", ediKostenstelle.id))
        Next
    End Sub

    <WebFunction(ProvidedName, requestType:=WebFunction.RequestTypes.UPDATE)>
    Public Shared Sub LiegenschaftZuweisen(ds As TORTERIODataSource, security As SecurityProviderBase, rkvIds As List(Of String), kostenId As String)
        ' Checks for an existing link before each insert, so repeated calls or repeated ids in
        ' rkvIds add each link only once.
        Dim sqlSelect As String = "Select * from T_KOSTEN_LIEGENSCHAFT where KostenId = @kostID AND rkvID = @rkvid"
        Dim sqlInsert As String = "Insert into T_KOSTEN_LIEGENSCHAFT(KostenID, RKVID, CRUID, CRDAT) values(@kostID, @rkvid, @cruid, @crdat)"
        For Each liegenschaft In rkvIds

            If ds.RunQuery(sqlSelect, ds.GetNewParameter("@kostID", kostenId), ds.GetNewParameter("@rkvid", liegenschaft)).Rows.Count > 0 Then
            Else
                ds.ExcecuteNonQuery(sqlInsert, ds.GetNewParameter("@kostID", kostenId), ds.GetNewParameter("@rkvid", liegenschaft), ds.GetNewParameter("@cruid", security.CurrentUser.ID), ds.GetNewParameter("@crdat", Now))
            End If
        Next
    End Sub

    <WebFunction(ProvidedName, requestType:=WebFunction.RequestTypes.GET)>
    Public Shared Function GetKostObjectByID(ds As TORTERIODataSource, kosten_id As String, security As SecurityProviderBase) As Kst_Kostenstelle
        ' Finds the record only if its OGROUP is the user's organisation or empty. No match leaves
        ' the table empty, and Rows(0) then throws.
        Dim dt As DataTable = ds.RunQuery("Select ID, UGroup, OGroup, Name from T_kosten where id = @kostID and Ogroup in (@ogroup, '')", ds.GetNewParameter("@ogroup", security.CurrentUser.Organisation), ds.GetNewParameter("@kostID", kosten_id))
        Dim r As DataRow = dt.Rows(0)
        Dim idd = r("ID")
        Dim ugroup = r("UGroup")
        Dim ogroup = r("Ogroup")
        Dim Name = r("Name")
        Return New Kst_Kostenstelle(idd, ugroup, ogroup, Name)
    End Function

    <WebDataType>
    Public Class Kst_KostenstellenZuweisung
        Public Property ID As Integer
        Public Property name As String
        Public Property kosten_id As String
        Public Property rkv_id As String
        Public Property prozent As Double
        Public Property valueState As String
        Public Property valueStateText As String
        Public Property Gewerk_ID As String
        Public Property OGROUP As String
        Public Property CHDAT As DateTime
        Public Property CRDAT As DateTime

        ''' <summary>
        ''' A Nothing row leaves every property at its default. Otherwise the row must have the
        ''' columns selected by LoadZugewieseneKostenstellenWeb, and valueState starts as "None"
        ''' with empty text.
        ''' </summary>
        Public Sub New(row As DataRow)
            If row IsNot Nothing Then
                Me.ID = row("ID").ToString()
                Me.name = row("name").ToString()
                Me.kosten_id = row("kosten_id").ToString
                Me.rkv_id = row("rkv_id").ToString
                Me.prozent = row("prozent")
                Me.valueState = "None"
                Me.valueStateText = ""
                Me.Gewerk_ID = row("GEWERK_ID")
                Me.OGROUP = row("OGROUP")
                Me.CHDAT = row("CHDAT")
                Me.CRDAT = row("CRDAT")
            End If
        End Sub
    End Class


    <WebDataType>
    Public Class Kst_Kostenstelle
        Public Property id As String
        Public Property name As String
        Public Property beschreibung As String
        Public Property bereich As String
        Public Property gueltigAb As Date
        Public Property gueltigBis As Date
        Public Property ogroup As String
        Public Property ugroup As String
        Public Property verwantwortliche As String
        Public Property liegenschaften As List(Of String)
        Public Property liegids As List(Of String)

        ''' <summary>
        ''' Expects the columns of GetAlleKostenStellenWeb. The date strings are converted back to
        ''' Date using the current culture.
        ''' </summary>
        Public Sub New(row As DataRow)
            Me.id = row("id").ToString()
            Me.name = row("name").ToString()
            Me.beschreibung = row("beschreibung").ToString()
            Me.gueltigAb = row("gueltigab").ToString()
            Me.gueltigBis = row("gueltigbis").ToString()
            Me.ogroup = row("ogroup").ToString()
            Me.ugroup = row("ugroup").ToString()
            Me.verwantwortliche = row("verwantwortliche").ToString()
            ' Split on an empty string returns one empty element, so a cost centre without links
            ' gets lists containing a single empty entry, not empty lists.
            Me.liegenschaften = New List(Of String)(Split(row("liegenschaft").ToString(), ","))
            Me.liegids = New List(Of String)(Split(row("LIEGIDS").ToString(), ","))
            Me.bereich = row("bereich").ToString()
        End Sub

        ''' <summary>
        ''' Fills only id, groups and name, matching the four columns GetKostObjectByID selects.
        ''' Other properties keep their defaults.
        ''' </summary>
        Public Sub New(ID As String, UGroup As String, OGroup As String, Name As String)
            Me.id = ID
            Me.ugroup = UGroup
            Me.ogroup = OGroup
            Me.name = Name
        End Sub

        Public Sub New()

        End Sub
    End Class

    <WebDataType>
    Public Class Kst_RaumInfo
        Public Property RKV_Id As String
        Public Property nutzung As String
        Public Property tuersnr As String

        Public Sub New(row As DataRow)
            Me.nutzung = row("nutzung").ToString()
            Me.tuersnr = row("tuersnr").ToString()
        End Sub
    End Class

    <WebDataType>
    Public Class Kst_Lieg
        Public Property LiegId As String
        Public Property Name As String
        Public Property selected As Boolean

        Public Sub New(row As DataRow)
            Me.LiegId = row("LIEGID").ToString()
            Me.Name = row("Wirtschaftskoerper").ToString
            Me.selected = False
        End Sub
    End Class
End Class
