' Builds and runs one T-SQL batch that returns the defect report rows for the torlatia variant of
' the construction documentation report. The batch first splits each semicolon-joined filter
' parameter into a keyed table variable with dbo.spSplitString. It then selects defects joined to
' their positions, current plans, projects, order data, lookups, companies and rooms, and applies
' one optional condition per filter. The VB side turns each filter from BaudokuReportParam into a
' joined string or DBNull and binds it by name. The SQL text and the parameter list must use the
' same parameter names.
Imports System.Data.Common
Imports TORTERIO.XMLStructure

Partial Public Class FMBauDoku
	''' <summary>
	''' Returns the defect rows for the report; all filter values travel as parameters and only the
	''' fixed SQL fragments and the sort string are concatenated into the text.
	''' </summary>
	Public Shared Function GetBauDokuReport_BaseSQL_Torlatia(ByVal ds As TORTERIODataSource, ByVal param As Baudoku.BaudokuReportParam) As DataTable
		Dim kunde As String = "torlatia"

		Dim additionalQuery As String = ""

		' Used both inside ROW_NUMBER and in the final ORDER BY, so ROW_LFDNR counts rows in the
		' same order the result is sorted: by room id, then newest defect first.
		Dim order As String = "pos.ZU_RKV_ID, mangel.CRDAT desc"

		' Each table variable has a primary key, so a duplicate entry in one split list makes its
		' insert fail. @MangelUidTab gets the explicit defect UIDs, then the defect UIDs of the
		' positions in @maPosUid. The NOT IN check skips UIDs already present, so a position
		' pointing at a listed defect does not cause a key violation.
		additionalQuery &=
				 "
											declare @ObjTab as table(rkv_id varchar(10) primary key (rkv_id))
											insert into @ObjTab
											select distinct left(rkv_key,10) from fmsProject where lower(id) in (select * from dbo.spSplitString(@fmsprojectid,';')) 

											declare @LigTab as table(rkv_id varchar(6) primary key (rkv_id))
											insert into @LigTab
											select distinct left(rkv_key,6) from fmsProject where lower(id) in (select * from dbo.spSplitString(@fmsprojectid,';'))

											declare @PojectIDTab as table(id varchar(100) primary key (id))
											insert into @PojectIDTab
											select * from dbo.spSplitString(@fmsprojectid,';')

											declare @FStatusFilterTab as table(id varchar(100) primary key (id))
											insert into @FStatusFilterTab
											select * from dbo.spSplitString(@statusfilter,';')

											declare @ArtUidTab as table(id varchar(36) primary key (id))
											insert into @ArtUidTab
											select * from dbo.spSplitString(@artuids,';')

											declare @UserIDTab as table(id varchar(100) primary key (id))
											insert into @UserIDTab
											select * from dbo.spSplitString(@users,';')

											declare @DringlichkeitTab as table(id varchar(36) primary key (id))
											insert into @DringlichkeitTab
											select * from dbo.spSplitString(@dringlichkeit,';')

											declare @GewerkTab as table(id varchar(100) primary key (id))
											insert into @GewerkTab
											select * from dbo.spSplitString(@gewerk,';')

											declare @GefaerdungTab as table(id varchar(100) primary key (id))
											insert into @GefaerdungTab
											select * from dbo.spSplitString(@gefaehrdung,';')

											declare @FirmaTab as table(id varchar(100) primary key (id))
											insert into @FirmaTab
											select * from dbo.spSplitString(@firma,';')

											declare @MangelUidTab as table(id varchar(36) primary key (id))
											insert into @MangelUidTab
											select * from dbo.spSplitString(@muid,';')

											insert into @MangelUidTab
											select distinct MANGEL_UID FROM T_FM_BAUDOKU_POSITION
											WHERE POS_UID in (
											select * from dbo.spSplitString(@maPosUid,';')) and MANGEL_UID not in (select id from @MangelUidTab)

											declare @GeschossTab as table(id varchar(14) primary key (id))
											insert into @GeschossTab
											select distinct left(rkv_key,14) from fmsProject where lower(id) in (select id from @PojectIDTab)

