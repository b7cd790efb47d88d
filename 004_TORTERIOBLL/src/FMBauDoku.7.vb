' Provides shared data-access helpers for construction-defect documentation: building the filtered
' defect report table, loading and normalising defect photos, and reading or changing defect,
' photo-position and plan-position rows. A report is built by turning the BaudokuReportParam
' filter lists into ';'-joined SQL parameters, where DBNull switches a filter off, and running one
' large query against the given TORTERIODataSource. GetBauDokuReport_DataSet then hands a
' non-empty table to Report.UpdateReportDataSet.Baudoku, which may replace it. Image rows are
' turned into WPF Image controls through AddImagesToTable and ImageFromBuffer, and photos fetched
' by id go through HEIC conversion and orientation correction before being returned.
Imports TORTERIO.XMLStructure
Imports System.Windows.Media.Imaging
Imports System.IO
Imports TORTERIO.XMLStructure.Interfaces
Imports TORTERIO.BLL.Documents
Imports System.Drawing
Imports Microsoft.VisualBasic.FileIO
Imports TORTERIO.BLL.Baudoku

Partial Public Class FMBauDoku
    'Property um auf die DataSource der Parent Klasse zugreifen zu können
    Public Shared Property DataSource As TORTERIODataSource
        Get
            ' A value set explicitly wins; otherwise the active project's default data source is
            ' used, and with neither available the getter returns Nothing.
            If m_DataSource Is Nothing Then
                If XMLProject.ActiveProject IsNot Nothing Then
                    Return XMLProject.ActiveProject.DefaultDataSource
                End If
            Else
                Return m_DataSource
            End If
            Return Nothing
        End Get
        Set(ByVal value As TORTERIODataSource)
            m_DataSource = value
        End Set
    End Property
