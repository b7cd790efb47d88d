' Reads, reshapes and copies walk-through inspection (Rundgang) data held in the BGH database
' schema, and returns ADO.NET DataTables and DataSets for report templates. Every member is
' Shared. Query methods take a TORTERIODataSource and build their SQL either by hand or through
' PrepareSql, which fills in schema and table placeholders. The report builders first call a raw
' query, then group rows with LINQ, write image and document files into a cleaned temp folder, and
' nest DataRow arrays into columns of a single-row table named BGH. Lookup config strings made of
' alternating keys and values add flag columns, colour columns and side tables to individual rows.
Imports TORTERIO.XMLStructure
Imports System.Collections.Generic
Imports System.IO
Imports System.Data.Common
Imports System.Linq
Imports TORTERIO.BLL.Documents

''' <summary>
''' The class holds no instance state. Its only shared field is m_DataSource, which PrepareSql reads
''' through the DataSource property, so setting that property changes the SQL text built for every
''' later caller in the process.
''' </summary>
Public Class FMBegehung

#Region "constants"

    Public Const PMBereich As String = "BGH"
    Public Const PMStateChanged As String = "StateChanged"

    Public Const Schema As String = "BGH"
    Public Const Table_Rundgang As String = "RG"
    Public Const Table_RundgangAbschnitt As String = "RG_ABSCHN"
    Public Const Table_RundgangBewertungsart As String = "RG_BEWERTUNGSART"
    Public Const Table_RundgangBewertungsartSkala As String = "RG_BEWERTUNGSART_SKALA"
    Public Const Table_RundgangTyp As String = "RG_TYP"

    Public Const Table_Raumdaten As String = "RG_ABSCHN_RAUMZUSATZDATEN"
    Public Const Table_Taetigkeiten As String = "RG_ABSCHN_TAETIGKEITEN"
    Public Const Table_Lookup_Valus As String = "RG_LOOKUP"

    Public Const Table_Massnahmen As String = "RG_ABSCHN_MASSNAHMEN"
    Public Const Table_Messungen As String = "RG_ABSCHN_MESSUNGEN"
    Public Const Table_Arbeitsmittel As String = "RG_ABSCHN_ARBEITSMITTEL"

    Public Const Table_ELEMENTE_HISTORIE As String = "RG_ELEMENTE_HISTORIE"
    Public Const Table_ELEMENTE_DATEN As String = "RG_ELEMENTE_HISTORIE_DATEN"
    Public Const Table_ELEMENTE_BEWERTUNG As String = "RG_ELEMENTE_BEWERTUNG"
    Public Const Table_ELEMENTE_HT_PRUEFUNGEN As String = "RG_ELEMENTE_HT_PRUEFUNGEN"
    Public Const Table_RG_TYP_TEMPLATE_SKALA_TEXT As String = "RG_TYP_TEMPLATE_SKALA_TEXT"

    Public Const Table_PRUEFUNGEN_KATALOG As String = "RG_TYP_PRUEFUNGEN_KATALOG"
    Public Const Table_PRUEFUNGEN_KATEGORIE As String = "RG_TYP_PRUEFUNGEN_KATEGORIE"
    Public Const Table_ELEMENTE_PRUEFUNGEN As String = "RG_ELEMENTE_PRUEFUNGEN"
    Public Const Table_PRUEFUNGEN_HAUPTKATALOG As String = "RG_TYP_PRUEFUNGEN_HAUPTKATALOG"
    Public Const Table_FENSTER As String = "QRR_FENSTER"
    Public Const Table_TUEREN As String = "QRR_TUER"
    Public Const Table_AUFTRAG As String = "QRR_Auftrag"

    Public Const Table_Pruefungen As String = "RG_PRUEFUNGEN"
    Public Const Table_Images As String = "RG_IMAGES"
    Public Const Table_Images_FILESTREAM As String = "RG_IMAGES_FILESTREAM"
    ''' <summary>
    ''' Unlike its neighbours this is a derived table rather than a table name. It is inserted into
    ''' a FROM clause and needs an alias after it. UNION ALL lines up columns by position, so both
    ''' image tables must keep the same column list in the same order.
    ''' </summary>
    Public Const Table_Images_UNION As String = "(SELECT * FROM [BGH].[RG_IMAGES] UNION ALL SELECT * FROM [BGH].[RG_IMAGES_FILESTREAM])"
    Public Const Table_Hinweise As String = "RG_HINWEISE"
    Public Const Table_Befund As String = "RG_BEFUND"
    Public Const Table_Personen As String = "RG_PERSONEN"
    Public Const Table_RG_Templates As String = "RG_ElementsTemp"
    Public Const Table_RG_Templates_Flaechen As String = "RG_ElementsTemp_Flaechen"


    Public Const Table_Historie_User As String = "RG_OBJEKT_HISTORIE"
    Public Const Table_ELEMENTE_GEPRUEF As String = "RG_ELEMENTE_GEPRUEF"

    ''' <summary>
    ''' Rundgaenge is the table name GetBGHUniverse gives its result table, so templates bound to
    ''' that DataSet look for a table called "Rundgänge".
    ''' </summary>
    Public Structure BGHUniTableNames
        Public Const Rundgaenge As String = "Rundgänge"
        Public Const Positionen As String = "Positionen"
        Public Const Subauftraege As String = "Subaufträge"
    End Structure

    ''' <summary>
    ''' These keys are compared against dictionaries built by GetRgLookupConfig, which lowercases
    ''' every key it reads. The constants are written in lowercase so that direct lookups such as
    ''' config(LookUpConfig.AddColumn) hit those entries without a further ToLower call.
    ''' </summary>
    Public Structure LookUpConfig
        Public Const CellBackroundColor As String = "cellbackroundcolor"
        Public Const AddColumn As String = "addcolumn"
        Public Const AddToTable As String = "addtotable"
        Public Const RowColor As String = "rowcolor"
        Public Const ValueInColumn As String = "valueincolumn"
    End Structure

    ''' <summary>
    ''' GetBGHUniverseData switches on these values. Only Präventiv leads to a different query;
    ''' every other value, including B1300, falls through to the Word query.
    ''' </summary>
    Public Enum RundgangArt
        Gebäudepruefung = 1
        Sicherheitsfachkraft = 2
        B1300 = 3
        Präventiv = 4
        EPruef = 5
    End Enum

#End Region

    ''' <summary>
    ''' Shared across all callers. When it is left as Nothing, the DataSource property falls back to
    ''' the active project's default source on every read instead of caching that value.
    ''' </summary>
    Private Shared m_DataSource As TORTERIODataSource

    ''' <summary>
    ''' Returns the explicitly assigned source if there is one, otherwise the active project's
    ''' DefaultDataSource, otherwise Nothing. PrepareSql tests this property, not the ds argument
    ''' handed to the query methods, so the two can differ when a caller passes another source.
    ''' </summary>
    Public Shared Property DataSource As TORTERIODataSource
        Get
            If m_DataSource Is Nothing Then
                ' With no active project this falls through to Return Nothing. PrepareSql then
                ' treats the source as not being a CE server and leaves the identifiers
                ' unbracketed.
                If XMLProject.ActiveProject IsNot Nothing Then Return XMLProject.ActiveProject.DefaultDataSource
            Else
                Return m_DataSource
            End If
            Return Nothing
        End Get
        Set(value As TORTERIODataSource)
            m_DataSource = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the non-deleted lookup rows of one Bereich, optionally narrowed to one Subbereich,
    ''' sorted by SORT and then VALUE_STR. Columns is pasted into the SELECT list as text, so it
    ''' must be a valid column list or "*". GetConfigs calls this with Bereich "Begehung" and the
    ''' Subbereiche "Gefaehrdungen" and "Dringlichkeiten".
    ''' </summary>
    Public Shared Function SelectLookupValues(ds As TORTERIODataSource, Bereich As String, Subbereich As String, Optional Columns As String = "*") As Data.DataTable

        Dim SQL As String
        SQL = "SELECT " & Columns & " FROM @schema.@table WHERE Bereich=@bereich and IsDeleted = 0" & vbNewLine
        ' VB string comparison treats Nothing as equal to String.Empty, so both Nothing and ""
        ' leave out the Subbereich filter and return every Subbereich of the Bereich.
        If Subbereich <> String.Empty Then SQL += "AND Subbereich=@subber" & vbNewLine
        SQL += "ORDER BY SORT, VALUE_STR"
        SQL = PrepareSql(SQL, FMBegehung.Table_Lookup_Valus)

        ' @subber is passed on every call, whether or not the SQL text contains the Subbereich
        ' clause. The RunQuery implementation therefore has to tolerate a parameter that the
        ' statement never references.
        Dim dt = ds.RunQuery(SQL, ds.GetNewParameter("@bereich", Bereich), ds.GetNewParameter("@subber", Subbereich))
        Return dt
    End Function

    ''' <summary>
    ''' Fetches a single lookup row by id. Unlike SelectLookupValues there is no IsDeleted filter,
    ''' so rows flagged as deleted are still returned.
    ''' </summary>
    Public Shared Function SelectLookupValue(ds As TORTERIODataSource, id As String, Optional Columns As String = "*") As Data.DataTable

        Dim SQL As String
        SQL = "SELECT " & Columns & " FROM @schema.@table WHERE id=@id" & vbNewLine
        SQL = PrepareSql(SQL, FMBegehung.Table_Lookup_Valus)

        Dim dt = ds.RunQuery(SQL, ds.GetNewParameter("@id", id))
        Return dt
    End Function

    Public Shared Function PrepareSql(SQL As String, TableName As String)
        If TypeOf DataSource Is TORTERIOSqlCEServerDS Then SQL = SQL.Replace("@schema.@table", "[@schema.@table]")
        Return SQL.Replace("@schema", Schema).Replace("@table", TableName)
    End Function

    Public Shared Function PrepareSql(SQL As String, ParamArray TableNames() As String)
        For i As Integer = 0 To TableNames.Length - 1
            If TypeOf DataSource Is TORTERIOSqlCEServerDS Then SQL = SQL.Replace("@schema.@table" & i, "[@schema.@table" & i & "]")
            SQL = SQL.Replace("@table" & i, TableNames(i))
        Next
        Return SQL.Replace("@schema", Schema)
    End Function

    Private Shared Function BuildInList(ds As TORTERIODataSource, values As String, prefix As String, pars As List(Of DbParameter)) As String
        Dim names As New List(Of String)
        If Not String.IsNullOrEmpty(values) Then
            For Each item In values.Split(","c)
                Dim value = item.Trim()
                ' Drops a leading N from an N'...' literal before the quotes are trimmed. Values
                ' cannot themselves contain commas, because the split has already happened.
                If value.StartsWith("N'", StringComparison.OrdinalIgnoreCase) Then value = value.Substring(1)
                value = value.Trim("'"c).Trim()
                If value = String.Empty Then Continue For
                Dim name = "@" & prefix & names.Count.ToString
                pars.Add(ds.GetNewParameter(name, value))
                names.Add(name)
            Next
        End If
        ' An empty or all-blank list yields "NULL". "in (NULL)" matches no row, so the calling
        ' query returns nothing rather than failing.
        If names.Count = 0 Then Return "NULL"
        Return String.Join(",", names)
    End Function

    ''' <summary>
    ''' Returns all image rows from both image tables whose RG_EL_HIST_ID equals the given Guid,
    ''' sorted by NAME. Callers in this class pass Prüfung ids (bgh_txt_RG_PRUEF_ID or PR_ID) as the
    ''' argument, and these are compared with the RG_EL_HIST_ID column of the image tables.
    ''' </summary>
    Public Shared Function SelectImagesByElementHistId(ds As TORTERIODataSource, elHistId As Guid) As DataTable
        Dim sqlImages As String = String.Format("SELECT * FROM {0} x WHERE RG_EL_HIST_ID=@prid order by NAME", Table_Images_UNION)
        Dim dt = ds.RunQuery(sqlImages, ds.GetNewParameter("@prid", elHistId))
        Return dt
    End Function

    ''' <summary>
    ''' Reads the template scale texts of one Bewertungsart, joined to their scale rows, and narrows
    ''' them by HID and DEF_UID only when those arguments are non-empty. As in SelectLookupValues,
    ''' Nothing counts as empty here, so omitting an optional argument removes that filter
    ''' completely.
    ''' </summary>
    Public Shared Function SelectSkalaText(ds As TORTERIODataSource, bewertungsArtID As Integer, Optional hid As String = Nothing, Optional defUId As String = Nothing) As DataTable
        Dim pars As New List(Of DbParameter)

        Dim SQL As String
        SQL = "SELECT * FROM @schema.@table0 as tx" & vbNewLine
        SQL += "left join @schema.@table1 as ska on tx.RG_BEWERTUNGSART_SKALA_ID = ska.RG_BEWERTUNGSART_SKALA_ID" & vbNewLine
        SQL += "WHERE tx.RG_BEWERTUNGSART_ID=@BEWERTUNGSART" & vbNewLine
        If hid <> String.Empty Then
            SQL += "and tx.HID = @HID" & vbNewLine
            pars.Add(ds.GetNewParameter("@HID", hid))
        End If
        If defUId <> String.Empty Then
            SQL += "and tx.DEF_UID = @DUID" & vbNewLine
            pars.Add(ds.GetNewParameter("@DUID", defUId))
        End If

        SQL += "ORDER BY tx.Text" & vbNewLine
        ' @table0 is the template text table aliased tx and @table1 is the scale table aliased
        ' ska. The order of the two names must match those placeholders.
        SQL = PrepareSql(SQL, Table_RG_TYP_TEMPLATE_SKALA_TEXT, Table_RundgangBewertungsartSkala)
        ' This parameter is added after the optional ones. Parameters are matched by name, so
        ' their order in the list does not matter.
        pars.Add(ds.GetNewParameter("@BEWERTUNGSART", bewertungsArtID))

        Dim dt = ds.RunQuery(SQL, pars.ToArray)
        Return dt
    End Function

    ''' <summary>
    ''' Deletes the template scale text row with the given ID through RunQuery and hands back
    ''' whatever table RunQuery returns for a DELETE.
    ''' </summary>
    Public Shared Function DeleteSkalaText(ds As TORTERIODataSource, id As String) As DataTable
        Dim SQL As String
        SQL = "DELETE  FROM @schema.@table WHERE ID = @ID" & vbNewLine
        SQL = PrepareSql(SQL, Table_RG_TYP_TEMPLATE_SKALA_TEXT)
        Dim dt = ds.RunQuery(SQL, ds.GetNewParameter("@ID", id))
        Return dt
    End Function

    ''' <summary>
    ''' Builds the flat rows behind the Arbeitsstätten report. There is one row for each combination
    ''' of Rundgang, element, linked Prüfung, Maßnahme and person join. The column aliases use a
    ''' prefix_type_name pattern, and GetBGHUniverseWordArbeitsstaetten and the image helpers read
    ''' them by exactly these names. ids and rgElHistIds are comma lists passed through BuildInList.
    ''' </summary>
    Public Shared Function GetBGHUniverseDataArbeitsstaetten(ds As TORTERIODataSource, ids As String, rgElHistIds As String) As DataTable
        Dim SQL As String
        SQL = ""

        ' @nl holds CR LF and is used as the CONCAT_WS separator, so multi-person fields arrive as
        ' one line per person.
        SQL += "declare @nl nvarchar(2) = char(13) + char(10)" & vbNewLine

        SQL += "select" & vbNewLine
        SQL += "rg.RG_ID [bgh_txt_RG_ID]," & vbNewLine
        SQL += "rg.BESCHREIBUNG [bgh_txt_BESCHREIBUNG]," & vbNewLine
        SQL += "rg.BESCHREIBUNG_LANG [bgh_txt_BESCHREIBUNG_LANG]," & vbNewLine
        SQL += "lookRgArt.VALUE_STR [bgh_txt_RundgangArt]," & vbNewLine
        SQL += "rg.BEGINN_DT [bgh_dat_BEGINN_DT]," & vbNewLine
        SQL += "rg.ENDE_DT [bgh_dat_ENDE_DT]," & vbNewLine
        SQL += "ISNULL(rg.ABGESCHLOSSEN,0) [bgh_wahr_ABGESCHLOSSEN]," & vbNewLine
        SQL += "rg.ABGESCHLOSSEN_DT [bgh_dat_ABGESCHLOSSEN_DT]," & vbNewLine
        ' An open Rundgang gets "Entwurf " followed by today's date, and a closed one gets its
        ' closing date. Both use SQL Server style 104, which gives dd.mm.yyyy.
        SQL += "case when ISNULL(rg.ABGESCHLOSSEN,0) = 0 then 'Entwurf ' + Convert(nvarchar,GETDATE(),104) else convert(nvarchar,rg.ABGESCHLOSSEN_DT,104) end [bgh_txt_ReportDate]," & vbNewLine
        SQL += "elem.RG_EL_HIST_ID [bgh_txt_RG_EL_HIST_ID]," & vbNewLine
        ' For elements of type 150 the name comes from the element's own NAME datum. Otherwise the
        ' PIDX name is used, falling back to the NAME datum when no PIDX row was joined.
        SQL += "ISNULL(case when elem.EL_TYP_ID = 150 then elemname.EL_DATEN_WERT else pidx.NAME end,elemname.EL_DATEN_WERT) as [bgh_txt_ELEMENTNAME]," & vbNewLine
        SQL += "pidx.HID [pid_txt_HID]," & vbNewLine
        SQL += "ot.AM [ast_txt_AM]," & vbNewLine
        SQL += "ot.ParagraphPerson [ast_txt_ParagraphPerson]," & vbNewLine
        SQL += "ot.BSB [ast_txt_BSB]," & vbNewLine
        SQL += "psfk.ident [ast_txt_SFK]," & vbNewLine
        SQL += "ot.SVP [ast_txt_SVP]," & vbNewLine
        ' NULLIF turns empty strings into NULL and CONCAT_WS skips NULLs, so no blank lines
        ' appear. For AM 'A', an empty SVP and pers8 'X,Y', the commas in pers8 become line breaks
        ' and the result is "A", "X" and "Y" on three lines.
        SQL += "CONCAT_WS(@nl, NULLIF(ot.AM,''), NULLIF(ot.SVP,''), NULLIF(replace(pers8.PERSON_IDENT,',',@nl),'')) [ast_txt_ZK]," & vbNewLine
        SQL += "ot.TextGesteinh [ast_txt_TextGesteinh]," & vbNewLine
        SQL += "abw.RG_PRUEF_ID [bgh_txt_RG_PRUEF_ID], " & vbNewLine
        SQL += "ISNULL(abw.MANUAL_NAME,kat.NAME) [bgh_txt_Abweichung]," & vbNewLine
        SQL += "mn.mn1 [bgh_txt_Massnahme]," & vbNewLine
        SQL += "mn.ID [bgh_txt_MassnahmeID]," & vbNewLine
        SQL += "lu.VALUE_STR as [bgh_txt_Risiko]," & vbNewLine
        SQL += "lu.COMMENT as [bgh_txt_RisikoComment]," & vbNewLine
        ' Yields an empty string when there is no PLZ. Otherwise it produces "PLZ Ort, Strasse
        ' Nr", with missing parts replaced by empty strings.
        SQL += "case when ISNULL(ot.PLZ,'')='' then '' else" & vbNewLine
        SQL += "ISNULL(ot.PLZ,'') + ' ' + ISNULL(ot.Ort,'') + ', ' + ISNULL(ot.Strasse,'') + ' ' + ISNULL(ot.Nr,'') end as [ast_txt_Ort],  " & vbNewLine
        SQL += "" & vbNewLine
        ' Each person subquery contributes a space followed by its labelled name, with ';' turned
        ' into ', '. ISNULL drops person types that have no entry, so the text lists only the
        ' types present and starts with a space.
        SQL += "ISNULL(' ' + RTRIM(LTRIM(REPLACE(pers1.PERSON_IDENT,';',', '))),'') +  " & vbNewLine
        SQL += "ISNULL(' ' + RTRIM(LTRIM(REPLACE(pers2.PERSON_IDENT,';',', '))),'') +  " & vbNewLine
        SQL += "ISNULL(' ' + RTRIM(LTRIM(REPLACE(pers3.PERSON_IDENT,';',', '))),'') +  " & vbNewLine
        SQL += "ISNULL(' ' + RTRIM(LTRIM(REPLACE(pers4.PERSON_IDENT,';',', '))),'') +  " & vbNewLine
        SQL += "ISNULL(' ' + RTRIM(LTRIM(REPLACE(pers5.PERSON_IDENT,';',', '))),'') +  " & vbNewLine
        SQL += "ISNULL(' ' + RTRIM(LTRIM(REPLACE(pers6.PERSON_IDENT,';',', '))),'') +  " & vbNewLine
        SQL += "ISNULL(' ' + RTRIM(LTRIM(REPLACE(pers7.PERSON_IDENT,';',', '))),'')" & vbNewLine
        SQL += " as [ast_txt_Teilnehmer]," & vbNewLine
        SQL += "psfk.DSTNRZK as [ast_txt_Stab]," & vbNewLine
        SQL += "ISNULL(psfk.PLZ,'') + ' ' + ISNULL(psfk.Ort,'') + char(13) + char(10) + ISNULL(psfk.[Str],'') as [ast_txt_SFKAdresse]," & vbNewLine
        SQL += "'Tel: ' + ISNULL(telsfk.handy,'') as [ast_txt_SFKHandy], " & vbNewLine
        SQL += "'Fax: ' + ISNULL(telsfk.fax,'') as [ast_txt_SFKFax]," & vbNewLine
        SQL += "'Email: ' + ISNULL(telsfk.email,'') as [ast_txt_SFKEmail]," & vbNewLine
        ' A Maßnahme without a priority lookup gets 'zzzz', which sorts after the real SORT values
        ' when sorting on this column.
        SQL += "isnull(lu.SORT,'zzzz') as [bgh_txt_RisikoSort]" & vbNewLine
        SQL += "from [BGH].RG as rg" & vbNewLine
        SQL += "--inner join [BGH].RG_ELEMENTE_HISTORIE_DATEN as hidasg on rg.RG_ID = hidasg.RG_EL_HIST_ID and hidasg.EL_DATEN_NAME like 'HID%'" & vbNewLine
        ' Both joins here are inner joins, so an element without a NAME datum is excluded from the
        ' report entirely.
        SQL += "inner join [BGH].RG_ELEMENTE_HISTORIE as elem on rg.RG_ID = elem.RG_ID" & vbNewLine
        SQL += "left join [BGH].RG_ELEMENTE_HISTORIE as elempar on elem.RG_EL_HIST_PID = elempar.RG_EL_HIST_ID" & vbNewLine
        SQL += "inner join [BGH].RG_ELEMENTE_HISTORIE_DATEN as elemname on elem.RG_EL_HIST_ID = elemname.RG_EL_HIST_ID and elemname.EL_DATEN_NAME='NAME'" & vbNewLine
        ' The Rundgang type is stored as element data keyed by the Rundgang's own id
        ' (RG_EL_HIST_ID = RG_ID). It is compared with LOWER(lookRgArt.ID), so only stored values
        ' written in lowercase find their lookup text.
        SQL += "LEFT JOIN bgh.RG_ELEMENTE_HISTORIE_DATEN elRgArt ON rg.RG_ID = elRgArt.RG_ID AND rg.RG_ID = elRgArt.RG_EL_HIST_ID AND elRgArt.EL_DATEN_NAME = 'RG_ART'" & vbNewLine
        SQL += "LEFT JOIN bgh.RG_LOOKUP lookRgArt ON elRgArt.EL_DATEN_WERT = LOWER(lookRgArt.ID)" & vbNewLine
        ' For type 150 elements the parent element's EL_ID is matched against ORIG_HID, and for
        ' other elements their own EL_ID is used. This is how type 150 rows inherit the
        ' Arbeitsstätte data of their parent.
        SQL += "left join [TORTERIO_DOX].PIDX_AnlagenLiegenschaften as pview on case when elem.EL_TYP_ID = 150 then elempar.EL_ID else elem.EL_ID end = pview.ORIG_HID --and hidasg.EL_DATEN_WERT = pview.hid" & vbNewLine
        SQL += "left join [TORTERIO_DOX].PIDX as pidx on pview.UID = pidx.UID" & vbNewLine
        SQL += "left join [TORTERIO_DOX].OT_ANLAGEN_LIEGENSCHAFTEN as ot on pview.UID = ot.uid" & vbNewLine
        ' The creator of the Rundgang is resolved to a person record and a phone directory entry,
        ' which supply the SFK name, address, mobile, fax and email columns.
        SQL += "left join ixUser on rg.CRUID = ixUser.Id" & vbNewLine
        SQL += "left join T_FMS_Person as psfk on ixuser.PNR = psfk.pnr" & vbNewLine
        SQL += "left join T_telvz_vwMitarbeiterErw as telsfk on ixuser.PNR = telsfk.id" & vbNewLine

        ' Collects the Prüfungen of each element from two sources: assignments with XID 10 and
        ' STATUSNUM 10 whose ID1 is an existing Prüfung, and the element's own Prüfung rows. UNION
        ' removes pairs that appear in both.
        SQL += "left join" & vbNewLine
        SQL += "(" & vbNewLine
        SQL += "select ID2 as RG_EL_HIST_ID,ID1 as RG_PRUEF_ID from [BGH].RG_ASSIGN WHERE XID=10 and STATUSNUM = 10 and ISNULL(ID1,'')<>'' and ISNULL(ID2,'')<>''  and ID1 in (select RG_PRUEF_ID from bgh.[RG_ELEMENTE_PRUEFUNGEN])" & vbNewLine
        SQL += "union" & vbNewLine
        SQL += "select RG_EL_HIST_ID,RG_PRUEF_ID from [BGH].RG_ELEMENTE_PRUEFUNGEN" & vbNewLine
        SQL += ") as asg on elem.RG_EL_HIST_ID = asg.RG_EL_HIST_ID" & vbNewLine
        SQL += "left join [BGH].RG_ELEMENTE_PRUEFUNGEN as abw on asg.RG_PRUEF_ID = abw.RG_PRUEF_ID" & vbNewLine
        SQL += "left join [BGH].RG_TYP_PRUEFUNGEN_HAUPTKATALOG as kat on abw.RG_PRUEF_KATALOG_ID = kat.ID" & vbNewLine
        ' A Maßnahme belongs to a row only when both the element and the catalog entry of the
        ' Prüfung match. An element with several Maßnahmen for one catalog entry therefore yields
        ' several rows.
        SQL += "left join [BGH].RG_ABSCHN_MASSNAHMEN as mn on asg.RG_EL_HIST_ID = mn.RG_EL_HIST_ID and abw.RG_PRUEF_KATALOG_ID = mn.RG_PRUEF_KATALOG_ID" & vbNewLine
        SQL += "left join [BGH].RG_LOOKUP as lu on mn.Prioritaet = lu.ID" & vbNewLine

        ' Each of the eight subqueries picks one RG_PERSONENTYP_ID and puts a fixed label in front
        ' of the name. When a Rundgang has several persons of one type, every one of them
        ' multiplies the result rows, and later grouping removes the duplicates.
        SQL += "left join (select '§3(6) ' + PERSON_IDENT AS PERSON_IDENT,RG_ID from [BGH].RG_PERSONEN where RG_PERSONENTYP_ID = 1 and isnull(PERSON_IDENT,'') <> '') as pers1 on rg.RG_ID = pers1.RG_ID" & vbNewLine
        SQL += "left join (select 'Amed ' + PERSON_IDENT AS PERSON_IDENT,RG_ID from [BGH].RG_PERSONEN where RG_PERSONENTYP_ID = 2 and isnull(PERSON_IDENT,'') <> '') as pers2 on rg.RG_ID = pers2.RG_ID" & vbNewLine
        SQL += "left join (select 'SVP ' + PERSON_IDENT AS PERSON_IDENT,RG_ID from [BGH].RG_PERSONEN where RG_PERSONENTYP_ID = 3 and isnull(PERSON_IDENT,'') <> '') as pers3 on rg.RG_ID = pers3.RG_ID" & vbNewLine
        SQL += "left join (select '' + PERSON_IDENT AS PERSON_IDENT,RG_ID from [BGH].RG_PERSONEN where RG_PERSONENTYP_ID = 4 and isnull(PERSON_IDENT,'') <> '') as pers4 on rg.RG_ID = pers4.RG_ID" & vbNewLine
        SQL += "left join (select 'BR ' + PERSON_IDENT AS PERSON_IDENT,RG_ID from [BGH].RG_PERSONEN where RG_PERSONENTYP_ID = 5 and isnull(PERSON_IDENT,'') <> '') as pers5 on rg.RG_ID = pers5.RG_ID " & vbNewLine
        SQL += "left join (select '' + case when PERSON_IDENT='' then NULL else PERSON_IDENT end AS PERSON_IDENT,RG_ID from [BGH].RG_PERSONEN where RG_PERSONENTYP_ID = 6 and isnull(PERSON_IDENT,'') <> '') as pers6 on rg.RG_ID = pers6.RG_ID" & vbNewLine
        SQL += "left join (select 'durchgeführt von ' + PERSON_IDENT AS PERSON_IDENT,RG_ID from [BGH].RG_PERSONEN where RG_PERSONENTYP_ID = 7 and isnull(PERSON_IDENT,'') <> '') as pers7 on rg.RG_ID = pers7.RG_ID" & vbNewLine
        SQL += "left join (select '' + PERSON_IDENT AS PERSON_IDENT,RG_ID from [BGH].RG_PERSONEN where RG_PERSONENTYP_ID = 8 and isnull(PERSON_IDENT,'') <> '') as pers8 on rg.RG_ID = pers8.RG_ID" & vbNewLine
        SQL += "" & vbNewLine
        SQL += "--where mn.mn1 is not null and lu.VALUE_STR is not null" & vbNewLine
        Dim pars As New List(Of DbParameter)
        ' An empty ids list becomes "in (NULL)", so the query then returns no rows.
        SQL += "where rg.rg_id in (" & BuildInList(ds, ids, "inrgid", pars) & ")" & vbNewLine
        ' The element filter is added only when rgElHistIds is non-empty, and it reuses the same
        ' pars list under a different parameter prefix.
        If rgElHistIds <> String.Empty Then SQL += "and elem.RG_EL_HIST_ID in (" & BuildInList(ds, rgElHistIds, "inelhistid", pars) & ")" & vbNewLine
        ' Keeps type 30 elements that resolved to a HID, plus all type 150 elements.
        SQL += "and ((elem.EL_TYP_ID = 30 and ISNULL(pview.HID,'')<>'') or elem.EL_TYP_ID = 150)" & vbNewLine
        ' ISNULL keeps rows whose left joins found nothing, such as elements without a parent or
        ' Prüfungen without a Maßnahme, while still dropping rows flagged as deleted.
        SQL += "and ISNULL(mn.IsDeleted,0) = 0 and ISNULL(elem.IS_DELETED,0) = 0 and ISNULL(elempar.IS_DELETED,0) = 0" & vbNewLine
        SQL += "" & vbNewLine
        ' Type 150 rows are sorted under their parent's history id, so they follow their parent
        ' element. Within an element, rows are ordered by type and then by the Prüfung's
        ' MANUAL_SORT.
        SQL += "order by rg.RG_ID,case when elem.EL_TYP_ID = 150 then elempar.RG_EL_HIST_ID else elem.RG_EL_HIST_ID end,elem.EL_TYP_ID,abw.MANUAL_SORT" & vbNewLine

        Dim dt = ds.RunQuery(SQL, pars.ToArray)
        Return dt
    End Function

    ''' <summary>
    ''' Passes ids through unchanged to whichever query the Rundgang kind selects.
    ''' </summary>
    Public Shared Function GetBGHUniverseData(ds As TORTERIODataSource, ids As String, rgArt As RundgangArt) As DataTable
        ' Only Präventiv uses the SOLVALIX query; B1300 and every other kind use the Word query.
        Select Case rgArt
            Case FMBegehung.RundgangArt.Präventiv
                Return GetBGHUniverseData_SOLVALIX(ds, ids)
            Case FMBegehung.RundgangArt.B1300
                Return GetBGHUniverseDataWord(ds, ids)
            Case Else
                Return GetBGHUniverseDataWord(ds, ids)
        End Select
    End Function

    ''' <summary>
    ''' Lists every Rundgang that has a HID datum, with its Arbeitsstätte address, SFK, creator and
    ''' last editor, sorted by address, Arbeitsstätte text and creation time.
    ''' </summary>
    Public Shared Function GetBGHUniverseData_SOLVALIX(ds As TORTERIODataSource, ids As String) As DataTable

        Dim sql As String
        Dim pars As New List(Of DbParameter)

        ' bgh_txt_Monat cuts the last seven characters from the style 104 date (dd.mm.yyyy), which
        ' leaves mm.yyyy. The address is built with +, so under SQL Server's default NULL handling
        ' a single NULL part makes the whole address NULL.
        sql = "								
								Select  ot.TextGesteinh [ast_txt_TextGesteinh], ot.PLZ + ' ' + ot.Ort + ', ' + ot.Strasse + ' ' + ot.Nr [ast_txt_Adresse],perssfk.IDENT [ast_txt_SFK],RIGHT(convert(nvarchar,rg.BEGINN_DT,104),7) [bgh_txt_Monat],
		              rg.RG_ID [bgh_txt_RG_UID], rg.BESCHREIBUNG [bgh_txt_BESCHREIBUNG], rg.BESCHREIBUNG_LANG [bgh_txt_BESCHREIBUNG_LANG], 
								rg.BEGINN_DT [bgh_dat_BEGINN_DT], rg.ENDE_DT [bgh_dat_ENDE_DT], ISNULL(rg.ABGESCHLOSSEN, 0) [bgh_wahr_ABGESCHLOSSEN], rg.ABGESCHLOSSEN_DT [bgh_dat_ABGESCHLOSSEN_DT],
								cru.Name [bgh_txt_CRUser], chu.Name [bgh_txt_CHUser]
								From [BGH].[RG] rg
								inner Join [BGH].RG_ELEMENTE_HISTORIE_DATEN dathid on rg.RG_ID = dathid.RG_EL_HIST_ID And dathid.EL_DATEN_ANZ_NAME = 'HID'
								Left Join TORTERIO_DOX.PIDX_AnlagenLiegenschaften p on dathid.EL_DATEN_WERT = p.HID
								Left Join TORTERIO_DOX.OT_ANLAGEN_LIEGENSCHAFTEN ot on p.ORIG_HID = ot.hid
								Left Join T_FMS_Person perssfk on ot.SFK_PNR = perssfk.PNR
								Left Join ixuser cru on rg.CRUID = cru.id
								Left Join ixuser chu on rg.CHUID = chu.id
								order by [ast_txt_Adresse], [ast_txt_TextGesteinh], rg.CRDAT
								