"
		additionalQuery &= "select
"
		additionalQuery &= "pk.projektnr as LIEGID, pk.projektname as Wirtschaftskoerper,
"
		additionalQuery &= "pk.Projektname as Projektname,fms.name as Projektbezeichnung,
"
		additionalQuery &= "pk.projektadresse as Adresse, 
"
		additionalQuery &= "pk.AUFTRAGGEBER as Auftraggeber,
"
		additionalQuery &= "pk.BAULEITUNG as Bauleitung, 
"
		additionalQuery &= "pk.GEWERK as Gewerk,pk.TECHABT + '-' + pk.projektnr + '_' + pk.lfdnrkm  as Plannummer, mangel.FIRMA_TEXT as MangelGewerk, p.PROJECT_COMPANY,
"
		additionalQuery &= "'Dokumentation ' + fms.Name as Thema,
"
		' The image columns are typed varbinary(max) but NULL, so the DataTable gets binary
		' columns that the query itself never fills.
		additionalQuery &= "convert(varbinary(max),NULL) as HeaderBild,
"
		additionalQuery &= "mangel.MANGEL_UID, mangel.RKV_ID
"
		' For 360° positions the camera coordinates are used when a matching camera row exists;
		' otherwise, and for all other positions, the position's own X/Y is returned.
		additionalQuery &= ",(case when pos.IS360 = 1 then isnull(cam.X, pos.X) else pos.X end) X ,(case when pos.IS360 = 1 then isnull(cam.Y, pos.Y) else pos.Y end) Y,
"
		additionalQuery &= "fmsPlan.PLAN_ID,
"
		additionalQuery &= "mangel.MANGEL_TEXT as MangelName,
"
		additionalQuery &= "mangel.KOMMENTAR  as MangelBeschreibung,
"
		additionalQuery &= "mangel.MASSNAHME_VERANLDT as MangelErledigBis,
"
		additionalQuery &= "mangel.CRDAT as MangelErfasst,
"
		additionalQuery &= "lkArt.VALUE_STR  as MangelKategorie,
"
		additionalQuery &= "astat.StatusText as MangelStatus,
"
		additionalQuery &= "MASSNAHME_VERANLDT as MangelErledigtBis,
"
		additionalQuery &= "pos.POS_UID as POSITION_UID,
"
		additionalQuery &= "atv.Auftragsnummer as Mangelnummer,convert(varbinary(max),NULL) as UebersichtBildGross, convert(varbinary(max),NULL) as UebersichtBildKlein,
"
		additionalQuery &= "convert(varbinary(max),NULL) as  Bild1,convert(varbinary(max),NULL) as Bild2,'' as Bild1Name,'' as Bild2Name,'' as BildLR, fms.RKV_KEY 	
"
		' @titel is returned as a constant column, so every row carries the same title.
		additionalQuery &= ",drin.VALUE_STR Dringlichkeit, fmsPlan.PROJECT_ID , @titel Titel, firm.Firma" & vbNewLine
		additionalQuery &= ", qrr.TUERSNR TSNR, qrr.NUTZUNG" & vbNewLine
		additionalQuery &= ", atv.Nummerintern NummerIntern, atv.Beginndatum atv_Beginndatum,atv.Endedatum atv_Endedatum" & vbNewLine
		additionalQuery &= ", mangel.OERTLICHKEIT MangelOERTLICHKEIT" & vbNewLine
		additionalQuery &= ",ROW_NUMBER() OVER (ORDER BY " & order & ") ROW_LFDNR
"
		additionalQuery &= ",atv.NummerIntern mangelNummerIntern,fms.Name mangelEtage, coalesce(obj.Bez, fmsObj.Name) mangelObjekt
"
		additionalQuery &= "from T_FM_BAUDOKU_MANGEL mangel
