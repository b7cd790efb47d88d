' Loads orders from ATV_Auftrag as one wide, flat DataTable and joins in their lookup data:
' category, area, status, effort, location, company, cost centre, staff phone details, contract
' documents and status-change times. The first query fills the maintenance-instance columns with
' empty placeholders and computes only each row's instance id from the assignment table. A second
' query then reads those instances by id, and their fields are copied into the first table in
' memory. Parameter binding, the optional filter clauses and both queries must run in that order,
' because the merge step reads the id column the first query produced.
Imports TORTERIO.XMLStructure

Partial Public Class FMAuftragsverwaltung

    ''' <summary>
    ''' Returns order rows filtered in one of three ways. When isSub is True, it returns the
    ''' children of the comma-separated ids whose IsPos equals isPos. Otherwise it returns the
    ''' orders whose ID is in ids, or every order when ids is empty. Rows with StatusNum 700 are
    ''' always left out. Columns are named alias_type_field, where the type tag is one of txt, num,
    ''' dez, dat, wahr, pnr or id. Several left joins are one-to-many (effort entries, assignments),
    ''' so one order can appear in more than one row.
    ''' </summary>
    Public Shared Function GetAtvUniverseData(ds As TORTERIODataSource, ids As String, Optional isSub As Boolean = False, Optional isPos As Boolean = False) As System.Data.DataTable

        ' Holds @aids and, in sub mode only, @ispos; the array is handed to RunQueryTimeOut
        ' together with the finished SQL text.
        Dim params As New List(Of System.Data.Common.DbParameter)
        ' The query copies the @aids parameter into a local nvarchar(max) @ids, and the filter
        ' clauses appended below refer to that local. The base text ends with "where 1 = 1 and
        ' atv.StatusNum <> 700", so every appended piece must begin with " and" or " order by".
        ' Because <> is never true against NULL, rows whose StatusNum is NULL are excluded as
        ' well. The ins_* columns and dox_txt_hidfullname are selected as '' only so that the
        ' DataTable contains those columns for the later merge; ins_num_INS_ID and ins_txt_INS_ID
        ' are filled only when the assignment row's KEY is 'MTID'.
        Dim mySql = "declare @ids nvarchar(max)
								select @ids = @aids
								
								select 
								atv.AddRooms as [atv_txt_AddRooms], 
								atv.Anlage as [atv_txt_Anlage], 
								ISNULL(TORTERIO_dox.GetFullElementName(zuw.HID,' - ',0 ),atv.Anlage) as [atv_txt_AnlageName],
								atv.Antragnr as [atv_txt_Antragnr], 
								atv.AnwaltGegner as [atv_txt_AnwaltGegner], 
								atv.AnwaltNOE as [atv_txt_AnwaltNOE], 
								atv.Anweisungen as [atv_txt_Anweisungen], 
								atv.Auftraggeber as [atv_pnr_Auftraggeber], 
								atv.Auftragsnummer as [atv_txt_Auftragsnummer], 
								atv.AUFTRAGSNUMMER_JAHR as [atv_txt_AUFTRAGSNUMMER_JAHR], 
								atv.AUFTRAGSNUMMER_NUMMER as [atv_txt_AUFTRAGSNUMMER_NUMMER], 
								atv.Aufwand as [atv_dez_Aufwand], 
								atv.Ausfuehrende as [atv_pnr_Ausfuehrende], 
								atv.Bearbeiter as [atv_pnr_Bearbeiter], 
								atv.Beginndatum as [atv_dat_Beginndatum], 
								atv.Bemerkung as [atv_txt_Bemerkung], 
								atv.Bereich as [atv_num_Bereich], 
								atv.Berufungsgericht as [atv_txt_Berufungsgericht], 
								atv.Dienststelle as [atv_txt_Dienststelle], 
								atv.DION as [atv_wahr_DION], 
								atv.EditID as [atv_num_EditID], 
								atv.Endedatum as [atv_dat_Endedatum], 
								atv.Entscheidungsbegruendung as [atv_txt_Entscheidungsbegruendung], 
								atv.EntscheidungsbegruendungBerufung as [atv_txt_EntscheidungsbegruendungBerufung], 
								atv.Erledigungsdatum as [atv_dat_Erledigungsdatum], 
								atv.Erstgericht as [atv_txt_Erstgericht], 
								atv.Firma as [atv_num_Firma], 
								atv.FirmaAnsprechId as [atv_num_FirmaAnsprechId], 
								atv.FirmaPostId as [atv_num_FirmaPostId], 
								pers.Email as atv_txt_FirmaPostMail,

								atv.FolgeAuftrag as [atv_wahr_FolgeAuftrag], 
								atv.gendat as [atv_dat_gendat], 
								atv.Genehmigungspflicht as [atv_wahr_Genehmigungspflicht], 
								atv.GenPfl as [atv_txt_GenPfl], 
								atv.GenTyp as [atv_num_GenTyp], 
								atv.Geschaedigter as [atv_txt_Geschaedigter], 
								atv.GewaehrEnde as [atv_dat_GewaehrEnde], 
								atv.IAntrag as [atv_wahr_IAntrag], 
								atv.ID as [atv_num_ID], 
								atv.InterneVerrechnung as [atv_wahr_InterneVerrechnung], 
								atv.IsPos as [atv_wahr_IsPos], 
								atv.IsPrinted as [atv_wahr_IsPrinted], 
								atv.IsSammelAuftrag as [atv_wahr_IsSammelAuftrag], 
								atv.IsSentToExternal as [atv_wahr_IsSentToExternal], 
								atv.Kategorie as [atv_num_Kategorie], 
								atv.Klagsentscheidung as [atv_txt_Klagsentscheidung], 
								atv.KlagsentscheidungBerufung as [atv_txt_KlagsentscheidungBerufung], 
								atv.KostenGesch as [atv_dez_KostenGesch], 
								atv.Kostenstelle as [atv_txt_Kostenstelle], 
								atv.Kurztitel as [atv_txt_Kurztitel], 
								atv.Langtitel as [atv_txt_Langtitel], 
								atv.MaxVergabe as [atv_txt_MaxVergabe], 
								atv.Meldedatum as [atv_dat_Meldedatum], 
								atv.NummerIntern as [atv_txt_NummerIntern], 
								atv.OKategorie as [atv_num_OKategorie], 
								atv.Organisationseinheit as [atv_txt_Organisationseinheit], 
								atv.ParentID as [atv_num_ParentID], 
								atv.Prioritaet as [atv_num_Prioritaet], 
								atv.Projekt as [atv_txt_Projekt], 
								atv.Reserven as [atv_dez_Reserven], 
								atv.Schadensfeststeller as [atv_txt_Schadensfeststeller], 
								atv.Schadensfeststeller as [atv_pnr_Schadensfeststeller], 
								atv.Schadensnummer as [atv_txt_Schadensnummer], 
								atv.SonstKosten as [atv_dez_SonstKosten], 
								atv.Standort as [atv_txt_Standort], 
								atv.StatusBem as [atv_txt_StatusBem], 
								atv.StatusNum as [atv_num_StatusNum], 
								atv.TechBemerkung as [atv_txt_TechBemerkung], 
								atv.VergabeTyp as [atv_txt_VergabeTyp], 
								atv.Vertragsleistung as [atv_wahr_Vertragsleistung], 
								atv.Wiedervorlagedatum as [atv_dat_Wiedervorlagedatum], 
								atv.Zahlung as [atv_dez_Zahlung], 
								atv.ZeitGesch as [atv_dez_ZeitGesch],
								atv.CRUID as [atv_id_ErstellungsBenutzer], 
								ixUsrCr.Name as [atv_txt_ErstellungsBenutzer], 
								atv.CRDAT as [atv_dat_ErstellungsDatum], 
								atv.CHUID as [atv_id_AenderungsBenutzer], 
								ixUsrCh.Name as [atv_txt_AenderungsBenutzer], 
								atv.CHDAT as [atv_dat_AenderungsDatum], 
								auf.EinheitID as [auf_num_EinheitID], 
								auf.ID as [auf_num_ID], 
								auf.Kosten as [auf_txt_Kosten], 
								auf.Tarif as [auf_txt_Tarif], 
								auf.Kosten as [auf_dez_Kosten], 
								auf.Tarif as [auf_dez_Tarif], 
								auf.Typ as [auf_txt_Typ], 
								auf.Wert as [auf_dez_Wert],
								auf.WertVorgabe as [auf_dez_WertVorgabe],
								auft.Typbezeichnung as [auft_txt_Typbezeichnung], 
								sta.StatusNum as sta_num_StatusNum,
								sta.StatusText as sta_txt_StatusText,
								sta.ClosedState as sta_wahr_ClosedState,
								sta.PrintedState as sta_wahr_PrintedState,
								sta.Color as sta_txt_Color,
								sta.IsClosedTechnically as sta_wahr_IsClosedTechnically,
								sta.IsClosedBusiness as sta_wahr_IsClosedBusiness,
								ber.AllowNewAuftrag as [ber_wahr_AllowNewAuftrag], 
								ber.DefaultTitle as [ber_txt_DefaultTitle], 
								ber.EditID as [ber_num_EditID], 
								ber.ID as [ber_num_ID], 
								ber.IsDefault as [ber_wahr_IsDefault], 
								ber.Name as [ber_txt_Name], 
								ber.Sort as [ber_txt_Sort],
								kat.IsOKategorie as [kat_wahr_IsOKategorie], 
								kat.IsPos as [kat_wahr_IsPos], 
								kat.Kategorie as [kat_txt_Kategorie], 
								kat.OKategorie as [kat_num_OKategorie], 
								okat.IsOKategorie as [okat_wahr_IsOKategorie], 
								okat.IsPos as [okat_wahr_IsPos], 
								okat.Kategorie as [okat_txt_Kategorie], 
								--pro.ClassId as [pro_num_ClassId], 
								--pro.DWF as [pro_txt_DWF], 
								--pro.Dwg as [pro_txt_Dwg], 
								--pro.DX as [pro_dez_DX], 
								--pro.DY as [pro_dez_DY], 
								--pro.Enabled as [pro_txt_Enabled], 
								--pro.FloorId as [pro_num_FloorId], 
								--pro.Id as [pro_num_Id], 
								--pro.LegendId as [pro_num_LegendId], 
								--pro.Mwf as [pro_txt_Mwf], 
								pro.Name as [pro_txt_Name], 
								--pro.Name2 as [pro_txt_Name2], 
								--pro.NameSORT as [pro_txt_NameSORT], 
								--pro.ParentId as [pro_num_ParentId], 
								--pro.RKV as [pro_txt_RKV], 
								--pro.RKV_KEY as [pro_txt_RKV_KEY], 
								--pro.Tooltip as [pro_txt_Tooltip], 
								--pro.X as [pro_dez_X], 
								--pro.Y as [pro_dez_Y], 
								raum.BODENBELAG as [raum_txt_BODENBELAG], 
								raum.DWG_NAME as [raum_txt_DWG_NAME], 
								raum.FLAECHE as [raum_dez_FLAECHE], 
								raum.HANDLE as [raum_txt_HANDLE], 
								raum.HOEHE as [raum_txt_HOEHE], 
								raum.ID as [raum_num_ID], 
								raum.NUTZUNG as [raum_txt_NUTZUNG], 
								raum.RAUMBUCHNUMMER as [raum_txt_RAUMBUCHNUMMER],
								raum.TUERSNR as [raum_txt_TUERSNR], 
								fir.Adresse as [fir_txt_Adresse], 
								fir.AktiveBeziehung as [fir_wahr_AktiveBeziehung], 
								fir.AnkoNr as [fir_txt_AnkoNr], 
								fir.Ansp1 as [fir_txt_Ansp1], 
								fir.Ansp2 as [fir_txt_Ansp2], 
								fir.AraNr as [fir_txt_AraNr],
								fir.Bemerkung as [fir_txt_Bemerkung], 
								fir.Betreuer as [fir_txt_Betreuer],  
								fir.Email as [fir_txt_Email], 
								fir.Email1 as [fir_txt_Email1], 
								fir.Email2 as [fir_txt_Email2], 
								fir.Fax as [fir_txt_Fax], 
								fir.Fax1 as [fir_txt_Fax1], 
								fir.Fax2 as [fir_txt_Fax2], 
								fir.Firma as [fir_txt_Firma], 
								fir.Firmenbuchnr as [fir_txt_Firmenbuchnr], 
								fir.FirmenUID as [fir_txt_FirmenUID], 
								fir.Funktion1 as [fir_txt_Funktion1], 
								fir.Funktion2 as [fir_txt_Funktion2], 
								fir.geloescht as [fir_wahr_geloescht], 
								fir.Gewerk as [fir_txt_Gewerk], 
								fir.Handy as [fir_txt_Handy], 
								fir.Handy1 as [fir_txt_Handy1], 
								fir.Handy2 as [fir_txt_Handy2], 
								fir.Homepage as [fir_txt_Homepage], 
								fir.Kommentar as [fir_txt_Kommentar], 
								fir.Kundennr as [fir_txt_Kundennr], 
								fir.LiegID as [fir_txt_LiegID], 
								fir.Ort as [fir_txt_Ort], 
								fir.PLZ as [fir_txt_PLZ], 
								fir.Projekt as [fir_wahr_Projekt], 
								fir.Tel as [fir_txt_Tel], 
								fir.Tel1 as [fir_txt_Tel1], 
								fir.Tel2 as [fir_txt_Tel2], 
								fir.tel2Firma as [fir_txt_tel2Firma], 
								fir.UIDNummer as [fir_txt_UIDNummer], 
								fir.Zahlungsbedingungen as [fir_txt_Zahlungsbedingungen], 
								kos.BEREICH as [kos_txt_BEREICH], 
								kos.BESCHREIBUNG as [kos_txt_BESCHREIBUNG], 
								kos.GÜLTIGAB as [kos_dat_GÜLTIGAB], 
								kos.GÜLTIGBIS as [kos_dat_GÜLTIGBIS],
								kos.NAME as [kos_txt_NAME], 
								kos.OGROUP as [kos_txt_OGROUP], 
								kos.UGROUP as [kos_txt_UGROUP], 
								kos.VERWANTWORTLICHE as [kos_txt_VERWANTWORTLICHE], 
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
								--ins.[DESCRIPTION] as ins_txt_DESCRIPTION,
								--ins.COMMENT as ins_txt_COMMENT,
								--ins.NUMBER as ins_txt_NUMBER,
								--ins.ITYPE_INTERVALLNAME as ins_txt_ITYPE_INTERVALLNAME,
								--ins.MTTYPE_TYPENAME as ins_txt_MTTYPE_TYPENAME,
								--ins.MTGRUNDLAGE_Name as ins_txt_MTGRUNDLAGE_Name,
								--ins.AUFTRAGGEBER_NAME as ins_txt_AUFTRAGGEBER_NAME,
								--ins.FIRMA_NAME as ins_txt_FIRMA_NAME,
								--ins.MA_RANGES_NAMES as ins_txt_MA_RANGES_NAMES,
								--ins.ExterneWartungsID as ins_txt_ExterneWartungsID,
								--ins.INS_ID as ins_txt_INS_ID,
								--dbo.FromX14Date(ins.INS_DATESTART) as ins_dat_INS_DATESTART,
								--dbo.FromX14Date(ins.INS_DATELAST) as ins_dat_INS_DATELAST,
								--dbo.FromX14Date(ins.INS_DATEMT) as ins_dat_INS_DATEMT,
								--dbo.FromX14Date(ins.INS_DATEREMIND) as ins_dat_INS_DATEREMIND,
								--case ins.INS_STATE 
								--        when 10 then 'Offen'
								--        when 20 then 'Abgebrochen'
								--        when 70 then 'nicht durchgeführt'
								--        when 90 then 'Abgeschlossen'
								--        when 30 then 'nicht gestarted'
								--        when 40 then 'Zurückgestellt'
								--        when 50 then 'Überschritten'
								--        when 60 then 'Anstehend'
								--        when 80 then 'Bedarfswartung durchgeführt'
								--End as ins_txt_INS_STATE,
								--ins.INS_COMMENT as ins_txt_INS_COMMENT,
								--ins.INS_DATEPROCESSED as ins_txt_INS_DATEPROCESSED,
								--ins.CATEGORY as ins_txt_CATEGORY,

								-- LM PIDX Grunddaten
								isnull(p.name,'') as dox_txt_PIDX_NAME,
								isnull(p.hid,'') as dox_txt_PIDX_HID,
								isnull(lower(p.uid),'') as dox_txt_PIDX_UID,
								isnull(p.serialnr2,'') as dox_txt_PIDX_SERIALNR2,
								
								-- LM wird dann abgefragt join dauert ewig
								'' as dox_txt_hidfullname,    
								'' as ins_num_INTERVALL,
								'' as ins_txt_NAME,
								'' as ins_txt_DESCRIPTION,
								'' as ins_txt_COMMENT,
								'' as ins_txt_NUMBER,
								'' as ins_txt_ITYPE_INTERVALLNAME,
								'' as ins_txt_MTTYPE_TYPENAME,
								'' as ins_txt_MTGRUNDLAGE_Name,
								'' as ins_txt_AUFTRAGGEBER_NAME,
								'' as ins_txt_FIRMA_NAME,
								'' as ins_txt_MA_RANGES_NAMES,
								'' as ins_txt_ExterneWartungsID,
								case when zuw.[KEY] = 'MTID' then convert(int,zuw.[VALUE]) else NULL end as ins_num_INS_ID,
								case when zuw.[KEY] = 'MTID' then zuw.[VALUE] else NULL end as ins_txt_INS_ID,
								'' as ins_dat_INS_DATESTART,
								'' as ins_dat_INS_DATELAST,
								'' as ins_dat_INS_DATEMT,
								'' as ins_dat_INS_DATEREMIND,
								'' ins_txt_INS_STATE,
								'' as ins_txt_INS_COMMENT,
								'' as ins_txt_INS_DATEPROCESSED,
								'' as ins_txt_CATEGORY,

								ein.Einheit as ein_txt_Einheit,
								prio.Name as prio_txt_Name,
								firmag.AnkoNr as atv_txt_AuftraggeberAnkoNr,

								telaus.hauptnrbez as atv_txt_AusfuehrendeHauptNummer,
								telaus.Klappe as atv_txt_AusfuehrendeKlappe,
								telaus.Zimmer as atv_txt_AusfuehrendeZimmer,
								telaus.Email as atv_txt_AusfuehrendeEmail,



								telag.hauptnrbez as atv_txt_AuftraggeberHauptNummer,
								telag.Klappe as atv_txt_AuftraggeberKlappe,
								telag.Zimmer as atv_txt_AuftraggeberZimmer,
								telag.Email as atv_txt_AuftraggeberEmail,

								telbearb.hauptnrbez as atv_txt_BearbeiterHauptNummer,
								telbearb.Klappe as atv_txt_BearbeiterKlappe,
								telbearb.Zimmer as atv_txt_BearbeiterZimmer,
								telbearb.Email as atv_txt_BearbeiterEmail,

								pmdoc.AutoID as [pmdoc_num_AutoID],
								pmdoc.Bezeichnung as [pmdoc_txt_Bezeichnung],
								firPMDocGeber.Firma as [FirmaNehmer_txt_Firma],
								firPMDocNehmer.Firma as [FirmaGeber_txt_Firma],
								pmver.Vertragsart as [pmver_txt_Vertragsart],
								chtdates.MinUpdate [atv_dat_first_state_changed],
								chtdates.maxUpdate [atv_dat_last_state_changed],
								case when not atv.beginndatum is null and not chtdates.MinUpdate is null then datediff(MINUTE, atv.beginndatum,chtdates.MinUpdate) else NULL end [atv_dat_first_state_changed_diffmin],
								case when not atv.beginndatum is null and not chtdates.maxUpdate is null then datediff(MINUTE, atv.beginndatum,chtdates.maxUpdate) else NULL end [atv_dat_last_state_changed_diffmin],

								posTemplKat.NAME_KURZ as [tlk_txt_name_kurz]

								from ATV_Auftrag atv
								left join T_FIRMENVERWALTUNG_ANSPRECHPARTNER pers on pers.AutoID = atv.FirmaPostId
								left join ATV_Kategorie as kat on atv.Kategorie = kat.ID
								left join ATV_Kategorie as okat on atv.OKategorie = okat.ID
								left join ATV_Bereich as ber on atv.Bereich = ber.ID

								left join ATV_Status as sta on atv.StatusNum = sta.StatusNum

								left join ATV_Aufwand as auf on atv.id = auf.AuftragID
								left join ATV_Aufwand_Typ as auft on auf.Typ = auft.Autoid  

								left join ATV_Einheit as ein on auf.EinheitID = ein.ID  
								left join ATV_Prioritaet as prio on atv.Prioritaet = prio.ID  

								left join T_LIEGENSCHAFT as lig on SUBSTRING(atv.Standort,0,7) = lig.LIEGID
								left join T_OBJEKT as obj on SUBSTRING(atv.Standort,8,3) = obj.OBJID and SUBSTRING(atv.Standort,0,7) = obj.LIEGID
								left join fmsProject as pro on pro.RKV_KEY = SUBSTRING(atv.Standort,0,11) 
								left join rkv.QRR_RAUM as raum on atv.Standort = raum.RKV_ID

								left join T_KOSTEN as kos on atv.Kostenstelle = kos.ID
								left join T_FIRMENVERWALTUNG as fir on atv.Firma = fir.AutoId

								left join ATV_Auftrag_Zuw as zuw on atv.ID = zuw.AuftragID
								left join ATV_Auftrag_Zuw_Typed as zuwHID on atv.ID = zuwHID.AuftragID
								left join torterio_dox.pidx p on zuwHID.PIDX_UID = p.UID

								--left join TORTERIO_dox.OT_MT_INSTANCES ins on case when zuw.[KEY] = 'MTID' THEN zuw.[VALUE] ELSE '-1' END = lower(ins.ID)
								left join TORTERIO_dox.OT_MT_INSTANCES ins on zuwhid.ASSIGN_VALUE_INT = ins.ID and zuwHID.ASSIGN_TYPE='MTID'
								left join 
								(
									select pmasg.*,
									case when not opt.OptionBis is null
									then
										case when opt.OptionBis > GETDATE() then 'G' else 'A' end
									else
										case when (pmdoc.LaufzeitBis > GETDATE() or pmdoc.LaufzeitBis is null) and isnull(pmver.VertragGekuendigt ,0) = 0
										then 'G' else 'A' end
									end as Status
									from T_PM_DOC_ASSIGN pmasg
									inner join T_PM_DOC pmdoc on pmdoc.AutoID=pmasg.DOC_ID
									left join T_PM_VERTRAG pmver on pmdoc.AutoID = pmver.VertragsID
									left join (
									select VertragsID,OptionBis, ROW_NUMBER() OVER (partition by VertragsID order by optionbis desc) as rownum 
									from T_PM_OPTION
									where OptionGezogen=1
									) as opt on pmdoc.AutoID = opt.VertragsID and opt.rownum=1
									where isnull(lower(ASSIGN_UID),'') <> ''
								) pmasg on zuw.HID = pmasg.HID and not ins.ASSIGN_UID is null and ins.ASSIGN_UID = pmasg.ASSIGN_UID and pmasg.Status='G'
								left join T_PM_DOC pmdoc on pmasg.DOC_ID=pmdoc.AutoID
								left join T_PM_VERTRAG pmver on pmdoc.AutoID = pmver.VertragsID


								left join T_FIRMENVERWALTUNG firPMDocGeber on pmdoc.AuftraggeberID = firPMDocGeber.AutoId
								left join T_FIRMENVERWALTUNG firPMDocNehmer on pmdoc.AuftragnehmerID = firPMDocNehmer.AutoId

								left join T_FMS_Person peraus on atv.Ausfuehrende = peraus.PNR
								left join T_FMS_Person persag on atv.Auftraggeber = persag.PNR
								left join T_FMS_Person persbearb on atv.Bearbeiter = persbearb.PNR

								left join T_FIRMENVERWALTUNG as firmag on persag.DZWK = firmag.AutoId

								left join T_telvz_vwMitarbeiterErw telaus on LEFT(atv.Ausfuehrende,7) = telaus.Id
								left join T_telvz_vwMitarbeiterErw telag on LEFT(atv.Auftraggeber,7) = telag.Id
								left join T_telvz_vwMitarbeiterErw telbearb on LEFT(atv.Bearbeiter,7) = telbearb.Id

				--left join TORTERIO_DOX.MT_INSLIST_ALLSTATES as ins on zuw.[VALUE] = convert(nvarchar(100),ins.INS_ID) 

								left join
								(
									select min(UpdateDate) as MinUpdate ,max(updatedate) maxUpdate,PrimaryKeyValue
									from T_FM_CHANGETRACKING where TableName='ATV_Auftrag' and FieldName='[StatusNum]' and CHARINDEX('@',username)>0
									group by PrimaryKeyValue
								) as chtdates on lower(atv.id)=chtdates.PrimaryKeyValue

								left join ATV_Pos_Template_Assign postemplasg on atv.RefID = postemplasg.POS_ID
								left join [dbo].[ATV_Pos_Template] posTempl on postemplasg.TEMPLATE_POS_UID = posTempl.[TEMPLATE_POS_UID]
								left join [dbo].[ATV_Pos_Template_Katalog] posTemplKat on posTempl.[KATALOG_UID] = posTemplKat.[KATALOG_UID]
								left join ixUser as ixUsrCr on atv.cruid = ixUsrCr.id
								left join ixUser as ixUsrCh on atv.chuid = ixUsrCh.id

								where 1 = 1 and atv.StatusNum <> 700 