"
        ' Runs the statement with an empty parameter array.
        Return ds.RunQuery(sql, pars.ToArray)
    End Function

    ''' <summary>
    ''' Returns one row per Prüfung record of the elements in the given Rundgänge, joined with
    ''' lookup texts, Liegenschaft, object, definition, PIDX and common technical data.
    ''' GetBGHUniverseWord builds its report from these rows and the column aliases they carry.
    ''' </summary>
    Public Shared Function GetBGHUniverseDataWord(ds As TORTERIODataSource, ids As String) As DataTable

        Dim sql As String
        Dim pars As New List(Of DbParameter)

        sql = "select *" & vbNewLine
        ' The outer SELECT appends bgh_txt_AbweichungMassnahme as Abweichung, a blank line, then
        ' Maßnahme. GetBGHUniverseWord later overwrites this column with a trimmed version.
        sql += ",(case when isnull(bgh_txt_Abweichung,'') <> '' then bgh_txt_Abweichung + char(13) + char(10) + char(13) + char(10) + bgh_txt_Massnahme else bgh_txt_Massnahme end) as bgh_txt_AbweichungMassnahme  " & vbNewLine
        sql += "from (						" & vbNewLine
        ' NR numbers the rows by Dringlichkeit SORT and then element name. A row without a
        ' Dringlichkeit is given 'xxx' as its sort key.
        sql += "								Select  ROW_NUMBER() OVER (order by ISNULL(ludri.SORT,'xxx'),datname.EL_DATEN_WERT) as NR," & vbNewLine
        sql += "                el.RG_EL_HIST_ID as EL_ID, el.RG_EL_HIST_PID As EL_PID, datname.EL_DATEN_WERT As Name, datinta.EL_DATEN_WERT As Intervallname, datint.EL_DATEN_WERT As Intervall, dattaet.EL_DATEN_WERT As Taetigkeit, el.EL_TYP," & vbNewLine
        sql += "								pr.geprueft, pr.Schaeden, pr.Frist, pr.Bemerkung, pr.eingeleitet, pr.erledigt, pr.Ort, pr.Kosten," & vbNewLine
        sql += "								luabw.VALUE_STR As Abweichung, pr.Abweichung_zus, ludri.VALUE_STR As Dringlichkeit, ludri.SORT As Dringlichkeit_SORT, lumn.VALUE_STR As Massnahme, pr.Massnahme_zus, lugew.VALUE_STR as bgh_txt_Gewerk" & vbNewLine
        sql += "								--,img.DATA" & vbNewLine
        sql += "								,rg.BESCHREIBUNG as Rundgang,pr.ID as PR_ID,rg.CRDAT" & vbNewLine
        sql += "								, lumn.VALUE_SORT As MassnahmeSort" & vbNewLine
        ' Picture caption: parent element name and activity, a blank line, the word
        ' 'Feststellung', then the additional and main Abweichung texts, each on its own line when
        ' present.
        sql += "								,(elname.EL_DATEN_WERT + ' ' + dattaet.EL_DATEN_WERT + char(13) + char(10) + char(13) + char(10) + 'Feststellung' + char(13) + char(10) + isnull(convert(nvarchar(max),pr.Abweichung_zus) + char(13) + char(10),'') + (isnull(convert(nvarchar(max),pr.Abweichung),''))) as bgh_txt_BildText" & vbNewLine
        sql += "								,ltrim(rtrim((elname.EL_DATEN_WERT + ' ' + dattaet.EL_DATEN_WERT))) as bgh_txt_Pruefobjekt" & vbNewLine
        sql += "								,((isnull(convert(nvarchar(max),pr.Abweichung) + char(13) + char(10),'')) + isnull(convert(nvarchar(max),pr.Abweichung_zus),'')) as bgh_txt_Abweichung" & vbNewLine
        sql += "								,(isnull(lumn.VALUE_STR + char(13) + char(10),'') + isnull(convert(nvarchar(max),pr.Massnahme_zus),'')) as bgh_txt_Massnahme" & vbNewLine
        sql += "								--,((isnull(convert(nvarchar(max),pr.Abweichung) + char(13) + char(10),'')) + isnull(convert(nvarchar(max),pr.Abweichung_zus),'')) + char(13) + char(10) + char(13) + char(10)" & vbNewLine
        sql += "								--+ (isnull(lumn.VALUE_STR + char(13) + char(10),'') + isnull(convert(nvarchar(max),pr.Massnahme_zus),'')) as bgh_txt_AbweichungMassnahme" & vbNewLine
        sql += "								,(convert(nvarchar(max),datint.EL_DATEN_WERT)  + ' ' + datinta.EL_DATEN_WERT) as bgh_txt_Intervall" & vbNewLine
        sql += "								,ludri.VALUE_STR as bgh_txt_Dringlichkeit" & vbNewLine
        sql += "								,(case when isnull(pr.geprueft,0) =1 then 'X' else '' end) as bgh_txt_Geprueft" & vbNewLine
        sql += "								,(case when isnull(pr.Schaeden,0) =1 then 'X' else '' end) as bgh_txt_Schaden" & vbNewLine
        sql += "								, (pr.eingeleitet) as bgh_dat_Frist" & vbNewLine
        sql += "								, (convert(nvarchar,pr.eingeleitet,104)) as bgh_txt_Frist" & vbNewLine
        ' Each of these three flags becomes 'X' when the row's Dringlichkeit lookup has one
        ' particular fixed ID written into the SQL. Lookup rows with other IDs leave all three
        ' flags empty.
        sql += "								, (case when ludri.ID = '0E3F2055-E53B-448D-BF19-AD9971BBEF45' then 'X' else '' end)as bgh_txt_Gefahr" & vbNewLine
        sql += "								, (case when ludri.ID = '02CCA5BB-1C57-450D-8C1B-A474FB31B447' then 'X' else '' end)as bgh_txt_Frist14" & vbNewLine
        sql += "								, (case when ludri.ID = '728F169B-78D3-4883-9A73-65C1BBD72DDD' then 'X' else '' end)as bgh_txt_Frist56" & vbNewLine
        sql += "								, (case when isnull(lumn.VALUE_STR,'') + char(13) + char(10) + isnull(convert(nvarchar(max),pr.Massnahme_zus),'') = '' then '' else 'X' end)as bgh_txt_MassnahmeVorhanden" & vbNewLine
        sql += "								,pr.eingeleitet as bgh_dat_PruefungErfolgt" & vbNewLine
        sql += "" & vbNewLine
        sql += "								,lieg.LIEGID as lig_txt_LIEGID" & vbNewLine
        sql += "								,lieg.LFNR as lig_txt_LFNR" & vbNewLine
        sql += "								,lieg.MAPPEN_NR as lig_txt_MAPPEN_NR" & vbNewLine
        sql += "								,lieg.Wirtschaftskoerper as lig_txt_Wirtschaftskoerper" & vbNewLine
        sql += "								,lieg.Strasse as lig_txt_Strasse" & vbNewLine
        sql += "								,lieg.PLZ as lig_txt_PLZ" & vbNewLine
        sql += "								,lieg.Ort as lig_txt_Ort" & vbNewLine
        sql += "								,lieg.GSTFL as lig_num_GSTFL" & vbNewLine
        sql += "								,lieg.Anmerkung as lig_txt_Anmerkung" & vbNewLine
        sql += "								,lieg.Hausnr as lig_txt_Hausnr" & vbNewLine
        sql += "								,obj.BEZ as obj_txt_BEZ" & vbNewLine
        sql += "								,ludri.config as bgh_txt_dringlichkeitconfig" & vbNewLine
        sql += "								,lugef.config as bgh_txt_Gefaerdungconfig" & vbNewLine
        sql += "								,rg.BEGINN_DT as bgh_dat_beginndt" & vbNewLine
        sql += "								,rg.BEAUF_DT as bgh_dat_baufdt" & vbNewLine
        ' A missing Dringlichkeit text becomes 'zzzzzz', so such rows sort after named urgencies
        ' on this column.
        sql += "								,(Case When isnull(ludri.VALUE_STR,'') ='' Then 'zzzzzz' Else ludri.VALUE_STR End) as bgh_txt_DringlichkeitSort" & vbNewLine
        sql += "								,def.NUMBER as bgh_txt_Number,def.GRUNDLAGE_ID as bgh_num_GRUNDLAGE_ID," & vbNewLine
        sql += "" & vbNewLine
        sql += "								p.[UID] pidx_txt_UID  ," & vbNewLine
        sql += "								p.[RKV_ID] as pidx_txt_RKV_ID   ," & vbNewLine
        sql += "								p.[GEWERK_ID] pidx_num_GEWERK_ID ," & vbNewLine
        sql += "								p.[HID] as pidx_txt_HID    ," & vbNewLine
        sql += "								p.[HID_TYPEID] pidx_num_HID_TYPEID  ," & vbNewLine
        sql += "								p.[TYPEID] pidx_num_TYPEID ," & vbNewLine
        sql += "								p.[STATE] pidx_num_STATE ," & vbNewLine
        sql += "								p.[CHILDS] pidx_num_CHILDS  ," & vbNewLine
        sql += "								p.[INTEND] pidx_num_INTEND  ," & vbNewLine
        sql += "								p.[NAME] as pidx_txt_NAME   ," & vbNewLine
        sql += "								p.[DESCRIPTION] as pidx_txt_DESCRIPTION   ," & vbNewLine
        sql += "								p.[COMMENT] as pidx_txt_COMMENT   ," & vbNewLine
        sql += "								p.[SERIALNR] as pidx_txt_SERIALNR   ," & vbNewLine
        sql += "								p.[SERIALNR2] as pidx_txt_SERIALNR2  ," & vbNewLine
        sql += "								p.[AMOUNT] pidx_num_AMOUNT ," & vbNewLine
        sql += "								p.[CHUID] pidx_num_CHUID  ," & vbNewLine
        sql += "								p.[CHDAT] pidx_dat_CHDAT ," & vbNewLine
        sql += "								p.[CRUID] pidx_num_CRUID  ," & vbNewLine
        sql += "								p.[CRDAT] pidx_dat_CRDAT  ," & vbNewLine
        sql += "								p.[SORT_EXPRESSION] as pidx_txt_SORT_EXPRESSION   ," & vbNewLine
        sql += "								p.[SORT_TYPE] pidx_num_SORT_TYPE ," & vbNewLine
        sql += "								p.[SORT_VALUE] as pidx_txt_SORT_VALUE   ," & vbNewLine
        sql += "								p.[PREDECESSOR] as pidx_txt_PREDECESSOR   ," & vbNewLine
        sql += "								p.[AUSDAT] pidx_dat_AUSDAT ," & vbNewLine
        sql += "								p.[TYPE_UID] pidx_txt_TYPE_UID ," & vbNewLine
        sql += "								p.[REF_TEMPLATE_UID] pidx_txt_REF_TEMPLATE_UID," & vbNewLine
        sql += "" & vbNewLine
        sql += "								wic.[UID] as otwic_txt_UID," & vbNewLine
        sql += "								wic.[HID] as otwic_txt_HID ," & vbNewLine
        sql += "								wic.[HID_TYPEID] otwic_num_HID_TYPEID," & vbNewLine
        sql += "								wic.[GLTKEY] as otwic_txt_GLTKEY ," & vbNewLine
        sql += "								wic.[GLTBEZ] as otwic_txt_GLTBEZ ," & vbNewLine
        sql += "								wic.[INTEND] otwic_num_INTEND ," & vbNewLine
        sql += "								wic.[ANGEW_NORMEN] as otwic_txt_ANGEW_NORMEN ," & vbNewLine
        sql += "								wic.[Barcode] as otwic_txt_Barcode ," & vbNewLine
        sql += "								wic.[ELEM_BEZ_KURZ] as otwic_txt_ELEM_BEZ_KURZ ," & vbNewLine
        sql += "								wic.[GEW_BEGINN] otwic_dat_GEW_BEGINN ," & vbNewLine
        sql += "								wic.[GEW_ENDE] otwic_dat_GEW_ENDE ," & vbNewLine
        sql += "								wic.[Eigentuemer] as otwic_txt_Eigentuemer ," & vbNewLine
        sql += "								wic.[Betreiber] as otwic_txt_Betreiber ," & vbNewLine
        sql += "								wic.[Alarmierung] as otwic_txt_Alarmierung ," & vbNewLine
        sql += "								wic.[Hersteller] as otwic_txt_Hersteller ," & vbNewLine
        sql += "								wic.[Lieferant] as otwic_txt_Lieferant ," & vbNewLine
        sql += "								wic.[GeraeteVerantwortlicher_PNR] as otwic_pnr_GeraeteVerantwortlicher_PNR ," & vbNewLine
        sql += "								wic.[GeraeteVerantwortlicher_NAME] as otwic_txt_GeraeteVerantwortlicher_NAME ," & vbNewLine
        sql += "								wic.[Ansprechpartner_NAME] as otwic_txt_Ansprechpartner_NAME ," & vbNewLine
        sql += "								wic.[Ansprechpartner_PNR] as otwic_pnr_Ansprechpartner_PNR ," & vbNewLine
        sql += "								wic.[Betriebsstatus] as otwic_txt_Betriebsstatus ," & vbNewLine
        sql += "								wic.[Anschaffungsdatum] as otwic_txt_Anschaffungsdatum ," & vbNewLine
        sql += "								wic.[Baujahr] as otwic_txt_Baujahr ," & vbNewLine
        sql += "								wic.[Inbetriebname] as otwic_txt_Inbetriebname ," & vbNewLine
        sql += "								wic.[TechLebensende] as otwic_txt_TechLebensende ," & vbNewLine
        sql += "								wic.[Typenbezeichnung] as otwic_txt_Typenbezeichnung ," & vbNewLine
        sql += "								wic.[PRUEFNUMMER] as otwic_txt_PRUEFNUMMER ," & vbNewLine
        sql += "								wic.[Funktionstraeger_PNR] as otwic_pnr_Funktionstraeger_PNR," & vbNewLine
        sql += "								wic.[Funktionstraeger_NAME] as otwic_txt_Funktionstraeger_NAME ," & vbNewLine
        sql += "								wic.[Errichtungsgrundlage] as otwic_txt_Errichtungsgrundlage ," & vbNewLine
        sql += "								wic.[Gueltig] as otwic_txt_Gueltig ," & vbNewLine
        sql += "								wic.[Kostenstelle] as otwic_txt_Kostenstelle ," & vbNewLine
        sql += "								wic.[Durchfuehrender_PNR] as otwic_pnr_Durchfuehrender_PNR ," & vbNewLine
        sql += "								wic.[Durchfuehrender_NAME] as otwic_txt_Durchfuehrender_NAME ," & vbNewLine
        sql += "								wic.[Type] as otwic_txt_Type ," & vbNewLine
        sql += "								wic.[Heizungsart] as otwic_txt_Heizungsart ," & vbNewLine
        sql += "								wic.[Brennstoff] as otwic_txt_Brennstoff," & vbNewLine
        sql += "								wic.[Regelung] as otwic_txt_Regelung ," & vbNewLine
        sql += "								wic.[Visualisierung] as otwic_txt_Visualisierung ," & vbNewLine
        sql += "								wic.[Eichfaehig] as otwic_txt_Eichfaehig ," & vbNewLine
        sql += "								wic.[Nennleistung] as otwic_txt_Nennleistung," & vbNewLine
        sql += "								wic.[Volumen] as otwic_txt_Volumen " & vbNewLine
        sql += "" & vbNewLine
        sql += "								From BGH.RG_ELEMENTE_HISTORIE as el" & vbNewLine
        ' Each element datum is joined by its EL_DATEN_NAME key. A datum that is missing leaves
        ' its column NULL instead of dropping the row.
        sql += "								Left Join BGH.RG_ELEMENTE_HISTORIE_DATEN as datname on el.RG_EL_HIST_ID = datname.RG_EL_HIST_ID And datname.EL_DATEN_NAME = 'DEF_NAME'" & vbNewLine
        sql += "								Left Join BGH.RG_ELEMENTE_HISTORIE_DATEN as datinta on el.RG_EL_HIST_ID = datinta.RG_EL_HIST_ID And datinta.EL_DATEN_NAME = 'ITYPE_INTERVALLNAME'" & vbNewLine
        sql += "								Left Join BGH.RG_ELEMENTE_HISTORIE_DATEN as datint on el.RG_EL_HIST_ID = datint.RG_EL_HIST_ID And datint.EL_DATEN_NAME = 'ASSIGN_INTERVALL'" & vbNewLine
        sql += "								Left Join BGH.RG_ELEMENTE_HISTORIE_DATEN as dattaet on el.RG_EL_HIST_ID = dattaet.RG_EL_HIST_ID And dattaet.EL_DATEN_NAME = 'DEF_COMMENT'" & vbNewLine
        sql += "								Left Join BGH.RG_PRUEFUNGEN as pr on el.RG_EL_HIST_ID = pr.RG_EL_HIST_ID" & vbNewLine
        ' Both sides are converted to nvarchar(36), so a lookup id stored as text in RG_PRUEFUNGEN
        ' can match the lookup's ID column.
        sql += "								Left Join BGH.RG_LOOKUP as luabw on convert(nvarchar(36),pr.Abweichung) = convert(nvarchar(36),luabw.ID)" & vbNewLine
        sql += "								Left Join BGH.RG_LOOKUP as luabwz on convert(nvarchar(36),pr.Abweichung_zus) = convert(nvarchar(36),luabwz.ID)" & vbNewLine
        sql += "								Left Join BGH.RG_LOOKUP as ludri on convert(nvarchar(36),pr.Dringlichkeit) = convert(nvarchar(36),ludri.ID)" & vbNewLine
        sql += "								Left Join BGH.RG_LOOKUP as lumn on convert(nvarchar(36),pr.Massnahme) = convert(nvarchar(36),lumn.ID)" & vbNewLine
        sql += "								Left Join BGH.RG_LOOKUP as lumnz on convert(nvarchar(36),pr.Massnahme_zus) = convert(nvarchar(36),lumnz.ID)" & vbNewLine
        sql += "								Left Join BGH.RG_LOOKUP as lugew on convert(nvarchar(36),pr.Gewerk) = convert(nvarchar(36),lugew.ID)" & vbNewLine
        sql += "								Left Join BGH.RG_LOOKUP as lugef on convert(nvarchar(36),pr.Gefaehrdung) = convert(nvarchar(36),lugef.ID)" & vbNewLine
        sql += "								Left Join BGH.RG as rg on el.RG_ID = rg.RG_ID" & vbNewLine
        ' The parent element provides the displayed element name and the PIDX link, and PIDX rows
        ' are accepted only with STATE 10.
        sql += "								Left Join BGH.RG_ELEMENTE_HISTORIE as pel on el.RG_EL_HIST_PID = pel.RG_EL_HIST_ID" & vbNewLine
        sql += "								Left Join BGH.RG_ELEMENTE_HISTORIE_DATEN as elname on pel.RG_EL_HIST_ID = elname.RG_EL_HIST_ID And elname.EL_DATEN_NAME = 'NAME'" & vbNewLine
        ' LIEGID and OBJID are stored as data rows keyed by the Rundgang id itself, not by an
        ' element id.
        sql += "								Left Join [BGH].[RG_ELEMENTE_HISTORIE_DATEN] As data_lig On data_lig.RG_EL_HIST_ID = rg.RG_ID And data_lig.EL_DATEN_NAME='LIEGID'" & vbNewLine
        sql += "								Left Join [BGH].[RG_ELEMENTE_HISTORIE_DATEN] As data_obj On data_obj.RG_EL_HIST_ID = rg.RG_ID And data_obj.EL_DATEN_NAME='OBJID'" & vbNewLine
        sql += "								Left Join T_LIEGENSCHAFT as lieg on data_lig.EL_DATEN_WERT = lieg.LIEGID" & vbNewLine
        sql += "								Left Join T_OBJEKT as obj on data_obj.EL_DATEN_WERT = obj.OBJID" & vbNewLine
        sql += "							  Left Join TORTERIO_DOX.OT_MT_DEFINITIONS as def on el.EL_TYP  = def.DEF_UID" & vbNewLine
        sql += "" & vbNewLine
        sql += "								Left join [TORTERIO_DOX].PIDX as p on pel.EL_ID = p.HID and p.STATE = 10" & vbNewLine
        sql += "								Left join TORTERIO_dox.OT_WI_COMMON wic on p.UID = wic.UID" & vbNewLine
        sql += "" & vbNewLine
        ' The ids go through BuildInList. The pr.ID Is Not NULL condition turns the left join to
        ' RG_PRUEFUNGEN into a filter, so elements without a Prüfung record do not appear.
        sql += "								where el.rg_id in (" & BuildInList(ds, ids, "inrgid", pars) & ") And" & vbNewLine
        sql += "								pr.ID Is Not NULL" & vbNewLine
        sql += "								) as x" & vbNewLine
        ' Rows with a Frist (the eingeleitet date) sort first because they get 0 against 99 for a
        ' missing date. They are then ordered by date, Dringlichkeit text and definition number.
        sql += "								order by Case When bgh_dat_Frist Is null Then 99 Else 0 End , bgh_dat_Frist, bgh_txt_Dringlichkeit,bgh_txt_Number" & vbNewLine
        ' Uses RunQueryTimeOut with 10000 instead of the default RunQuery, because this query is
        ' run with a long timeout.
        Return ds.RunQueryTimeOut(sql, 10000, pars.ToArray)
    End Function

    ''' <summary>
    ''' Wraps the raw rows in a DataSet named BGH. The table is renamed to Rundgänge after it has
    ''' been added. When the query returns no rows or Nothing, an empty DataSet is returned.
    ''' </summary>
    Public Shared Function GetBGHUniverse(ds As TORTERIODataSource, rgids As String, rgArt As RundgangArt) As DataSet
        Dim d As New DataSet("BGH")
        Dim dt As DataTable
        dt = GetBGHUniverseData(ds, rgids, rgArt)
        If dt?.Rows.Count > 0 Then
            d.Tables.Add(dt)
            dt.TableName = BGHUniTableNames.Rundgaenge
        End If
        Return d
    End Function

    ''' <summary>
    ''' Creates the columns named by the addcolumn and valueincolumn entries of one config, so the
    ''' columns exist even on rows whose own config never mentions them. Keys are lowercase because
    ''' GetRgLookupConfig lowercases them.
    ''' </summary>
    Private Shared Sub DoConfigColumns(config As Dictionary(Of String, String), ByRef mainDt As DataTable)
        If config?.Count > 0 Then
            For Each keyVal In config
                Select Case keyVal.Key.ToLower
                    Case LookUpConfig.AddColumn.ToLower
                        Dim newCol = config(LookUpConfig.AddColumn)
                        If Not mainDt.Columns.Contains(newCol) Then mainDt.Columns.Add(newCol)
                    Case LookUpConfig.ValueInColumn.ToLower
                        Dim newCol = config(LookUpConfig.ValueInColumn)
                        If Not mainDt.Columns.Contains(newCol) Then mainDt.Columns.Add(newCol)
                End Select
            Next
        End If
    End Sub

    ''' <summary>
    ''' Applies one row's config. addcolumn marks the row with "x" in the named column,
    ''' valueincolumn copies the row's valueColumn into it, and addtotable files the row under a
    ''' side-table name in dtRows. For "addcolumn;Gefahr;cellbackroundcolor;red" the row gets
    ''' Gefahr="x" and color_Gefahr="red".
    ''' </summary>
    Private Shared Sub DoConfig(config As Dictionary(Of String, String), ByRef mainDt As DataTable, ByRef currentRow As DataRow, ByRef newColumns As List(Of String),
                                ByRef dtRows As Dictionary(Of String, List(Of DataRow)), valueColumn As String)

        If config?.Count > 0 Then
            For Each keyVal In config
                Select Case keyVal.Key.ToLower
                    Case LookUpConfig.AddColumn.ToLower
                        Dim newCol = config(LookUpConfig.AddColumn)
                        If Not mainDt.Columns.Contains(newCol) Then mainDt.Columns.Add(newCol)
                        newColumns.Add(newCol)
                        currentRow(newCol) = "x"
                    Case LookUpConfig.ValueInColumn.ToLower
                        Dim newCol = config(LookUpConfig.ValueInColumn)
                        If Not mainDt.Columns.Contains(newCol) Then mainDt.Columns.Add(newCol)
                        newColumns.Add(newCol)
                        ' DataTable column lookup by name ignores case, so a valueColumn of
                        ' "bgh_txt_dringlichkeit" finds "bgh_txt_Dringlichkeit". When no such
                        ' column exists, the new column stays empty.
                        If mainDt.Columns.Contains(valueColumn) Then currentRow(newCol) = currentRow(valueColumn)
                    Case LookUpConfig.AddToTable.ToLower
                        Dim newCol = config(LookUpConfig.AddToTable)
                        If Not dtRows.ContainsKey(newCol) Then dtRows.Add(newCol, New List(Of DataRow))
                        dtRows(newCol).Add(currentRow)
                End Select
            Next
            ' The colour is applied after the key loop, so it covers every column added by this
            ' call no matter where the colour key appears in the config string. Columns added by
            ' an earlier call are not coloured, because callers pass a fresh newColumns list.
            If config.ContainsKey(LookUpConfig.CellBackroundColor) Then
                If newColumns.Count > 0 Then
                    For Each nCol In newColumns
                        Dim colName = "color_" & nCol
                        If Not mainDt.Columns.Contains(colName) Then mainDt.Columns.Add(colName)
                        currentRow(colName) = config(LookUpConfig.CellBackroundColor)
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads every Gefährdung and Dringlichkeit lookup and creates the columns named in all of
    ''' their configs up front. Every report row then carries the same column set, which keeps
    ''' DataRow arrays built from the table uniform.
    ''' </summary>
    Private Shared Sub GetConfigs(ds As TORTERIODataSource, ByRef mainDt As DataTable)
        Dim dtGef = FMBegehung.SelectLookupValues(ds, "Begehung", "Gefaehrdungen", "*")
        Dim dtDrin = FMBegehung.SelectLookupValues(ds, "Begehung", "Dringlichkeiten", "*")
        ' Merge appends the Dringlichkeit rows to the Gefährdung table, so a single loop covers
        ' both lookup groups. Both tables must contain a config column.
        dtGef.Merge(dtDrin)

        For Each row In dtGef.Rows
            Dim config = GetRgLookupConfig(row("config").ToString)
            DoConfigColumns(config, mainDt)
        Next
    End Sub

    ''' <summary>
    ''' Lists the selectable Arbeitsstätten of the given Rundgänge. It uses the same element joins
    ''' and filters as GetBGHUniverseDataArbeitsstaetten, without persons, Prüfungen or Maßnahmen,
    ''' and returns one row per element sorted by Rundgang.
    ''' </summary>
    Public Shared Function GetBGHUniverseWordArbeitsstaettenAuswahl(ds As TORTERIODataSource, rgids As String) As DataTable
        Dim sql As String
        sql = ""
        sql += "select" & vbNewLine
        sql += "pidx.hid, " & vbNewLine
        sql += "ISNULL(ot.PLZ,'') + ' ' + ISNULL(ot.Ort,'') + ', ' + ISNULL(ot.Strasse,'') + ' ' + ISNULL(ot.Nr,'') as [Ort]," & vbNewLine
        sql += "case when elem.EL_TYP_ID = 150 then elemname.EL_DATEN_WERT else ot.TextGesteinh end [Arbeitsstätte]," & vbNewLine
        sql += "elem.EL_TYP_ID," & vbNewLine
        sql += "elem.RG_EL_HIST_ID," & vbNewLine
        sql += "elem.EL_ID" & vbNewLine
        sql += "from [BGH].RG as rg" & vbNewLine
        sql += "" & vbNewLine
        sql += "inner join [BGH].RG_ELEMENTE_HISTORIE as elem on rg.RG_ID = elem.RG_ID" & vbNewLine
        sql += "left join [BGH].RG_ELEMENTE_HISTORIE as elempar on elem.RG_EL_HIST_PID = elempar.RG_EL_HIST_ID" & vbNewLine
        sql += "inner join [BGH].RG_ELEMENTE_HISTORIE_DATEN as elemname on elem.RG_EL_HIST_ID = elemname.RG_EL_HIST_ID and elemname.EL_DATEN_NAME='NAME'" & vbNewLine
        sql += "left join [TORTERIO_DOX].PIDX_AnlagenLiegenschaften as pview on case when elem.EL_TYP_ID = 150 then elempar.EL_ID else elem.EL_ID end = pview.ORIG_HID --and hidasg.EL_DATEN_WERT = pview.hid" & vbNewLine
        sql += "left join [TORTERIO_DOX].PIDX as pidx on pview.UID = pidx.UID" & vbNewLine
        sql += "left join [TORTERIO_DOX].OT_ANLAGEN_LIEGENSCHAFTEN as ot on pview.UID = ot.uid" & vbNewLine
        sql += "" & vbNewLine
        Dim pars As New List(Of DbParameter)
        sql += "where " & vbNewLine
        sql += "rg.rg_id in (" & BuildInList(ds, rgids, "inrgid", pars) & ") and " & vbNewLine
        sql += "((elem.EL_TYP_ID = 30 and ISNULL(pview.HID,'')<>'') or elem.EL_TYP_ID = 150)" & vbNewLine
        sql += "and ISNULL(elem.IS_DELETED,0) = 0 and ISNULL(elempar.IS_DELETED,0) = 0" & vbNewLine
        sql += "order by rg.RG_ID" & vbNewLine
        Return ds.RunQuery(sql, pars.ToArray)
    End Function

    ''' <summary>
    ''' Groups the Arbeitsstätten rows by the four person columns. Each group becomes one copied
    ''' header row, whose bgh_tab_Arbeitsstaetten holds one row per element, and each of those
    ''' element rows carries its Abweichung rows in bgh_tab_Abweichungen. The result is placed in
    ''' the two columns of a single-row BGH table.
    ''' </summary>
    Public Shared Function GetBGHUniverseWordArbeitsstaetten__OLD_LM20220707(ds As TORTERIODataSource, rgids As String, astHids As String) As DataSet
        Dim tempFolder = Path.Combine(Utilites.Info.TempFolder, "RKVView_BGH_Report")
        UniversHelper.CleanTempFolder(tempFolder)

        Dim mainTable As New DataTable("BGH")
        mainTable.Columns.Add("bgh_tab_Haupt", GetType(DataRow()))
        mainTable.Columns.Add("bgh_tab_Images", GetType(DataRow()))

        Dim retDs As DataSet
        retDs = New DataSet("BGH")

        Dim dt = GetBGHUniverseDataArbeitsstaetten(ds, rgids, astHids)
        dt.Columns.Add("bgh_tab_Arbeitsstaetten", GetType(DataRow()))
        dt.Columns.Add("bgh_tab_Abweichungen", GetType(DataRow()))

        Dim imgTable = BGHUniverseWordArbeitsstaettenImages(ds, dt, tempFolder)

        Dim clone = dt.Clone

        'AS grouping
        Dim linqAS = From dr As DataRow In dt.Rows
                     Let ParagraphPerson = dr("ast_txt_ParagraphPerson").ToString, AM = dr("ast_txt_AM").ToString, SVP = dr("ast_txt_SVP").ToString, BSB = dr("ast_txt_BSB").ToString
                     Group dr By ParagraphPerson, AM, SVP, BSB Into Rows = Group
                     Select Rows, MainRow = Rows.First

        For Each grpAs In linqAS
            Dim newRow = clone.NewRow
            For Each col As DataColumn In grpAs.MainRow.Table.Columns
                newRow(col.ColumnName) = grpAs.MainRow(col.ColumnName)
            Next

            'Abweichungen grouping
            Dim linqPr = From dr In grpAs.Rows
                         Let RG_EL_HIST_ID = dr("bgh_txt_RG_EL_HIST_ID").ToString
                         Group dr By RG_EL_HIST_ID Into Rows = Group
                         Select Rows, MainHIDRow = Rows.First

            Dim hidRows As New List(Of DataRow)
            For Each prGroup In linqPr
                ' An element group of one row without a Prüfung id keeps DBNull in
                ' bgh_tab_Abweichungen. Every other group receives all of its rows as the array.
                If prGroup.Rows.Count = 1 AndAlso IsDBNull(prGroup.Rows(0)("bgh_txt_RG_PRUEF_ID")) Then
                Else
                    prGroup.MainHIDRow("bgh_tab_Abweichungen") = prGroup.Rows.ToArray
                End If
                hidRows.Add(prGroup.MainHIDRow)
            Next

            newRow("bgh_tab_Arbeitsstaetten") = hidRows.ToArray
            clone.Rows.Add(newRow)
        Next
        mainTable.Rows.Add(clone.Select, imgTable.Select)
        mainTable.TableName = "BGH"
        retDs.Tables.Clear()
        retDs.Tables.Add(mainTable)

        Return retDs
    End Function

    ''' <summary>
    ''' Produces the Arbeitsstätten report DataSet: one header row carrying merged person lists, and
    ''' nested blocks of elements that share the same set of Prüfungen. Each block carries its
    ''' Abweichungen with merged Maßnahmen and risk comments, plus a multi-line location text. Image
    ''' file columns are added to the rows before grouping.
    ''' </summary>
    Public Shared Function GetBGHUniverseWordArbeitsstaetten(ds As TORTERIODataSource, rgids As String, rgElHistIds As String) As DataSet
        Dim tempFolder = Path.Combine(Utilites.Info.TempFolder, "RKVView_BGH_Report")
        UniversHelper.CleanTempFolder(tempFolder)

        Dim mainTable As New DataTable("BGH")
        mainTable.Columns.Add("bgh_tab_Haupt", GetType(DataRow()))

        Dim retDs As DataSet
        retDs = New DataSet("BGH")

        Dim dt = GetBGHUniverseDataArbeitsstaetten(ds, rgids, rgElHistIds)
        dt.Columns.Add("bgh_tab_Arbeitsstaetten", GetType(DataRow()))
        dt.Columns.Add("bgh_tab_Abweichungen", GetType(DataRow()))
        ' group_rg_elhistids holds, for each row, the sorted list of element ids its Prüfung
        ' covers. It is the key that merges elements into blocks further down.
        dt.Columns.Add("group_rg_elhistids", GetType(String))

        Dim imgTable = BGHUniverseWordArbeitsstaettenImages(ds, dt, tempFolder)

        Dim clone = dt.Clone

        Dim pers1 = DistinctPerson(dt, "ast_txt_ParagraphPerson")
        Dim pers2 = DistinctPerson(dt, "ast_txt_AM")
        Dim pers3 = DistinctPerson(dt, "ast_txt_SVP")
        Dim pers4 = DistinctPerson(dt, "ast_txt_BSB")
        Dim pers5 = DistinctPerson(dt, "ast_txt_ZK")

        ' The header row is a copy of the first data row. The method therefore needs at least one
        ' row, and an empty query result fails at this point.
        clone.Rows.Add(dt.Rows(0).ItemArray)
        ' Person columns are replaced by the distinct, sorted lines collected from all rows, one
        ' per line, so the header lists every person once even though the joins repeated them.
        clone.Rows(0)("ast_txt_ParagraphPerson") = Join(pers1.ToArray, vbNewLine.ToString)
        clone.Rows(0)("ast_txt_AM") = Join(pers2.ToArray, vbNewLine.ToString)
        clone.Rows(0)("ast_txt_SVP") = Join(pers3.ToArray, vbNewLine.ToString)
        clone.Rows(0)("ast_txt_BSB") = Join(pers4.ToArray, vbNewLine.ToString)
        clone.Rows(0)("ast_txt_ZK") = Join(pers5.ToArray, vbNewLine.ToString)

        'AS grouping
        Dim linqAS = From dr As DataRow In dt.Rows
                     Let pruefId = dr("bgh_txt_RG_PRUEF_ID").ToString
                     Group dr By pruefId Into Rows = Group
                     Select Rows

        For Each pruefRows In linqAS
            Dim sortedIds = (From dr In pruefRows Select elHistId = dr("bgh_txt_RG_EL_HIST_ID").ToString).Distinct.OrderBy(Function(rgElHistid) rgElHistid)

            For Each asLine In pruefRows
                asLine("group_rg_elhistids") = Join(sortedIds.ToArray, ";")
            Next
        Next

        ' Grouping by that key merges Prüfungen that cover exactly the same elements into one
        ' block. Each block's first row carries the nested data for the whole block.
        Dim linqGrouped = From dr As DataRow In dt.Rows
                          Let group_rg_elhistids = dr("group_rg_elhistids").ToString
                          Group dr By group_rg_elhistids Into Rows = Group
                          Select Rows, MainRow = Rows.First

        Dim ltModifiedAs As New List(Of DataRow)
        For Each asRow In linqGrouped

            'Beginn Risiko Gruoping
            Dim linqRisiken = From dr In asRow.Rows
                              Let pruefId = dr("bgh_txt_RG_PRUEF_ID").ToString
                              Group dr By pruefId Into Rows = Group
                              Select Rows, MainRow = Rows.First, RisikoList = String.Join("/", Rows.Select(Function(groupEntry) groupEntry("bgh_txt_RisikoComment").ToString).Distinct.ToArray)

            For Each risiko In linqRisiken

                ' The trim removes the slashes that empty comments leave at the ends: "", "hoch"
                ' gives "/hoch", which becomes "hoch". Empty comments between two others remain as
                ' "//".
                risiko.MainRow("bgh_txt_RisikoComment") = risiko.RisikoList.TrimStart("/"c).TrimEnd("/"c)

                ' When a Prüfung has several rows, its Maßnahmen are merged. An id already in the
                ' dictionary is skipped, and so is a text already stored under another id. Rows
                ' (m1,"Sperren"), (m2,"Sperren") and (m3,"Prüfen") give "Sperren" and "Prüfen" on
                ' two lines.
                If risiko.Rows.Count > 1 Then
                    Dim replDict As New Dictionary(Of String, String)
                    For Each prsRow In risiko.Rows
                        Dim massnahmeId = prsRow("bgh_txt_MassnahmeID").ToString
                        Dim massnahmeText = prsRow("bgh_txt_Massnahme").ToString
                        If Not replDict.ContainsKey(massnahmeId) Then
                            Dim add = True
                            For Each massId In replDict.Keys
                                If replDict(massId) = massnahmeText Then
                                    add = False
                                    Exit For
                                End If
                            Next
                            If add = True Then replDict.Add(massnahmeId, massnahmeText)
                        End If
                    Next
                    risiko.MainRow("bgh_txt_Massnahme") = Join(replDict.Values.ToArray, vbNewLine)
                End If
            Next

            ' The block's Abweichungen are the first rows of its Prüfung groups. The group without
            ' a Prüfung id is left out, so a block made only of rows without a Prüfung gets an
            ' empty array.
            asRow.MainRow("bgh_tab_Abweichungen") = (From subPruef In linqRisiken
                                                     Select subPruef.MainRow
                                                     Where MainRow("bgh_txt_RG_PRUEF_ID").ToString <> String.Empty).ToArray
            'Ende Risiko Gruoping

            Dim elemLst = From subPruef In asRow.Rows
                          Group subPruef By elemOrt = subPruef("ast_txt_ort").ToString Into g = Group
                          Select elemOrt & " " & String.Join(", ", g.OrderBy(Function(groupEntry) groupEntry("bgh_txt_ELEMENTNAME").ToString.Trim).Select(Function(groupEntry) groupEntry("bgh_txt_ELEMENTNAME").ToString.Trim).Distinct.ToArray)

            ' The multi-line text overwrites ast_txt_Ort on the block's first row only. The column
            ' name's case does not matter for DataRow access.
            asRow.MainRow("ast_txt_ort") = Join(elemLst.ToArray, vbNewLine)
            ltModifiedAs.Add(asRow.MainRow)
        Next

        ' The blocks are attached to the header row. The single BGH row holds, in bgh_tab_Haupt,
        ' an array containing just that header row.
        clone.Rows(0)("bgh_tab_Arbeitsstaetten") = ltModifiedAs.ToArray
        Dim nr = mainTable.NewRow
        nr(0) = clone.Select
        mainTable.Rows.Add(nr)
        mainTable.TableName = "BGH"
        retDs.Tables.Clear()
        retDs.Tables.Add(mainTable)

        Return retDs
    End Function

    ''' <summary>
    ''' Splits each row's value at CRLF, CR or LF, trims the pieces and keeps the first occurrence
    ''' of each, then sorts them with the default string comparison. Values "B\r\nA" and "A" give
    ''' {"A","B"}. ExplicitCapture keeps the unnamed separator group out of the split result.
    ''' </summary>
    Private Shared Function DistinctPerson(dt As DataTable, colName As String) As String()
        Dim linqStr As New List(Of String)
        For Each dr As DataRow In dt.Rows
            Dim elem As String = dr(colName).ToString
            If elem <> String.Empty Then
                Dim parts() As String = System.Text.RegularExpressions.Regex.Split(elem, "(\r\n|\r|\n)", System.Text.RegularExpressions.RegexOptions.ExplicitCapture)
                For Each p In parts
                    If Not linqStr.Contains(p.Trim) Then
                        linqStr.Add(p.Trim)
                    End If
                Next
            End If
        Next

        Dim retStr As String() = linqStr.ToArray

        Array.Sort(retStr)

        Return retStr
    End Function

    ''' <summary>
    ''' Writes the images of each distinct Prüfung id to the temp folder and returns one row per
    ''' image, numbered consecutively from 1 across the whole report. Every data row then receives
    ''' its Prüfung's image numbers, such as "1, 2, 3", in IMG_txt_NRs.
    ''' </summary>
    Private Shared Function BGHUniverseWordArbeitsstaettenImages__OLD_LM20220708(ds As TORTERIODataSource, data As DataTable, tempFolder As String) As DataTable
        If Not data.Columns.Contains("IMG_txt_NRs") Then
            data.Columns.Add("IMG_txt_NRs", GetType(String)).DefaultValue = ""
        End If

        Dim ltDt As New DataTable
        ltDt.Columns.Add("IMG_txt_BEMERKUNG")            'BEMERKUNG
        ltDt.Columns.Add("IMG_txt_NAME")                 'NAME
        ltDt.Columns.Add("IMG_int_NR", GetType(Integer)) 'NR
        ltDt.Columns.Add("imgrow_1")                     'FILENAME

        Dim addDr As New List(Of DataRow)

        Dim imgNr As Integer = 1
        Dim dcImgBem As New Dictionary(Of Guid, String)
        For Each dr As DataRow In data.Rows
            dr("IMG_txt_NRs") = ""
            If Not IsDBNull(dr("bgh_txt_RG_PRUEF_ID")) Then
                ' The dictionary ensures each Prüfung's images are fetched and numbered only once,
                ' even though the joins repeat the Prüfung on several rows.
                If Not dcImgBem.ContainsKey(dr("bgh_txt_RG_PRUEF_ID")) Then
                    dcImgBem.Add(dr("bgh_txt_RG_PRUEF_ID"), "")

                    Using dt = SelectImagesByElementHistId(ds, dr("bgh_txt_RG_PRUEF_ID"))

                        If dt.Rows.Count > 0 Then

                            For index = 0 To dt.Rows.Count - 1
                                Dim newRow = ltDt.NewRow
                                addDr.Add(newRow)
                                Dim dataRow = dt.Rows(index)
                                Dim imgData() As Byte = dataRow("DATA")
                                Dim filename = Path.Combine(tempFolder, dataRow("Name") & dataRow("ID").ToString & dataRow("EXT"))
                                File.WriteAllBytes(filename, imgData)

                                newRow("imgrow_1") = filename
                                newRow("IMG_txt_BEMERKUNG") = dt.Rows(index)("BEMERKUNG")
                                newRow("IMG_txt_NAME") = dt.Rows(index)("NAME")
                                newRow("IMG_int_NR") = imgNr

                                dcImgBem(dr("bgh_txt_RG_PRUEF_ID")) = dcImgBem(dr("bgh_txt_RG_PRUEF_ID")) & imgNr & ", "

                                imgNr += 1
                            Next

                        End If
                    End Using
                End If
            End If
        Next
        ' The image rows are added to the table only after the loop, in the order they were
        ' created, so the numbers follow table order.
        For Each imgRow In addDr
            ltDt.Rows.Add(imgRow)
        Next

        For Each row In data.Rows
            If Not IsDBNull(row("bgh_txt_RG_PRUEF_ID")) Then
                If dcImgBem.ContainsKey(row("bgh_txt_RG_PRUEF_ID")) Then
                    ' TrimEnd drops the trailing ", " left by the accumulation step. A Prüfung
                    ' without images keeps an empty string.
                    row("IMG_txt_NRs") = dcImgBem(row("bgh_txt_RG_PRUEF_ID")).TrimEnd(", ".ToCharArray)
                End If
            End If
        Next

        Return ltDt
    End Function

    ''' <summary>
    ''' Adds imgrow_N and imgrowbem_N columns to data for each row's images and writes every image,
    ''' after resizing through FMCommon.ResizeImage, to tempFolder under Name plus ID plus EXT. A
    ''' row with three images fills imgrow_0 to imgrow_2. Results are passed back only through
    ''' data's new columns, and the function returns Nothing.
    ''' </summary>
    Private Shared Function BGHUniverseWordArbeitsstaettenImages(ds As TORTERIODataSource, data As DataTable, tempFolder As String) As DataTable
        Dim imgSize As New Size(0, 1024)
        If data IsNot Nothing Then
            data.Columns.Add("img_use_inline_tables", GetType(Boolean))

        End If

        For Each dr As DataRow In data.Rows
            If Not IsDBNull(dr("bgh_txt_RG_PRUEF_ID")) Then
                Using dt = SelectImagesByElementHistId(ds, dr("bgh_txt_RG_PRUEF_ID"))
                    If dt.Rows.Count > 0 Then

                        For index = 0 To dt.Rows.Count - 1
                            Dim newCol = "imgrow_" & index.ToString
                            Dim newColBem = "imgrowbem_" & index.ToString
                            ' Columns are added the first time any row reaches that image index,
                            ' so the table grows to the largest image count of any row, and rows
                            ' with fewer images leave the extra columns empty.
                            If Not data.Columns.Contains(newCol) Then
                                data.Columns.Add(newCol)
                                data.Columns.Add(newColBem)
                            End If

                            Dim dataRow = dt.Rows(index)
                            Dim imgData() As Byte = dataRow("DATA")
                            ' EXT is appended directly, so it must include its leading dot. Rows
                            ' that repeat a Prüfung write the same file again under the same name.
                            Dim filename = Path.Combine(tempFolder, dataRow("Name") & dataRow("ID").ToString & dataRow("EXT"))

                            Using ms As MemoryStream = New MemoryStream(imgData)
                                Using img = Drawing.Image.FromStream(ms)
                                    Using modImg = FMCommon.ResizeImage(img, imgSize, True)
                                        ' JPEG files are saved with an explicit quality setting.
                                        ' Every other extension goes through the plain
                                        ' Save(filename) overload.
                                        If (filename.ToLower.EndsWith(".jpg") OrElse filename.ToLower.EndsWith(".jpeg")) Then

                                            Dim encoder As System.Drawing.Imaging.ImageCodecInfo = GetEncoder(System.Drawing.Imaging.ImageFormat.Jpeg)
                                            ' Creating an Encoder object based on the GUID  
                                            ' for the Quality parameter category.  
                                            Dim myEncoder As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Quality

                                            ' Create an EncoderParameters object.  
                                            ' An EncoderParameters object has an array of EncoderParameter  
                                            ' objects. In this case, there is only one  
                                            ' EncoderParameter object in the array.  
                                            Dim myEncoderParameters As New System.Drawing.Imaging.EncoderParameters(1)

                                            ' 85 is the JPEG quality on the encoder's 0 to 100
                                            ' scale. It is passed as a Long because that is the
                                            ' type the Quality parameter expects.
                                            Dim myEncoderParameter As New System.Drawing.Imaging.EncoderParameter(myEncoder, 85L)
                                            myEncoderParameters.Param(0) = myEncoderParameter
                                            modImg.Save(filename, encoder, myEncoderParameters)
                                        Else
                                            modImg.Save(filename)
                                        End If

                                    End Using
                                End Using
                            End Using

                            dr(newCol) = filename

                            dr(newColBem) = dataRow("Bemerkung").ToString

                        Next

                    End If
                End Using
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first installed codec whose FormatID equals the format's Guid, or Nothing when
    ''' none matches.
    ''' </summary>
    Private Shared Function GetEncoder(ByVal format As System.Drawing.Imaging.ImageFormat) As System.Drawing.Imaging.ImageCodecInfo

        Dim codecs As System.Drawing.Imaging.ImageCodecInfo() = System.Drawing.Imaging.ImageCodecInfo.GetImageDecoders()

        Dim codec As System.Drawing.Imaging.ImageCodecInfo
        For Each codec In codecs
            If codec.FormatID = format.Guid Then
                Return codec
            End If
        Next codec
        Return Nothing

    End Function

    ''' <summary>
    ''' Builds the Word report DataSet for the given Rundgänge. It fetches the Prüfung rows,
    ''' downloads two Liegenschaft documents, applies lookup configs, combines the Abweichung and
    ''' Maßnahme texts, writes images to the temp folder, and splits config-selected rows into side
    ''' tables. Everything is then nested into one BGH row with several filtered and sorted row
    ''' arrays.
    ''' </summary>
    Public Shared Function GetBGHUniverseWord(ds As TORTERIODataSource, rgids As String) As DataSet
        Dim tempFolder = Path.Combine(Utilites.Info.TempFolder, "RKVView_BGH_Report")
        UniversHelper.CleanTempFolder(tempFolder)

        Dim d As New DataSet("BGH")
        Dim mainTable = New DataTable
        mainTable.Columns.Add("bgh_tab_origmassnahmen", GetType(DataRow()))
        mainTable.Columns.Add("bgh_tab_massnahmen", GetType(DataRow()))
        mainTable.Columns.Add("bgh_tab_massnahmenInfo", GetType(DataRow()))
        mainTable.Columns.Add("bgh_tab_img", GetType(DataRow()))
        mainTable.Columns.Add("bgh_dat_beginndt", GetType(DateTime))
        mainTable.Columns.Add("bgh_dat_baufdt", GetType(DateTime))
        mainTable.Columns.Add("bgh_tab_feststellungen", GetType(DataRow()))
        mainTable.Columns.Add("bgh_tab_geprueft", GetType(DataRow()))
        mainTable.Columns.Add("bgh_img_liegfoto", GetType(String))
        mainTable.Columns.Add("bgh_img_bericht", GetType(String))

        ' The single output row is built up step by step and is added even when the query returns
        ' nothing, so callers always get exactly one BGH row.
        Dim mainDr = mainTable.NewRow


        Dim dt As DataTable
        dt = GetBGHUniverseDataWord(ds, rgids)

        If dt?.Rows.Count > 0 Then

            ' The Liegenschaft id is read from the first row only.
            Dim liegId = dt.Rows(0)("lig_txt_LIEGID").ToString
            Dim dtDocs = FMDocuments.SelectDocuments(ds, DocumentHelper.DocumentKeyType.RKV, liegId, 24, 10)
            If dtDocs?.Rows.Count > 0 Then
                For Each docRow In dtDocs.Rows
                    ' A document that fails to download is skipped silently, and the image column
                    ' stays empty for the next matching document.
                    Try
                        ' The first document whose keywords contain the term, compared without
                        ' regard to case, wins. Later matches are ignored because the column is no
                        ' longer empty.
                        If mainDr("bgh_img_liegfoto").ToString = String.Empty AndAlso docRow("Schlagwoerter").ToString.ToLower.Contains("Liegenschaftsübersicht".ToLower) Then
                            mainDr("bgh_img_liegfoto") = DocumentHelper.TempDownloadDocument(docRow("ID"), ds, False, tempFolder, True, False)
                        End If
                        If mainDr("bgh_img_bericht").ToString = String.Empty AndAlso docRow("Schlagwoerter").ToString.ToLower.Contains("Begehungsübersicht".ToLower) Then
                            mainDr("bgh_img_bericht") = DocumentHelper.TempDownloadDocument(docRow("ID"), ds, False, tempFolder, True, False)
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If

            Dim dcTable As New Dictionary(Of String, List(Of DataRow))

            dt.Columns.Add("color_", GetType(String))

            ' All config columns are created before the row loop, so every row has them whether or
            ' not its own lookups reference them.
            GetConfigs(ds, dt)

            For Each drCurent In dt.Rows

                Dim addColumns As New List(Of String)
                ' The config strings come from the Gefährdung and Dringlichkeit lookup rows joined
                ' in the query.
                Dim config = GetRgLookupConfig(drCurent("bgh_txt_Gefaerdungconfig").ToString)
                DoConfig(config, dt, drCurent, addColumns, dcTable, "bgh_txt_Gefaerdung")

                ' A fresh list here means the Dringlichkeit config's colour applies only to
                ' columns added by that config, not to those of the Gefährdung config.
                addColumns = New List(Of String)
                config = GetRgLookupConfig(drCurent("bgh_txt_dringlichkeitconfig").ToString)
                DoConfig(config, dt, drCurent, addColumns, dcTable, "bgh_txt_dringlichkeit")

                ' Spaces, CR and LF are removed from both ends. The blank-line separator is
                ' written only when both parts have text, so Abweichung "Riss\r\n" with an empty
                ' Maßnahme gives just "Riss".
                Dim abw = drCurent("bgh_txt_Abweichung").ToString.Trim.Trim(vbCrLf.ToCharArray).Trim
                Dim ma = drCurent("bgh_txt_Massnahme").ToString.Trim.Trim(vbCrLf.ToCharArray).Trim
                drCurent("bgh_txt_AbweichungMassnahme") = abw
                If abw <> String.Empty AndAlso ma <> String.Empty Then
                    drCurent("bgh_txt_AbweichungMassnahme") = drCurent("bgh_txt_AbweichungMassnahme") & vbCrLf & vbCrLf
                End If
                drCurent("bgh_txt_AbweichungMassnahme") = drCurent("bgh_txt_AbweichungMassnahme") & ma

                Dim prId = drCurent("PR_ID")
                ' Images are looked up by the Prüfung id and written unchanged as raw bytes. Each
                ' row gets imgrow_0, imgrow_1 and so on, and columns are added on first use.
                Using dtImg = SelectImagesByElementHistId(ds, prId)
                    If dtImg?.Rows.Count > 0 Then

                        For index = 0 To dtImg.Rows.Count - 1
                            Dim colName = "imgrow_" & index
                            If Not dt.Columns.Contains(colName) Then
                                dt.Columns.Add(colName, GetType(String))
                            End If

                            Dim dataRow = dtImg.Rows(index)
                            Dim imgData() As Byte = dataRow("DATA")
                            Dim filename = Path.Combine(tempFolder, dataRow("Name").ToString & dataRow("ID").ToString & dataRow("EXT").ToString)
                            File.WriteAllBytes(filename, imgData)
                            drCurent(colName) = filename
                        Next

                    End If
                End Using

            Next

            ' The copy is taken after all columns and values have been set and before any rows are
            ' removed, so the arrays built from it contain every row.
            Dim dtOriginal = dt.Copy
            Dim rowsToRemove = New List(Of DataRow)
            ' For each addtotable name a table with the same schema is created, and the rows filed
            ' under that name are imported into it. A row filed under several names appears in
            ' each of those tables but is recorded only once for removal.
            For Each kvp In dcTable
                If Not d.Tables.Contains(kvp.Key) Then
                    If kvp.Value IsNot Nothing Then
                        Dim newDt = dt.Clone
                        newDt.TableName = kvp.Key
                        For Each dr In kvp.Value
                            newDt.ImportRow(dr)
                            If Not rowsToRemove.Contains(dr) Then rowsToRemove.Add(dr)
                        Next
                        d.Tables.Add(newDt)
                    End If
                End If
            Next

            If dt?.Rows.Count > 0 Then
                mainDr("bgh_dat_beginndt") = dt.Rows(0)("bgh_dat_beginndt")
                mainDr("bgh_dat_baufdt") = dt.Rows(0)("bgh_dat_baufdt")

                ' Columns starting with lig_ or obj_ are copied onto the output row from the first
                ' data row, with columns added to the main table as needed.
                For index = dt.Columns.Count - 1 To 0 Step -1
                    Dim col = dt.Columns(index)
                    If col?.ColumnName.ToLower.StartsWith("lig_") OrElse col?.ColumnName.ToLower.StartsWith("obj_") Then
                        If Not mainTable.Columns.Contains(col.ColumnName) Then
                            mainTable.Columns.Add(col.ColumnName)
                        End If
                        mainDr(col.ColumnName) = dt.Rows(0)(col.ColumnName)
                    End If
                Next
            End If

            'Diese Zeilen dürfen nicht bei den normalen maßnahmen drin bleiben
            For Each dr In rowsToRemove
                Try
                    dt.Rows.Remove(dr)
                Catch ex As Exception

                End Try
            Next

            ' Select("") returns all rows in table order. The other arrays are sorted by
            ' definition number and then MassnahmeSort.
            mainDr("bgh_tab_origmassnahmen") = dtOriginal.Select("")
            mainDr("bgh_tab_massnahmen") = dtOriginal.Select("", "bgh_txt_Number,MassnahmeSort")

            ' The filter uses DataTable expression syntax, where isnull(column, replacement)
            ' substitutes a default. It keeps rows with any Abweichung text or a Schaeden flag of
            ' 1.
            mainDr("bgh_tab_feststellungen") = dtOriginal.Select("(isnull(Abweichung,'')<>'' or isnull(Abweichung_zus,'')<>'') or isnull(schaeden,0)=1", "bgh_txt_Number,MassnahmeSort")
            mainDr("bgh_tab_geprueft") = dtOriginal.Select("isnull(geprueft,0)=1", "bgh_txt_Number,MassnahmeSort")

            ' Each side table becomes a DataRow() column named after it, so a side-table name must
            ' not match an existing column of the main table.
            For Each tbl As DataTable In d.Tables
                mainTable.Columns.Add(tbl.TableName, GetType(DataRow()))
                mainDr(tbl.TableName) = tbl.Select("")
            Next


        End If

        mainTable.Rows.Add(mainDr)
        mainTable.TableName = "BGH"
        ' Clearing removes the side tables from the DataSet. Their rows stay reachable through the
        ' arrays stored in the main row, and only mainTable is returned.
        d.Tables.Clear()
        d.Tables.Add(mainTable)
        Return d
    End Function

    ''' <summary>
    ''' Parses "key;value;key;value" into a dictionary with lowercased keys and untrimmed values.
    ''' "AddColumn;Gefahr;CellBackroundColor;red" gives addcolumn=Gefahr and cellbackroundcolor=red.
    ''' An odd trailing key gets an empty value, a repeated key keeps its first value, and an empty
    ''' or Nothing string gives an empty dictionary.
    ''' </summary>
    Public Shared Function GetRgLookupConfig(value As String) As Dictionary(Of String, String)
        Dim retDc As New Dictionary(Of String, String)
        If value <> String.Empty Then
            Dim subStrings() = value.Split(";"c)
            For ind = 0 To subStrings.Count - 1 Step 2
                Dim key = subStrings(ind).ToLower
                Dim val = String.Empty
                If ind + 1 < subStrings.Count Then val = subStrings(ind + 1)
                If Not retDc.ContainsKey(key) Then
                    retDc.Add(key, val)
                End If
            Next
        End If

        Return retDc
    End Function

    ''' <summary>
    ''' Returns one row per Rundgang and Arbeitsstätte entry for the given year, with times,
    ''' durations, workplace counts and the target and achieved values for that Arbeitsstätte.
    ''' </summary>
    Public Shared Function SelectBGHMEZDetails(ds As TORTERIODataSource, astJahr As Integer) As DataTable

        ' Dates are shown as yyyy.mm.dd hh:mi using styles 102 and 108. Decimal points are
        ' replaced with commas for display. The rolling sum adds up DAUER_AST/60 per Arbeitsstätte
        ' in ROW_ID order. The inner joins drop entries that lack any of the joined records.
        Dim sql As String = "
select 
rg.BESCHREIBUNG,
convert(nvarchar(100),rg.BEGINN_DT,102) + ' ' + left(convert(nvarchar(100),rg.BEGINN_DT,108),5) BEGINN_DT,
convert(nvarchar(100),rg.ENDE_DT,102) + ' ' + left(convert(nvarchar(100),rg.ENDE_DT,108),5) ENDE_DT,
convert(nvarchar(100),rg.ABGESCHLOSSEN_DT,102) + ' ' + left(convert(nvarchar(100),rg.ABGESCHLOSSEN_DT,108),5) ABGESCHLOSSEN_DT,
isnull(rgmez.RG_ART_NAME,'keine Angabe') as RG_ART_NAME,
otAnl.Stab,otAnl.OrgID,otAnl.OrgText,otAnl.Gesteinh,otAnl.TextGesteinh,otanl.Gebaeude,otAnl.PLZ,otAnl.Ort,otAnl.Strasse,otAnl.Nr,
fmsSFK.IDENT as SFK,

astmez.DAUER_RG,
--convert(nvarchar(100),replace(astmez.DAUER_AST / 60.0,'.',',')) DAUER_AST,
astmez.DAUER_AST / 60.0 DAUER_AST,
astmez.AP_ANZ,
astmez.AP_ANZ_GES,
astmez.AP_ANZ_GES_WO_MEZGEL,
astmez.AST_OVERFLOW_ALL,

replace(otAnl.PraevSFK,'.',',') as MEZ_SOLL,
convert(nvarchar(100),replace(mezgel.MEZ_GEL,'.',',')) MEZ_GEL,
convert(nvarchar(100),mezgel.MEZ_ERREICHT,102) + ' ' + left(convert(nvarchar(100),mezgel.MEZ_ERREICHT,108),5) MEZ_ERREICHT,
replace(convert(nvarchar(100),SUM (astmez.DAUER_AST / 60.0) OVER (partition by astmez.orig_hid ORDER BY astmez.row_id)),'.',',') AS MEZ_GEL_ROLL_SUM,

otAnl.hid as AST_CM_ID,
astmez.RG_SEQUENCE,
astmez.ROW_ID,
case otAnl.Stab
	when 'IMMO' then 'IMMO'
	when 'MUNGOS' then 'MUNGOS'
	when 'OSERV' then 'OSERV'
	when 'WS' then 'WS'
	else 'INFRA'
end as [AST_QUELLE]
from [BGH].[SOLVALIX_RG_MEZ] rgmez
inner join [BGH].[SOLVALIX_RG_AST_MEZ] astmez on rgmez.RG_ID = astmez.RG_ID
inner join [BGH].[SOLVALIX_RG_MEZ_GEL] mezgel on astmez.ORIG_HID = mezgel.HID
inner join [BGH].[RG] rg on astmez.RG_ID = rg.RG_ID
inner join TORTERIO_DOX.OT_ANLAGEN_LIEGENSCHAFTEN otAnl on astmez.ORIG_HID = otAnl.hid
inner join T_FMS_Person fmsSFK on otAnl.SFK_PNR = fmsSFK.PNR

where rgmez.AST_JAHR = @astjahr

order by astmez.ROW_ID"
        Return ds.RunQueryTimeOut(sql, 180, ds.GetNewParameter("@astjahr", astJahr))
    End Function

    ''' <summary>
    ''' Returns one row per Arbeitsstätte of the year whose GetElementIntend result is 4, with
    ''' target value, achieved value, area label and a 0/1 flag for an annual inspection.
    ''' </summary>
    Public Shared Function SelectBGHMEZSummen(ds As TORTERIODataSource, astJahr As Integer) As DataTable
        ' MEZ_SOLL is stored as text with a decimal comma, so the comma is swapped for a point
        ' before converting to float. The erstbgh subquery keeps only rownum 1 per element, so
        ' several flagged Rundgänge do not duplicate an Arbeitsstätte.
        Dim sql As String = "
select 

otAnl.Stab,otAnl.OrgID,otAnl.OrgText,otAnl.Gesteinh,otAnl.TextGesteinh,otanl.Gebaeude,otAnl.PLZ,otAnl.Ort,otAnl.Strasse,otAnl.Nr,
fmsSFK.IDENT as SFK,
--replace(otAnl.PraevSFK,'.',',') as MEZ_SOLL,
--convert(nvarchar(100),replace(isnull(mez.MEZ_GEL,0),'.',',')) MEZ_GEL,
convert(float,replace(otAnl.PraevSFK,',','.')) as MEZ_SOLL,
isnull(mez.MEZ_GEL,0.0) MEZ_GEL,
convert(nvarchar(100),mez.MEZ_ERREICHT,102) + ' ' + left(convert(nvarchar(100),mez.MEZ_ERREICHT,108),5) MEZ_ERREICHT,


otAnl.hid as AST_CM_ID,

case otAnl.Stab
	when 'IMMO' then 'IMMO'
	when 'MUNGOS' then 'MUNGOS'
	when 'WS' then 'WS'
	when 'OSERV' then 'OSERV'
	else 'INFRA'
end as [Arbeitsstättenbereich],
CASE WHEN erstbgh.EL_ID IS NULL THEN 0 ELSE 1 END [Jaehrliche_BGH]

from TORTERIO_DOX.OT_ANLAGEN_LIEGENSCHAFTEN otAnl
inner join T_FMS_Person fmsSFK on otAnl.SFK_PNR = fmsSFK.PNR
left join [BGH].[SOLVALIX_RG_MEZ_GEL] mez on mez.HID = otAnl.hid
left join
(
	select elhist.EL_ID, ROW_NUMBER() over (partition by elhist.EL_ID order by chdat desc) rownum
	from bgh.rg rg
	inner join [BGH].[RG_ELEMENTE_HISTORIE] elhist on rg.RG_ID = elhist.RG_ID and elhist.EL_TYP_ID = '30'
	inner join [BGH].[RG_ELEMENTE_HISTORIE_DATEN] eldat on rg.RG_ID = eldat.RG_ID and eldat.EL_DATEN_NAME = 'RG_ERSTBEGEHUNG'
	WHERE eldat.EL_DATEN_WERT = 'True'
) as erstbgh on otAnl.hid = erstbgh.EL_ID and erstbgh.rownum = 1

where torterio_dox.GetElementIntend(otAnl.hid)=4
and otAnl.AST_JAHR = @astjahr

order by mez.HID
"
        Return ds.RunQueryTimeOut(sql, 180, ds.GetNewParameter("@astjahr", astJahr))
    End Function

    ''' <summary>
    ''' Returns per-area totals of the same Arbeitsstätten set as SelectBGHMEZSummen, followed by
    ''' one overall row labelled 'Gesamt'.
    ''' </summary>
    Public Shared Function SelectBGHMEZSummenJaehrlicheBGH(ds As TORTERIODataSource, astJahr As Integer) As DataTable
        ' The insert into @tab maps columns by position, so the SELECT order must match the
        ' declared columns. With four Arbeitsstätten, three of them flagged, a group gets Gesamt
        ' 4, Erledigt 3, Offen 1 and ErledigtProz 75.0. GesZeile 1 sorts the overall row last.
        Dim sql As String = "

declare @tab table (Stab nvarchar(300), OrgID nvarchar(300), OrgText nvarchar(1000), Gesteinh nvarchar(300),TextGesteinh nvarchar(max), Gebaeude nvarchar(300), PLZ nvarchar(300), 
	Ort nvarchar(300), Strasse nvarchar(300), Nr nvarchar(300), SFK nvarchar(300), 
	MEZ_SOLL decimal(18,4), MEZ_GEL decimal(18,4), MEZ_ERREICHT nvarchar(300),
	AST_CM_ID nvarchar(300), Arbeitsstaettenbereich nvarchar(300), JaehrlicheBGH int
)

insert into @tab
--select * from @tab

select 

otAnl.Stab,otAnl.OrgID,otAnl.OrgText,otAnl.Gesteinh,otAnl.TextGesteinh,otanl.Gebaeude,otAnl.PLZ,otAnl.Ort,otAnl.Strasse,otAnl.Nr,
fmsSFK.IDENT as SFK,
--replace(otAnl.PraevSFK,'.',',') as MEZ_SOLL,
--convert(nvarchar(100),replace(isnull(mez.MEZ_GEL,0),'.',',')) MEZ_GEL,
convert(float,replace(otAnl.PraevSFK,',','.')) as MEZ_SOLL,
isnull(mez.MEZ_GEL,0.0) MEZ_GEL,
convert(nvarchar(100),mez.MEZ_ERREICHT,102) + ' ' + left(convert(nvarchar(100),mez.MEZ_ERREICHT,108),5) MEZ_ERREICHT,


otAnl.hid as AST_CM_ID,

case otAnl.Stab
	when 'IMMO' then 'IMMO'
	when 'MUNGOS' then 'MUNGOS'
	when 'OSERV' then 'OSERV'
	when 'WS' then 'WS'
	else 'INFRA'
end as [Arbeitsstättenbereich],
CASE WHEN erstbgh.EL_ID IS NULL THEN 0 ELSE 1 END [Jaehrliche_BGH]

from TORTERIO_DOX.OT_ANLAGEN_LIEGENSCHAFTEN otAnl
inner join T_FMS_Person fmsSFK on otAnl.SFK_PNR = fmsSFK.PNR
left join [BGH].[SOLVALIX_RG_MEZ_GEL] mez on mez.HID = otAnl.hid
left join
(
	select elhist.EL_ID, ROW_NUMBER() over (partition by elhist.EL_ID order by chdat desc) rownum
	from bgh.rg rg
	inner join [BGH].[RG_ELEMENTE_HISTORIE] elhist on rg.RG_ID = elhist.RG_ID and elhist.EL_TYP_ID = '30'
	inner join [BGH].[RG_ELEMENTE_HISTORIE_DATEN] eldat on rg.RG_ID = eldat.RG_ID and eldat.EL_DATEN_NAME = 'RG_ERSTBEGEHUNG'
	WHERE eldat.EL_DATEN_WERT = 'True'
) as erstbgh on otAnl.hid = erstbgh.EL_ID and erstbgh.rownum = 1

where torterio_dox.GetElementIntend(otAnl.hid)=4
and otAnl.AST_JAHR = @astjahr


select t.Arbeitsstaettenbereich, count(t.Arbeitsstaettenbereich) Gesamt, sum(t.JaehrlicheBGH) Erledigt ,count(t.Arbeitsstaettenbereich) - sum(t.JaehrlicheBGH) Offen,
sum(t.JaehrlicheBGH) / convert(float,count(t.sfk)) * 100.0 ErledigtProz, 0 as GesZeile
from @tab t
group by t.Arbeitsstaettenbereich


union ALL

select 'Gesamt', count(t.Arbeitsstaettenbereich) Gesamt, sum(t.JaehrlicheBGH) Erledigt ,count(t.Arbeitsstaettenbereich) - sum(t.JaehrlicheBGH) Offen,
sum(t.JaehrlicheBGH) / convert(float,count(t.sfk)) * 100.0 ErledigtProz, 1 as GesZeile
from @tab t

order by GesZeile, Arbeitsstaettenbereich
"
        Return ds.RunQueryTimeOut(sql, 180, ds.GetNewParameter("@astjahr", astJahr))

    End Function

    ''' <summary>
    ''' Returns the MEZ rows of a year with the area of the first HID recorded per Rundgang and a
    ''' comma list of all areas.
    ''' </summary>
    Public Shared Function SelectBGHMEZRGDetail_Old(ds As TORTERIODataSource, astJahr As Integer) As DataTable
        ' FOR XML PATH('') joins the areas as ",IMMO,WS", and STUFF removes the first character to
        ' leave "IMMO,WS". The table variable collects areas from HID values that contain
        ' "-year-".
        Dim sql As String = "
declare @tabStab table (rgId uniqueidentifier INDEX IX2 NONCLUSTERED, stab nvarchar(400))

insert into @tabStab
select distinct
dat.RG_EL_HIST_ID,ot.Stab--, ROW_NUMBER() OVER (PARTITION BY dat.RG_EL_HIST_ID ORDER BY dat.create_timestamp)
FROM [BGH].RG_ELEMENTE_HISTORIE_DATEN as dat 
left join torterio_dox.PIDX_AnlagenLiegenschaften panl on dat.EL_DATEN_WERT = panl.HID
left join torterio_dox.OT_ANLAGEN_LIEGENSCHAFTEN ot on panl.ORIG_HID = ot.hid
where dat.EL_DATEN_ANZ_NAME = 'HID' and dat.EL_DATEN_WERT like '%-' + lower(@astJahr) + '-%'


select 
ot.Stab STAB_ERST,
--STUFF((
--	select ',' + Stab AS [text()] from
--	(
--		select --distinct
--		ot.Stab
--		FROM [BGH].RG_ELEMENTE_HISTORIE_DATEN as dat 
--		left join torterio_dox.PIDX_AnlagenLiegenschaften panl on dat.EL_DATEN_WERT = panl.HID
--		left join torterio_dox.OT_ANLAGEN_LIEGENSCHAFTEN ot on panl.ORIG_HID = ot.hid
--		where dat.EL_DATEN_ANZ_NAME = 'HID'
--		and dat.RG_EL_HIST_ID = rg.RG_ID
--	) as StabList
--	order by Stab
--	FOR XML PATH('') 
--), 1, 1, '' ) as STAB_ALLE,
STUFF((
	select ',' + Stab AS [text()] from
	@tabStab s
	where s.rgId = rg.RG_ID
	order by s.stab
	FOR XML PATH('') 
), 1, 1, '' ) as STAB_ALLE,
fms.pnrextern PNR,
fms.IDENT,
rg.BESCHREIBUNG,rg.BEGINN_DT,rg.ENDE_DT,
mez.AST_JAHR,
mez.RG_ART,
look.NAME RG_ART_NAME,
mez.RG_DAUER,
mez.RG_ABGESCHLOSSEN,
mez.ROW_ID
from [BGH].[SOLVALIX_RG_MEZ] mez
inner join bgh.rg rg on mez.rg_id = rg.rg_id
left join 
(
	select dat.RG_EL_HIST_ID,dat.EL_DATEN_WERT, ROW_NUMBER() OVER (PARTITION BY dat.RG_EL_HIST_ID ORDER BY dat.create_timestamp) as ROW_NUM
	FROM [BGH].RG_ELEMENTE_HISTORIE_DATEN as dat 
	where dat.EL_DATEN_ANZ_NAME = 'HID' 
) as rgHID on rg.RG_ID = rgHID.RG_EL_HIST_ID and rgHID.ROW_NUM = 1
left join torterio_dox.PIDX_AnlagenLiegenschaften panl on rgHID.EL_DATEN_WERT = panl.HID
left join torterio_dox.OT_ANLAGEN_LIEGENSCHAFTEN ot on panl.ORIG_HID = ot.hid
left join ixUser usr on rg.cruid = usr.id
left join t_fms_person fms on usr.pnr = fms.pnr
left join bgh.rg_lookup look on mez.RG_ART = look.ID

where mez.AST_JAHR = @astJahr

order by mez.RG_ABGESCHLOSSEN
"
        Return ds.RunQuery(sql, ds.GetNewParameter("@astjahr", astJahr))

    End Function

    ''' <summary>
    ''' Returns one row per Rundgang and linked Arbeitsstätte for the year, splitting each
    ''' Rundgang's duration across its Arbeitsstätten in proportion to their workplace counts.
    ''' </summary>
    Public Shared Function SelectBGHMEZRGDetail(ds As TORTERIODataSource, astJahr As Integer) As DataTable
        ' For RG_DAUER 90 with apges values 10 and 20, AP_GES is 30 and the shares are 30 and 60.
        ' A NULL Stab makes the NOT IN test unknown, so AST_QUELLE becomes NULL rather than
        ' 'INFRA'.
        Dim sql As String = "
select 
mez.AST_JAHR,
case when ot.Stab not in ('IMMO','MUNGOS','WS','OSERV') then 'INFRA' ELSE ot.Stab end as AST_QUELLE,
ot.Stab,ot.OrgID,ot.OrgText,ot.Gesteinh,ot.TextGesteinh,ot.Gebaeude,ot.PLZ,ot.Ort,ot.Strasse,ot.Nr,
fms.pnrextern SFK_PNR,
fms.IDENT SFK_IDENT,
rg.BESCHREIBUNG,rg.BEGINN_DT,rg.ENDE_DT,mez.RG_ABGESCHLOSSEN,

mez.RG_ART,
look.NAME RG_ART_NAME,
mez.RG_DAUER,
ot.APges AP_AST,
sum(convert(int,ot.apges)) over (partition by mez.rg_id) AP_GES,
round(convert(float,mez.RG_DAUER) / sum(convert(float,ot.apges)) over (partition by mez.rg_id) * convert(float,ot.apges),2) RG_DAUER_PRO_AST,
mez.RG_ID,
ot.hid,
mez.ROW_ID,
case when eldat.EL_DATEN_WERT = 'True' then 'Ja' else 'Nein' end as JaehrlicheBegehung
from [BGH].[SOLVALIX_RG_MEZ] mez
inner join bgh.rg rg on mez.rg_id = rg.rg_id
left join 
(
	select dat.RG_EL_HIST_ID,dat.EL_DATEN_WERT
	FROM [BGH].RG_ELEMENTE_HISTORIE_DATEN as dat 
	where dat.EL_DATEN_ANZ_NAME = 'HID' 
) as rgHID on rg.RG_ID = rgHID.RG_EL_HIST_ID
left join [BGH].[RG_ELEMENTE_HISTORIE_DATEN] eldat on rg.RG_ID = eldat.RG_ID and eldat.EL_DATEN_NAME = 'RG_ERSTBEGEHUNG'
left join torterio_dox.PIDX_AnlagenLiegenschaften panl on rgHID.EL_DATEN_WERT = panl.HID
left join torterio_dox.OT_ANLAGEN_LIEGENSCHAFTEN ot on panl.ORIG_HID = ot.hid
left join ixUser usr on rg.cruid = usr.id
left join t_fms_person fms on usr.pnr = fms.pnr
left join bgh.rg_lookup look on mez.RG_ART = look.ID

where mez.AST_JAHR = @astJahr

order by mez.RG_ABGESCHLOSSEN, mez.RG_ID
"
        Return ds.RunQueryTimeOut(sql, 180, ds.GetNewParameter("@astjahr", astJahr))

    End Function

    ''' <summary>
    ''' Copies a Rundgang into a new one under a freshly generated id, together with its elements,
    ''' element data, Prüfungen, Maßnahmen and assignments. userId is recorded as creator and
    ''' editor. The whole batch runs in one transaction, so a failure leaves no partial copy behind.
    ''' </summary>
    Public Shared Sub SOLVALIX_CopyRG(ds As TORTERIODataSource, rgId As Guid, userId As Integer)
        ' The two mapping tables must be filled before the inserts, because every copied row takes
        ' its new ids from them. Parents and assignment ids without a mapping become NULL through
        ' the left joins, while data rows keyed by the Rundgang itself fall back to the new
        ' Rundgang id.
        Dim sql As String = "