"
		additionalQuery &= "left join T_FM_BAUDOKU_POSITION pos on mangel.MANGEL_UID=pos.MANGEL_UID
"
		' Matches the plan by folder plus file name joined with a backslash, and only the plan row
		' without END_DATE, so ended plan versions do not duplicate rows.
		additionalQuery &= "left join Q_fmsProjectWebPlan fmsPlan on pos.DWF_PATH + '\' + pos.DWF_NAME = fmsPlan.DWF_NAME and fmsPlan.END_DATE is null
"
		additionalQuery &= "left join fmsProject fms on fmsPlan.PROJECT_ID = fms.Id
"
		' The plan header is found via the first six characters of the project's RKV_KEY plus the
		' plan drawing's file name taken from its full path.
		additionalQuery &= "left join rkv.Q_KM_PLANKOPF pk on left(fms.RKV_KEY ,6) = pk.PROJEKTNR and dbo.fnGetFileName(fmsPlan.DWG_NAME,'\') = DWG_FILE_NAME
"
		additionalQuery &= "left join di.PROJECT p on pk.PROJEKTNR = p.PROJECT_NR
"
		additionalQuery &= "left join ATV_Auftrag_Zuw atvZuw on lower(mangel.MANGEL_UID)=atvZuw.VALUE
"
		additionalQuery &= "left join ATV_Auftrag atv on atvZuw.AuftragID = atv.ID
"
		additionalQuery &= "left join ATV_Status astat on atv.StatusNum=astat.StatusNum
"
		additionalQuery &= "left join ATV_Kategorie akat on atv.Kategorie = akat.ID
"
		additionalQuery &= "left join bgh.rg_lookup lkArt on lkArt.ID=mangel.ART_UID
"
		additionalQuery &= "left join bgh.rg_lookup lkGew on lkGew.ID=mangel.GEWERK
"
		additionalQuery &= "left join T_ITEMS_AREA area on area.RKV_ID = pos.ZU_RKV_ID and area.END_DATE is NULL
"
		additionalQuery &= "left join bgh.rg_lookup drin on mangel.DRINGLICHKEIT = drin.ID and drin.BEREICH = 'BauDokuMangel' and drin.SUBBEREICH = 'Dringlichkeiten'
"
		additionalQuery &= "left join T_FIRMENVERWALTUNG firm on mangel.Firma = firm.AutoId
"
		' When the position has no gewerk id, the camera lookup uses 1001 instead.
		additionalQuery &= String.Format("left join QRR_360CAMS cam on isnull(pos.ZU_RKV_GEWERK_ID, {0}) = cam.GEWERK_ID and pos.ZU_RKV_ID = cam.RKV_ID and cam.END_DATE is null", 1001) & vbNewLine
		additionalQuery &= "left join qrr_raum qrr on mangel.RKV_ID = qrr.RKV_ID
"

		additionalQuery &= "left join fmsProject fmsObj on fms.ParentId = fmsObj.id
"
		' The object is matched on RKV_KEY characters 1–6 as LIEGID and characters 8–10 as OBJID;
		' if none is found, mangelObjekt falls back to the parent project's name.
		additionalQuery &= "left join T_OBJEKT obj on left(fms.RKV_KEY,6) = obj.LIEGID and SUBSTRING(fms.RKV_KEY,8,3) = obj.OBJID
"

		additionalQuery &= "where
"
		' This condition drops defects whose position or current plan is missing, because
		' fmsPlan.PROJECT_ID is then NULL.
		additionalQuery &= "lower(fmsPlan.PROJECT_ID) in (select id from @PojectIDTab)
"
		' Each optional filter has the form "value in list OR parameter is null", so a DBNull
		' parameter turns that filter off. Filters on atv columns drop defects without an order
		' whenever they are active.
		additionalQuery &= "AND (lower(atv.StatusNum) in (select id from @FStatusFilterTab) or @statusfilter is null)
"
		additionalQuery &= "AND (lower(mangel.ART_UID) in (select id from @ArtUidTab) or @artuids is null)