"

        ' @aids is always bound, even in plain mode with empty ids, because the SQL prologue
        ' always assigns @ids from @aids.
        params.Add(ds.GetNewParameter("@aids", ids))

        ' Sub mode selects children by ParentID instead of by ID, limits them to the requested
        ' IsPos flag and sorts them. Only this branch adds an ORDER BY, so rows from the other
        ' branch come back in no guaranteed order.
        If isSub Then
            ' isPos is bound as a parameter and compared with atv.IsPos, so a False argument
            ' returns only non-position children.
            params.Add(ds.GetNewParameter("@ispos", isPos))
            ' Each list entry from dbo.spSplitString is matched through its PNR column. With ids
            ' "12,15", children of orders 12 and 15 are returned.
            mySql &= " and atv.ParentID in (select PNR from dbo.spSplitString(@ids,',') )
"
            ' Each fragment starts with a space and ends with a line break, so the concatenated
            ' clauses stay separated from the text before them.
            mySql &= " and atv.IsPos = @ispos 
"
            ' The ORDER BY has to be appended after all filter clauses, because nothing may follow
            ' it in the statement.
            mySql &= " order by atv.ParentID,atv.Kurztitel,atv.Langtitel
"
        Else
            ' An empty ids string adds no ID restriction, so the query returns every order whose
            ' status is not 700. A non-empty list such as "12,15" keeps orders 12 and 15, possibly
            ' as several rows each because of the one-to-many joins.
            If ids <> String.Empty Then
                mySql &= " and atv.ID in (select PNR from dbo.spSplitString(@ids,',') ) 