declare @newstate int = 20 --ElementsAdded = 20

--# RG_ELEM_HIST kopieren neue IDS
--# RG_ELEM_HIST_DATEN kopieren neues ID
--# Pruefungen neue IDs
--# RG_ASSIGN neue HISTID und PRUEF_ID
--# RG_MASSNAHMEN neue pruef id

declare @tabRgElHist table (old_rg_el_hist_id uniqueidentifier, new_rg_el_hist_id uniqueidentifier)
insert into @tabRgElHist
select RG_EL_HIST_ID,NEWID() from bgh.RG_ELEMENTE_HISTORIE where RG_ID = @rgid


declare @tabPruef table (old_pruef_id uniqueidentifier, new_pruef_id uniqueidentifier)
insert into @tabPruef
select rg_pruef_id,NEWID() from [BGH].[RG_ELEMENTE_PRUEFUNGEN] pr
inner join @tabRgElHist tabHist on pr.RG_EL_HIST_ID = tabHist.old_rg_el_hist_id


--#### RG
insert into bgh.RG (RG_ID,RG_TYP_ID,BESCHREIBUNG,BESCHREIBUNG_LANG,BEGINN_DT,STATUSNUM,CONTENT_FRAME,CRUID,CRDAT,CHUID,CHDAT)
select @newrgid,RG_TYP_ID,BESCHREIBUNG,convert(nvarchar(max),BESCHREIBUNG_LANG) + ' (Kopie ' + convert(nvarchar(100),getdate(),102) + ')',GETDATE(),@newstate,CONTENT_FRAME,@cruid,GETDATE(),@cruid,GETDATE() 
from bgh.RG where RG_ID = @rgid