"
		additionalQuery &= "AND ((lower(mangel.CRUID) in (select id from @UserIDTab) OR mangel.CHUID in (select id from @UserIDTab)) or @users is null)
"
		' The config switch decides which dates the date range checks: order start/end dates or
		' defect create/change dates. A row matches if either of the two dates falls in the range.
		If FMWebLayer.GetWebConfigBoolean(ds, "Baudoku_ReportFilterUseATVDat", False) Then
			additionalQuery &= "AND (((atv.Beginndatum >= @vdat or @vdat is null) AND (atv.Beginndatum < @bdat or @bdat is null)) OR ((atv.Endedatum >= @vdat or @vdat is null) AND (atv.Endedatum < @bdat or @bdat is null)))
"
		Else
			additionalQuery &= "AND (((mangel.CRDAT >= @vdat or @vdat is null) AND (mangel.CRDAT < @bdat or @bdat is null)) OR ((mangel.CHDAT >= @vdat or @vdat is null) AND (mangel.CHDAT < @bdat or @bdat is null)))
"
		End If
		additionalQuery &= "AND ((mangel.dringlichkeit in (select id from @DringlichkeitTab)) or @dringlichkeit is null)
"
		additionalQuery &= "AND ((mangel.gewerk in (select id from  @GewerkTab)) or @gewerk is null)
"
		additionalQuery &= "AND ((mangel.gefaehrdung in (select id from @GefaerdungTab)) or @gefaehrdung is null)
"
		additionalQuery &= "AND ((mangel.firma in (select id from @FirmaTab)) or @firma is null)
"
		' The defect UID filter is off only when both the UID list and the position UID list are
		' null; if either is given, only defects in @MangelUidTab remain.
		additionalQuery &= "AND ((lower(mangel.MANGEL_UID) in (select id from @MangelUidTab)) or (@muid is null and @maPosUid is null))
"
		' With @exakterText = 1 the name must match exactly; with 0 it only has to contain the
		' filter text.
		additionalQuery &= "AND ((mangel.MANGEL_TEXT = @namefilter and @exakterText = 1) or (mangel.MANGEL_TEXT like '%' + @namefilter + '%' and @exakterText = 0) or @namefilter is null)
"
		additionalQuery &= "AND (mangel.FIRMA_TEXT like '%' + @firmaTextfilter + '%' or @firmaTextfilter is null)
"
		' No null escape here, so every row must reach the requested visibility level.
		additionalQuery &= "AND (mangel.VisibilityLevel >= @visibilityLevel)
"
		additionalQuery &= "AND (atv.Auftragsnummer like '%' + @mangNummer + '%' or @mangNummer is null)
"
		additionalQuery &= "AND (atv.NummerIntern like '%' + @mangNummerIntern + '%' or @mangNummerIntern is null)
