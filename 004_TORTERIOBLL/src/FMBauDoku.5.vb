' Builds and runs one parameterised T-SQL batch that returns the rows of a building-documentation
' defect report. The text is put together in pieces: a fixed head turns each semicolon-joined
' filter parameter into a table variable and selects the report columns, a web-config flag then
' picks the date-range clause, and a tail adds the remaining filters and the ordering. Each list
' or text filter from BaudokuReportParam becomes either a joined string or DBNull, and the SQL
' reads DBNull as "no filter" through its "or @x is null" branches. Image and file-name columns
' come back as NULL or empty values.
Option Strict Off

Imports TORTERIO.XMLStructure
Imports TORTERIO.BLL.Baudoku
Imports System.Data.Common
Imports PMRuntime.ClientInterface
Imports System.Drawing
Imports System.Data.SqlTypes

Partial Public Class FMBauDoku

#Region "Report"

    ''' <summary>
    ''' Returns one row per defect and position, since positions are left-joined, so a defect with
    ''' several pins yields several rows and one with none still yields one. param must not be
    ''' Nothing because its members are read directly.
    ''' </summary>
    Public Shared Function GetBauDokuReport_BaseSQL_AllCustomer(ByVal ds As TORTERIODataSource, ByVal param As BaudokuReportParam) As DataTable
        ' Used three times: for ROW_NUMBER, for dense_rank and for the final ORDER BY. ROW_LFDNR
        ' therefore counts 1..n in output order, while MangelNr repeats for rows that tie on both
        ' fields, e.g. two rows with the same ZU_RKV_ID and CRDAT get MangelNr 3 and 3 but
        ' ROW_LFDNR 3 and 4.
        Dim orderByFields As String = "pos.ZU_RKV_ID, mangel.CRDAT desc"
        ' Filled in as {2}, the fallback GEWERK_ID in the QRR_360CAMS join, so a 360 position with
        ' no ZU_RKV_GEWERK_ID is matched against cameras stored under 1001.
        Dim gewerkgewerk = 1001
        ' String.Format fills {0}, {1} and {2}, so any literal brace added to this text must be
        ' doubled. Location scope works by key prefix: @LigTab keeps 6 characters of ClassId 2
        ' keys, @ObjTab 10 of ClassId 3 keys and @GeschossTab 14 of ClassId 4 or 10 keys, and
        ' defect RKV_IDs are compared at the same lengths. Defects without an RKV_ID qualify
        ' through their pin's DWF path being one of the selected projects' plans. @MangelUidTab
        ' merges the explicit defect UIDs with the defect UIDs of the given position UIDs,
        ' skipping those already present. For 360 positions X and Y come from the camera when one
        ' matches, otherwise from the position.
        Dim sql As String = String.Format("
											declare @ObjTab as table(rkv_id varchar(10) primary key (rkv_id))
											insert into @ObjTab
											select distinct left(rkv_key,10) from fmsProject where ClassId = 3 and lower(id) in (select * from dbo.spSplitString(@fmsprojectid,';')) 

											declare @LigTab as table(rkv_id varchar(6) primary key (rkv_id))
											insert into @LigTab
											select distinct left(rkv_key,6) from fmsProject where ClassId = 2 and lower(id) in (select * from dbo.spSplitString(@fmsprojectid,';'))

											declare @PojectIDTab as table(id varchar(100) primary key (id))
											insert into @PojectIDTab
											select * from dbo.spSplitString(@fmsprojectid,';')

											declare @PlanDwfs as table(dwfName varchar(500) primary key (dwfName))
											insert into @PlanDwfs
											select distinct DWF_NAME from [dbo].[Q_fmsProjectWebPlan] 
											where id in (select id from  @PojectIDTab)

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
											select distinct left(rkv_key,14) from fmsProject where ClassId in (4,10) and lower(id) in (select id from @PojectIDTab)

											declare @MangNummerInternTab as table(id varchar(100) primary key (id))
											insert into @MangNummerInternTab
											select * from dbo.spSplitString(@mangNummerIntern,';')

											declare @MangNummerTab as table(id varchar(100) primary key (id))
											insert into @MangNummerTab
											select * from dbo.spSplitString(@mangNummer,';')
								
											declare @BaseUrl nvarchar(200)
											select top 1 @BaseUrl = [VALUE] from WebConfig where NAME = 'RKVView_URL'

											declare @MangProjectTab as table(id varchar(100) primary key (id))
											insert into @MangProjectTab
											select * from dbo.spSplitString(@mangProject,';')

											select
											lg.LIEGID, lg.Wirtschaftskoerper  + ' ' +  RKV.GetAttValue(area.ATTRIBUTES, 'BEZEICHNUNG:') as Projektname, lg.PLZ + ' ' + lg.Ort + '		' + lg.Strasse + ' ' + lg.Hausnr as Adresse,
											lkGew.VALUE_STR as MangelGewerk,
											fms.Name as Thema,
											lg.Wirtschaftskoerper,
											convert(varbinary(max),NULL) as HeaderBild,
											mangel.MANGEL_UID, mangel.RKV_ID
											,(case when pos.IS360 = 1 then isnull(cam.X, pos.X) else pos.X end) X ,(case when pos.IS360 = 1 then isnull(cam.Y, pos.Y) else pos.Y end) Y,
											fmsPlan.PLAN_ID,
											mangel.MANGEL_TEXT as MangelName,
											mangel.KOMMENTAR  as MangelBeschreibung,
											mangel.MASSNAHME_VERANLDT as MangelErledigBis,
											mangel.CRDAT as MangelErfasst,
											lkArt.VALUE_STR  as MangelKategorie,
											astat.StatusText as MangelStatus,
											MASSNAHME_VERANLDT as MangelErledigtBis,
											pos.POS_UID as POSITION_UID,
											atv.Auftragsnummer as Mangelnummer,convert(varbinary(max),NULL) as UebersichtBildGross, convert(varbinary(max),NULL) as UebersichtBildKlein,
											convert(varbinary(max),NULL) as  Bild1,convert(varbinary(max),NULL) as Bild2,'' as Bild1Name,'' as Bild2Name,'' as BildLR, fms.RKV_KEY 	
											,drin.VALUE_STR Dringlichkeit, fmsPlan.PROJECT_ID , @titel Titel, firm.Firma
											, qrr.TUERSNR TSNR, qrr.NUTZUNG, qrr.RAUMBUCHNUMMER
											, atv.Nummerintern NummerIntern, atv.Beginndatum atv_Beginndatum,atv.Endedatum atv_Endedatum
											, mangel.OERTLICHKEIT MangelOERTLICHKEIT
											,ROW_NUMBER() OVER (ORDER BY {0}) ROW_LFDNR
											,atv.NummerIntern mangelNummerIntern,fms.Name mangelEtage, coalesce(obj.Bez, fmsObj.Name) mangelObjekt
											,coalesce(pers.ident, mu.name, mu.[USER]) ERFASSERNAME
                      ,coalesce(merw.HauptNrBez + ' ' + merw.Klappe, merw.handy) ERFASSERTELEFONNUMMER
											,@BaseUrl + 'PlanView?project='+ lower(fmsPlan.PROJECT_ID) +'?selectId=' + convert( nvarchar(36), pos.POS_UID) PinUrl
											,dense_rank() OVER(ORDER BY {1} ) MangelNr
											,rkv.GetAttValue(area.attributes,'GAR-B-RAUMNUMMER:') VIEGARBRAUMNUMMER
											from T_FM_BAUDOKU_MANGEL mangel
											left join T_FM_BAUDOKU_POSITION pos on mangel.MANGEL_UID=pos.MANGEL_UID
											left join fmsProjectWebPlan fmsPlan on pos.DWF_PATH + '\' + pos.DWF_NAME = fmsPlan.DWF_NAME and fmsPlan.END_DATE is null
											left join fmsProject fms on fmsPlan.PROJECT_ID = fms.Id
											left join T_LIEGENSCHAFT lg on left(fms.RKV_KEY ,6) = lg.LIEGID
											left join ATV_Auftrag_Zuw atvZuw on lower(mangel.MANGEL_UID)=atvZuw.VALUE
											left join ATV_Auftrag atv on atvZuw.AuftragID = atv.ID
											left join ATV_Status astat on atv.StatusNum=astat.StatusNum
											left join ATV_Kategorie akat on atv.Kategorie = akat.ID
											left join bgh.rg_lookup lkArt on lkArt.ID=mangel.ART_UID
											left join bgh.rg_lookup lkGew on lkGew.ID=mangel.GEWERK
											left join T_ITEMS_AREA area on area.RKV_ID = pos.ZU_RKV_ID and area.END_DATE is NULL
											left join bgh.rg_lookup drin on mangel.DRINGLICHKEIT = drin.ID and drin.BEREICH = 'BauDokuMangel' and drin.SUBBEREICH = 'Dringlichkeiten'
											left join T_FIRMENVERWALTUNG firm on mangel.Firma = firm.AutoId
											left join QRR_360CAMS cam on isnull(pos.ZU_RKV_GEWERK_ID, {2}) = cam.GEWERK_ID and pos.ZU_RKV_ID = cam.RKV_ID and cam.END_DATE is null
											left join rkv.qrr_raum qrr on mangel.RKV_ID = qrr.RKV_ID
											left join fmsProject fmsObj on fmsObj.ClassId=3 and fmsObj.RKV_KEY=left(mangel.rkv_id,10) --fms.ParentId = fmsObj.id           
											left join T_OBJEKT obj on left(mangel.rkv_id,10) = obj.LIEGID + '-' + obj.OBJID --left(fms.RKV_KEY,6) = obj.LIEGID and SUBSTRING(fms.RKV_KEY,8,3) = obj.OBJID   
											LEFT JOIN ixUser mu on mangel.CRUID = mu.Id
                      LEFT JOIN T_FMS_Person pers on mu.PNR = pers.PNR
                      LEFT JOIN T_telvz_vwMitarbeiterErw merw on pers.PNR = merw.Id
											where
											(
												(
											(isnull(mangel.RKV_ID,'') = '' AND pos.DWF_PATH + '\' + pos.DWF_NAME in (select pdwf.dwfName from @PlanDwfs pdwf) )  --# alle Pins die keine RKV-ID haben und auf einem der Pläne positioniert wurden
												OR (left(mangel.RKV_ID ,14) in (select id from @GeschossTab ) ) --# alle Pins die in einem Raum und auf einem der Pläne positioniert wurden
												OR (mangel.RKV_ID in (select rkv_id from @ObjTab ) ) --# alle Pins die im Objekt und auf einem der Pläne positioniert wurden
												OR (mangel.RKV_ID in (select rkv_id from @LigTab ) ) --# alle Pins die in der Liegenschaft und auf einem der Pläne positioniert wurden
												)
											or @fmsprojectid is null
											)
											AND (lower(atv.StatusNum) in (select id from @FStatusFilterTab) or @statusfilter is null)
											AND (lower(mangel.ART_UID) in (select id from @ArtUidTab) or @artuids is null)
											AND ((lower(mangel.CRUID) in (select id from @UserIDTab) OR mangel.CHUID in (select id from @UserIDTab)) or @users is null)",
                                              orderByFields, orderByFields, gewerkgewerk) & ControlChars.NewLine

        ' The flag, False when unset, picks which pair of dates the von/bis range applies to:
        ' order begin/end dates or defect create/change dates. A row passes if either date of the
        ' pair lies in the half-open range [vdat, bdat), and a missing bound leaves that side
        ' open.
        If FMWebLayer.GetWebConfigBoolean(ds, "Baudoku_ReportFilterUseATVDat", False) = True Then
            sql &= "AND (((atv.Beginndatum >= @vdat or @vdat is null) AND (atv.Beginndatum < @bdat or @bdat is null)) OR ((atv.Endedatum >= @vdat or @vdat is null) AND (atv.Endedatum < @bdat or @bdat is null)))" & ControlChars.NewLine
        Else
            ' Checks defect creation or last change against the range. Each date is compared
            ' against both bounds, and the clause is met if either date falls inside.
            sql &= "AND (((mangel.CRDAT >= @vdat or @vdat is null) AND (mangel.CRDAT < @bdat or @bdat is null)) OR ((mangel.CHDAT >= @vdat or @vdat is null) AND (mangel.CHDAT < @bdat or @bdat is null)))" & ControlChars.NewLine
        End If

        ' Completion range on the order end date, half-open like the date range above. A defect
        ' with no linked order has a NULL end date, so it is dropped as soon as either completion
        ' bound is set.
        sql &= "AND (((atv.Endedatum >= @EredligungVon or @EredligungVon is null) AND (atv.Endedatum < @EredligungBis or @EredligungBis is null))" & ControlChars.NewLine
        sql &= "OR ((atv.Endedatum >= @EredligungVon or @EredligungVon is null) AND (atv.Endedatum < @EredligungBis or @EredligungBis is null)))" & ControlChars.NewLine
        ' The defect UID clause only applies when @muid or @maPosUid is given, and then only
        ' defects in the merged @MangelUidTab pass. With @exakterText 1 the name must match
        ' exactly, with 0 it is a LIKE substring search in which % and _ in the filter act as
        ' wildcards. The visibility clause has no null escape, so it always applies and drops
        ' defects whose level is below the parameter. The format call here only fills the ORDER
        ' BY.
        sql &= String.Format("AND ((mangel.dringlichkeit in (select id from @DringlichkeitTab)) or @dringlichkeit is null)
										AND ((mangel.gewerk in (select id from  @GewerkTab)) or @gewerk is null)
										AND ((mangel.gefaehrdung in (select id from @GefaerdungTab)) or @gefaehrdung is null)
										AND ((mangel.firma in (select id from @FirmaTab)) or @firma is null)
										AND ((lower(mangel.MANGEL_UID) in (select id from @MangelUidTab)) or (@muid is null and @maPosUid is null))
										AND ((mangel.MANGEL_TEXT = @namefilter and @exakterText = 1) or (mangel.MANGEL_TEXT like '%' + @namefilter + '%' and @exakterText = 0) or @namefilter is null)
										AND (mangel.FIRMA_TEXT like '%' + @firmaTextfilter + '%' or @firmaTextfilter is null)
										AND (mangel.VisibilityLevel >= @visibilityLevel)
										AND (lower(atv.Auftragsnummer) in (select id from @MangNummerTab) or @mangNummer is null)
										AND (lower(atv.NummerIntern) in (select id from @MangNummerInternTab) or @mangNummerIntern is null)
										AND (lower(mangel.ProjektID) in (select id from @MangProjectTab) or @mangProject is null)

										order by {0}  ", orderByFields) & ControlChars.NewLine

        ' Project scope is used only when project IDs are given and no explicit defect UIDs are.
        ' For example, IDs {a, b} with no MangelUids give "a;b", but adding MangelUids {x} gives
        ' DBNull. The location block then passes every row, and the UID filter alone decides.
        Dim fmsprojectid As Object = If(param.FMSProjectIDs?.Count > 0 AndAlso (param.MangelUids Is Nothing OrElse param.MangelUids.Count = 0), String.Join(";", param.FMSProjectIDs), DBNull.Value)
        ' Truncated to midnight of the start day, and the start day is included by the ">="
        ' comparisons.
        Dim vdat As Object = If(param.VonDatum Is Nothing, DBNull.Value, New Date(param.VonDatum.Value.Year, param.VonDatum.Value.Month, param.VonDatum.Value.Day))
        ' Moved to midnight of the following day and compared with "<", so a BisDatum at any time
        ' of day D includes all of day D and nothing after it.
        Dim bdat As Object = If(param.BisDatum Is Nothing, DBNull.Value, New Date(param.BisDatum.Value.Year, param.BisDatum.Value.Month, param.BisDatum.Value.Day).AddDays(1))
        ' Same end-of-day handling as bdat, for the completion range.
        Dim EredligungBis As Object = If(param.ErledigungBis Is Nothing, DBNull.Value, New Date(param.ErledigungBis.Value.Year, param.ErledigungBis.Value.Month, param.ErledigungBis.Value.Day).AddDays(1))
        ' Same start-of-day truncation as vdat, for the completion range.
        Dim EredligungVon As Object = If(param.ErledigungVon Is Nothing, DBNull.Value, New Date(param.ErledigungVon.Value.Year, param.ErledigungVon.Value.Month, param.ErledigungVon.Value.Day))
        ' A list that is Nothing makes "?.Count > 0" evaluate to Nothing, which If treats as
        ' False. Both a missing list and an empty list therefore become DBNull and disable that
        ' filter.
        Dim users As Object = If(param.Users?.Count > 0, String.Join(";", param.Users), DBNull.Value)
        Dim AuftragStatus As Object = If(param.AuftragStatus?.Count > 0, String.Join(";", param.AuftragStatus), DBNull.Value)
        Dim artuids As Object = If(param.MangelArtUIDs?.Count > 0, String.Join(";", param.MangelArtUIDs), DBNull.Value)
        Dim dringlichkeit As Object = If(param.Dringlichkeit?.Count > 0, String.Join(";", param.Dringlichkeit), DBNull.Value)
        Dim gewerk As Object = If(param.Gewerke?.Count > 0, String.Join(";", param.Gewerke), DBNull.Value)
        Dim gefaehrdung As Object = If(param.Gefaehrdung?.Count > 0, String.Join(";", param.Gefaehrdung), DBNull.Value)
        Dim firma As Object = If(param.Firmen?.Count > 0, String.Join(";", param.Firmen), DBNull.Value)
        Dim muid As Object = If(param.MangelUids?.Count > 0, String.Join(";", param.MangelUids), DBNull.Value)
        Dim maPosUid As Object = If(param.MangelPosUids?.Count > 0, String.Join(";", param.MangelPosUids), DBNull.Value)
        ' Nothing and empty strings both map to DBNull, so an empty text box does not filter.
        Dim namefilter = If(Not String.IsNullOrEmpty(param.NameFilter), param.NameFilter, DBNull.Value)
        Dim firmaTextfilter = If(Not String.IsNullOrEmpty(param.FirmaTextFilter), param.FirmaTextFilter, DBNull.Value)
        ' Passed as one string, but the SQL splits it on ';', so several numbers may be entered
        ' separated by semicolons. The same applies to NummerIntern.
        Dim mangNummer = If(Not String.IsNullOrEmpty(param.Nummer), param.Nummer, DBNull.Value)
        Dim mangNummerIntern = If(Not String.IsNullOrEmpty(param.NummerIntern), param.NummerIntern, DBNull.Value)
        Dim mangProject = If(param.BauprojektIDs?.Count > 0, String.Join(";", param.BauprojektIDs), DBNull.Value)

        ' Each @name used in the batch must be bound here under exactly that name. Note that
        ' AuftragStatus is bound as @statusfilter.
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@fmsprojectid", fmsprojectid))
        params.Add(ds.GetNewParameter("@vdat", vdat))
        params.Add(ds.GetNewParameter("@bdat", bdat))
        params.Add(ds.GetNewParameter("@EredligungBis", EredligungBis))
        params.Add(ds.GetNewParameter("@EredligungVon", EredligungVon))
        params.Add(ds.GetNewParameter("@users", users))
        params.Add(ds.GetNewParameter("@statusfilter", AuftragStatus))
        params.Add(ds.GetNewParameter("@artuids", artuids))
        params.Add(ds.GetNewParameter("@dringlichkeit", dringlichkeit))
        params.Add(ds.GetNewParameter("@gewerk", gewerk))
        params.Add(ds.GetNewParameter("@gefaehrdung", gefaehrdung))
        params.Add(ds.GetNewParameter("@firma", firma))
        params.Add(ds.GetNewParameter("@muid", muid))
        params.Add(ds.GetNewParameter("@maPosUid", maPosUid))
        ' Bound without a DBNull mapping, because the visibility clause has no "is null" escape.
        params.Add(ds.GetNewParameter("@visibilityLevel", param.VisibilityLevel))

        params.Add(ds.GetNewParameter("@namefilter", namefilter))
        params.Add(ds.GetNewParameter("@firmaTextfilter", firmaTextfilter))
        ' Only the values 1 and 0 select a name-match mode. Any other value with a name filter set
        ' lets no row through the name clause.
        params.Add(ds.GetNewParameter("@exakterText", param.ExakterText))
        params.Add(ds.GetNewParameter("@mangNummer", mangNummer))
        params.Add(ds.GetNewParameter("@mangNummerIntern", mangNummerIntern))
        params.Add(ds.GetNewParameter("@mangProject", mangProject))
        ' A missing title becomes an empty string, so the Titel column is empty rather than NULL.
        params.Add(ds.GetNewParameter("@titel", If(param.Titel, String.Empty)))

        ' The declarations, inserts and variable assignment produce no result sets, so the final
        ' SELECT alone forms the returned table. The batch runs with a timeout argument of 300.
        Return ds.RunQueryTimeOut(sql, 300, params.ToArray)

    End Function

#End Region

End Class
