' Reads construction-documentation defect records ("Mangel") and turns them into the DataSets and
' report parameters that feed the report layer. GetBauDokuUniverseData is the shared core: it runs
' one large joined query and adds readable text columns through the converters. GetBauDokuUniverse
' and GetBauDokuUniverseWord both build on that table, and the Word variant also downloads each
' defect's image documents into a temp folder and records their local paths on the row.
' GetBauDokuReport and GetBauDokuReportLink run a report from a BaudokuReportParam, taking
' settings from web configuration when they are present. GetBauDokuReport_BaseSQL picks the
' customer-specific query for the defect list.
Imports TORTERIO.XMLStructure
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TORTERIO.Utilites
Imports TORTERIO.Secure
Imports TORTERIO.BLL.Schnittstellen
Imports TORTERIO.BLL.Fachmodul
Imports TORTERIO.BLL.HBESTTree
Imports System.IO

Partial Public Class FMBauDoku

    ''' <summary>
    ''' Returns one row per defect and assigned order, with order, order-status and project columns
    ''' joined in, followed by converted text columns; mangelIds is an optional comma-separated list
    ''' of defect UIDs that narrows the result.
    ''' </summary>
    Public Shared Function GetBauDokuUniverseData(ds As XMLStructure.TORTERIODataSource, mangelIds As String) As DataTable
        ' Column aliases carry a table prefix (ma_, atv_, atvs_, pro_), and callers and the
        ' converter loop below address columns by these exact names. Because the joins are left
        ' joins, a defect with no assigned order still appears with null atv_ and atvs_ columns,
        ' and a defect with two order assignments appears twice. Each *_TEXT subquery takes the
        ' first matching VALUE_STR from the lookup table, so it yields null when the id has no
        ' entry. Rows with STATUS 30 are always excluded.
        Dim sqlCmdTxt = "" & vbCrLf _
 & "" & vbCrLf _
 & "" & vbCrLf _
 & "select" & vbCrLf _
 & "m.MANGEL_UID	ma_MANGEL_UID" & vbCrLf _
 & ",m.ART_UID	ma_ART_UID" & vbCrLf _
 & ",m.STATUS	ma_STATUS" & vbCrLf _
 & ",m.MASSNAHME_TEXT	ma_MASSNAHME_TEXT" & vbCrLf _
 & ",m.MASSNAHME_VERANLDT	ma_dat_MASSNAHME_VERANLDT" & vbCrLf _
 & ",m.MASSNAHME_ZUS	ma_MASSNAHME_ZUS" & vbCrLf _
 & ",m.DRINGLICHKEIT	ma_DRINGLICHKEIT" & vbCrLf _
 & ",m.OERTLICHKEIT	ma_OERTLICHKEIT" & vbCrLf _
 & ",m.GEWERK	ma_GEWERK" & vbCrLf _
 & ",m.GROBKOSTENSCHAETZUNG	ma_GROBKOSTENSCHAETZUNG" & vbCrLf _
 & ",m.GEFAEHRDUNG	ma_GEFAEHRDUNG" & vbCrLf _
 & ",m.FIRMA	ma_FIRMA" & vbCrLf _
 & ",m.KOMMENTAR	ma_KOMMENTAR" & vbCrLf _
 & ",m.MANGEL_TEXT	ma_MANGEL_TEXT" & vbCrLf _
 & ",m.MANGEL_ZUS	ma_MANGEL_ZUS" & vbCrLf _
 & ",m.SCHADEN	ma_SCHADEN" & vbCrLf _
 & ",m.CRDAT	ma_CRDAT" & vbCrLf _
 & ",m.CRUID	ma_CRUID" & vbCrLf _
 & ",m.CHDAT	ma_CHDAT" & vbCrLf _
 & ",m.CHUID	ma_CHUID" & vbCrLf _
 & ",m.FIRMA_TEXT	ma_FIRMA_TEXT" & vbCrLf _
 & ",m.RKV_ID	ma_RKV_ID" & vbCrLf _
 & ",m.ProjektNr	ma_ProjektNr" & vbCrLf _
 & ",m.DOKU_UID	ma_DOKU_UID" & vbCrLf _
 & ",a.ID	atv_ID" & vbCrLf _
 & ",a.Auftragsnummer	atv_Auftragsnummer" & vbCrLf _
 & ",a.Kurztitel	atv_Kurztitel" & vbCrLf _
 & ",a.Langtitel	atv_Langtitel" & vbCrLf _
 & ",a.Bemerkung	atv_Bemerkung" & vbCrLf _
 & ",a.Auftraggeber	atv_Auftraggeber" & vbCrLf _
 & ",a.Bearbeiter	atv_Bearbeiter" & vbCrLf _
 & ",a.CRDAT	atv_CRDAT" & vbCrLf _
 & ",a.CRUID	atv_CRUID" & vbCrLf _
 & ",a.CHDAT	atv_CHDAT" & vbCrLf _
 & ",a.CHUID	atv_CHUID" & vbCrLf _
 & ",a.Beginndatum	atv_Beginndatum" & vbCrLf _
 & ",a.Endedatum	atv_Endedatum" & vbCrLf _
 & ",a.Erledigungsdatum	atv_Erledigungsdatum" & vbCrLf _
 & ",a.StatusNum	atv_StatusNum" & vbCrLf _
 & ",a.StatusBem	atv_StatusBem" & vbCrLf _
 & ",a.GenPfl	atv_GenPfl" & vbCrLf _
 & ",a.ParentID	atv_ParentID" & vbCrLf _
 & ",a.IsPos	atv_IsPos" & vbCrLf _
 & ",a.Kategorie	atv_Kategorie" & vbCrLf _
 & ",a.Dienststelle	atv_Dienststelle" & vbCrLf _
 & ",a.Kostenstelle	atv_Kostenstelle" & vbCrLf _
 & ",a.Standort	atv_Standort" & vbCrLf _
 & ",a.NummerIntern	atv_NummerIntern" & vbCrLf _
 & ",a.Genehmigungspflicht	atv_Genehmigungspflicht" & vbCrLf _
 & ",a.DION	atv_DION" & vbCrLf _
 & ",a.IAntrag	atv_IAntrag" & vbCrLf _
 & ",a.gendat	atv_gendat" & vbCrLf _
 & ",a.Antragnr	atv_Antragnr" & vbCrLf _
 & ",a.GenTyp	atv_GenTyp" & vbCrLf _
 & ",a.Firma	atv_Firma" & vbCrLf _
 & ",a.Prioritaet	atv_Prioritaet" & vbCrLf _
 & ",a.Bereich	atv_Bereich" & vbCrLf _
 & ",a.Wiedervorlagedatum	atv_Wiedervorlagedatum" & vbCrLf _
 & ",a.Anlage	atv_Anlage" & vbCrLf _
 & ",a.AddRooms	atv_AddRooms" & vbCrLf _
 & ",a.Schadensfeststeller	atv_Schadensfeststeller" & vbCrLf _
 & ",a.TechBemerkung	atv_TechBemerkung" & vbCrLf _
 & ",a.IsPrinted	atv_IsPrinted" & vbCrLf _
 & ",a.Meldedatum	atv_Meldedatum" & vbCrLf _
 & ",a.Ausfuehrende	atv_Ausfuehrende" & vbCrLf _
 & ",a.InterneVerrechnung	atv_InterneVerrechnung" & vbCrLf _
 & ",a.VergabeTyp	atv_VergabeTyp" & vbCrLf _
 & ",a.Projekt	atv_Projekt" & vbCrLf _
 & ",a.ZeitGesch	atv_ZeitGesch" & vbCrLf _
 & ",a.KostenGesch	atv_KostenGesch" & vbCrLf _
 & ",a.Anweisungen	atv_Anweisungen" & vbCrLf _
 & ",a.GewaehrEnde	atv_GewaehrEnde" & vbCrLf _
 & ",a.FolgeAuftrag	atv_FolgeAuftrag" & vbCrLf _
 & ",a.Organisationseinheit	atv_Organisationseinheit" & vbCrLf _
 & ",a.Vertragsleistung	atv_Vertragsleistung" & vbCrLf _
 & ",a.MaxVergabe	atv_MaxVergabe" & vbCrLf _
 & ",a.EditID	atv_EditID" & vbCrLf _
 & ",a.IsSammelAuftrag	atv_IsSammelAuftrag" & vbCrLf _
 & ",a.FirmaAnsprechId	atv_FirmaAnsprechId" & vbCrLf _
 & ",a.FirmaPostId	atv_FirmaPostId" & vbCrLf _
 & ",a.IsSentToExternal	atv_IsSentToExternal" & vbCrLf _
 & ",a.OKategorie	atv_OKategorie" & vbCrLf _
 & ",a.Zahlung	atv_Zahlung" & vbCrLf _
 & ",a.Reserven	atv_Reserven" & vbCrLf _
 & ",a.Aufwand	atv_Aufwand" & vbCrLf _
 & ",a.AnwaltGegner	atv_AnwaltGegner" & vbCrLf _
 & ",a.Erstgericht	atv_Erstgericht" & vbCrLf _
 & ",a.Klagsentscheidung	atv_Klagsentscheidung" & vbCrLf _
 & ",a.Berufungsgericht	atv_Berufungsgericht" & vbCrLf _
 & ",a.Entscheidungsbegruendung	atv_Entscheidungsbegruendung" & vbCrLf _
 & ",a.Geschaedigter	atv_Geschaedigter" & vbCrLf _
 & ",a.Schadensnummer	atv_Schadensnummer" & vbCrLf _
 & ",a.AnwaltNOE	atv_AnwaltNOE" & vbCrLf _
 & ",a.KlagsentscheidungBerufung	atv_KlagsentscheidungBerufung" & vbCrLf _
 & ",a.EntscheidungsbegruendungBerufung	atv_EntscheidungsbegruendungBerufung" & vbCrLf _
 & ",a.SonstKosten	atv_SonstKosten" & vbCrLf _
 & ",a.AUFTRAGSNUMMER_JAHR	atv_AUFTRAGSNUMMER_JAHR" & vbCrLf _
 & ",a.AUFTRAGSNUMMER_NUMMER	atv_AUFTRAGSNUMMER_NUMMER" & vbCrLf _
 & ",a.Schlagwoerter	atv_Schlagwoerter" & vbCrLf _
 & ",a.RefID	atv_RefID" & vbCrLf _
 & ",s.StatusNum	atvs_StatusNum" & vbCrLf _
 & ",s.StatusText	atvs_StatusText" & vbCrLf _
 & ",s.ClosedState	atvs_ClosedState" & vbCrLf _
 & ",s.PrintedState	atvs_PrintedState" & vbCrLf _
 & ",s.Color	atvs_Color" & vbCrLf _
 & ",s.IsClosedTechnically	atvs_IsClosedTechnically" & vbCrLf _
 & ",s.IsClosedBusiness	atvs_IsClosedBusiness" & vbCrLf _
 & ",s.IsTemplate	atvs_IsTemplate" & vbCrLf _
 & ",p.AutoID	pro_AutoID" & vbCrLf _
 & ",p.Projektnr	pro_Projektnr" & vbCrLf _
 & ",p.Projektbeginn	pro_Projektbeginn" & vbCrLf _
 & ",p.Projektende	pro_Projektende" & vbCrLf _
 & ",p.Kategorie	pro_Kategorie" & vbCrLf _
 & ",p.RKV_ID	pro_RKV_ID" & vbCrLf _
 & ",p.Projektname	pro_Projektname" & vbCrLf _
 & ",p.Projektleiter	pro_Projektleiter" & vbCrLf _
 & ",p.Bemerkung	pro_Bemerkung" & vbCrLf _
 & ",p.Plandaten_vollstaendig	pro_Plandaten_vollstaendig" & vbCrLf _
 & ",p.Bezugsgroessen_vollstaendig	pro_Bezugsgroessen_vollstaendig" & vbCrLf _
 & ",p.bauleiter_vollstaendig	pro_bauleiter_vollstaendig" & vbCrLf _
 & ",p.Plandaten_Bestand	pro_Plandaten_Bestand" & vbCrLf _
 & ",p.Beteiligte	pro_Beteiligte" & vbCrLf _
 & ",p.ManuelleAnlage	pro_ManuelleAnlage" & vbCrLf _
 & ",(select top 1 VALUE_STR from bgh.RG_LOOKUP where id=m.ART_UID) as ma_ART_TEXT" & vbCrLf _
 & ",(select top 1 VALUE_STR from bgh.RG_LOOKUP where id=m.MASSNAHME_TEXT) as ma_MASSNAHME" & vbCrLf _
 & ",(select top 1 VALUE_STR from bgh.RG_LOOKUP where id=m.DRINGLICHKEIT) as ma_DRINGLICHKEIT_TEXT" & vbCrLf _
 & ",(select top 1 VALUE_STR from bgh.RG_LOOKUP where id=m.GEWERK) as ma_GEWERK_TEXT" & vbCrLf _
 & ",(select top 1 VALUE_STR from bgh.RG_LOOKUP where id=m.GEFAEHRDUNG) as ma_GEFAEHRDUNG_TEXT" & vbCrLf _
 & "from [dbo].[T_FM_BAUDOKU_MANGEL] m" & vbCrLf _
 & "left join ATV_Auftrag_Zuw az on m.MANGEL_UID = az.[VALUE] and az.[KEY] = 'MANGEL_UID'" & vbCrLf _
 & "left join ATV_Auftrag a on az.AuftragID = a.ID" & vbCrLf _
 & "left join ATV_Status s on a.StatusNum = s.StatusNum" & vbCrLf _
 & "left join [dbo].[T_BAUP_PROJEKTDATEN] p on m.ProjektNr = p.Projektnr" & vbCrLf _
 & "where m.STATUS <> 30" & vbCrLf _
 & "" & vbCrLf _
 & ""


        ' The id list goes in as a single parameter rather than being spliced into the SQL text,
        ' and it is split on commas inside the database.
        Dim params As New List(Of DbParameter)
        ' In VB a Nothing string compares equal to String.Empty, so both Nothing and "" leave the
        ' query unfiltered and return every defect whose status is not 30.
        If mangelIds <> String.Empty Then
            params.Add(ds.GetNewParameter("@ids", mangelIds))
            ' This condition is appended after the WHERE clause already built into the text, so it
            ' must begin with "and".
            sqlCmdTxt &= " and m.MANGEL_UID in (select PNR from dbo.spSplitString(@ids,',') ) " & vbCrLf
        End If

        ' Runs with a timeout value of 600 because the unfiltered query covers the whole defect
        ' table. The result can be Nothing, which the guard below allows for.
        Dim tab As DataTable = ds.RunQueryTimeOut(sqlCmdTxt, 600, params.ToArray)

        ' When the query returns no table, the post-processing is skipped and Nothing is passed on
        ' to callers, which all check for it.
        If Not tab Is Nothing Then
            If tab.Columns.Contains("T_DATA") Then
                tab.Columns.Remove("ma_T_DATA")
            End If
            If tab.Columns.Contains("ma_T_STATUS_TEXT") Then
                tab.Columns.Remove("T_STATUS_TEXT")
            End If
            ' The pattern is to drop a column if the query already returned it, so that the Add
            ' calls below don't hit a duplicate column name.
            If tab.Columns.Contains("ma_T_MASSNAHME_TEXT") Then
                tab.Columns.Remove("ma_T_MASSNAHME_TEXT")
            End If
            If tab.Columns.Contains("ma_T_DRINGLICHKEIT") Then
                tab.Columns.Remove("ma_T_DRINGLICHKEIT")
            End If
            If tab.Columns.Contains("ma_T_GEWERK") Then
                tab.Columns.Remove("ma_T_GEWERK")
            End If
            If tab.Columns.Contains("ma_T_GEFAEHRDUNG") Then
                tab.Columns.Remove("ma_T_GEFAEHRDUNG")
            End If
            If tab.Columns.Contains("ma_T_FIRMA") Then
                tab.Columns.Remove("ma_T_FIRMA")
            End If
            If tab.Columns.Contains("ma_T_ART") Then
                tab.Columns.Remove("ma_T_ART")
            End If
            If tab.Columns.Contains("ma_T_STANDORT_TEXT") Then
                tab.Columns.Remove("ma_T_STANDORT_TEXT")
            End If

            ' ma_T_DATA is typed as a byte array and is left empty here. The other added columns
            ' default to String and are filled row by row below.
            tab.Columns.Add("ma_T_DATA", GetType(Byte()))
            tab.Columns.Add("ma_T_STATUS_TEXT")
            tab.Columns.Add("ma_T_MASSNAHME_TEXT")
            tab.Columns.Add("ma_T_DRINGLICHKEIT")
            tab.Columns.Add("ma_T_GEWERK")
            tab.Columns.Add("ma_T_GEFAEHRDUNG")
            tab.Columns.Add("ma_T_FIRMA")
            tab.Columns.Add("ma_T_ART")
            tab.Columns.Add("ma_T_STANDORT_TEXT")

            'Textfelder konvertieren des Mangels
            Dim lookupconv As New Converters.LookupConverter
            Dim firmaConv As New Converters.FirmaConverter
            Dim raumConv As New Converters.RaumIDToStandortConverter
            Dim delList = New List(Of DataRow)
            ' Each row gets its readable texts from the raw ids in the same row, so the ma_ source
            ' columns must stay in the SELECT list for this to work.
            For Each row As DataRow In tab.Rows
                'Statustext
                row.Item("ma_T_STATUS_TEXT") = System.Enum.GetName(GetType(MangelStatus), row.Item("ma_STATUS"))
                ' The lookup, firma and room converters are called directly as value converters,
                ' with the target type String and the current culture. The lookup and firma calls
                ' pass 1 as the converter parameter.
                row.Item("ma_T_MASSNAHME_TEXT") = lookupconv.Convert(row.Item("ma_MASSNAHME_TEXT"), GetType(String), 1, Globalization.CultureInfo.CurrentCulture)
                row.Item("ma_T_DRINGLICHKEIT") = lookupconv.Convert(row.Item("ma_DRINGLICHKEIT"), GetType(String), 1, Globalization.CultureInfo.CurrentCulture)
                row.Item("ma_T_GEWERK") = lookupconv.Convert(row.Item("ma_GEWERK"), GetType(String), 1, Globalization.CultureInfo.CurrentCulture)
                row.Item("ma_T_GEFAEHRDUNG") = lookupconv.Convert(row.Item("ma_GEFAEHRDUNG"), GetType(String), 1, Globalization.CultureInfo.CurrentCulture)
                row.Item("ma_T_FIRMA") = firmaConv.Convert(row.Item("ma_FIRMA"), GetType(String), 1, Globalization.CultureInfo.CurrentCulture)
                row.Item("ma_T_ART") = lookupconv.Convert(row.Item("ma_ART_UID"), GetType(String), 1, Globalization.CultureInfo.CurrentCulture)
                ' The location text comes from RKV_ID through the room converter, which is the
                ' only one called here with no converter parameter.
                row.Item("ma_T_STANDORT_TEXT") = raumConv.Convert(row.Item("ma_RKV_ID"), GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
            Next

        End If

        Return tab
    End Function

    ''' <summary>
    ''' Returns a DataSet named "BauDoku". It contains the defect table as "Mangel" only when at
    ''' least one row came back, so callers get a DataSet with zero tables for a null or empty
    ''' result.
    ''' </summary>
    Public Shared Function GetBauDokuUniverse(ds As XMLStructure.TORTERIODataSource, ligIds As String) As DataSet
        Dim datasetfinal = New DataSet("BauDoku")

        Dim tab As DataTable = GetBauDokuUniverseData(ds, ligIds)
        ' With a null tab, the null-conditional yields Nothing, and the comparison is then not
        ' True, so the table is not added.
        If tab?.Rows.Count > 0 Then
            tab.TableName = "Mangel"
            datasetfinal.Tables.Add(tab)
        End If
        Return datasetfinal
    End Function

    ''' <summary>
    ''' Builds the DataSet for the Word output. Its single table "Mangel" holds at most one row, and
    ''' that row's one column holds the whole defect row array after each row has been given
    ''' imgrow_N columns with local image paths.
    ''' </summary>
    Public Shared Function GetBauDokuUniverseWord(ds As XMLStructure.TORTERIODataSource, ligIds As String) As DataSet
        Dim datasetfinal = New DataSet("BauDoku")

        Dim tab As DataTable = GetBauDokuUniverseData(ds, ligIds)

        'Bilder laden
        Dim tab_wordsort As DataTable = New DataTable("Mangel")

        ' All downloads of a call go into one subfolder of the application temp folder.
        Dim TempFileLoc As String = Path.Combine(TORTERIO.Utilites.Info.TempFolder, TmpFolderName)
        If Directory.Exists(TempFileLoc) Then
            Try
                ' Directory.Delete without the recursive flag succeeds only on an empty folder.
                ' Any failure is swallowed, so a folder left over from an earlier run can remain
                ' together with its files.
                Directory.Delete(TempFileLoc)
            Catch ex As Exception
                'irgendein Fehler beim löschen
            End Try
        End If
        ' Create the folder only when it is missing, which covers both a first run and a
        ' successful delete.
        If Directory.Exists(TempFileLoc) = False Then
            Directory.CreateDirectory(TempFileLoc)
        End If
        ' The column holds an array of DataRow, so the Word side receives all defects through a
        ' single cell instead of separate table rows.
        tab_wordsort.Columns.Add("bfd_tab_mangel", GetType(DataRow()))


        If Not tab Is Nothing Then
            If tab.Rows.Count > 0 Then
                For Each row As DataRow In tab.Rows
                    ' Documents are looked up under the defect UID itself and, when a location id
                    ' is present, under a composite key built from it.
                    Dim relevantesGuids As New List(Of String)
                    Dim mAng_ID As String = row("ma_MANGEL_UID").ToString
                    relevantesGuids.Add(mAng_ID)

                    ' Example: ma_RKV_ID "123456789" with defect UID U gives the second key
                    ' "123456_U". An id shorter than 6 characters adds no second key, which also
                    ' keeps the Substring call in range.
                    If IsDBNull(row("ma_RKV_ID")) = False AndAlso row("ma_RKV_ID") <> String.Empty AndAlso row("ma_RKV_ID").ToString.Length >= 6 Then
                        Dim relpnr As String = row("ma_RKV_ID").ToString.Substring(0, 6)
                        relevantesGuids.Add(relpnr & "_" & mAng_ID)
                    End If

                    'alle Bilder
                    Dim bildercounter As Integer = 0
                    ' The image counter is reset for each defect but keeps running across both
                    ' keys, so images found under the second key get higher numbers than those
                    ' found under the first.
                    For Each bezugsguid In relevantesGuids
                        ' Using disposes each document table after it has been scanned; only paths
                        ' are copied out of it.
                        Using allDocs As DataTable = FMDocuments.GetAlleDokumente(ds, bezugsguid, 4000, FMSystem.Bau)
                            If allDocs?.Rows.Count > 0 Then
                                'jetzt die einzelnen Dokumente testen ob Bild
                                For i1 As Integer = 0 To allDocs.Rows.Count - 1
                                    Dim doc As DataRow = allDocs.Rows(i1)
                                    ' Documents with no extension are skipped. The extension is
                                    ' lower-cased and trimmed before it is matched against the
                                    ' image types.
                                    If IsDBNull(doc("ext")) = False AndAlso doc("ext") IsNot Nothing Then
                                        'es ist ein doc mit extention
                                        Dim exten As String = doc("ext").ToString.ToLower.Trim

                                        'wenn gef. Bild
                                        If exten = "jpg" OrElse exten = "jpeg" OrElse exten = "png" OrElse exten = "tiff" OrElse exten = "bmp" Then
                                            Dim docImgRow As String = "imgrow_" & bildercounter
                                            ' imgrow_N columns are added to the shared table on
                                            ' demand, so the column count follows the highest
                                            ' image position found across all defects. Rows with
                                            ' fewer images keep DBNull in the extra columns.
                                            If tab.Columns.Contains(docImgRow) = False Then
                                                tab.Columns.Add(docImgRow, GetType(String))
                                            End If
                                            Dim NewPath As String = Path.Combine(TempFileLoc, doc("Name") & doc("DocID").ToString & "." & doc("EXT"))
                                            'wenn es ein Bild ist dann runterladen 
                                            NewPath = Documents.DocumentHelper.TempDownloadDocument(doc("DocID"), ds, True, TempFileLoc, True, True)
                                            ' The row stores the local path returned by the
                                            ' download helper, which is the path the Word output
                                            ' reads.
                                            row(docImgRow) = NewPath
                                        End If
                                    End If
                                    ' The counter advances for every document, not only for
                                    ' images. Example: documents pdf, jpg, png give columns
                                    ' imgrow_1 and imgrow_2, and no imgrow_0 is created.
                                    bildercounter += 1
                                Next
                            End If
                        End Using
                    Next
                Next

                Dim newr = tab_wordsort.NewRow
                ' Select("") returns every row of tab as a DataRow array, in table order, and this
                ' array is stored in the single wrapper row.
                newr("bfd_tab_mangel") = tab.Select("")
                tab_wordsort.Rows.Add(newr)
            End If
        End If


        ' The wrapper table is added even when it has no rows, so the Word DataSet always contains
        ' a "Mangel" table, unlike GetBauDokuUniverse.
        datasetfinal.Tables.Add(tab_wordsort)

        Return datasetfinal

    End Function


    Public Shared Sub TestReport(ds As XMLStructure.TORTERIODataSource)
        Try
            ' The derived sizes follow from the values set earlier in the same initializer:
            ' PlanSnipCadHeight = 9 × 0.47058823529411764 ≈ 4.235, PlanSnipImgHeight = 2000 ×
            ' (4.235 / 9) ≈ 941.18, and PlanOverviewCadHeight = 8 × 0.47058823529411764 ≈ 3.765.
            Dim xx = New Baudoku.BaudokuReportParam With {.ReportName = "BAUDOKU_Mitteilungsbericht_Standard.rdlc",
                                                 .FMSProjectIDs = New List(Of Integer)({CInt(10800), CInt(1540)}),
                                                 .AuftragStatus = Nothing,
                                                 .MangelArtUIDs = Nothing,
                                                 .ErstellerID = 1,
                                                 .Email = "",
                                                 .ErstellerName = "Testbenutzer",
                                                 .Customer = "Testkunde",
                                                 .RkvID = "",
                                                 .VonDatum = Nothing,
                                                 .BisDatum = Nothing,
                                                 .Users = New List(Of Integer),
                                                 .Firmen = New List(Of Integer)({}),
                                                 .Dringlichkeit = New List(Of Guid)({}),
                                                 .Gefaehrdung = New List(Of Guid)({}),
                                                 .Gewerke = New List(Of Guid)({}),
                                                 .Titel = "SERVER",
                                                 .MangelUids = New List(Of Guid),
                                                 .Settings = New Baudoku.BaudokuReportSettings With {
                                                                    .DrawIconMarker = True,
                                                                    .ImageAspect = 0.47058823529411764,
                                                                    .PlanSnipCadWidth = 9,
                                                                    .PlanSnipImgWidth = 2000,
                                                                    .PlanSnipCadHeight = .PlanSnipCadWidth * .ImageAspect,
                                                                    .PlanSnipImgHeight = .PlanSnipImgWidth * (.PlanSnipCadHeight / .PlanSnipCadWidth),
                                                                    .PlanOverviewCadWidth = 8,
                                                                    .PlanOverviewCadHeight = .PlanOverviewCadWidth * .ImageAspect,
                                                                    .PlanOverviewImgWidth = 1400,
                                                                    .PlanOverviewImgHeight = 700
                                                                 },
                                                 .ReportFormat = Report.ReportFormats.PDF
                  }
            IO.File.WriteAllBytes("D:\xxx.pdf", xx.Bytes)

            TestReport(ds)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Sub


    ''' <summary>
    ''' Runs the report so that param is updated, then returns a web link built from the configured
    ''' RKVView_URL base and param.DocId.
    ''' </summary>
    Public Shared Function GetBauDokuReportLink(ds As XMLStructure.TORTERIODataSource, param As Baudoku.BaudokuReportParam) As String
        Dim r = GetBauDokuReport(ds, param)

        ' The link is read from param after GetBauDokuReport has run, because that call takes
        ' param by reference. The returned report object is not used to build the link.
        Dim docLink As String = FMWebLayer.GetWebConfigProperty(ds, "RKVView_URL", Nothing) & "api/dokumente/GetDokument?docId=" & param.DocId
        Return docLink
    End Function

    ''' <summary>
    ''' Holt den Report 
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="param"></param>
    ''' <returns></returns>
    Public Shared Function GetBauDokuReport(ds As XMLStructure.TORTERIODataSource, ByRef param As Baudoku.BaudokuReportParam) As Baudoku.BaudokuReportParam

        ' A non-empty Baudoku_ReportSettings web-config entry is read as JSON and replaces
        ' whatever settings the caller supplied.
        Dim reportSettings = FMWebLayer.GetWebConfigProperty(ds, "Baudoku_ReportSettings", Nothing)
        ' When the entry is empty, any settings already on param are kept; the fallback below
        ' applies only when there are none at all.
        If reportSettings <> String.Empty Then
            param.Settings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Baudoku.BaudokuReportSettings)(reportSettings)
        End If

        'fallback au einfacher Pdf setting
        If param.Settings Is Nothing Then param.Settings = New Baudoku.BaudokuReportSettings

        ' The DataSet is named after the report file. In the non-legacy path it stays empty, and
        ' the report gets its data from the SQL parameters instead.
        Dim repset As DataSet = New DataSet(param.ReportName)


        ' Legacy mode hands the report a prebuilt table. Otherwise param generates its own SQL
        ' parameters before RunReport is called, and that order is required for the report query
        ' to have its inputs.
        If param.IsLegacy Then
            'im test modus alte variante mit datensätzen aufbauen 
            Dim tbl As DataTable = GetBauDokuReport_DataSet(ds, param)

            'Testablauf mit datensatz
            If tbl IsNot Nothing Then
                ' The table name must match param.DataSetName for the report to bind it. A null
                ' table leaves the DataSet empty.
                tbl.TableName = param.DataSetName
                repset.Tables.Add(tbl)
            End If
        Else
            'parameter generieren 
            param.GenerateSqlParameters()
        End If


        'Report generieren 
        Dim reportback = Report.Reports.RunReport(ds, param, repset)

        ' The caller receives what RunReport returns and also the param it passed in, which was
        ' modified by reference: settings applied and SQL parameters generated.
        Return reportback

    End Function

    ''' <summary>
    ''' Holt Mangelliste 
    ''' </summary>
    ''' <param name="param"></param> 
    ''' <returns></returns>
    Public Shared Function GetBauDokuReport_BaseSQL(ds As TORTERIODataSource, param As Baudoku.BaudokuReportParam) As DataTable

        ' A case-insensitive match on one specific customer value sends the request to that
        ' customer's dedicated query.
        If param.Customer.ToLower = "torlatia" Then
            Return GetBauDokuReport_BaseSQL_Torlatia(ds, param)
        End If

        ' Every other customer value uses the shared query.
        Return GetBauDokuReport_BaseSQL_AllCustomer(ds, param)
    End Function
End Class