"
		additionalQuery &= "order by " & order
		' The project ID list is sent as DBNull when it is empty or when explicit defect UIDs are
		' given.
		Dim fmsprojectids = If(param.FMSProjectIDs Is Nothing OrElse param.FMSProjectIDs.Count = 0 OrElse (param.MangelUids IsNot Nothing AndAlso param.MangelUids.Count <> 0), DBNull.Value, String.Join(";", param.FMSProjectIDs))
		' The start date is cut to midnight, so the whole start day is included by the ">= @vdat"
		' checks.
		Dim vd = If(param.VonDatum.HasValue, New DateTime(param.VonDatum.Value.Year, param.VonDatum.Value.Month, param.VonDatum.Value.Day), DBNull.Value)
		' The end bound is midnight of the day after BisDatum, used with "<". Example: BisDatum 5
		' March 14:30 gives 6 March 00:00, so a defect created at 23:59 on 5 March still matches.
		Dim bd = If(param.BisDatum.HasValue, New DateTime(param.BisDatum.Value.Year, param.BisDatum.Value.Month, param.BisDatum.Value.Day).AddDays(1), DBNull.Value)

		' Lists that are Nothing or empty become DBNull, which turns off the matching filter;
		' otherwise the entries are joined with ";" for dbo.spSplitString.
		Dim users = If(param.Users?.Count > 0, String.Join(";", param.Users), DBNull.Value)
		Dim statusfilter = If(param.AuftragStatus?.Count > 0, String.Join(";", param.AuftragStatus), DBNull.Value)
		Dim artuids = If(param.MangelArtUIDs?.Count > 0, String.Join(";", param.MangelArtUIDs), DBNull.Value)
		Dim dringlichkeit = If(param.Dringlichkeit?.Count > 0, String.Join(";", param.Dringlichkeit), DBNull.Value)
		Dim gewerk = If(param.Gewerke?.Count > 0, String.Join(";", param.Gewerke), DBNull.Value)
		Dim gefaehrdung = If(param.Gefaehrdung?.Count > 0, String.Join(";", param.Gefaehrdung), DBNull.Value)
		Dim firma = If(param.Firmen?.Count > 0, String.Join(";", param.Firmen), DBNull.Value)
		Dim muid = If(param.MangelUids?.Count > 0, String.Join(";", param.MangelUids), DBNull.Value)
		Dim maPosUid = If(param.MangelPosUids?.Count > 0, String.Join(";", param.MangelPosUids), DBNull.Value)
		' Empty text filters become DBNull as well, so an empty string does not turn into a
		' "contains nothing" match.
		Dim namefilter = If(Not String.IsNullOrEmpty(param.NameFilter), param.NameFilter, DBNull.Value)
		Dim firmaTextfilter = If(Not String.IsNullOrEmpty(param.FirmaTextFilter), param.FirmaTextFilter, DBNull.Value)
		Dim mangelNummer = If(Not String.IsNullOrEmpty(param.Nummer), param.Nummer, DBNull.Value)
		Dim mangelNummerIntern = If(Not String.IsNullOrEmpty(param.NummerIntern), param.NummerIntern, DBNull.Value)

		' Every parameter referenced in the SQL text must be added here by the same name. Each one
		' is added exactly once.
		Dim pp As New List(Of DbParameter)
		pp.Add(ds.GetNewParameter("@fmsprojectid", fmsprojectids))
		pp.Add(ds.GetNewParameter("@vdat", vd))
		pp.Add(ds.GetNewParameter("@bdat", bd))
		pp.Add(ds.GetNewParameter("@users", users))
		pp.Add(ds.GetNewParameter("@statusfilter", statusfilter))
		pp.Add(ds.GetNewParameter("@artuids", artuids))
		pp.Add(ds.GetNewParameter("@dringlichkeit", dringlichkeit))
		pp.Add(ds.GetNewParameter("@gewerk", gewerk))
		pp.Add(ds.GetNewParameter("@gefaehrdung", gefaehrdung))
		pp.Add(ds.GetNewParameter("@firma", firma))
		pp.Add(ds.GetNewParameter("@muid", muid))
		pp.Add(ds.GetNewParameter("@maPosUid", maPosUid))
		pp.Add(ds.GetNewParameter("@visibilityLevel", param.VisibilityLevel))
		pp.Add(ds.GetNewParameter("@namefilter", namefilter))
		pp.Add(ds.GetNewParameter("@firmaTextfilter", firmaTextfilter))
		pp.Add(ds.GetNewParameter("@exakterText", param.ExakterText))
		pp.Add(ds.GetNewParameter("@mangNummer", mangelNummer))
		pp.Add(ds.GetNewParameter("@mangNummerIntern", mangelNummerIntern))
		' String.Format turns a Nothing title into an empty string, so the Titel column is not
		' NULL.
		pp.Add(ds.GetNewParameter("@titel", String.Format("{0}", param.Titel)))

		' Runs the whole batch with a timeout value of 300 and returns the result of its final
		' SELECT as a DataTable.
		Return ds.RunQueryTimeOut(additionalQuery, 300, pp.ToArray)
	End Function
End Class
