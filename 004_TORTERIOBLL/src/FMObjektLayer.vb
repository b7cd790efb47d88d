' Reads property (Liegenschaft) and object data from T_LIEGENSCHAFT, T_OBJEKT, fmsProject and the
' responsibility tables, and returns it as strings or DataTables for lists, pickers and exports.
' Every method is Shared and takes a TORTERIODataSource, builds its SQL text and runs it through
' RunQuery or RunQueryTimeOut. Objects are keyed by an RKV id made of a 6-character LIEGID, a dash
' and a 3-character OBJID, and several methods slice that id by position. Caller values reach the
' SQL as parameters; the order-by text is checked against a column whitelist first, and
' comma-separated id lists become numbered parameters through BuildInList. Error handling differs
' per method: some return an empty value silently, some log through LogHandler.ShowError and
' return Nothing, and some let the exception propagate.
Imports System.Data.Common
Imports Secure.Interface
Imports TORTERIO.XMLStructure
Imports TORTERIO.DB

Public Class FMObjektLayer
    ''' <summary>
    ''' Module name passed to the security provider in SelectObjektList; a row survives when this
    ''' policy or the FMSBaum policy grants read.
    ''' </summary>
    Private Const ProvidedName As String = "Objektmanagement"
    ''' <summary>
    ''' Second module name checked in SelectObjektList, so read access through the FMS tree alone is
    ''' enough to keep an object visible.
    ''' </summary>
    Private Const ProvidedNameFMSTree As String = "FMSBaum"
    ''' <summary>
    ''' Compared with the caller's module name in GetAlleObjekteZuEinerLiegenschaftIncludeGesamt to
    ''' decide whether the GESAMT row may be left out.
    ''' </summary>
    Private Const ProvidedNamePRZ As String = "Personalbelegung"

    ''' <summary>
    ''' Returns the object's BEZ, optionally followed by a line break and "PLZ Ort, STRASSE HAUSNR"
    ''' (postcode and town from the Liegenschaft, street from the object). When T_OBJEKT has no
    ''' match, it falls back to the fmsproject name for the full key. An RKVID shorter than 10
    ''' characters makes Substring throw, and the Catch turns that into an empty string.
    ''' </summary>
    Public Shared Function GetObjektDaten(ds As TORTERIODataSource, RKVID As String, ByVal addAddress As Boolean) As String
        Try
            Dim erg As String = ""
            Dim strSql As String = "select obj.*,lieg.plz,lieg.ort from t_objekt obj inner join t_liegenschaft lieg on obj.liegid=lieg.liegid where obj.liegid =@liegId and obj.objid=@objId"
            ' For "123456-001" the slices are LIEGID "123456" (chars 0–5) and OBJID "001" (chars
            ' 7–9); the dash at index 6 is skipped.
            Dim resultTable As DataTable = ds.RunQuery(strSql, {ds.GetNewParameter("@liegId", RKVID.Substring(0, 6)), ds.GetNewParameter("@objId", RKVID.Substring(7, 3))})
            If resultTable.Rows.Count > 0 Then
                Dim row As DataRow = resultTable.Rows(0)
                ' Only the first row is used; erg starts empty, so the concatenation just yields
                ' the single description.
                erg = erg & row("bez").ToString() & If(addAddress, vbCrLf & row("PLZ").ToString() & " " & row("Ort").ToString() & ", " & row("STRASSE").ToString() & " " & row("HAUSNR").ToString(), "")
            Else
                'Wenn nicht in den Liegdaten enthalten, dann schaun, ob es sich um einen FMS-Geschossnamen handelt
                strSql = "select name from fmsproject where rkv_key =@rkvId"
                ' The fallback matches the whole RKVID against rkv_key with no ClassId filter, so
                ' any fmsproject entry with that key can supply the name.
                resultTable = ds.RunQuery(strSql, {ds.GetNewParameter("@rkvId", RKVID)})
                If resultTable IsNot Nothing AndAlso resultTable.Rows.Count > 0 Then
                    Dim row As DataRow = resultTable.Rows(0)
                    erg = row("name").ToString()
                End If
            End If

            Return erg
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Same key slicing as GetObjektDaten, but returns all T_OBJEKT columns. Any exception,
    ''' including a too-short RKVID, yields Nothing rather than an empty table.
    ''' </summary>
    Public Shared Function GetObjektDatenAlle(ds As TORTERIODataSource, RKVID As String) As DataTable
        Try
            Dim strSql As String = "select * from t_objekt where liegid =@liegId and objid=@objId"
            Dim resultTable As DataTable = ds.RunQuery(strSql, {ds.GetNewParameter("@liegId", RKVID.Substring(0, 6)), ds.GetNewParameter("@objId", RKVID.Substring(7, 3))})
            Return resultTable
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Overload that always excludes abandoned (aufgelassen) objects and Liegenschaften by passing
    ''' includeAufgelassen = False.
    ''' </summary>
    Public Shared Function SelectObjektList(ds As TORTERIODataSource, ByVal IncludeFromProjects As Boolean, LiegId As String, SecProvider As ISecurityProvider) As DataTable
        Return SelectObjektList(ds, IncludeFromProjects, False, LiegId, SecProvider)
    End Function

    ''' <summary>
    ''' Builds the object list from the union of T_OBJEKT keys and fmsProject ClassId 3 keys, so
    ''' objects that exist only in FMS are listed too. Rows without a T_LIEGENSCHAFT match get SRC
    ''' 'fms' and take their names from fmsProject. The result is then filtered in memory by read
    ''' permission and, unless IncludeFromProjects is set, by source.
    ''' </summary>
    Public Shared Function SelectObjektList(ds As TORTERIODataSource, ByVal IncludeFromProjects As Boolean, includeAufgelassen As Boolean, LiegId As String, SecProvider As ISecurityProvider) As DataTable
        Dim strSql As String = "select " & vbCrLf
        strSql &= "objgrp.RKV_ID,obj.OBJID,"
        ' When the Liegenschaft is missing, the name comes from the fmsProject ClassId 2 entry
        ' keyed by the first six characters.
        strSql &= "case when lieg.LIEGID is null then fmslieg.Name else lieg.Wirtschaftskoerper end as LIEG_NAME," & vbCrLf
        strSql &= "case when obj.LIEGID is null then fmsobj.Name + ' (' + left(fmsobj.rkv_key,6) +')'  else obj.BEZ + ' (' + obj.objid + ')' end "
        ' Appends the abandonment date in style 104 (dd.mm.yyyy), e.g. "Hauptgebäude (001)
        ' (aufgelassen: 31.12.2020)"; OBJ_NAME_CLEAN below carries the bare name without id or
        ' date.
        strSql &= " + case when not obj.AufgelassenDatum is null then ' (aufgelassen: ' + convert(nvarchar(200),obj.AufgelassenDatum,104) + ')' else '' end as OBJ_NAME," & vbCrLf
        strSql &= "case when obj.LIEGID is null then fmsobj.Name else obj.BEZ end as OBJ_NAME_CLEAN," & vbCrLf
        strSql &= "lieg.Objekttyp, obj.Strasse, obj.Hausnr, lieg.PLZ, lieg.Ort," & vbCrLf
        strSql &= "case when lieg.LIEGID is null then 'fms' else 'lieg' end as SRC, lieg.aufgelassen as LiegAufgelassen, obj.AufgelassenDatum as Obj_AufgelassenDatum" & vbCrLf
        strSql &= "from " & vbCrLf
        strSql &= "(" & vbCrLf
        strSql &= "	select rkv_id from" & vbCrLf
        strSql &= "	(	select LiegId + '-' + [objid] as rkv_id from T_OBJEKT " & vbCrLf
        strSql &= "		union " & vbCrLf
        strSql &= "		select rkv_key  as rkv_id from fmsProject where ClassId = 3" & vbCrLf
        strSql &= "	) as allieg " & vbCrLf
        ' The group by collapses keys that appear in both T_OBJEKT and fmsProject into one row,
        ' which the left joins then enrich from both sides.
        strSql &= "	group by rkv_id" & vbCrLf
        strSql &= ") objgrp" & vbCrLf
        strSql &= "left join T_OBJEKT as obj on objgrp.rkv_id = obj.LIEGID + '-' + obj.[OBJID]" & vbCrLf
        strSql &= "left join T_LIEGENSCHAFT as lieg on left(objgrp.rkv_id,6) = lieg.LIEGID" & vbCrLf
        strSql &= "left join fmsProject as fmslieg on left(objgrp.rkv_id,6) = fmslieg.RKV_KEY and fmslieg.ClassId=2" & vbCrLf
        strSql &= "left join fmsProject as fmsobj on objgrp.rkv_id = fmsobj.RKV_KEY and fmsobj.ClassId=3" & vbCrLf

        Dim rkvSql As String = ""
        Dim parameters As New List(Of DbParameter)
        ' In VB a Nothing string compares equal to String.Empty, so both Nothing and "" skip the
        ' Liegenschaft filter and list every object.
        If LiegId <> String.Empty Then
            rkvSql &= "WHERE left(objgrp.rkv_id,6)=@liegId" & vbCrLf
            parameters.Add(ds.GetNewParameter("@liegId", LiegId))
        End If

        If Not includeAufgelassen Then
            ' Chooses WHERE or AND depending on whether the Liegenschaft clause was already added,
            ' so the two optional filters combine in either order.
            If rkvSql = String.Empty Then rkvSql &= " where " Else rkvSql &= " AND "
            ' FMS-only rows have no lieg or obj match, so both columns are null there and those
            ' rows always pass this filter.
            rkvSql &= " (lieg.Aufgelassen is null AND obj.AufgelassenDatum is null)" & vbCrLf
        End If

        strSql &= rkvSql

        strSql &= "order by LIEG_NAME,OBJ_NAME"

        Dim dt As DataTable = ds.RunQuery(strSql, parameters.ToArray())

        'Security handling
        For Each row As DataRow In dt.Rows
            ' With no security provider, no permission filtering happens and only the source
            ' filter below applies.
            If SecProvider IsNot Nothing Then
                ' Policies are looked up per RKV id, so permissions can differ between objects of
                ' the same Liegenschaft.
                Dim objPolicy As ISecurityPolicy = SecProvider.GetInheritedSecPolicyProjectDependend(ProvidedName, row("RKV_ID").ToString)
                Dim fmsTreePolicy As ISecurityPolicy = SecProvider.GetInheritedSecPolicyProjectDependend(ProvidedNameFMSTree, row("RKV_ID").ToString)
                If Not objPolicy.AllowRead AndAlso Not fmsTreePolicy.AllowRead Then
                    row.Delete()
                End If
                objPolicy = Nothing
            End If

            ' SRC 'fms' marks rows with no T_LIEGENSCHAFT entry; they are dropped unless the
            ' caller asked for project-only objects.
            If Not IncludeFromProjects AndAlso row("SRC") = "fms" Then
                row.Delete()
            End If
        Next

        ' Commits the deletions so the returned table holds only the visible rows and reports no
        ' pending changes.
        dt.AcceptChanges()

        Return dt
    End Function

    ''' <summary>
    ''' Lists rkv_key and name of every fmsProject entry with ClassId 4, ordered by key; there is no
    ''' Try, so database errors reach the caller.
    ''' </summary>
    Public Shared Function SelectGeschossNameList(ByVal ds As TORTERIODataSource) As DataTable
        Dim strSql As String = "select rkv_key,name from fmsProject where ClassId = 4 order by rkv_key"
        Dim dt As DataTable = ds.RunQuery(strSql)
        Return dt
    End Function

    ''' <summary>
    ''' Looks up the person by PNR and returns the right-trimmed ident of the first match. A Nothing
    ''' pnr is sent as an empty string; no match or any exception yields String.Empty.
    ''' </summary>
    Public Shared Function GetCAFMObjektbetreuerByPNR(ds As TORTERIODataSource, pnr As String) As String
        Try
            Dim strSql As String = "select rtrim(ident) as ident from t_fms_person where pnr=@pnr "
            Dim resultTable As DataTable = ds.RunQuery(strSql, {ds.GetNewParameter("@pnr", If(pnr, String.Empty))})
            If resultTable.Rows.Count > 0 Then
                Return resultTable.Rows(0)("ident").ToString()
            End If
        Catch ex As Exception

        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' One row per Liegenschaft–object pair. A Liegenschaft without objects still yields a row
    ''' because of the left join, and its RKVID is just the LIEGID, since '-' + NULL is NULL and
    ''' isnull turns it into ''. NameGesamt looks like "Wk, Bez (123456-001)" and gets "
    ''' (AUFGELASSEN)" when either the Liegenschaft or the object is abandoned.
    ''' </summary>
    Public Shared Function GetAlleObjekteMitLiegenschaften(ds As TORTERIODataSource, aufgelasseneAnzeigen As Boolean, sortBy As String) As DataTable
        Try
            Dim strSql As String = ""

            strSql += "select " & vbCrLf
            strSql += "lieg.LIEGID,case when lieg.Aufgelassen IS null then lieg.Wirtschaftskoerper else lieg.Wirtschaftskoerper + ' (AUFGELASSEN)' end as Wirtschaftskoerper," & vbCrLf
            strSql += "lieg.Objekttyp, case when isnull(lieg.strasse,'')='' then '' else lieg.Strasse + ' ' + lieg.Hausnr + ', ' end" & vbCrLf
            strSql += " + convert(nvarchar(10),lieg.plz) + ' ' + lieg.Ort as Adresse," & vbCrLf
            strSql += "lieg.wirtschaftskoerper  + case when isnull(obj.bez,'')='' then '' else ', ' + obj.BEZ end + ' (' +lieg.LIEGID + isnull('-' + obj.[objid] ,'') + ') ' +case when lieg.Aufgelassen IS null then case when obj.AufgelassenDatum IS null  then '' else ' (AUFGELASSEN)' end else  ' (AUFGELASSEN)' end as NameGesamt," & vbCrLf
            strSql += "obj. [OBJID],obj.BEZ as ObjektBezeichnung,lieg.LIEGID + isnull('-' + obj.[objid] ,'') as RKVID,lieg.id as LiegAutoId" & vbCrLf
            strSql += " from T_LIEGENSCHAFT as lieg" & vbCrLf
            strSql += "left join T_OBJEKT as obj on lieg.LIEGID = obj.LIEGID" & vbCrLf

            If Not aufgelasseneAnzeigen Then
                ' The object-date test sits in the WHERE of a left join; a Liegenschaft without
                ' objects has a null date and therefore stays in the result.
                strSql += "where (lieg.Aufgelassen is null and obj.AufgelassenDatum is null)" & vbCrLf
            End If

            Dim resultTable As DataTable = ds.RunQuery(strSql)
            ' Sorting is applied only to DefaultView, so callers must read through the view to see
            ' this order. An invalid sortBy throws here and ends in the logging Catch, which
            ' returns Nothing.
            resultTable.DefaultView.Sort = sortBy

            Return resultTable
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMObjektLayer), "Fehler beim Auslesen der Objekt- Liegenschaftsdaten " & ex.Message, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns one pseudo-object row per Liegenschaft with OBJID '000', the label 'Alle Objekte der
    ''' Liegenschaft' and RKVID "LIEGID-000". The column names match
    ''' GetAlleObjekteMitLiegenschaften, so both tables fit the same consumers; distinct removes
    ''' duplicate Liegenschaft rows.
    ''' </summary>
    Public Shared Function GetAlleLiegenschaftenFakeObjekte(ds As TORTERIODataSource, aufgelasseneAnzeigen As Boolean, sortBy As String) As DataTable
        Try
            Dim strSql As String = ""

            strSql += "select " & vbCrLf
            strSql += "distinct lieg.LIEGID,lieg.Wirtschaftskoerper," & vbCrLf
            strSql += "lieg.Objekttyp, case when isnull(lieg.strasse,'')='' then '' else lieg.Strasse + ' ' + lieg.Hausnr + ', ' end" & vbCrLf
            strSql += "+ convert(nvarchar(10),lieg.plz) + ' ' + lieg.Ort as Adresse," & vbCrLf
            strSql += "lieg.Wirtschaftskoerper  as NameGesamt," & vbCrLf
            strSql += "'000' as OBJID,'Alle Objekte der Liegenschaft' as ObjektBezeichnung,lieg.LIEGID + isnull('-' + '000' ,'') as RKVID,lieg.id as LiegAutoId" & vbCrLf
            strSql += "from T_LIEGENSCHAFT as lieg" & vbCrLf

            If Not aufgelasseneAnzeigen Then
                strSql += "where (lieg.Aufgelassen is null)" & vbCrLf
            End If

            Dim resultTable As DataTable = ds.RunQuery(strSql)
            resultTable.DefaultView.Sort = sortBy

            Return resultTable
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMObjektLayer), "Fehler beim Auslesen der Objekt- Liegenschaftsdaten " & ex.Message, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Combines the per-object rows with one 'Alle Objekte' row per Liegenschaft. The union matches
    ''' columns by position, so in the second select Adresse holds only the street, NameGesamt the
    ''' Wirtschaftskoerper, OBJID '' and RKVID the bare LIEGID. Union without "all" also removes
    ''' identical rows.
    ''' </summary>
    Public Shared Function GetAlleObjekteMitLiegenschaftenMitAllenObjekten(ds As TORTERIODataSource, aufgelasseneAnzeigen As Boolean) As DataTable
        Try
            Dim strSql As String = ""

            strSql += "select " & vbCrLf
            strSql += "lieg.LIEGID,lieg.Wirtschaftskoerper," & vbCrLf
            strSql += "lieg.Objekttyp, case when isnull(lieg.strasse,'')='' then '' else lieg.Strasse + ' ' + lieg.Hausnr + ', ' end" & vbCrLf
            strSql += " + convert(nvarchar(10),lieg.plz) + ' ' + lieg.Ort as Adresse," & vbCrLf
            strSql += "lieg.Wirtschaftskoerper + case when isnull(obj.bez,'')='' then '' else ', ' + obj.BEZ end + ' (' +lieg.LIEGID + isnull('-' + obj.[objid] ,'') + ')' as NameGesamt," & vbCrLf
            strSql += "obj. [OBJID],obj.BEZ as ObjektBezeichnung,lieg.LIEGID + isnull('-' + obj.[objid] ,'') as RKVID,lieg.id as LiegAutoId" & vbCrLf
            strSql += " from T_LIEGENSCHAFT as lieg" & vbCrLf
            strSql += "left join T_OBJEKT as obj on lieg.LIEGID = obj.LIEGID" & vbCrLf

            ' This filter belongs to the first select only; the second select below gets its own
            ' Liegenschaft-only filter.
            If Not aufgelasseneAnzeigen Then
                strSql += "where (lieg.Aufgelassen is null and obj.AufgelassenDatum is null)" & vbCrLf
            End If


            strSql += "union" & vbCrLf
            strSql += "select " & vbCrLf
            strSql += "lieg.LIEGID,lieg.Wirtschaftskoerper,lieg.Objekttyp,lieg.Strasse,lieg.Wirtschaftskoerper," & vbCrLf
            strSql += "'','Alle Objekte' as objbez, lieg.LIEGID,lieg.ID" & vbCrLf
            strSql += "from T_LIEGENSCHAFT lieg" & vbCrLf

            If Not aufgelasseneAnzeigen Then
                strSql += "where (lieg.Aufgelassen is null )" & vbCrLf
            End If
            ' Within one Liegenschaft the 'Alle Objekte' row has an empty OBJID and sorts ahead of
            ' rows with real object ids.
            strSql += "order by lieg.Wirtschaftskoerper,lieg.LIEGID,obj.OBJID" & vbCrLf


            Dim resultTable As DataTable = ds.RunQuery(strSql)
            Return resultTable
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMObjektLayer), "Fehler beim Auslesen der Objekt- Liegenschaftsdaten " & ex.Message, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Overload filtered by one Liegenschaft (no filter for Nothing or ""). Adresse is built with
    ''' IsNull on every part, so a Liegenschaft without objects still gets text such as "Wk,
    ''' (123456-)", while its LiegID column is null because the unguarded concatenation yields NULL.
    ''' </summary>
    Public Shared Function GetAlleObjekteMitLiegenschaften(ds As TORTERIODataSource, liegid As String) As DataTable
        Try
            Dim strSql As String = "select lieg.liegid + '-' + obj.OBJID as LiegID,lieg.wirtschaftskoerper,obj.bez as objektbezeichnung,lieg.objekttyp," & vbCrLf
            strSql += "IsNull(lieg.Wirtschaftskoerper,'') +', ' +  IsNull(obj.BEZ,'') + ' (' + IsNull(lieg.LIEGID,'') + '-' + IsNull(obj.OBJID,'') + ')' as Adresse, lieg.liegid as liegid_key from T_LIEGENSCHAFT lieg" & vbCrLf
            strSql += " left join  t_objekt obj on lieg.LIEGID = obj.LIEGID" & vbCrLf
            Dim parameters As New List(Of DbParameter)
            If liegid <> String.Empty Then
                strSql += "where lieg.liegid=@liegId" & vbCrLf
                parameters.Add(ds.GetNewParameter("@liegId", liegid))
            End If
            strSql += "order by adresse" & vbCrLf

            Dim resultTable As DataTable = ds.RunQuery(strSql, parameters.ToArray())
            Return resultTable
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMObjektLayer), "Fehler beim Auslesen der Objekt- Liegenschaftsdaten " & ex.Message, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Lists the objects of one Liegenschaft and normally adds a leading "GESAMT" row keyed
    ''' "LIEGID-000". The ProvidedName parameter shadows the class constant of the same name. There
    ''' is no Try, so errors propagate.
    ''' </summary>
    Public Shared Function GetAlleObjekteZuEinerLiegenschaftIncludeGesamt(ByVal ds As TORTERIODataSource, ByVal LiegID As String, ByVal ProvidedName As String, ByVal ShowAbandonedBuildings As Boolean) As DataTable
        ' Reads a boolean setting with False passed as the default; only when it is True and the
        ' caller is the Personalbelegung module is the GESAMT row omitted.
        Dim ExcludeAll As Boolean = FMWebLayer.GetWebConfigBoolean(ds, "PersonalRaumZuweisung_ObjectGesamtAusschliessen", False)
        Dim strSql As String = String.Empty

        ' The length check keeps only well-formed keys: 6 + 1 + 3 = 10 characters, e.g.
        ' "123456-001".
        Dim WhereStr As String = "where LEN(obj.LIEGID + '-' + obj.OBJID)=10 AND obj.LIEGID = @liegId" & vbCrLf
        If Not ShowAbandonedBuildings Then
            WhereStr &= " and obj.AufgelassenDatum is null " & vbCrLf
        End If

        If ExcludeAll AndAlso ProvidedNamePRZ = ProvidedName Then
            strSql = "select obj.LIEGID + '-' + obj.OBJID as rkvid, obj.BEZ, obj.LIEGID, 'Z' as Sort from T_OBJEKT as obj" & vbCrLf
            strSql &= WhereStr & vbCrLf
        Else
            strSql = "select obj.LIEGID + '-' + obj.OBJID as rkvid, obj.BEZ, obj.LIEGID, 'Z' as Sort from T_OBJEKT as obj" & vbCrLf
            strSql &= WhereStr & vbCrLf
            strSql &= "union all" & vbCrLf
            ' Sort 'A' puts this row ahead of the object rows marked 'Z'; no row is produced if
            ' the LIEGID is missing from T_LIEGENSCHAFT.
            strSql &= "select distinct LIEGID + '-000', 'GESAMT', LIEGID,'A' from T_LIEGENSCHAFT" & vbCrLf
            strSql &= "where LIEGID = @liegId" & vbCrLf
        End If
        strSql &= "order by Sort, BEZ" & vbCrLf

        ' The single @liegId parameter serves both uses in the union branch.
        Dim dt As DataTable = ds.RunQuery(strSql, ds.GetNewParameter("@liegId", LiegID))
        Return dt
    End Function

    ''' <summary>
    ''' Returns objid, BEZ and "BEZ (OBJID)" for one Liegenschaft; a Nothing LiegID is sent as an
    ''' empty string, and errors are logged and give Nothing.
    ''' </summary>
    Public Shared Function GetAlleObjekteZuEinerLiegenschaft(ds As TORTERIODataSource, LiegID As String) As DataTable
        Try
            Dim strSql As String = ""

            strSql += "select objid,BEZ,  BEZ + ' (' + OBJID + ')' as objektbezeichnung" & vbCrLf
            strSql += " from T_OBJEKT" & vbCrLf

            strSql += "where t_objekt.LIEGID = @liegId" & vbCrLf


            Dim resultTable As DataTable = ds.RunQuery(strSql, {ds.GetNewParameter("@liegId", If(LiegID, String.Empty))})
            Return resultTable
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMObjektLayer), "Fehler beim Auslesen der Objektdaten " & ex.Message, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds fmsproject ClassId 3 entries to the T_OBJEKT objects, using the last three key
    ''' characters as objid. The not-in clause skips FMS entries whose objid already exists in
    ''' T_OBJEKT for the same Liegenschaft. The whole union is wrapped as a derived table so one
    ''' ORDER BY applies to both parts.
    ''' </summary>
    Public Shared Function GetAlleObjekteZuEinerLiegenschaftCombined(ds As TORTERIODataSource, liegID As String, orderBy As String) As DataTable
        Try
            Dim strSql = vbCrLf
            strSql += "select * from ("
            strSql += "select objid,BEZ,  BEZ + ' (' + OBJID + ')' as objektbezeichnung" & vbCrLf
            strSql += "from T_OBJEKT" & vbCrLf
            strSql += "where t_objekt.LIEGID = @liegid" & vbCrLf

            strSql += "union all" & vbCrLf
            strSql += "select right(rkv_key,3) as objid,name, name + ' (' + right(rkv_key,3) + ')' as objektbezeichnung" & vbCrLf
            strSql += "from fmsproject" & vbCrLf
            strSql += "where left(rkv_key,6)=@liegid and right(rkv_key,3) not in (select objid from t_objekt where liegid=@liegid) and classid=3" & vbCrLf
            ' orderBy is inserted as text, so it goes through the whitelist; anything unrecognised
            ' becomes "bez".
            strSql &= ") as xx order by " & GetObjektOrderBy(orderBy)

            Dim resultTable As DataTable = ds.RunQuery(strSql, ds.GetNewParameter("@liegid", liegID))
            Return resultTable
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMObjektLayer), "Fehler beim Auslesen der Objektdaten " & ex.Message, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Accepts a comma-separated list where each part is one of objid, bez or objektbezeichnung,
    ''' optionally followed by asc or desc (case-insensitive). A single bad part makes the whole
    ''' result "bez". Example: "objid desc, BEZ" is returned unchanged; "name" or "bez," (empty
    ''' trailing part) gives "bez". Null or blank input also gives "bez".
    ''' </summary>
    Private Shared Function GetObjektOrderBy(orderBy As String) As String
        Dim columns As String() = {"objid", "bez", "objektbezeichnung"}
        If String.IsNullOrWhiteSpace(orderBy) Then Return "bez"
        For Each part As String In orderBy.Split(","c)
            ' Splits on spaces and tabs and drops empty entries, so extra whitespace between
            ' column and direction is tolerated.
            Dim tokens As String() = part.Trim().Split(New Char() {" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
            If tokens.Length = 0 OrElse tokens.Length > 2 Then Return "bez"
            If Array.IndexOf(columns, tokens(0).ToLowerInvariant()) < 0 Then Return "bez"
            If tokens.Length = 2 AndAlso tokens(1).ToLowerInvariant() <> "asc" AndAlso tokens(1).ToLowerInvariant() <> "desc" Then Return "bez"
        Next
        Return orderBy
    End Function

    Private Shared Function BuildInList(ds As TORTERIODataSource, values As String, prefix As String, parameters As List(Of DbParameter)) As String
        Dim names As New List(Of String)
        For Each part As String In If(values, String.Empty).Split(","c)
            Dim item As String = part.Trim()
            If item.Length >= 2 AndAlso item.StartsWith("'") AndAlso item.EndsWith("'") Then
                item = item.Substring(1, item.Length - 2).Replace("''", "'")
            End If
            If item <> String.Empty Then
                ' Names come from the count of accepted items, so they stay gapless even when
                ' blanks are skipped; the prefix must be unique within one query.
                Dim parameterName As String = prefix & names.Count.ToString()
                names.Add(parameterName)
                parameters.Add(ds.GetNewParameter(parameterName, item))
            End If
        Next
        ' With no usable value, "NULL" makes "in (NULL)" match no row instead of producing an
        ' empty IN list.
        If names.Count = 0 Then Return "NULL"
        Return String.Join(",", names)
    End Function

    ''' <summary>
    ''' Collects everyone responsible for the objects of one or more Liegenschaften from four
    ''' semicolon-separated columns of t_objekt and from T_OBJEKT_VERANTWORTLICHE. Each block passes
    ''' its column to dbo.spSplitString with ';' and joins the resulting PNRs to person and e-mail
    ''' data. Union drops duplicate PNR/ident/Email rows across all blocks.
    ''' </summary>
    Public Shared Function GetAlleObjektverantwortlichen(ds As TORTERIODataSource, liegID As String) As DataTable
        Try
            Dim strSql As String = ""
            Dim parameters As New List(Of DbParameter)
            ' The parameters are created once, and the same returned name list is pasted into all
            ' five WHERE clauses.
            Dim liegIdList As String = BuildInList(ds, liegID, "@liegId", parameters)

            strSql += "select  split.PNR,rtrim(pers.ident) as ident,erw.Email" & vbCrLf
            strSql += "from t_objekt" & vbCrLf
            strSql += " cross apply dbo.spSplitString(MANAGEMENT_INT,';') as split" & vbCrLf
            strSql += " left join t_fms_person pers on split.pnr = pers.PNR" & vbCrLf
            ' Left-pads the employee id to seven characters to match the PNR, e.g. id "4711"
            ' becomes "0004711".
            strSql += " left join T_telvz_vwMitarbeiterErw erw on pers.PNR = right('0000000' + erw.id,7)" & vbCrLf
            strSql += " where liegid in (" & liegIdList & ")" & vbCrLf
            strSql += "" & vbCrLf
            strSql += " union " & vbCrLf
            strSql += "select  split.PNR,rtrim(pers.ident) as ident,erw.Email" & vbCrLf
            strSql += "from t_objekt" & vbCrLf
            strSql += " cross apply dbo.spSplitString(MANAGEMENT_exT,';') as split" & vbCrLf
            strSql += "  left join t_fms_person pers on split.pnr = pers.PNR" & vbCrLf
            strSql += "   left join T_telvz_vwMitarbeiterErw erw on pers.PNR = right('0000000' + erw.id,7)" & vbCrLf
            strSql += " where liegid in (" & liegIdList & ")" & vbCrLf
            strSql += "" & vbCrLf
            strSql += " union " & vbCrLf
            strSql += "select  split.PNR,rtrim(pers.ident) as ident,erw.Email" & vbCrLf
            strSql += "from t_objekt" & vbCrLf
            strSql += " cross apply dbo.spSplitString(BETREUUNG_INT,';') as split" & vbCrLf
            strSql += "  left join t_fms_person pers on split.pnr = pers.PNR" & vbCrLf
            strSql += "   left join T_telvz_vwMitarbeiterErw erw on pers.PNR = right('0000000' + erw.id,7)" & vbCrLf
            strSql += " where liegid in (" & liegIdList & ")" & vbCrLf
            strSql += "" & vbCrLf
            strSql += " union " & vbCrLf
            strSql += "select  split.PNR,rtrim(pers.ident) as ident,erw.Email" & vbCrLf
            strSql += "from t_objekt" & vbCrLf
            strSql += " cross apply dbo.spSplitString(BETREUUNG_exT,';') as split" & vbCrLf
            strSql += "  left join t_fms_person pers on split.pnr = pers.PNR" & vbCrLf
            strSql += "   left join T_telvz_vwMitarbeiterErw erw on pers.PNR = right('0000000' + erw.id,7)" & vbCrLf
            strSql += " where liegid in (" & liegIdList & ")" & vbCrLf
            strSql += "" & vbCrLf
            strSql += " union" & vbCrLf
            strSql += " " & vbCrLf
            strSql += "select  split.PNR,rtrim(pers.ident) as ident,erw.Email" & vbCrLf
            strSql += "from T_OBJEKT_VERANTWORTLICHE" & vbCrLf
            strSql += " cross apply dbo.spSplitString(pnr,';') as split" & vbCrLf
            strSql += "  left join t_fms_person pers on split.pnr = pers.PNR" & vbCrLf
            strSql += "   left join T_telvz_vwMitarbeiterErw erw on pers.PNR = right('0000000' + erw.id,7)" & vbCrLf
            ' T_OBJEKT_VERANTWORTLICHE stores an RKV id rather than a LIEGID, so its first six
            ' characters are compared.
            strSql += " where left(rkvid,6) in (" & liegIdList & ")" & vbCrLf

            Dim resultTable As DataTable = ds.RunQuery(strSql, parameters.ToArray())
            Return resultTable
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMObjektLayer), "Fehler beim Auslesen der Objektdaten " & ex.Message, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Lists the distinct PNRs in BRAND_BEAUF, and with MitSTV also those in BRAND_VERTRET, with
    ''' the trimmed ident. len &gt; 0 drops empty pieces left by the split, and the final order by
    ''' applies to the whole union; errors give Nothing without logging.
    ''' </summary>
    Public Shared Function GetBrandschutzbeauftragteMitStv(ds As TORTERIODataSource, MitSTV As Boolean) As DataTable
        Try
            Dim strSql As String = ""

            strSql += "select distinct split.pnr,rtrim(pers.IDENT) as ident" & vbCrLf
            strSql += " from t_objekt" & vbCrLf
            strSql += "  cross apply dbo.spSplitString(BRAND_BEAUF,';') as split" & vbCrLf
            strSql += "  left join t_fms_person pers on split.pnr = pers.pnr" & vbCrLf
            strSql += "  where len(split.pnr) > 0" & vbCrLf
            If MitSTV Then
                strSql += "  union " & vbCrLf
                strSql += "  select distinct split.pnr,rtrim(pers.IDENT) as ident" & vbCrLf
                strSql += " from t_objekt" & vbCrLf
                strSql += "  cross apply dbo.spSplitString(BRAND_VERTRET,';') as split" & vbCrLf
                strSql += "  left join t_fms_person pers on split.pnr = pers.pnr" & vbCrLf
                strSql += "  where len(split.pnr) > 0" & vbCrLf
            End If
            strSql += " order by ident" & vbCrLf

            Dim resultTable As DataTable = ds.RunQuery(strSql)
            Return resultTable
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same query as the deputy part of GetBrandschutzbeauftragteMitStv, on its own; errors give
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetBrandschutzbeauftragteStv(ds As TORTERIODataSource) As DataTable
        Try
            Dim strSql As String = ""

            strSql += "  select distinct split.pnr,rtrim(pers.IDENT) as ident" & vbCrLf
            strSql += " from t_objekt" & vbCrLf
            strSql += "  cross apply dbo.spSplitString(BRAND_VERTRET,';') as split" & vbCrLf
            strSql += "  left join t_fms_person pers on split.pnr = pers.pnr" & vbCrLf
            strSql += "  where len(split.pnr) > 0" & vbCrLf


            strSql += " order by ident" & vbCrLf

            Dim resultTable As DataTable = ds.RunQuery(strSql)
            Return resultTable
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns responsibility rows of one category with person and extended employee columns. A
    ''' 6-character RKVID is treated as a Liegenschaft and matches all its objects; anything else
    ''' must equal the stored rkvid exactly. Len of Nothing is 0, so a Nothing RKVID takes the exact
    ''' branch with an empty value.
    ''' </summary>
    Public Shared Function GetObjektVerantwortlicheByKategorie(ds As TORTERIODataSource, Kategorie As String, RKVID As String) As DataTable
        Try
            Dim strSql As String = ""
            strSql += "select * from T_OBJEKT_VERANTWORTLICHE veran " & vbCrLf
            ' Semicolons are removed before joining, so a stored value like "0001234;" still
            ' matches person "0001234".
            strSql += "left join t_fms_person pers on pers.pnr=replace(veran.pnr,';','')" & vbCrLf
            strSql += "left join t_telvz_vwMitarbeiterErw persErw on persErw.id=replace(pers.pnr,';','')" & vbCrLf
            strSql += "where Kategorie=@kategorie" & vbCrLf
            If Len(RKVID) = 6 Then
                strSql += "and left(rkvid,6)=@rkvId"
            Else
                strSql += "and rkvid=@rkvId"
            End If

            Dim resultTable As DataTable = ds.RunQuery(strSql, {ds.GetNewParameter("@kategorie", If(Kategorie, String.Empty)), ds.GetNewParameter("@rkvId", If(RKVID, String.Empty))})
            Return resultTable
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Holt die Obj-ID anhand eines Namens. Sucht zuerst in t_objekt, dann im FMS-Projekt.
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="name">Objekt-Name oder Objekt-IDs das gesucht wird.</param>
    ''' <param name="liegID">Liegenschaft bereinigt.</param>
    ''' <returns></returns>
    Public Shared Function GetObjIDByName(ds As TORTERIODataSource, name As String, liegID As String) As String
        'Namen dürfen sich in einer Liegenschaft nicht doppeln, daher würde es hier passen, dass die Objekt-Nummer immer zuerst zugeordnet wird
        Dim sql As String = "select OBJID from t_objekt where (bez = @name or objid = @name) and LIEGID = @liegid"
        ' Only the first matching row is used; when both a name and an objid match in one
        ' Liegenschaft, whichever row comes first wins.
        Dim resultTable = ds.RunQuery(sql, {ds.GetNewParameter("@liegid", liegID), ds.GetNewParameter("@name", name)})
        If resultTable IsNot Nothing AndAlso resultTable.Rows.Count > 0 Then
            Return resultTable.Rows(0)("OBJID").ToString
        Else
            ' SUBSTRING is 1-based, so characters 8–10 of "123456-001" give "001", the same objid
            ' part used elsewhere; LEFT(...,6) gives the Liegenschaft.
            sql = "select SUBSTRING(RKV_KEY,8,3) as OBJID from fmsproject where (Name = @name or SUBSTRING(RKV_KEY,8,3) = @name) and LEFT(RKV_KEY,6) = @liegid and classid = 3"
            resultTable = ds.RunQuery(sql, {ds.GetNewParameter("@liegid", liegID), ds.GetNewParameter("@name", name)})
            If resultTable IsNot Nothing AndAlso resultTable.Rows.Count > 0 Then
                Return resultTable.Rows(0)("OBJID").ToString
            End If
        End If
        ' An empty string means neither T_OBJEKT nor any ClassId 3 fmsproject entry matched.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds a wide export of every object with its Liegenschaft columns and up to five
    ''' responsibility entries. Aliases carry a lig_ or obj_ prefix and a type token, which
    ''' consumers can read to handle each column. No Try is used, so errors propagate.
    ''' </summary>
    Public Shared Function GetObjUniverseData(ds As TORTERIODataSource, ByVal objIds As String) As DataTable
        Dim liste As New List(Of DbParameter)

        ' Each of the three pivots numbers the responsibility rows per rkvid with ROW_NUMBER and
        ' spreads numbers 1–5 into columns, so entries beyond the fifth are not shown. "where 1 =
        ' 1" lets the optional filter below always start with "and".
        Dim sql As String = "select 
								lig.Anmerkung as [lig_txt_Anmerkung], 
								lig.Aufgelassen as [lig_dat_Aufgelassen], 
								lig.Bauaufnahme as [lig_txt_Bauaufnahme], 
								lig.Bauleiter_Haustechnik as [lig_txt_Bauleiter_Haustechnik], 
								lig.Bauleiter_Hochbau as [lig_txt_Bauleiter_Hochbau], 
								lig.BBA as [lig_txt_BBA], 
								lig.Besonderes as [lig_txt_Besonderes], 
								lig.CAD_PLAN_VORHANDEN as [lig_txt_CAD_PLAN_VORHANDEN], 
								lig.Datum as [lig_txt_Datum], 
								lig.Datum_erinnerung as [lig_txt_Datum_erinnerung], 
								lig.Datum_grund as [lig_txt_Datum_grund], 
								lig.Datum_sach as [lig_txt_Datum_sach], 
								lig.Datum_verk as [lig_txt_Datum_verk], 
								lig.DORIS_LINK as [lig_txt_DORIS_LINK], 
								lig.Eigentuemer as [lig_txt_Eigentuemer], 
								lig.EZNR as [lig_txt_EZNR], 
								lig.GFZ as [lig_txt_GFZ], 
								lig.GRUNDWERT as [lig_dez_GRUNDWERT], 
								lig.GSTFL as [lig_dez_GSTFL], 
								lig.GSTNR as [lig_txt_GSTNR], 
								lig.Hausnr as [lig_txt_Hausnr], 
								lig.Hausnr_1 as [lig_txt_Hausnr_1], 
								lig.Hausnr_2 as [lig_txt_Hausnr_2], 
								lig.Hausnr_3 as [lig_txt_Hausnr_3], 
								lig.Hausnr_4 as [lig_txt_Hausnr_4], 
								lig.Hausnr_5 as [lig_txt_Hausnr_5], 
								lig.Homepage as [lig_txt_Homepage], 
								lig.ID as [lig_num_ID], 
								lig.ixfms as [lig_txt_ixfms], 
								lig.KBEZ as [lig_txt_KBEZ], 
								lig.KontaktLiegenschaft as [lig_txt_KontaktLiegenschaft], 
								lig.LFNR as [lig_txt_LFNR], 
								lig.LIEGID as [lig_txt_LIEGID], 
								lig.LiegWidmung as [lig_txt_LiegWidmung], 
								lig.MAPPEN_NR as [lig_txt_MAPPEN_NR], 
								lig.Name_Bezirk as [lig_txt_Name_Bezirk], 
								lig.Name_Gemeinde as [lig_txt_Name_Gemeinde], 
								lig.Name_KG as [lig_txt_Name_KG], 
								lig.Nummer_KG as [lig_num_Nummer_KG], 
								lig.Objekttyp as [lig_txt_Objekttyp], 
								lig.Ort as [lig_txt_Ort], 
								lig.PAPIER_PLAN_VORHANDEN as [lig_txt_PAPIER_PLAN_VORHANDEN], 
								lig.PLAN_VERSENDET_AM as [lig_txt_PLAN_VERSENDET_AM], 
								lig.PLZ as [lig_txt_PLZ], 
								lig.Pol_referent as [lig_txt_Pol_referent], 
								lig.SACHWERTSCHAETZUNG as [lig_dez_SACHWERTSCHAETZUNG], 
								lig.SAP_ANLAGEN_NR as [lig_txt_SAP_ANLAGEN_NR], 
								lig.SAPNr as [lig_txt_SAPNr], 
								lig.Strasse as [lig_txt_Strasse], 
								lig.Strasse_1 as [lig_txt_Strasse_1], 
								lig.Strasse_2 as [lig_txt_Strasse_2], 
								lig.Strasse_3 as [lig_txt_Strasse_3], 
								lig.Strasse_4 as [lig_txt_Strasse_4], 
								lig.Strasse_5 as [lig_txt_Strasse_5], 
								lig.VER_BEMERKUNG as [lig_txt_VER_BEMERKUNG], 
								lig.Verkehrswert as [lig_dez_Verkehrswert], 
								lig.Wirtschaftskoerper as [lig_txt_Wirtschaftskoerper], 
								lig.x_Koord as [lig_txt_x_Koord], 
								lig.y_Koord as [lig_txt_y_Koord],
								obj.ALARM_AUFZUEGE as [obj_pnr_ALARM_AUFZUEGE], 
								obj.ALARM_HEIZUNG as [obj_pnr_ALARM_HEIZUNG], 
								obj.ALARM_ZUTRITT as [obj_pnr_ALARM_ZUTRITT], 
								obj.AufgelassenDatum as [obj_dat_AufgelassenDatum], 
								obj.BETR_HAUSTECH as [obj_pnr_BETR_HAUSTECH], 
								obj.BETR_HOCHBAU as [obj_pnr_BETR_HOCHBAU], 
								obj.BETREUUNG_EXT as [obj_pnr_BETREUUNG_EXT], 
								obj.BETREUUNG_INT as [obj_pnr_BETREUUNG_INT], 
								obj.BEZ as [obj_txt_BEZ], 
								obj.BRAND_BEAUF as [obj_pnr_BRAND_BEAUF], 
								obj.BRAND_VERTRET as [obj_pnr_BRAND_VERTRET], 
								obj.CAFM_BETR as [obj_pnr_CAFM_BETR], 
								obj.CAFM_BETR_STV as [obj_pnr_CAFM_BETR_STV], 
								obj.CAFM_TECHN as [obj_pnr_CAFM_TECHN], 
								obj.CAFM_TECHN_STV as [obj_pnr_CAFM_TECHN_STV], 
								obj.DenkmalGeschuetzt as [obj_wahr_DenkmalGeschuetzt], 
								obj.EDVADMIN as [obj_txt_EDVADMIN], 
								obj.EIGENREINIGUNG as [obj_wahr_EIGENREINIGUNG], 
								obj.EIGENSCHNEERAEUM as [obj_wahr_EIGENSCHNEERAEUM], 
								obj.eigentuemer as [obj_txt_eigentuemer], 
								obj.EigentumText as [obj_txt_EigentumText], 
								obj.EnBereichId as [obj_num_EnBereichId], 
								obj.Errichtungsjahr as [obj_txt_Errichtungsjahr], 
								obj.Gebaeudeverantwortung as [obj_txt_Gebaeudeverantwortung], 
								obj.HAUSNR as [obj_txt_HAUSNR], 
								obj.Instandhaltung as [obj_txt_Instandhaltung], 
								obj.InstandhaltungText as [obj_txt_InstandhaltungText], 
								obj.KBEZ as [obj_txt_KBEZ], 
								obj.LIEGID as [obj_txt_LIEGID], 
								obj.MANAGEMENT_EXT as [obj_pnr_MANAGEMENT_EXT], 
								obj.MANAGEMENT_INT as [obj_pnr_MANAGEMENT_INT], 
								obj.MEDTECHN as [obj_pnr_MEDTECHN], 
								obj.NUTZ as [obj_txt_NUTZ], 
								obj.OBJID as [obj_txt_OBJID], 
								obj.POLREFERENT as [obj_txt_POLREFERENT], 
								obj.PORTIER as [obj_txt_PORTIER], 
								obj.REIN_ANSPRECH as [obj_txt_REIN_ANSPRECH], 
								obj.REIN_FIRMA as [obj_txt_REIN_FIRMA], 
								obj.REIN_FLAECHE as [obj_dez_REIN_FLAECHE], 
								obj.SCHNEE_ANSPRECH as [obj_txt_SCHNEE_ANSPRECH], 
								obj.SCHNEE_FIRMA as [obj_txt_SCHNEE_FIRMA], 
								obj.SCHNEE_FLAECHE as [obj_dez_SCHNEE_FLAECHE], 
								obj.Sicherheitsbeauftragter as [obj_txt_Sicherheitsbeauftragter], 
								obj.STRASSE as [obj_txt_STRASSE], 
								obj.Verwaltung as [obj_txt_Verwaltung], 
								obj.VerwaltungText as [obj_txt_VerwaltungText],
								verant.[Name 1],verant.[Beschreibung 1],verant.[Kategorie 1],verant.[Name 2],verant.[Beschreibung 2],Verant.[Kategorie 2],verant.[Name 3],verant.[Beschreibung 3],verant.[Kategorie 3]
								,verant.[Name 4],verant.[Beschreibung 4],verant.[Kategorie 4],verant.[Name 5],verant.[Beschreibung 5],verant.[Kategorie 5]

								from T_OBJEKT obj
								left join T_LIEGENSCHAFT lig on obj.LIEGID = lig.LIEGID

								left join (select ident.RKVID,ident.[1] as [Name 1],bes.[1] as [Beschreibung 1], kat.[1] as [Kategorie 1],ident.[2] as [Name 2],bes.[2] as [Beschreibung 2], kat.[2] as [Kategorie 2],ident.[3] as [Name 3],bes.[3] as [Beschreibung 3], kat.[3] as [Kategorie 3],ident.[4] as [Name 4],bes.[4] as [Beschreibung 4], kat.[4] as [Kategorie 4],ident.[5] as [Name 5],bes.[5] as [Beschreibung 5], kat.[5] as [Kategorie 5] from
								--selecten der Idents
								(select * from 
								(select dbo.PnrsToNames(verant.pnr,';',',','') as Ident, verant.rkvid, ROW_NUMBER() OVER (PARTITION BY rkvid order by Rkvid) as rown from t_objekt_verantwortliche verant
								left join T_FMS_Person on replace(verant.pnr,';','') =  T_FMS_Person.PNR 
								left join T_FMS_PERSON_VIRTUELLE_AUTOMATISCHE_ANLAGE  lieg on lieg.Kategorie = verant.Kategorie and lieg.Unterscheidung ='Kategorie'
								) a

								PIVOT(
								MIN(ident)
								for rown in ([1],[2],[3],[4],[5])
								) as Ident) Ident

								-- Join mit Beschreibungen
								left join (select * from 
								(select Beschreibung, verant.rkvid, ROW_NUMBER() OVER (PARTITION BY rkvid order by Rkvid) as rown from t_objekt_verantwortliche verant
								left join T_FMS_Person on replace(verant.pnr,';','') =  T_FMS_Person.PNR 
								left join T_FMS_PERSON_VIRTUELLE_AUTOMATISCHE_ANLAGE  lieg on lieg.Kategorie = verant.Kategorie and lieg.Unterscheidung ='Kategorie'
								) a

								PIVOT(
								MIN(Beschreibung)
								for rown in ([1],[2],[3],[4],[5])
								) as Beschreibungen) bes on bes.RKVID = Ident.RKVID

								--join mit Kategorien
								left join (select * from 
								(select verant.kategorie, verant.rkvid, ROW_NUMBER() OVER (PARTITION BY rkvid order by Rkvid) as rown from t_objekt_verantwortliche verant
								left join T_FMS_Person on replace(verant.pnr,';','') =  T_FMS_Person.PNR 
								left join T_FMS_PERSON_VIRTUELLE_AUTOMATISCHE_ANLAGE  lieg on lieg.Kategorie = verant.Kategorie and lieg.Unterscheidung ='Kategorie'
								) a

								PIVOT(
								MIN(kategorie)
								for rown in ([1],[2],[3],[4],[5])
								) as Kategorien) kat on  kat.RKVID = Ident.RKVID) verant on verant.RKVID = obj.LIEGID + '-' + obj.OBJID

								where 1 = 1
"
        ' A Nothing objIds compares equal to String.Empty in VB, so it selects all objects;
        ' otherwise the keys become @oid0, @oid1 and so on.
        If objIds <> String.Empty Then
            sql &= " and obj.LIEGID + '-' + obj.OBJID in (" & BuildInList(ds, objIds, "@oid", liste) & ") " & vbCrLf
        End If


        ' Passes 600 as the timeout argument, since the pivots over all objects can run long.
        Dim ret As DataTable = ds.RunQueryTimeOut(sql, 600, liste.ToArray())
        Return ret
    End Function

    ''' <summary>
    ''' Wraps GetObjUniverseData in a DataSet named "OBJ". The table is added, renamed to "Objekte",
    ''' only when it has rows, so callers must expect a DataSet without tables.
    ''' </summary>
    Public Shared Function GetObjUniverse(ds As TORTERIODataSource, ByVal objIds As String) As DataSet

        Dim ds_Result As New DataSet("OBJ")
        Dim dt_Objekte As DataTable = GetObjUniverseData(ds, objIds)

        If dt_Objekte IsNot Nothing AndAlso dt_Objekte.Rows.Count > 0 Then
            dt_Objekte.TableName = ObjUniTableNames.Objekte
            ds_Result.Tables.Add(dt_Objekte)
        End If

        Return ds_Result
    End Function

    ''' <summary>
    ''' Holds the table-name constant used in the returned DataSet; the private byte field exists
    ''' because a VB Structure must declare at least one instance member.
    ''' </summary>
    Public Structure ObjUniTableNames
        Public Const Objekte As String = "Objekte"
        Private unused As Byte
    End Structure
End Class
