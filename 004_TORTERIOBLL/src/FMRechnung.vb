' Builds a DataSet of invoices with their position rows and attached documents, plus one flattened
' table for reporting. GetInvoiceUniverse calls GetInvoiceUniverseData twice: first for invoice
' headers filtered by AutoID, then for position rows filtered by ParentID. It then asks
' FMDocuments for the document rows. Child rows are grouped into runs and stored as DataRow arrays
' in two extra columns of the header rows, keyed through a dictionary of header AutoIDs. Finally
' each header is copied into the "Gesamt" table once per position. The table and array column
' names all come from the RechnungUniTableNames constants.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Secure.Interface
Imports TORTERIOObjectLibrary
Imports TORTERIO.XMLStructure

''' <summary>
''' Stateless holder of shared functions; nothing is cached between calls, so every call queries the
''' data source again.
''' </summary>
Public Class FMRechnung

    ''' <summary>
    ''' rechnugsIds is a comma-separated list of invoice AutoIDs, split in SQL by spSplitString on
    ''' ','. The result always has the name "RV". It holds no tables when the header query fails or
    ''' finds nothing. Otherwise it holds Rechnungen, Gesamt and, when they have rows, Positionen
    ''' and Dokumente.
    ''' </summary>
    Public Shared Function GetInvoiceUniverse(ds As TORTERIODataSource, rechnugsIds As String) As DataSet
        Dim ds_Ret As New DataSet("RV")

        ' Header mode filters on rec.AutoID. An empty id string adds no filter, so every invoice
        ' in the table is loaded.
        Dim dt_Rechnung As DataTable = GetInvoiceUniverseData(ds, rechnugsIds, False)

        ' Nothing here means the query threw; the error was already logged inside
        ' GetInvoiceUniverseData.
        If dt_Rechnung Is Nothing OrElse dt_Rechnung.Rows.Count = 0 Then
            Return ds_Ret
        End If

        ' Maps each invoice AutoID, as a string, to its header row so that position and document
        ' runs can find their parent. The header query can return several rows for one invoice
        ' when a join, such as the one on ATV_Aufwand, matches more than once. Only the first such
        ' row is registered and receives child arrays.
        Dim id_dict As New Dictionary(Of String, DataRow)

        ' Clone copies the schema only, with no rows. It is taken before the two array columns are
        ' added, so Gesamt never gets rec_tab_Pos or rec_tab_Dokumente.
        Dim dt_Gesamt As DataTable = dt_Rechnung.Clone

        ' Lower-case names of the columns that are copied from a position into its pos_ twin. They
        ' are compared against ColumnName.ToLower, so the mixed-case SQL aliases such as
        ' lig_txt_LIEGID or kos_txt_NAME still match.
        Dim rowNames As New List(Of String)({"atv_txt_auftragsnummer", "atv_txt_kurztitel", "atv_txt_langtitel", "lig_txt_wirtschaftskoerper", "lig_txt_liegid",
                                             "rec_dez_bruttobetrag", "rec_dez_mwst", "rec_dez_nettobetrag", "rec_txt_satzartid", "sta_txt_satzarttext",
                                             "rec_txt_bemerkung", "rec_txt_rechnungstext", "kos_txt_name"})

        ' Both array columns stay DBNull for invoices that get no children; the flattening loop
        ' below checks for that. These literal names must equal ColumnTabDokuments and
        ' ColumnTabPos.
        dt_Rechnung.Columns.Add("rec_tab_Dokumente", GetType(DataRow()))
        dt_Rechnung.Columns.Add("rec_tab_Pos", GetType(DataRow()))

        ' The table is renamed and added to the result before any grouping, so the result DataSet
        ' owns the same row objects that the dictionary refers to.
        dt_Rechnung.TableName = RechnungUniTableNames.Rechnungen
        ds_Ret.Tables.Add(dt_Rechnung)

        ' The key is taken from the column value by implicit string conversion, so a numeric
        ' AutoID such as 42 becomes the key "42".
        For Each row In dt_Rechnung.Rows
            If Not id_dict.ContainsKey(row("rec_num_AutoID")) Then
                id_dict.Add(row("rec_num_AutoID"), row)
            End If
        Next

        ' Loads position rows: invoice records whose ParentID is one of the requested ids and
        ' whose IsPos flag is set, sorted by ParentID.
        Dim dt_Position = GetInvoiceUniverseData(ds, rechnugsIds, True)

        If dt_Position IsNot Nothing AndAlso dt_Position.Rows.Count() > 0 Then
            Dim actId As String

            ' Seeding with the first row's parent keeps the first comparison in the loop from
            ' flushing an empty list.
            actId = dt_Position.Rows(0)("rec_num_ParentID")

            Dim posList As New List(Of DataRow)
            dt_Position.TableName = RechnungUniTableNames.Positionen
            ds_Ret.Tables.Add(dt_Position)
            ' The grouping works by runs, so rows of one parent must be contiguous, which the
            ' ORDER BY on ParentID ensures. For example, ParentIDs 5, 5, 7 give invoice 5 the
            ' first two rows when the id changes, and invoice 7 gets the third row in the flush
            ' after the loop.
            For Each row In dt_Position.Rows

                Dim newId As String = row("rec_num_ParentID")

                ' A changed ParentID ends the current run. If one parent appeared in two separate
                ' runs, the later run would overwrite the earlier array.
                If newId <> actId Then
                    ' Runs whose parent is not among the loaded headers are silently dropped.
                    If id_dict.ContainsKey(actId) Then
                        Dim dr As DataRow = id_dict(actId)
                        ' ToArray takes a snapshot, so the new list created below does not affect
                        ' the stored array.
                        dr(RechnungUniTableNames.ColumnTabPos) = posList.ToArray
                    End If
                    actId = newId
                    posList = New List(Of DataRow)
                End If

                posList.Add(row)
            Next

            ' The last run never meets a changing id inside the loop, so it is stored here.
            If id_dict.ContainsKey(actId) Then
                Dim dr As DataRow = id_dict(actId)
                dr(RechnungUniTableNames.ColumnTabPos) = posList.ToArray
            End If
        End If

        ' Document rows for the same id list. They are matched to invoices through dox_txt_rkv_id,
        ' which must equal an invoice AutoID as a string.
        Dim dt__Dokument = FMDocuments.GetDefualtDokumentUniverseData(ds, rechnugsIds, 2060, 10)

        If dt__Dokument IsNot Nothing AndAlso dt__Dokument.Rows.Count() > 0 Then
            Dim actId As String

            ' ToString turns a DBNull id into an empty string, which no AutoID key matches, so
            ' documents without an id are attached to nothing.
            actId = dt__Dokument.Rows(0)("dox_txt_rkv_id").ToString

            Dim posList As New List(Of DataRow)
            dt__Dokument.TableName = RechnungUniTableNames.Dokumente
            ds_Ret.Tables.Add(dt__Dokument)
            ' Same run grouping as for positions, but no sort order is set in this method. All
            ' documents of one invoice must arrive together, or a later run replaces the earlier
            ' array.
            For Each row In dt__Dokument.Rows

                Dim newId As String = row("dox_txt_rkv_id").ToString

                If newId <> actId Then
                    If id_dict.ContainsKey(actId) Then
                        Dim dr As DataRow = id_dict(actId)
                        dr(RechnungUniTableNames.ColumnTabDokuments) = posList.ToArray
                    End If
                    actId = newId
                    posList = New List(Of DataRow)
                End If

                posList.Add(row)
            Next

            ' Stores the final document run, which the loop itself never flushes.
            If id_dict.ContainsKey(actId) Then
                Dim dr As DataRow = id_dict(actId)
                dr(RechnungUniTableNames.ColumnTabDokuments) = posList.ToArray
            End If
        End If


        ' Adds a pos_ twin of each selected column to Gesamt, with the same data type. The
        ' position rows come from the same SQL as the headers, so every selected column exists in
        ' both tables.
        For Each column As DataColumn In dt_Rechnung.Columns
            If rowNames.Contains(column.ColumnName.ToLower) Then
                dt_Gesamt.Columns.Add(New DataColumn("pos_" & column.ColumnName, column.DataType))
            End If
        Next

        ' Flattens the data to one Gesamt row per invoice and position pair. An invoice with no
        ' positions still gets one row, with its pos_ columns left empty. For example, an invoice
        ' with 3 positions yields 3 Gesamt rows that repeat the header values and differ in their
        ' pos_ values.
        For Each row As DataRow In dt_Rechnung.Rows
            ' ImportRow copies the header values by column name into the cloned schema.
            dt_Gesamt.ImportRow(row)
            ' ImportRow appends at the end, so the last index is the row just imported.
            Dim rRow As DataRow = dt_Gesamt.Rows(dt_Gesamt.Rows.Count - 1)
            ' The first position fills the row already imported; each further position imports a
            ' fresh copy of the header first.
            Dim isFirst As Boolean = True
            ' A DBNull check is needed because invoices without positions never had this column
            ' assigned.
            If Not IsDBNull(row(RechnungUniTableNames.ColumnTabPos)) AndAlso Not row(RechnungUniTableNames.ColumnTabPos) Is Nothing Then
                Dim atvPosAry As DataRow() = row(RechnungUniTableNames.ColumnTabPos)
                If atvPosAry IsNot Nothing AndAlso atvPosAry.Count > 0 Then
                    For Each pos As DataRow In atvPosAry
                        If Not isFirst Then
                            dt_Gesamt.ImportRow(row)
                            rRow = dt_Gesamt.Rows(dt_Gesamt.Rows.Count - 1)
                        End If
                        ' Reads the column list from the position's own table, and writes only the
                        ' selected columns into their pos_ twins on the current Gesamt row.
                        For Each column As DataColumn In pos.Table.Columns
                            If rowNames.Contains(column.ColumnName.ToLower) Then
                                rRow("pos_" & column.ColumnName) = pos(column.ColumnName)
                            End If
                        Next
                        isFirst = False
                    Next

                End If
            End If
        Next

        ' The name is set only after the rows are built; the table is added to the result last.
        dt_Gesamt.TableName = RechnungUniTableNames.Gesamt

        ds_Ret.Tables.Add(dt_Gesamt)


        Return ds_Ret
    End Function

    ''' <summary>
    ''' Runs one wide query over the invoice table and its lookup tables and returns the raw rows.
    ''' isPos switches between header mode (filter on AutoID) and position mode (filter on ParentID
    ''' plus the IsPos flag). It returns Nothing if anything throws, after logging the error.
    ''' </summary>
    Public Shared Function GetInvoiceUniverseData(ds As TORTERIODataSource, rechnungsIds As String, Optional isPos As Boolean = False) As DataTable
        Dim dt_Ret As DataTable

        Try
            Dim paramList As New List(Of DbParameter)
            ' Column aliases follow the pattern table prefix, type tag, source name, and
            ' GetInvoiceUniverse relies on these names. All joins are left joins, so invoices
            ' without a matching row still appear. ATV_Auftrag is reached through the highest
            ' PosID per invoice, which yields at most one order per invoice. The ATV_Aufwand join
            ' can still multiply rows. "where 1 = 1" lets the filters below be appended, each
            ' starting with "and".
            Dim sql As String = "
                            Declare @ids nvarchar(max)
														select @ids = @rids
														
												select 
												ixu.[Id] as [ixu_num_Id], 
												ixu.[Name] as [ixu_txt_Name],  
												ixu.[PNR] as [ixu_pnr_PNR], 
												bpd.[AutoID] as [bpd_num_AutoID], 
												bpd.[Bemerkung] as [bpd_txt_Bemerkung], 
												bpd.[Kategorie] as [bpd_txt_Kategorie], 
												dbo.FromX14Date(bpd.[Projektbeginn]) as [bpd_txt_Projektbeginn], 
												dbo.FromX14Date(bpd.[Projektende]) as [bpd_txt_Projektende], 
												bpd.[Projektleiter] as [bpd_pnr_Projektleiter], 
												bpd.[Projektname] as [bpd_txt_Projektname], 
												bpd.[Projektnr] as [bpd_txt_Projektnr], 
												bpd.[RKV_ID] as [bpd_txt_RKV_ID], 
												psd.[Ansprechpartner] as [psd_pnr_Ansprechpartner], 
												psd.[Ansprechpartner2] as [psd_pnr_Ansprechpartner2], 
												psd.[Auftragssumme] as [psd_txt_Auftragssumme], 
												psd.[Auftragssumme2] as [psd_txt_Auftragssumme2], 
												psd.[AutoID] as [psd_num_AutoID], 
												psd.[Beschreibung] as [psd_txt_Beschreibung], 
												psd.[BewilligteSumme] as [psd_txt_BewilligteSumme], 
												psd.[BewilligteSumme2] as [psd_txt_BewilligteSumme2], 
												psd.[BewilligungDurch] as [psd_txt_BewilligungDurch], 
												psd.[BewilligungDurch2] as [psd_txt_BewilligungDurch2], 
												psd.[CHDAT] as [psd_dat_CHDAT], 
												psd.[CHUID] as [psd_num_CHUID], 
												psd.[CRDAT] as [psd_dat_CRDAT], 
												psd.[CRUID] as [psd_num_CRUID], 
												psd.[Firma] as [psd_num_Firma], 
												psd.[Firma2] as [psd_num_Firma2], 
												psd.[Projektnr] as [psd_txt_Projektnr], 
												psd.[Symbol] as [psd_txt_Symbol], 
												fir.[Adresse] as [fir_txt_Adresse], 
												fir.[AktiveBeziehung] as [fir_wahr_AktiveBeziehung], 
												fir.[AnkoNr] as [fir_txt_AnkoNr], 
												fir.[AraNr] as [fir_txt_AraNr], 
												fir.[AutoId] as [fir_num_AutoId], 
												fir.[Bemerkung] as [fir_txt_Bemerkung], 
												fir.[Betreuer] as [fir_txt_Betreuer], 
												fir.[CHDAT] as [fir_dat_CHDAT], 
												fir.[CHUID] as [fir_num_CHUID], 
												fir.[Email] as [fir_txt_Email], 
												fir.[Email1] as [fir_txt_Email1], 
												fir.[Email2] as [fir_txt_Email2], 
												fir.[Fax] as [fir_txt_Fax], 
												fir.[Fax1] as [fir_txt_Fax1], 
												fir.[Fax2] as [fir_txt_Fax2], 
												fir.[Firma] as [fir_txt_Firma], 
												fir.[Firmenbuchnr] as [fir_txt_Firmenbuchnr], 
												fir.[FirmenUID] as [fir_txt_FirmenUID], 
												fir.[Funktion1] as [fir_txt_Funktion1], 
												fir.[Funktion2] as [fir_txt_Funktion2], 
												fir.[Geloescht] as [fir_wahr_Geloescht], 
												fir.[Gewerk] as [fir_txt_Gewerk], 
												fir.[Handy] as [fir_txt_Handy], 
												fir.[Handy1] as [fir_txt_Handy1], 
												fir.[Handy2] as [fir_txt_Handy2], 
												fir.[Homepage] as [fir_txt_Homepage], 
												fir.[Kommentar] as [fir_txt_Kommentar], 
												fir.[Kundennr] as [fir_txt_Kundennr], 
												fir.[LiegID] as [fir_txt_LiegID], 
												fir.[Ort] as [fir_txt_Ort], 
												fir.[PLZ] as [fir_txt_PLZ], 
												fir.[Projekt] as [fir_wahr_Projekt], 
												fir.[Tel] as [fir_txt_Tel], 
												fir.[Tel1] as [fir_txt_Tel1], 
												fir.[Tel2] as [fir_txt_Tel2], 
												fir.[tel2Firma] as [fir_txt_tel2Firma], 
												fir.[UIDNummer] as [fir_txt_UIDNummer], 
												fir.[Zahlungsbedingungen] as [fir_txt_Zahlungsbedingungen], 
												per.[ABWBIS] as [per_txt_ABWBIS], 
												per.[ABWVON] as [per_txt_ABWVON], 
												per.[AKGR2K] as [per_txt_AKGR2K], 
												per.[AKGR2L] as [per_txt_AKGR2L], 
												per.[AKGRK] as [per_txt_AKGRK], 
												per.[AKGRL] as [per_txt_AKGRL], 
												per.[ATITK] as [per_txt_ATITK], 
												per.[ATITL] as [per_txt_ATITL], 
												per.[AUSDAT] as [per_txt_AUSDAT], 
												per.[BTITK] as [per_txt_BTITK], 
												per.[BTITL] as [per_txt_BTITL], 
												per.[DORT] as [per_txt_DORT], 
												per.[DSTNR] as [per_txt_DSTNR], 
												per.[DSTNRK] as [per_txt_DSTNRK], 
												per.[DSTNRZ] as [per_txt_DSTNRZ], 
												per.[DSTNRZK] as [per_txt_DSTNRZK], 
												per.[DVERNR] as [per_txt_DVERNR], 
												per.[DVERWG] as [per_txt_DVERWG], 
												per.[DZWK] as [per_txt_DZWK], 
												per.[EINDAT] as [per_txt_EINDAT], 
												per.[ExternalContactID] as [per_txt_ExternalContactID], 
												per.[FNAM] as [per_txt_FNAM], 
												per.[FTITK] as [per_txt_FTITK], 
												per.[FTITL] as [per_txt_FTITL], 
												per.[GESCHL] as [per_txt_GESCHL], 
												per.[IDENT] as [per_txt_IDENT], 
												per.[KNAM] as [per_txt_KNAM], 
												per.[ORGBEZ] as [per_txt_ORGBEZ], 
												per.[ORGBEZZ] as [per_txt_ORGBEZZ], 
												per.[ORT] as [per_txt_ORT], 
												per.[ORT2] as [per_txt_ORT2], 
												per.[PENSDT] as [per_txt_PENSDT], 
												per.[PersType] as [per_num_PersType], 
												per.[PKR] as [per_txt_PKR], 
												per.[PKRK] as [per_txt_PKRK], 
												per.[PLZ] as [per_txt_PLZ], 
												per.[PLZ2] as [per_txt_PLZ2], 
												per.[PNR] as [per_txt_PNR], 
												per.[PNRExtern] as [per_txt_PNRExtern], 
												per.[STR] as [per_txt_STR], 
												per.[STR2] as [per_txt_STR2], 
												per.[VNAM] as [per_txt_VNAM], 
												per.[VONDAT] as [per_txt_VONDAT], 
												lig.[Anmerkung] as [lig_txt_Anmerkung], 
												lig.[Aufgelassen] as [lig_dat_Aufgelassen], 
												lig.[Bauaufnahme] as [lig_txt_Bauaufnahme], 
												lig.[Bauleiter_Haustechnik] as [lig_txt_Bauleiter_Haustechnik], 
												lig.[Bauleiter_Hochbau] as [lig_txt_Bauleiter_Hochbau], 
												lig.[BBA] as [lig_txt_BBA], 
												lig.[Besonderes] as [lig_txt_Besonderes], 
												lig.[CAD_PLAN_VORHANDEN] as [lig_txt_CAD_PLAN_VORHANDEN], 
												lig.[Datum] as [lig_txt_Datum], 
												lig.[Datum_erinnerung] as [lig_txt_Datum_erinnerung], 
												lig.[Datum_grund] as [lig_txt_Datum_grund], 
												lig.[Datum_sach] as [lig_txt_Datum_sach], 
												lig.[Datum_verk] as [lig_txt_Datum_verk], 
												lig.[DORIS_LINK] as [lig_txt_DORIS_LINK], 
												lig.[Eigentuemer] as [lig_txt_Eigentuemer], 
												lig.[EZNR] as [lig_txt_EZNR], 
												lig.[GFZ] as [lig_txt_GFZ], 
												lig.[GRUNDWERT] as [lig_dez_GRUNDWERT], 
												lig.[GSTFL] as [lig_dez_GSTFL], 
												lig.[GSTNR] as [lig_txt_GSTNR], 
												lig.[Hausnr] as [lig_txt_Hausnr], 
												lig.[Hausnr_1] as [lig_txt_Hausnr_1], 
												lig.[Hausnr_2] as [lig_txt_Hausnr_2], 
												lig.[Hausnr_3] as [lig_txt_Hausnr_3], 
												lig.[Hausnr_4] as [lig_txt_Hausnr_4], 
												lig.[Hausnr_5] as [lig_txt_Hausnr_5], 
												lig.[Homepage] as [lig_txt_Homepage], 
												lig.[ID] as [lig_num_ID], 
												lig.[ixfms] as [lig_txt_ixfms], 
												lig.[KBEZ] as [lig_txt_KBEZ], 
												lig.[KontaktLiegenschaft] as [lig_txt_KontaktLiegenschaft], 
												lig.[LFNR] as [lig_txt_LFNR], 
												lig.[LIEGID] as [lig_txt_LIEGID], 
												lig.[LiegWidmung] as [lig_txt_LiegWidmung], 
												lig.[MAPPEN_NR] as [lig_txt_MAPPEN_NR], 
												lig.[Name_Bezirk] as [lig_txt_Name_Bezirk], 
												lig.[Name_Gemeinde] as [lig_txt_Name_Gemeinde], 
												lig.[Name_KG] as [lig_txt_Name_KG], 
												lig.[Nummer_KG] as [lig_txt_Nummer_KG], 
												lig.[Objekttyp] as [lig_txt_Objekttyp], 
												lig.[Ort] as [lig_txt_Ort], 
												lig.[PAPIER_PLAN_VORHANDEN] as [lig_txt_PAPIER_PLAN_VORHANDEN], 
												lig.[PLAN_VERSENDET_AM] as [lig_txt_PLAN_VERSENDET_AM], 
												lig.[PLZ] as [lig_txt_PLZ], 
												lig.[Pol_referent] as [lig_txt_Pol_referent], 
												lig.[SACHWERTSCHAETZUNG] as [lig_dez_SACHWERTSCHAETZUNG], 
												lig.[SAP_ANLAGEN_NR] as [lig_txt_SAP_ANLAGEN_NR], 
												lig.[SAPNr] as [lig_txt_SAPNr], 
												lig.[Strasse] as [lig_txt_Strasse], 
												lig.[Strasse_1] as [lig_txt_Strasse_1], 
												lig.[Strasse_2] as [lig_txt_Strasse_2], 
												lig.[Strasse_3] as [lig_txt_Strasse_3], 
												lig.[Strasse_4] as [lig_txt_Strasse_4], 
												lig.[Strasse_5] as [lig_txt_Strasse_5], 
												lig.[VER_BEMERKUNG] as [lig_txt_VER_BEMERKUNG], 
												lig.[Verkehrswert] as [lig_dez_Verkehrswert], 
												lig.[Wirtschaftskoerper] as [lig_txt_Wirtschaftskoerper], 
												lig.[x_Koord] as [lig_txt_x_Koord], 
												lig.[y_Koord] as [lig_txt_y_Koord], 
												obj.[ALARM_AUFZUEGE] as [obj_pnr_ALARM_AUFZUEGE], 
												obj.[ALARM_HEIZUNG] as [obj_pnr_ALARM_HEIZUNG], 
												obj.[ALARM_ZUTRITT] as [obj_pnr_ALARM_ZUTRITT], 
												obj.[AufgelassenDatum] as [obj_dat_AufgelassenDatum], 
												obj.[BETR_HAUSTECH] as [obj_pnr_BETR_HAUSTECH], 
												obj.[BETR_HOCHBAU] as [obj_pnr_BETR_HOCHBAU], 
												obj.[BETREUUNG_EXT] as [obj_pnr_BETREUUNG_EXT], 
												obj.[BETREUUNG_INT] as [obj_pnr_BETREUUNG_INT], 
												obj.[BEZ] as [obj_txt_BEZ], 
												obj.[BRAND_BEAUF] as [obj_pnr_BRAND_BEAUF], 
												obj.[BRAND_VERTRET] as [obj_pnr_BRAND_VERTRET], 
												obj.[CAFM_BETR] as [obj_pnr_CAFM_BETR], 
												obj.[CAFM_BETR_STV] as [obj_pnr_CAFM_BETR_STV], 
												obj.[CAFM_TECHN] as [obj_pnr_CAFM_TECHN], 
												obj.[CAFM_TECHN_STV] as [obj_pnr_CAFM_TECHN_STV], 
												obj.[DenkmalGeschuetzt] as [obj_wahr_DenkmalGeschuetzt], 
												obj.[EDVADMIN] as [obj_pnr_EDVADMIN], 
												obj.[EIGENREINIGUNG] as [obj_wahr_EIGENREINIGUNG], 
												obj.[EIGENSCHNEERAEUM] as [obj_wahr_EIGENSCHNEERAEUM], 
												obj.[eigentuemer] as [obj_txt_eigentuemer], 
												obj.[EigentumText] as [obj_txt_EigentumText], 
												obj.[EnBereichId] as [obj_num_EnBereichId], 
												obj.[Errichtungsjahr] as [obj_txt_Errichtungsjahr], 
												obj.[Gebaeudeverantwortung] as [obj_txt_Gebaeudeverantwortung], 
												obj.[HAUSNR] as [obj_txt_HAUSNR], 
												obj.[Instandhaltung] as [obj_txt_Instandhaltung], 
												obj.[InstandhaltungText] as [obj_txt_InstandhaltungText], 
												obj.[KBEZ] as [obj_txt_KBEZ], 
												obj.[LIEGID] as [obj_txt_LIEGID], 
												obj.[MANAGEMENT_EXT] as [obj_pnr_MANAGEMENT_EXT], 
												obj.[MANAGEMENT_INT] as [obj_pnr_MANAGEMENT_INT], 
												obj.[MEDTECHN] as [obj_pnr_MEDTECHN], 
												obj.[NUTZ] as [obj_txt_NUTZ], 
												obj.[OBJID] as [obj_txt_OBJID], 
												obj.[POLREFERENT] as [obj_txt_POLREFERENT], 
												obj.[PORTIER] as [obj_pnr_PORTIER], 
												obj.[REIN_ANSPRECH] as [obj_txt_REIN_ANSPRECH], 
												obj.[REIN_FIRMA] as [obj_txt_REIN_FIRMA], 
												obj.[REIN_FLAECHE] as [obj_dez_REIN_FLAECHE], 
												obj.[SCHNEE_ANSPRECH] as [obj_txt_SCHNEE_ANSPRECH], 
												obj.[SCHNEE_FIRMA] as [obj_txt_SCHNEE_FIRMA], 
												obj.[SCHNEE_FLAECHE] as [obj_dez_SCHNEE_FLAECHE], 
												obj.[Sicherheitsbeauftragter] as [obj_pnr_Sicherheitsbeauftragter], 
												obj.[STRASSE] as [obj_txt_STRASSE], 
												obj.[Verwaltung] as [obj_txt_Verwaltung], 
												obj.[VerwaltungText] as [obj_txt_VerwaltungText], 
												obj.[VST] as [obj_txt_VST], 
												koa.[AutoID] as [koa_num_AutoID], 
												koa.[Kostenart] as [koa_txt_Kostenart], 
												rec.[Abteilung] as [rec_txt_Abteilung], 
												rec.[Anweisungsbetrag] as [rec_dez_Anweisungsbetrag], 
												rec.[Auftragsnr] as [rec_txt_Auftragsnr], 
												rec.[AutoID] as [rec_num_AutoID], 
												rec.[Bankverbindung] as [rec_txt_Bankverbindung], 
												rec.[Bauschaden] as [rec_dez_Bauschaden], 
												rec.[Bearbeitungsnr] as [rec_txt_Bearbeitungsnr], 
												rec.[Bemerkung] as [rec_txt_Bemerkung], 
												rec.[Bereich] as [rec_txt_Bereich], 
												rec.[Bereichtext] as [rec_txt_Bereichtext], 
												rec.[Bruttobetrag] as [rec_dez_Bruttobetrag], 
												rec.[CHDAT] as [rec_dat_CHDAT], 
												rec.[CHUID] as [rec_num_CHUID], 
												rec.[CRDAT] as [rec_dat_CRDAT], 
												rec.[CRUID] as [rec_num_CRUID], 
												rec.[DatumGarantie] as [rec_dat_DatumGarantie], 
												rec.[DatumReAusgang] as [rec_dat_DatumReAusgang], 
												rec.[FirmaIntern] as [rec_txt_FirmaIntern], 
												rec.[FirmenID] as [rec_num_FirmenID], 
												rec.[Firmenname] as [rec_txt_Firmenname], 
												rec.[Genehmigungsart] as [rec_txt_Genehmigungsart], 
												rec.[Haftruecklass] as [rec_dez_Haftruecklass], 
												rec.[IsPos] as [rec_wahr_IsPos], 
												rec.[IVAOInr] as [rec_txt_IVAOInr], 
												rec.[KONTO_UID] as [rec_txt_KONTO_UID], 
												rec.[Kostenart] as [rec_txt_Kostenart], 
												rec.[KostenartID] as [rec_num_KostenartID], 
												rec.[KostenstellenID] as [rec_txt_KostenstellenID], 
												rec.[Kreditoren] as [rec_txt_Kreditoren], 
												rec.[LiegID] as [rec_txt_LiegID], 
												rec.[Manuell] as [rec_wahr_Manuell], 
												rec.[Mwst] as [rec_dez_Mwst], 
												rec.[Nettobetrag] as [rec_dez_Nettobetrag], 
												rec.[ParentID] as [rec_num_ParentID], 
												rec.[Per] as [rec_dat_Per], 
												rec.[ProjektNr] as [rec_txt_ProjektNr], 
												rec.[Prozent] as [rec_dez_Prozent], 
												rec.[ProzentBauschaden] as [rec_dez_ProzentBauschaden], 
												rec.[Rechnungsdatum] as [rec_dat_Rechnungsdatum], 
												rec.[RechnungsEingangsdatum] as [rec_dat_RechnungsEingangsdatum], 
												rec.[RechnungsNr] as [rec_txt_RechnungsNr], 
												rec.[Rechnungstext] as [rec_txt_Rechnungstext], 
												rec.[Rechnungstyp] as [rec_num_Rechnungstyp], 
												rec.[Sachbearbeiter] as [rec_pnr_Sachbearbeiter], 
												rec.[SachbearbeiterPNR] as [rec_pnr_SachbearbeiterPNR], 
												rec.[SatzartID] as [rec_txt_SatzartID], 
												rec.[Skonto] as [rec_dez_Skonto], 
												rec.[SkontoBruttoBetrag] as [rec_dez_SkontoBruttoBetrag], 
												rec.[SkontoNettobetrag] as [rec_dez_SkontoNettobetrag], 
												rec.[Sofortmassnahmen] as [rec_txt_Sofortmassnahmen], 
												rec.[Subkonto] as [rec_txt_Subkonto], 
												rec.[Subkontonr] as [rec_txt_Subkontonr], 
												rec.[Valutadatum] as [rec_dat_Valutadatum], 
												rec.[VorbuchNr] as [rec_txt_VorbuchNr], 
												rec.[VorbuchNrJahr] as [rec_txt_VorbuchNrJahr], 
												rct.[AutoID] as [rct_num_AutoID], 
												rct.[Rechnungstyp] as [rct_txt_Rechnungstyp], 
												sta.[AutoID] as [sta_num_AutoID], 
												sta.[Buchungsart] as [sta_txt_Buchungsart], 
												sta.[SatzartID] as [sta_txt_SatzartID], 
												sta.[SatzartText] as [sta_txt_SatzartText],
												atv.AddRooms as [atv_txt_AddRooms], 
												atv.Anlage as [atv_txt_Anlage], 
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
												auf.ID as [auf_num_ID], 
												auf.Kosten as [auf_txt_Kosten], 
												auf.Tarif as [auf_txt_Tarif], 
												auf.Typ as [auf_txt_Typ], 
												auf.Wert as [auf_dez_Wert],
												auft.Typbezeichnung as [auft_txt_Typbezeichnung],
												kos.[NAME] as [kos_txt_NAME]

												from t_rv_rechnungen rec
												left join t_baup_projektdaten bpd on rec.projektnr = bpd.Projektnr
												left join t_rv_satzarten sta on sta.satzartid = rec.satzartid
												left join T_FIRMENVERWALTUNG fir on fir.AutoId = rec.firmenid
												left join T_BAUP_PROJEKTSTAMMDATEN psd on psd.Projektnr = bpd.Projektnr and psd.symbol=rec.bereich
												left join T_RV_RECHNUNGSTYPEN rct on rct.AutoID = rec.Rechnungstyp
												left join T_FIRMENVERWALTUNG fir2 on psd.Firma2 = fir2.AutoId
												left join T_FMS_Person per on per.PNR = rec.Sachbearbeiter and DVERNR = 1
												left join ixuser ixu on ixu.id=rec.chuid
												left join t_rv_kostenarten koa on koa.autoid = rec.kostenartid
												left join t_liegenschaft lig on lig.liegid=rec.liegid
												left join T_OBJEKT obj on obj.OBJID = SUBSTRING(rec.liegid,8,3) and obj.LIEGID = SUBSTRING(rec.liegid,1,6)
												left join (select max(PosID) as PosID, RechnungsID from  ATV_Pos_Rechnung group by RechnungsID) as atvrec on rec.AutoID = atvrec.RechnungsID
												left join ATV_Auftrag atv on atvrec.PosID = atv.ID
												left join ATV_Aufwand as auf on atv.id = auf.AuftragID
												left join ATV_Aufwand_Typ as auft on auf.Typ = auft.Autoid  
												left join T_KOSTEN kos on rec.KostenstellenID = kos.ID

												where 1 = 1"

            ' Position mode always adds the id filter, even for an empty list. @ispos is always
            ' True in this branch. The ORDER BY on ParentID is what the run grouping in
            ' GetInvoiceUniverse depends on.
            If isPos Then
                paramList.Add(ds.GetNewParameter("@ispos", isPos))
                ' spSplitString splits @ids on commas, and its PNR column holds the single ids
                ' compared with ParentID.
                sql &= " and rec.ParentID in (select PNR from dbo.spSplitString(@ids,',') )
"
                sql &= " and rec.IsPos = @ispos 
"
                sql &= " order by rec.ParentID
"
            Else
                ' In header mode an empty list skips the filter entirely, so every invoice is
                ' returned rather than none.
                If rechnungsIds <> String.Empty Then
                    sql &= " and rec.AutoID in (select PNR from dbo.spSplitString(@ids,',') ) 
"
                End If
            End If

            ' @rids is added in both modes because the SQL always starts by copying it into @ids.
            paramList.Add(ds.GetNewParameter("@rids", rechnungsIds))

            ' Any failure while building parameters or running the query lands in the Catch below.
            dt_Ret = ds.RunQuery(sql, paramList.ToArray)
        Catch ex As Exception
            ' The error is logged with the class type as its source and is not rethrown. Callers
            ' only see Nothing.
            LogHandler.ShowError(GetType(FMRechnung), "Fehler beim Auslesen der Rechnungen", ex)
            dt_Ret = Nothing
        End Try

        Return dt_Ret
    End Function


    ''' <summary>
    ''' Shared names for the tables and array columns in the result of GetInvoiceUniverse.
    ''' ColumnTabPos and ColumnTabDokuments must stay equal to the literal column names added to the
    ''' header table.
    ''' </summary>
    Public Structure RechnungUniTableNames
        Public Const Rechnungen As String = "Rechnungen"
        Public Const Positionen As String = "Positionen"
        Public Const Gesamt As String = "Gesamt"
        Public Const Dokumente As String = "Dokumente"
        Public Const ColumnTabDokuments As String = "rec_tab_Dokumente"
        Public Const ColumnTabPos As String = "rec_tab_Pos"
    End Structure

End Class