#Region "Baudoku File"
    ''' <summary>
    ''' Returns one row per defect position with project header, position, order (ATV) and lookup
    ''' data, plus empty image and name columns for later filling. The query shape depends on
    ''' whether param.Customer matches a fixed customer name: that case reads header data from the
    ''' plan-head view and filters only by plan project, while every other customer reads property
    ''' data and also matches defects by their RKV_ID prefixes.
    ''' </summary>
    Public Shared Function GetBauDokuReport_BaseSQL_Old(ds As TORTERIODataSource, param As Baudoku.BaudokuReportParam) As System.Data.DataTable

        ' Compared against param.Customer lower-cased, so the customer name must be given in lower
        ' case here.
        Dim customerTxt As String = "torlatia"
        Dim SQL As String = ""

        ' Shared by ROW_NUMBER and the final ORDER BY, so ROW_LFDNR counts rows in exactly the
        ' output order: positions grouped by ZU_RKV_ID ascending, newest defect first within each
        ' group.
        Dim rowLFDNR As String = "pos.ZU_RKV_ID, mangel.CRDAT desc"

        ' Each ';'-separated parameter is split into a table variable for the IN filters below.
        ' ObjTab, LigTab and GeschossTab keep the first 10, 6 and 14 characters of the selected
        ' projects' rkv_key, so a defect whose RKV_ID sits at object, property or floor level can
        ' be matched to the chosen plans.
        SQL &= "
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

											declare @GeschossTab as table(id varchar(14) primary key (id))
											insert into @GeschossTab
											select distinct left(rkv_key,14) from fmsProject where lower(id) in (select id from @PojectIDTab)

"
        SQL &= "select" & vbNewLine
        ' Both branches must end with a trailing comma, because the shared column list continues
        ' right after them.
        If customerTxt = param.Customer.ToLower Then
            SQL &= "pk.projektnr as LIEGID, pk.projektname as Wirtschaftskoerper," & vbNewLine
            SQL &= "pk.Projektname as Projektname,fms.name as Projektbezeichnung," & vbNewLine
            SQL &= "pk.projektadresse as Adresse, " & vbNewLine
            SQL &= "pk.AUFTRAGGEBER as Auftraggeber," & vbNewLine
            SQL &= "pk.BAULEITUNG as Bauleitung, " & vbNewLine
            SQL &= "pk.GEWERK as Gewerk,pk.TECHABT + '-' + pk.projektnr + '_' + pk.lfdnrkm  as Plannummer, mangel.FIRMA_TEXT as MangelGewerk, p.PROJECT_COMPANY," & vbNewLine
            SQL &= "'Dokumentation ' + fms.Name as Thema," & vbNewLine
        Else
            SQL &= "lg.LIEGID, lg.Wirtschaftskoerper  + ' ' +  RKV.GetAttValue(area.ATTRIBUTES, 'BEZEICHNUNG:') as Projektname, lg.PLZ + ' ' + lg.Ort + '		' + lg.Strasse + ' ' + lg.Hausnr as Adresse," & vbNewLine
            SQL &= "lkGew.VALUE_STR as MangelGewerk," & vbNewLine
            SQL &= "fms.Name as Thema," & vbNewLine
            SQL &= "lg.Wirtschaftskoerper," & vbNewLine
        End If

        ' Binary and name columns are returned empty as placeholders, to be filled later by the
        ' report update step.
        SQL &= "convert(varbinary(max),NULL) as HeaderBild," & vbNewLine
        SQL &= "mangel.MANGEL_UID, mangel.RKV_ID" & vbNewLine
        ' For 360° positions the camera's coordinates are preferred when a matching camera row
        ' exists; all other positions keep their own X/Y.
        SQL &= ",(case when pos.IS360 = 1 then isnull(cam.X, pos.X) else pos.X end) X ,(case when pos.IS360 = 1 then isnull(cam.Y, pos.Y) else pos.Y end) Y," & vbNewLine
        SQL &= "fmsPlan.PLAN_ID," & vbNewLine
        SQL &= "mangel.MANGEL_TEXT as MangelName," & vbNewLine
        SQL &= "mangel.KOMMENTAR  as MangelBeschreibung," & vbNewLine
        SQL &= "mangel.MASSNAHME_VERANLDT as MangelErledigBis," & vbNewLine
        SQL &= "mangel.CRDAT as MangelErfasst," & vbNewLine
        SQL &= "lkArt.VALUE_STR  as MangelKategorie," & vbNewLine
        SQL &= "astat.StatusText as MangelStatus," & vbNewLine
        SQL &= "MASSNAHME_VERANLDT as MangelErledigtBis," & vbNewLine
        SQL &= "pos.POS_UID as POSITION_UID," & vbNewLine
        SQL &= "atv.Auftragsnummer as Mangelnummer,convert(varbinary(max),NULL) as UebersichtBildGross, convert(varbinary(max),NULL) as UebersichtBildKlein," & vbNewLine
        SQL &= "convert(varbinary(max),NULL) as  Bild1,convert(varbinary(max),NULL) as Bild2,'' as Bild1Name,'' as Bild2Name,'' as BildLR, fms.RKV_KEY 	" & vbNewLine
        ' @titel is always sent, defaulting to an empty string, so every row carries the same
        ' report title.
        SQL &= ",drin.VALUE_STR Dringlichkeit, fmsPlan.PROJECT_ID , @titel Titel, firm.Firma" & vbNewLine
        SQL &= ", qrr.TUERSNR TSNR, qrr.NUTZUNG" & vbNewLine
        SQL &= ", atv.Nummerintern NummerIntern, atv.Beginndatum atv_Beginndatum,atv.Endedatum atv_Endedatum" & vbNewLine
        SQL &= ", mangel.OERTLICHKEIT MangelOERTLICHKEIT" & vbNewLine

        SQL &= ",ROW_NUMBER() OVER (ORDER BY " & rowLFDNR & ") ROW_LFDNR" & vbNewLine
        SQL &= ",atv.NummerIntern mangelNummerIntern,fms.Name mangelEtage, coalesce(obj.Bez, fmsObj.Name) mangelObjekt" & vbNewLine

        SQL &= "from T_FM_BAUDOKU_MANGEL mangel" & vbNewLine
        SQL &= "left join T_FM_BAUDOKU_POSITION pos on mangel.MANGEL_UID=pos.MANGEL_UID" & vbNewLine
        ' Plans are matched by the position's full path, DWF_PATH plus '\' plus DWF_NAME, and only
        ' plans without an END_DATE, so positions on ended plans get no plan or project data.
        SQL &= "left join Q_fmsProjectWebPlan fmsPlan on pos.DWF_PATH + '\' + pos.DWF_NAME = fmsPlan.DWF_NAME and fmsPlan.END_DATE is null" & vbNewLine
        SQL &= "left join fmsProject fms on fmsPlan.PROJECT_ID = fms.Id" & vbNewLine

        If customerTxt = param.Customer.ToLower Then
            ' Plan-head rows are matched on the first 6 characters of the project's RKV_KEY
            ' together with the plan's bare file name.
            SQL &= "left join rkv.Q_KM_PLANKOPF pk on left(fms.RKV_KEY ,6) = pk.PROJEKTNR and dbo.fnGetFileName(fmsPlan.DWG_NAME,'\') = DWG_FILE_NAME" & vbNewLine
            SQL &= "left join di.PROJECT p on pk.PROJEKTNR = p.PROJECT_NR" & vbNewLine
        Else
            SQL &= "left join T_LIEGENSCHAFT lg on left(fms.RKV_KEY ,6) = lg.LIEGID" & vbNewLine
        End If

        SQL &= "left join ATV_Auftrag_Zuw atvZuw on lower(mangel.MANGEL_UID)=atvZuw.VALUE" & vbNewLine
        SQL &= "left join ATV_Auftrag atv on atvZuw.AuftragID = atv.ID" & vbNewLine
        SQL &= "left join ATV_Status astat on atv.StatusNum=astat.StatusNum" & vbNewLine
        SQL &= "left join ATV_Kategorie akat on atv.Kategorie = akat.ID" & vbNewLine

        SQL &= "left join bgh.rg_lookup lkArt on lkArt.ID=mangel.ART_UID" & vbNewLine
        SQL &= "left join bgh.rg_lookup lkGew on lkGew.ID=mangel.GEWERK" & vbNewLine
        SQL &= "left join T_ITEMS_AREA area on area.RKV_ID = pos.ZU_RKV_ID and area.END_DATE is NULL" & vbNewLine
        SQL &= "left join bgh.rg_lookup drin on mangel.DRINGLICHKEIT = drin.ID and drin.BEREICH = 'BauDokuMangel' and drin.SUBBEREICH = 'Dringlichkeiten'" & vbNewLine
        SQL &= "left join T_FIRMENVERWALTUNG firm on mangel.Firma = firm.AutoId" & vbNewLine


        ' Positions without a trade id fall back to the fixed id 1001 when looking up their 360°
        ' camera; only cameras without an END_DATE count.
        SQL &= String.Format("left join QRR_360CAMS cam on isnull(pos.ZU_RKV_GEWERK_ID, {0}) = cam.GEWERK_ID and pos.ZU_RKV_ID = cam.RKV_ID and cam.END_DATE is null", 1001) & vbNewLine

        SQL &= "left join qrr_raum qrr on mangel.RKV_ID = qrr.RKV_ID" & vbNewLine
        SQL &= "left join fmsProject fmsObj on fms.ParentId = fmsObj.id" & vbNewLine
        ' The object is found from the RKV_KEY: characters 1-6 give the property id and characters
        ' 8-10 the object id.
        SQL &= "left join T_OBJEKT obj on left(fms.RKV_KEY,6) = obj.LIEGID and SUBSTRING(fms.RKV_KEY,8,3) = obj.OBJID" & vbNewLine
        SQL &= "where" & vbNewLine

        If customerTxt = param.Customer.ToLower Then
            SQL &= "lower(fmsPlan.PROJECT_ID) in (select id from @PojectIDTab)" & vbNewLine
        Else
            ' A defect passes if it has no RKV_ID and sits on a selected plan, or if its RKV_ID
            ' lies within a selected floor, object or property; with no project filter the whole
            ' block is true.
            SQL &= "(" & vbNewLine
            SQL &= "	(" & vbNewLine
            SQL &= "(isnull(mangel.RKV_ID,'') = '' AND lower(fmsPlan.PROJECT_ID) in (select id from @PojectIDTab) ) --# alle Pins die keine RKV-ID haben und auf einem der Pläne positioniert wurden" & vbNewLine
            SQL &= "	OR (left(mangel.RKV_ID ,14) in (select id from @GeschossTab ) ) --# alle Pins die in einem Raum und auf einem der Pläne positioniert wurden" & vbNewLine
            SQL &= "	OR (mangel.RKV_ID in (select rkv_id from @ObjTab ) ) --# alle Pins die im Objekt und auf einem der Pläne positioniert wurden" & vbNewLine
            SQL &= "	OR (mangel.RKV_ID in (select rkv_id from @LigTab ) ) --# alle Pins die in der Liegenschaft und auf einem der Pläne positioniert wurden" & vbNewLine
            SQL &= "	)" & vbNewLine
            SQL &= "or @fmsprojectid is null" & vbNewLine
            SQL &= ")" & vbNewLine
        End If

        ' Each filter follows the same pattern: when its parameter is NULL the OR makes the
        ' condition true, so an empty list on the caller's side disables that filter.
        SQL &= "AND (lower(atv.StatusNum) in (select id from @FStatusFilterTab) or @statusfilter is null)" & vbNewLine
        SQL &= "AND (lower(mangel.ART_UID) in (select id from @ArtUidTab) or @artuids is null)" & vbNewLine
        SQL &= "AND ((lower(mangel.CRUID) in (select id from @UserIDTab) OR mangel.CHUID in (select id from @UserIDTab)) or @users is null)" & vbNewLine
        ' The web config flag picks whether the date range is checked against the order's
        ' begin/end dates or the defect's creation/change dates. A row passes if either of the two
        ' dates falls in the half-open range [@vdat, @bdat).
        If FMWebLayer.GetWebConfigBoolean(ds, "Baudoku_ReportFilterUseATVDat", False) Then
            SQL &= "AND (((atv.Beginndatum >= @vdat or @vdat is null) AND (atv.Beginndatum < @bdat or @bdat is null)) OR ((atv.Endedatum >= @vdat or @vdat is null) AND (atv.Endedatum < @bdat or @bdat is null)))" & vbNewLine
        Else
            SQL &= "AND (((mangel.CRDAT >= @vdat or @vdat is null) AND (mangel.CRDAT < @bdat or @bdat is null)) OR ((mangel.CHDAT >= @vdat or @vdat is null) AND (mangel.CHDAT < @bdat or @bdat is null)))" & vbNewLine
        End If
        SQL &= "AND ((mangel.dringlichkeit in (select id from @DringlichkeitTab)) or @dringlichkeit is null)" & vbNewLine
        SQL &= "AND ((mangel.gewerk in (select id from  @GewerkTab)) or @gewerk is null)" & vbNewLine
        SQL &= "AND ((mangel.gefaehrdung in (select id from @GefaerdungTab)) or @gefaehrdung is null)" & vbNewLine
        SQL &= "AND ((mangel.firma in (select id from @FirmaTab)) or @firma is null)" & vbNewLine
        SQL &= "AND ((lower(mangel.MANGEL_UID) in (select id from @MangelUidTab)) or @muid is null)" & vbNewLine
        ' @exakterText 1 means an exact name match, 0 a substring match; the filter is skipped
        ' only when @namefilter is NULL.
        SQL &= "AND ((mangel.MANGEL_TEXT = @namefilter and @exakterText = 1) or (mangel.MANGEL_TEXT like '%' + @namefilter + '%' and @exakterText = 0) or @namefilter is null)" & vbNewLine
        SQL &= "AND (mangel.FIRMA_TEXT like '%' + @firmaTextfilter + '%' or @firmaTextfilter is null)" & vbNewLine
        ' Unlike the other filters this has no NULL escape, so only defects at or above the given
        ' visibility level are ever returned.
        SQL &= "AND (mangel.VisibilityLevel >= @visibilityLevel)" & vbNewLine
        SQL &= "AND (atv.Auftragsnummer like '%' + @mangNummer + '%' or @mangNummer is null)" & vbNewLine
        SQL &= "AND (atv.NummerIntern like '%' + @mangNummerIntern + '%' or @mangNummerIntern is null)" & vbNewLine


        SQL &= "order by " & rowLFDNR

        Dim fmslist As List(Of Integer) = param.FMSProjectIDs

        ' Three-state flag: Nothing when no project list was given, False when the list is empty,
        ' True when it has entries.
        Dim fmstg As Boolean? = If(fmslist Is Nothing, CType(Nothing, Boolean?), fmslist.Count > 0)
        Dim fmstext As Object
        ' The project filter is sent only for a non-empty project list and only when no defect
        ' UIDs are given. For example, IDs {12, 34} become "12;34", but adding any MangelUid sends
        ' NULL instead, so selecting defects directly overrides the plan selection.
        If (fmstg.HasValue AndAlso Not fmstg.Value) OrElse (param.MangelUids IsNot Nothing AndAlso param.MangelUids.Count <> 0) OrElse Not fmstg.HasValue Then
            fmstext = DBNull.Value
        Else
            fmstext = String.Join(";", param.FMSProjectIDs)
        End If
        Dim von As Object
        If param.VonDatum.HasValue Then
            ' The time of day is dropped so the range starts at midnight of the start day.
            von = New DateTime(param.VonDatum.Value.Year, param.VonDatum.Value.Month, param.VonDatum.Value.Day)
        Else
            von = DBNull.Value
        End If
        Dim bis As Object
        If param.BisDatum.HasValue Then
            Dim tmpdate As DateTime = New DateTime(param.BisDatum.Value.Year, param.BisDatum.Value.Month, param.BisDatum.Value.Day)
            ' One day is added because the query compares with "<": an end date of the 5th at
            ' 14:00 becomes midnight starting the 6th, so the whole end day is included.
            tmpdate = tmpdate.AddDays(1)
            bis = tmpdate
        Else
            bis = DBNull.Value
        End If
        Dim users As Object
        ' Null and empty lists alike become DBNull, which switches off the matching SQL filter;
        ' the same applies to the lists and text filters below.
        If If(param.Users?.Count, 0) > 0 Then
            users = String.Join(";", param.Users)
        Else
            users = DBNull.Value
        End If
        Dim auftStatus As Object
        If If(param.AuftragStatus?.Count, 0) > 0 Then
            auftStatus = String.Join(";", param.AuftragStatus)
        Else
            auftStatus = DBNull.Value
        End If
        Dim artUid As Object
        If If(param.MangelArtUIDs?.Count, 0) > 0 Then
            artUid = String.Join(";", param.MangelArtUIDs)
        Else
            artUid = DBNull.Value
        End If
        Dim dringlichkeit As Object
        If If(param.Dringlichkeit?.Count, 0) > 0 Then
            dringlichkeit = String.Join(";", param.Dringlichkeit)
        Else
            dringlichkeit = DBNull.Value
        End If
        Dim gewerk As Object
        If If(param.Gewerke?.Count, 0) > 0 Then
            gewerk = String.Join(";", param.Gewerke)
        Else
            gewerk = DBNull.Value
        End If
        Dim gefährdung As Object
        If If(param.Gefaehrdung?.Count, 0) > 0 Then
            gefährdung = String.Join(";", param.Gefaehrdung)
        Else
            gefährdung = DBNull.Value
        End If
        Dim firmen As Object
        If If(param.Firmen?.Count, 0) > 0 Then
            firmen = String.Join(";", param.Firmen)
        Else
            firmen = DBNull.Value
        End If
        Dim mangelUIDS As Object
        If If(param.MangelUids?.Count, 0) > 0 Then
            mangelUIDS = String.Join(";", param.MangelUids)
        Else
            mangelUIDS = DBNull.Value
        End If
        Dim namefilter As Object
        If Not String.IsNullOrEmpty(param.NameFilter) Then
            namefilter = param.NameFilter
        Else
            namefilter = DBNull.Value
        End If
        Dim firmaTextfilter As Object
        If Not String.IsNullOrEmpty(param.FirmaTextFilter) Then
            firmaTextfilter = param.FirmaTextFilter
        Else
            firmaTextfilter = DBNull.Value
        End If
        Dim mangNummer As Object
        If Not String.IsNullOrEmpty(param.Nummer) Then
            mangNummer = param.Nummer
        Else
            mangNummer = DBNull.Value
        End If
        Dim mangNummerIntern As Object
        If Not String.IsNullOrEmpty(param.NummerIntern) Then
            mangNummerIntern = param.NummerIntern
        Else
            mangNummerIntern = DBNull.Value
        End If

        Dim paramlist As New List(Of System.Data.Common.DbParameter)
        paramlist.Add(ds.GetNewParameter("@fmsprojectid", fmstext))
        paramlist.Add(ds.GetNewParameter("@vdat", von))
        paramlist.Add(ds.GetNewParameter("@bdat", bis))
        paramlist.Add(ds.GetNewParameter("@users", users))
        paramlist.Add(ds.GetNewParameter("@statusfilter", auftStatus))
        paramlist.Add(ds.GetNewParameter("@artuids", artUid))
        paramlist.Add(ds.GetNewParameter("@dringlichkeit", dringlichkeit))
        paramlist.Add(ds.GetNewParameter("@gewerk", gewerk))
        paramlist.Add(ds.GetNewParameter("@gefaehrdung", gefährdung))
        paramlist.Add(ds.GetNewParameter("@firma", firmen))
        paramlist.Add(ds.GetNewParameter("@muid", mangelUIDS))
        paramlist.Add(ds.GetNewParameter("@visibilityLevel", param.VisibilityLevel))
        paramlist.Add(ds.GetNewParameter("@namefilter", namefilter))
        paramlist.Add(ds.GetNewParameter("@firmaTextfilter", firmaTextfilter))
        paramlist.Add(ds.GetNewParameter("@exakterText", param.ExakterText))
        paramlist.Add(ds.GetNewParameter("@mangNummer", mangNummer))
        paramlist.Add(ds.GetNewParameter("@mangNummerIntern", mangNummerIntern))
        paramlist.Add(ds.GetNewParameter("@titel", If(param.Titel, String.Empty)))
        ' Runs with a 300-second timeout, since the query joins many tables and works over all
        ' defects.
        Return ds.RunQueryTimeOut(SQL, 300, paramlist.ToArray)
    End Function
    ''' <summary>
    ''' Builds the base report table, then lets the Baudoku report update step fill or replace it.
    ''' The update runs only when rows exist; a Nothing or empty table is returned as is, and the
    ''' table from the step is used only when it sets UpdatedData.
    ''' </summary>
    Public Shared Function GetBauDokuReport_DataSet(ds As TORTERIODataSource, param As Baudoku.BaudokuReportParam) As DataTable
        Dim table As DataTable = GetBauDokuReport_BaseSQL(ds, param)
        If table?.Rows.Count > 0 Then
            Dim args As New DRARALIO.UpdateReportDataSetEventArgs(ds, table, param.DataSetName, param.FileNameWEX, param.Extension, param.ReportPath, param)
            Report.UpdateReportDataSet.Baudoku(Nothing, args)
            If args.UpdatedData IsNot Nothing Then
                table = args.UpdatedData
            End If
        End If
        Return table
    End Function
    ''' <summary>
    ''' Loads a document by id and, if it is a picture, returns its bytes with HEIC converted to
    ''' JPEG and the orientation corrected, resized when a size is given. A missing document gives
    ''' Nothing; non-pictures are returned unchanged.
    ''' </summary>
    Public Shared Function GetDocumentImageCorrected(ds As TORTERIODataSource, docid As Integer, size As Size?) As Byte()
        Dim dokument As TORTERIO.BLL.Documents.Document = TORTERIO.BLL.Documents.DocumentHelper.GetDocumentWeb(docid, ds, True)
        If dokument Is Nothing Then Return Nothing
        ' A random GUID name keeps only the original extension, which is all the picture check and
        ' the format switch below need.
        Dim destfilename = Guid.NewGuid.ToString & Path.GetExtension(dokument.DestFile)
        If FMDocuments.IsPicture(destfilename) Then
            Try

                Select Case Path.GetExtension(destfilename).ToLower
                    ' HEIC data is re-encoded to JPEG through ImageMagick before orientation
                    ' correction, so later steps and callers get a common format.
                    Case ".heic" 'heic wird nicht von VSTO und SharePoint verarbeitet
                        If dokument.Data IsNot Nothing Then
                            Using ms = New MemoryStream(dokument.Data)
                                Using img = New ImageMagick.MagickImage(ms)
                                    Using newstream = New MemoryStream
                                        img.Write(newstream, ImageMagick.MagickFormat.Jpeg)
                                        dokument.Data = newstream.ToArray
                                    End Using
                                End Using
                            End Using
                        End If
                End Select
                If size.HasValue Then
                    dokument.Data = FMDocuments.CorrectPictureOrientationAndResize(dokument.Data, size.Value)
                Else
                    dokument.Data = FMDocuments.CorrectPictureOrientation(dokument.Data)
                End If
            Catch ex As Exception
                ' Errors are logged rather than thrown, and whatever is in dokument.Data at that
                ' point is returned, which may be the unconverted original.
                LogHandler.LogError(GetType(FMBauDoku), "Fehler bei GetDocumentImageCorrected " & dokument.Id, ex)
            End Try
        End If
        Return dokument.Data
    End Function
    ''' <summary>
    ''' Returns the RKV_ID of each defect that has one, one row per defect, so an id can appear
    ''' several times.
    ''' </summary>
    Public Shared Function SelectMaengelLiegenschaften(ds As TORTERIODataSource) As DataTable
        Dim SQL As String = "select RKV_ID from [dbo].[T_FM_BAUDOKU_MANGEL]" & vbNewLine
        SQL &= "where RKV_ID Is Not null" & vbNewLine
        Return ds.RunQuery(SQL)
    End Function
    ''' <summary>
    ''' Returns each distinct defect category UID in use, leaving out defects without one.
    ''' </summary>
    Public Shared Function SelectMaengelArt(ds As TORTERIODataSource) As DataTable
        Dim SQL As String = "select distinct ART_UID from T_FM_BAUDOKU_MANGEL" & vbNewLine
        SQL &= "where ART_UID Is Not null" & vbNewLine
        Return ds.RunQuery(SQL)
    End Function
    ''' <summary>
    ''' Photo positions of one defect, ordered by RKV_ID descending; a Nothing UID is sent as an
    ''' empty string.
    ''' </summary>
    Public Shared Function SelectMaengelFotoPos(ds As TORTERIODataSource, mangelUID As String) As DataTable
        Dim SQL As String = "select * from T_FM_BAUDOKU_FOTO_POS" & vbNewLine
        SQL &= "where MANGEL_UID = @muid" & vbNewLine
        SQL &= " order by RKV_ID desc" & vbNewLine
        Dim paramlist As New List(Of System.Data.Common.DbParameter)
        paramlist.Add(ds.GetNewParameter("@muid", If(mangelUID, String.Empty)))
        Return ds.RunQuery(SQL, paramlist.ToArray)
    End Function

    ''' <summary>
    ''' Marks a defect as deleted by setting its STATUS to the Geloescht status instead of removing
    ''' the row.
    ''' </summary>
    Public Shared Sub DeleteMangel(ds As TORTERIODataSource, mangelUID As String)
        Dim SQL As String = "update T_FM_BAUDOKU_MANGEL" & vbNewLine
        SQL &= "set STATUS = '" & MangelStatus.Geloescht & "'" & vbNewLine
        SQL &= "where MANGEL_UID = @muid" & vbNewLine
        Dim paramlist As New List(Of System.Data.Common.DbParameter)
        paramlist.Add(ds.GetNewParameter("@muid", If(mangelUID, String.Empty)))
        Dim table As DataTable = ds.RunQuery(SQL, paramlist.ToArray)
    End Sub


    ''' <summary>
    ''' Loads the defect's rows joined with its positions, then adds a WPF Image built from each
    ''' row's document data.
    ''' </summary>
    Public Shared Function SelectMaengelImages(ds As TORTERIODataSource, mangelUid As System.Guid) As DataTable
        Dim SQL As String = "select * from [dbo].[T_FM_BAUDOKU_MANGEL] as m" & vbNewLine
        SQL &= "left join [dbo].[T_FM_BAUDOKU_POSITION] as pos on pos.MANGEL_UID = m.MANGEL_UID" & vbNewLine
        SQL &= "where doc.RKVID = @muid and (DOC_ID is not NULL or DATEINAME is not NULL)" & vbNewLine

        Dim paramlist As New List(Of System.Data.Common.DbParameter)
        paramlist.Add(ds.GetNewParameter("@muid", mangelUid))

        Dim table As DataTable = ds.RunQuery(SQL, paramlist.ToArray)

        AddImagesToTable(table)

        Return table
    End Function

    ''' <summary>
    ''' Lifert alle Plan/Foto Zuordnungen zu einem Mangel zurück
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="mangelUID"></param>
    ''' <returns></returns>
    Public Shared Function GetAssociatedPlans(ds As TORTERIODataSource, mangelUID As String) As DataTable
        ' HID and HANDLE both carry the defect UID, and an empty or NULL ZU_RKV_ID becomes ''.
        ' ELEMENT_INFO shows the DOC_ID as text, or else the file name.
        Dim SQL As String = "select MANGEL_UID HID, (case when isnull(ZU_RKV_ID,'') = '' then '' else ZU_RKV_ID end) RKV_ID, MANGEL_UID HANDLE, (DWF_PATH + '\' + DWF_NAME) DWF_NAME," & vbNewLine
        ' A row is a plan position when it has neither DOC_ID nor DATEINAME, a 360° photo when
        ' IS360 = 1, and a normal photo otherwise. REF_TYPE carries the enum description text,
        ' while REF_TYPE_ID below applies the same rules to the enum value itself.
        SQL &= " isnull(convert(nvarchar(max),DOC_ID),DATEINAME) ELEMENT_INFO,  (case when (DOC_ID is NULL and DATEINAME is null) then '" & GetEnumDescription(Of MangelPosRefType)(FMBauDoku.MangelPosRefType.Plan) & "' else case when (IS360 = 1) then '" & GetEnumDescription(Of MangelPosRefType)(FMBauDoku.MangelPosRefType.Foto360) & "' else '" & GetEnumDescription(Of MangelPosRefType)(FMBauDoku.MangelPosRefType.Foto) & "' end end) REF_TYPE,'' ID1, '' ID2, *" & vbNewLine
        SQL &= ", (case when (DOC_ID is NULL and DATEINAME is null) then '" & FMBauDoku.MangelPosRefType.Plan & "' else case when (IS360 = 1) then '" & FMBauDoku.MangelPosRefType.Foto360 & "' else '" & FMBauDoku.MangelPosRefType.Foto & "' end end) REF_TYPE_ID" & vbNewLine
        SQL &= " from [dbo].[T_FM_BAUDOKU_POSITION]" & vbNewLine
        SQL &= "WHERE MANGEL_UID=@muid" & vbNewLine
        Dim lstParam As New List(Of System.Data.Common.DbParameter)
        lstParam.Add(ds.GetNewParameter("@muid", mangelUID))

        Return ds.RunQuery(SQL, lstParam.ToArray)
    End Function

    ''' <summary>
    ''' Removes one plan or photo position row for good, by its POS_UID.
    ''' </summary>
    Public Shared Sub DeleteAssign(ds As TORTERIODataSource, posUId As String)
        Dim SQL As String = "delete from [dbo].[T_FM_BAUDOKU_POSITION]" & vbNewLine
        SQL &= "WHERE POS_UID=@puid" & vbNewLine
        Dim lstParam As New List(Of System.Data.Common.DbParameter)
        lstParam.Add(ds.GetNewParameter("@puid", posUId))

        ds.ExcecuteNonQuery(SQL, lstParam.ToArray)
    End Sub

    ''' <summary>
    ''' Adds an "Image" column if it is missing and fills it for each row with an Image control
    ''' built from the "DocumentData" bytes. Each row must hold a byte array there, since a DBNull
    ''' value cannot be cast to Byte().
    ''' </summary>
    Private Shared Sub AddImagesToTable(Table As DataTable)
        If Not Table.Columns.Contains("Image") Then
            Table.Columns.Add("Image", GetType(System.Windows.Controls.Image))
        End If

        For Each row As DataRow In Table.Rows
            Dim image As BitmapImage = ImageFromBuffer(CType(row("DocumentData"), Byte()))
            Dim imageControl As New System.Windows.Controls.Image
            imageControl.Source = image
            row("Image") = imageControl
        Next

        ' Commits the filled values so the rows don't show as modified to code that later checks
        ' the table for changes.
        Table.AcceptChanges()
    End Sub

    Public Shared Function ImageFromBuffer(ByVal buffer As Byte()) As BitmapImage
        ' The stream is left open because the BitmapImage reads its pixels from StreamSource.
        Dim ms As New MemoryStream(buffer)

        Dim image As New BitmapImage()

        image.BeginInit()
        image.StreamSource = ms
        image.EndInit()

        Return image
    End Function
#End Region

End Class