"
            End If
        End If

        ' Runs the assembled statement with 10 * 60 = 600 as the timeout argument and the
        ' collected parameters. The result table is both the return value and the target of the
        ' merge below.
        Dim ret = ds.RunQueryTimeOut(mySql, 10 * 60, params.ToArray)


        ' Gathers the distinct instance ids, as text, found in the first result. Joined rows can
        ' repeat the same id, and the set keeps each one only once.
        Dim insids As New HashSet(Of String)
        For Each row As DataRow In ret.Rows
            ' The id is NULL when the order has no assignment row or when its assignment key is
            ' not 'MTID'; such rows take no part in the merge.
            If Not IsDBNull(row("ins_num_INS_ID")) Then
                Dim insid As String = row("ins_num_INS_ID").ToString
                If Not insids.Contains(insid) Then
                    insids.Add(insid)
                End If
            End If
        Next

        ' When no row carries an instance id, the second query is skipped entirely. The ins_*
        ' placeholders then stay empty, and the PIDX columns keep the values from the first
        ' query's pidx join.
        If (insids.Count > 0) Then

            ' The column aliases match the placeholder names of the first query, so values can be
            ' copied across by name. INS_STATE codes are turned into text by the CASE, and a code
            ' not listed there yields NULL. The four date columns go through dbo.FromX14Date. Here
            ' @ids is a real parameter filtered through dbo.spSplitString, not a declared local.
            mySql = "select 
				ins.INS_ID,

				ins.PIDX_NAME as dox_txt_PIDX_NAME,
				ins.PIDX_HID as dox_txt_PIDX_HID,
				ins.PIDX_UID as dox_txt_PIDX_UID,
				ins.hidfullname as dox_txt_hidfullname,    
				ins.INTERVALL as ins_num_INTERVALL,
				ins.[NAME] as ins_txt_NAME,
				ins.[DESCRIPTION] as ins_txt_DESCRIPTION,
				ins.COMMENT as ins_txt_COMMENT,
				ins.NUMBER as ins_txt_NUMBER,
				ins.ITYPE_INTERVALLNAME as ins_txt_ITYPE_INTERVALLNAME,
				ins.MTTYPE_TYPENAME as ins_txt_MTTYPE_TYPENAME,
				ins.MTGRUNDLAGE_Name as ins_txt_MTGRUNDLAGE_Name,
				ins.AUFTRAGGEBER_NAME as ins_txt_AUFTRAGGEBER_NAME,
				ins.FIRMA_NAME as ins_txt_FIRMA_NAME,
				ins.MA_RANGES_NAMES as ins_txt_MA_RANGES_NAMES,
				ins.ExterneWartungsID as ins_txt_ExterneWartungsID,
				ins.INS_ID as ins_txt_INS_ID,
				dbo.FromX14Date(ins.INS_DATESTART) as ins_dat_INS_DATESTART,
				dbo.FromX14Date(ins.INS_DATELAST) as ins_dat_INS_DATELAST,
				dbo.FromX14Date(ins.INS_DATEMT) as ins_dat_INS_DATEMT,
				dbo.FromX14Date(ins.INS_DATEREMIND) as ins_dat_INS_DATEREMIND,
				case ins.INS_STATE 
								when 10 then 'Offen'
								when 20 then 'Abgebrochen'
								when 70 then 'nicht durchgeführt'
								when 90 then 'Abgeschlossen'
								when 30 then 'nicht gestarted'
								when 40 then 'Zurückgestellt'
								when 50 then 'Überschritten'
								when 60 then 'Anstehend'
								when 80 then 'Bedarfswartung durchgeführt'
				End as ins_txt_INS_STATE,
				ins.INS_COMMENT as ins_txt_INS_COMMENT,
				ins.INS_DATEPROCESSED as ins_txt_INS_DATEPROCESSED,
				ins.CATEGORY as ins_txt_CATEGORY

				from torterio_dox.MT_INSLIST_ALLSTATES ins where ins.INS_ID in (select PNR from dbo.spSplitString(@ids,','))"

            ' Builds the id list for the second query, for example {"101","205"} becomes
            ' "101,205".
            Dim myInsIds As String = Join(insids.ToArray, ",")

            ' Uses the same 600 timeout argument as the first query and binds only @ids.
            Dim insRet = ds.RunQueryTimeOut(mySql, 10 * 60, ds.GetNewParameter("@ids", myInsIds))

            ' Indexes the instance rows by integer id so that each order row needs only a single
            ' lookup. If the view returns the same id twice, the first row is kept.
            Dim insData As New Dictionary(Of Integer, DataRow)

            For Each row As DataRow In insRet.Rows
                ' INS_ID is converted from the row's object value to Integer, which matches the
                ' int key computed by the first query's convert.
                Dim insid As Integer = row("INS_ID")
                If Not insData.ContainsKey(insid) Then
                    insData.Add(insid, row)
                End If
            Next


            ' Second pass over the order rows: each row whose instance id was found receives that
            ' instance's fields. Rows whose id is missing from the view keep their placeholders
            ' and their first-query PIDX values.
            For Each row In ret.Rows
                If Not IsDBNull(row("ins_num_INS_ID")) Then
                    ' ins_num_INS_ID came from convert(int,…), so it converts to Integer and
                    ' matches the dictionary key.
                    Dim insid As Integer = row("ins_num_INS_ID")
                    If insData.ContainsKey(insid) Then
                        Dim insrow = insData(insid)
                        ' These PIDX values replace the ones the first query took from the pidx
                        ' join through ATV_Auftrag_Zuw_Typed, so the instance view's values win
                        ' for every matched row.
                        row("dox_txt_PIDX_NAME") = insrow("dox_txt_PIDX_NAME")
                        row("dox_txt_PIDX_HID") = insrow("dox_txt_PIDX_HID")
                        row("dox_txt_PIDX_UID") = insrow("dox_txt_PIDX_UID")
                        row("dox_txt_hidfullname") = insrow("dox_txt_hidfullname")
                        row("ins_num_INTERVALL") = insrow("ins_num_INTERVALL")
                        row("ins_txt_NAME") = insrow("ins_txt_NAME")
                        row("ins_txt_DESCRIPTION") = insrow("ins_txt_DESCRIPTION")
                        row("ins_txt_COMMENT") = insrow("ins_txt_COMMENT")
                        row("ins_txt_NUMBER") = insrow("ins_txt_NUMBER")
                        row("ins_txt_ITYPE_INTERVALLNAME") = insrow("ins_txt_ITYPE_INTERVALLNAME")
                        row("ins_txt_MTTYPE_TYPENAME") = insrow("ins_txt_MTTYPE_TYPENAME")
                        row("ins_txt_MTGRUNDLAGE_Name") = insrow("ins_txt_MTGRUNDLAGE_Name")
                        row("ins_txt_AUFTRAGGEBER_NAME") = insrow("ins_txt_AUFTRAGGEBER_NAME")
                        row("ins_txt_FIRMA_NAME") = insrow("ins_txt_FIRMA_NAME")
                        row("ins_txt_MA_RANGES_NAMES") = insrow("ins_txt_MA_RANGES_NAMES")
                        row("ins_txt_ExterneWartungsID") = insrow("ins_txt_ExterneWartungsID")
                        row("ins_txt_INS_ID") = insrow("ins_txt_INS_ID")
                        row("ins_dat_INS_DATESTART") = insrow("ins_dat_INS_DATESTART")
                        row("ins_dat_INS_DATELAST") = insrow("ins_dat_INS_DATELAST")
                        row("ins_dat_INS_DATEMT") = insrow("ins_dat_INS_DATEMT")
                        row("ins_dat_INS_DATEREMIND") = insrow("ins_dat_INS_DATEREMIND")
                        row("ins_txt_INS_STATE") = insrow("ins_txt_INS_STATE")
                        row("ins_txt_INS_COMMENT") = insrow("ins_txt_INS_COMMENT")
                        row("ins_txt_INS_DATEPROCESSED") = insrow("ins_txt_INS_DATEPROCESSED")
                        row("ins_txt_CATEGORY") = insrow("ins_txt_CATEGORY")

                    End If
                End If
            Next

            ' Marks all merged edits as accepted, so callers that check row state or call
            ' GetChanges see the table as unmodified rather than as pending updates.
            ret.AcceptChanges()

        End If


        ' Returns the table with the instance fields merged in. Rows without an instance match
        ' still carry empty strings in the ins_* columns.
        Return ret
    End Function

End Class