--#### RG_ABSCHN
insert into bgh.RG_ABSCHN (RG_ABSCHN_ID, RG_ID, DURCHGEFUEHRT_AM_DT,ANMERKUNGEN,STATUSNUM)
select NEWID(),@newrgid,GETDATE(),'Abschnitt 1',10


--#### RG ELEMENTE
insert into bgh.RG_ELEMENTE_HISTORIE (rg_el_hist_id,RG_EL_HIST_PID,RG_ID,EL_TYP,EL_ID,EL_TYP_ID,CONTENT_FRAME,IS_DELETED,CRUID,CRDAT,BEWERTET)
SELECT tabHist.new_rg_el_hist_id,tabHistPid.new_rg_el_hist_id,@newrgid,elhist.EL_TYP,elhist.EL_ID,elhist.EL_TYP_ID,elhist.CONTENT_FRAME,elhist.IS_DELETED,@cruid,GETDATE(),0
from bgh.RG_ELEMENTE_HISTORIE elhist
inner join @tabRgElHist tabHist on elhist.RG_EL_HIST_ID = tabHist.old_rg_el_hist_id
left join @tabRgElHist tabHistPid on elhist.RG_EL_HIST_PID = tabHistPid.old_rg_el_hist_id
where RG_ID = @rgid


--#### RG ELEMENTE DATEN
insert into bgh.RG_ELEMENTE_HISTORIE_DATEN (rg_el_hist_id,EL_DATEN_NAME,EL_DATEN_ANZ_NAME,EL_DATEN_WERT,RG_ID)
SELECT isnull(tabHist.new_rg_el_hist_id,@newrgid),eldat.EL_DATEN_NAME,eldat.EL_DATEN_ANZ_NAME,eldat.EL_DATEN_WERT,@newrgid
from bgh.RG_ELEMENTE_HISTORIE_DATEN eldat
left join @tabRgElHist tabHist on eldat.RG_EL_HIST_ID = tabHist.old_rg_el_hist_id
where eldat.RG_ID = @rgid

--#### RG PRUEFUNGEN
insert into [BGH].[RG_ELEMENTE_PRUEFUNGEN] (rg_el_hist_id,RG_PRUEF_KATALOG_ID,GEPRUEFT,KEINEPRUEFUNG,BEMERKUNG,JA,NEIN,IS_MANUAL,MANUAL_NAME,MANUAL_TEXT,RG_PRUEF_ID,MANUAL_OBERGRUPPE,MANUAL_SORT)
select tabHist.new_rg_el_hist_id,pr.RG_PRUEF_KATALOG_ID,pr.GEPRUEFT,pr.KEINEPRUEFUNG,pr.BEMERKUNG,pr.JA,pr.NEIN,pr.IS_MANUAL,pr.MANUAL_NAME,pr.MANUAL_TEXT,tabPruef.new_pruef_id,pr.MANUAL_OBERGRUPPE,pr.MANUAL_SORT
from [BGH].[RG_ELEMENTE_PRUEFUNGEN] pr
inner join @tabRgElHist tabHist on pr.RG_EL_HIST_ID = tabHist.old_rg_el_hist_id
inner JOIN @tabPruef tabPruef on tabPruef.old_pruef_id = pr.RG_PRUEF_ID

--#### RG PRUEFUNGEN MASSNAHMEN
insert into [BGH].[RG_ABSCHN_MASSNAHMEN] (id,RG_EL_HIST_ID,mn1,mn2,Prioritaet,ddat,edat,bem1,dv,gesPP,Status,Pers_durch_name,Pers_durch_pnr,Pers_pruef_name,Pers_pruef_pnr,CRDAT,RG_PRUEF_KATALOG_ID,IsDeleted,Pers_durch_text,IS_EDITABLE)
SELECT NEWID(),tabHist.new_rg_el_hist_id,mn.mn1,mn.mn2,mn.Prioritaet,mn.ddat,mn.edat,mn.bem1,mn.dv,mn.gesPP,mn.Status,mn.Pers_durch_name,mn.Pers_durch_pnr,mn.Pers_pruef_name,mn.Pers_pruef_pnr,GETDATE(),mn.RG_PRUEF_KATALOG_ID,mn.IsDeleted,mn.Pers_durch_text,mn.IS_EDITABLE
from [BGH].[RG_ABSCHN_MASSNAHMEN] mn
inner join @tabRgElHist tabHist on mn.RG_EL_HIST_ID = tabHist.old_rg_el_hist_id


--#### RG ASSIGN
insert into bgh.RG_ASSIGN (assign_uid,RG_ID,XID,id1	,id2,STATUSNUM,CRUID,CRDAT,CHUID,CHDAT)
select NEWID(),@newrgid,rgasg.XID,pr.new_pruef_id,elem.new_rg_el_hist_id,rgasg.STATUSNUM,@cruid,GETDATE(),@cruid,GETDATE()
from bgh.RG_ASSIGN rgasg
left join @tabPruef pr on rgasg.id1 = pr.old_pruef_id
left join @tabRgElHist elem on rgasg.ID2 = elem.old_rg_el_hist_id
where rgasg.RG_ID = @rgid
"
        ' The new id is created on the client and passed as @newrgid, so every insert in the batch
        ' refers to the same Rundgang.
        Dim newRgId = Guid.NewGuid
        Try
            ds.BeginTransaction()

            ds.ExcecuteNonQuery(sql, ds.GetNewParameter("@rgid", rgId), ds.GetNewParameter("@newrgid", newRgId), ds.GetNewParameter("@cruid", userId))

            ds.CommitTransaction()

        Catch ex As Exception

            ' The rollback undoes every insert of the batch, and the exception is then passed on
            ' to the caller.
            ds.RollbackTransaction()
            Throw ex
        End Try

    End Sub

End Class
