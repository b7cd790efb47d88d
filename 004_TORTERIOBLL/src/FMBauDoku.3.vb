' Assembles the data a construction-documentation web client needs: project lists, lookup
' dictionaries and extra info for defects, quick actions, frequent defect texts and per-user
' project assignments, plus small web endpoints that change documents and positions.
' GetJsonMangelAdditionalInfo is the central builder. It fills lookup dictionaries through
' SetJsonMangelAddInfoXData, collects the category IDs and status rows allowed by the current
' user's areas, filters the "Art" lookups against those IDs, and then runs a chain of Load calls
' on the result object. Get360DokuMaengelAdditionalInfo wraps it with a configured ATV area and
' user-specific defaults. All methods are Shared and take the data source on every call, so no
' state is kept between calls.
Imports System.Data.Common
Imports System.Net
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.BLL.Documents
Imports TORTERIO.XMLStructure

Partial Public Class FMBauDoku

    ''' <summary>
    ''' Liefert die Bauprojekte, optional gefiltert nach RKV-ID
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetProjectNrs(ds As TORTERIODataSource, Optional liegId As String = Nothing) As DataTable
        Dim dbParams = New List(Of DbParameter)
        ' The join drops the first three characters of projektdefinition to match Projektnr, and
        ' also requires the definition to equal the first ten characters of the PSP element. For
        ' example, 'AB-12345' is compared as '12345'. Distinct collapses the identical rows that
        ' arise when several PSP elements match the same project.
        Dim sql = "select distinct AutoID, Projektnr, Projektname, (Projektname + ' (' + Projektnr + ')') as ProjektDisplay, RKV_ID, a.veranw_pnr, Projektleiter, Beteiligte, Bemerkung" & vbCrLf
        sql &= "from [dbo].[T_BAUP_PROJEKTDATEN]" & vbCrLf
        sql &= "left join t_baup_sap_projekte a on substring(projektdefinition,4,len(projektdefinition))  = projektnr and Projektdefinition = left(PSP_Element_Identifikation,10)" & vbCrLf
        ' "1=1" lets the optional filter below be appended with "and" whether or not any condition
        ' precedes it.
        sql &= "where 1=1 " & vbCrLf
        ' In VB a Nothing string compares equal to String.Empty, so both the default Nothing and
        ' "" skip the filter and return all projects.
        If liegId <> String.Empty Then
            dbParams.Add(ds.GetNewParameter("@rkvid", liegId))
            sql &= "and rkv_id = @rkvid" & vbCrLf
        End If
        sql &= "order by Projektname" & vbCrLf

        ' When no filter was added, the parameter array is empty.
        Return ds.RunQuery(sql, dbParams.ToArray)
    End Function

    ''' <summary>
    ''' Stellt die Zusatzinformationen (Lookups, Arten, Symbole, Firmen, Status) für Mängel zusammen
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="security"></param>
    ''' <param name="ATVBereich"></param>
    ''' <param name="ProjectId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetJsonMangelAdditionalInfo(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, Optional ATVBereich As Integer = -1, Optional ProjectId As Integer = -1) As JsonMangelAdditionalInfo
        Dim mAInfo = New JsonMangelAdditionalInfo

        ' Every call fills its own dictionary but shares the single LookupConfigs dictionary keyed
        ' by lookup ID. Because the parameters are ByRef, a dictionary that the helper creates for
        ' Nothing is written back into mAInfo.
        SetJsonMangelAddInfoXData(ds, "BauDokuMangel", "Massnahmen", mAInfo.Massnahme, mAInfo.LookupConfigs)
        SetJsonMangelAddInfoXData(ds, "BauDokuMangel", "Dringlichkeiten", mAInfo.Dringlichkeit, mAInfo.LookupConfigs)
        SetJsonMangelAddInfoXData(ds, "BauDokuMangel", "Gewerke", mAInfo.Gewerk, mAInfo.LookupConfigs)
        SetJsonMangelAddInfoXData(ds, "BauDokuMangel", "Gefaehrdungen", mAInfo.Gefaehrdung, mAInfo.LookupConfigs)
        SetJsonMangelAddInfoXData(ds, "BauDokuMangel", "AbweichungenZus", mAInfo.MangelZusatz, mAInfo.LookupConfigs)

        ds.GetPromptsForAI("SubBereich|Mangelbeschreibung;Modul|WebPlan;Bereich|Mangel", mAInfo.Prompts)

        ' This set stays Nothing when no security provider is given. In that case only Art rows
        ' without VALUE_INT pass the filter further down.
        Dim allowedBaudokuIDs As HashSet(Of Integer) = Nothing
        ' Holds one status row per StatusNum across all of the user's areas. The first area that
        ' delivers a number wins, and later areas do not overwrite it.
        Dim dicStatus = New Dictionary(Of Integer, DataRow)

        If Not security Is Nothing Then
            allowedBaudokuIDs = New HashSet(Of Integer)
            Dim userBereiche = FMAuftragsverwaltung.GetBereiche(ds, security.CurrentUser.ID)
            ' With null-propagation, a missing table or missing Rows yields Nothing, which If
            ' treats as False, so the loop is skipped instead of failing.
            If userBereiche?.Rows?.Count > 0 Then
                For Each bereich As DataRow In userBereiche.Rows
                    Dim bereichsId = bereich("ID")
                    ' Category IDs are unioned over all areas the user belongs to, so the allowed
                    ' set grows with each area.
                    Dim kategorien As DataTable = FMAuftragsverwaltung.GetKategorien(ds, bereichsId)
                    Dim status = FMAuftragsverwaltung.GetStatus(ds, bereichsId, False)
                    If kategorien?.Rows?.Count > 0 Then
                        For Each kat In kategorien.Rows
                            ' The ID is converted to Integer so that it matches the Integer values
                            ' looked up in the set later.
                            Dim katId As Integer = kat("ID")
                            If Not allowedBaudokuIDs.Contains(katId) Then
                                allowedBaudokuIDs.Add(katId)
                            End If
                        Next
                    End If
                    If status?.Rows?.Count > 0 Then
                        For Each s In status.Rows
                            Dim statusNum As Integer = s("StatusNum")
                            If Not dicStatus.ContainsKey(statusNum) Then
                                dicStatus.Add(statusNum, s)
                            End If
                        Next
                    End If
                Next
            End If
        End If

        ' Symbole und Arten nur für erlaubte und kommunale Baudokus ausgeben
        Dim dtArten = FMBegehung.SelectLookupValues(ds, "BauDokuMangel", "Art", "ID, VALUE_STR, CONFIG, VALUE_INT")
        ' 170622
        ' Zusätzlich Defaultwert für Anlagenart ermitteln
        Dim defaultAnlagenArt As String = ""
        ' The Art filter runs only when the lookup returned rows. Otherwise Art, Symbols and
        ' DefaultAnlagenArt stay at their defaults.
        If dtArten?.Rows.Count > 0 Then
            For Each row As DataRow In dtArten.Rows
                ' A null VALUE_INT becomes -1, which means the Art is not tied to a category and
                ' is always kept. Example: a row with VALUE_INT 7 is kept only when 7 is among the
                ' user's category IDs, and it is dropped when there is no security provider.
                Dim value_int As Object = If(IsDBNull(row("VALUE_INT")), -1, row("VALUE_INT"))
                '170622, neu 
                If value_int = -1 OrElse (Not allowedBaudokuIDs Is Nothing AndAlso allowedBaudokuIDs.Contains(CInt(value_int))) Then
                    ' The config string is lowercased before parsing, so the keys checked below
                    ' are looked up in lower case.
                    Dim rgLookupConfig = FMBegehung.GetRgLookupConfig(row("CONFIG").ToString.ToLower)
                    Dim key = row("ID").ToString
                    Dim symbol = row("VALUE_STR").ToString.ToLower
                    ' Entweder Config für Anlagen Art übernehmen oder Name:
                    If Not mAInfo.Art.ContainsKey(row("ID")) Then
                        ' Art is keyed by the raw ID object. LookupConfigs already holds entries
                        ' from the earlier lookup calls, so an ID that is already present keeps
                        ' its earlier config.
                        mAInfo.Art.Add(row("ID"), row("VALUE_STR"))
                        If Not mAInfo.LookupConfigs.ContainsKey(row("ID")) Then
                            mAInfo.LookupConfigs.Add(row("ID"), rgLookupConfig)
                        End If
                    End If
                    ' If several rows carry anlagendefault, the last one in table order becomes
                    ' the default.
                    If rgLookupConfig.ContainsKey("anlagendefault") Then
                        defaultAnlagenArt = key
                    End If
                    '##170628
                    If rgLookupConfig.ContainsKey("mangelsymbol") Then
                        ' The symbol defaults to the lowercased VALUE_STR. A mangelsymbol entry in
                        ' the config overrides it.
                        symbol = rgLookupConfig("mangelsymbol").ToString.ToLower
                    End If
                    ' Symbols is keyed by the ID as a string, whereas Art and LookupConfigs use
                    ' the ID object itself.
                    If Not mAInfo.Symbols.ContainsKey(key) Then
                        mAInfo.Symbols.Add(key, symbol)
                    End If
                Else
                    ' Rejected rows are only marked as deleted here. AcceptChanges after the loop
                    ' then removes them from dtArten.
                    row.Delete()
                End If
            Next
            dtArten.AcceptChanges()
        End If

        mAInfo.FillStatus()

        ' ProjectId is passed through unchanged, so the default -1 reaches every project-dependent
        ' loader.
        mAInfo.LoadFirmen(ds, ProjectId)
        mAInfo.LoadFirmenGewerkeFilter(ds)
        ' Project loading needs the current user, so it runs only when a security provider was
        ' given.
        If Not security Is Nothing Then
            mAInfo.LoadProjects(ds, security)
        End If
        mAInfo.LoadQuickActions(ds)
        mAInfo.LoadReportUsers(ds, ProjectId)
        mAInfo.LoadReportMangelTexte(ds, ProjectId)
        mAInfo.LoadReportFirmaTexte(ds, ProjectId)
        ' 170622
        mAInfo.DefaultAnlagenArt = defaultAnlagenArt
        mAInfo.LoadTopMangelTexte(ds)
        ' 170821
        If ATVBereich > -1 Then
            mAInfo.LoadATVStatus(ds, ATVBereich)
        End If
        Return mAInfo
    End Function

    ''' <summary>
    ''' Liest die Lookups aus und sett die LookupConfigs und XData für webapp aufbereitet in das 
    ''' Referenzierte Dic Object
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="lookupBereich"></param>
    ''' <param name="lookupSubBereich"></param>
    ''' <param name="dic"></param>
    ''' <param name="lookupConfigs"></param>
    ''' <remarks></remarks>
    Private Shared Sub SetJsonMangelAddInfoXData(ds As TORTERIODataSource, lookupBereich As String, lookupSubBereich As String, ByRef dic As Dictionary(Of Guid, String), ByRef lookupConfigs As Dictionary(Of Guid, Dictionary(Of String, String)))
        ' Dictionaries created here reach the caller through ByRef.
        If dic Is Nothing Then
            dic = New Dictionary(Of Guid, String)
        End If
        If lookupConfigs Is Nothing Then
            lookupConfigs = New Dictionary(Of Guid, Dictionary(Of String, String))
        End If
        ' VALUE_STR is aliased as WERT, which is the column read below.
        Dim dt = FMBegehung.SelectLookupValues(ds, lookupBereich, lookupSubBereich, "ID, VALUE_STR as WERT, CONFIG")
        If dt?.Rows.Count > 0 Then
            For Each row In dt.Rows
                ' The first row per ID wins. Its config is added only if no earlier lookup call
                ' already registered that ID in the shared lookupConfigs.
                If Not dic.ContainsKey(row("ID")) Then
                    dic.Add(row("ID"), row("WERT"))
                    If Not lookupConfigs.ContainsKey(row("ID")) Then
                        lookupConfigs.Add(row("ID"), FMBegehung.GetRgLookupConfig(row("CONFIG").ToString.ToLower))
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' 170622
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="docId"></param>
    ''' <param name="laufzeitBis"></param>
    ''' <returns></returns>
    ''' <remarks>laufzeitBis = Nothing setzt auf gestern!</remarks>
    <WebFunction("baudoku", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function SetFotoLaufzeitBis(ds As TORTERIODataSource,
                                              security As Secure.Interface.SecurityProviderBase,
                                              docId As Integer,
                                              Optional laufzeitBis As Date? = Nothing) As TORTERIOWebResponse
        Dim doc = DocumentHelper.LoadDocumentWithoutData(docId, ds)
        ' BadRequest remains the result when the document cannot be loaded. Only a successful
        ' update switches it to OK.
        Dim statusCode = HttpStatusCode.BadRequest
        If Not doc Is Nothing Then
            If Not laufzeitBis.HasValue Then
                ' A missing date becomes the current time minus one day. A call at 10:00 therefore
                ' sets yesterday at 10:00, not midnight.
                laufzeitBis = Now.AddDays(-1)
            End If
            doc.LaufzeitBis = laufzeitBis
            ' The update is recorded under the current user's ID, so security must be supplied for
            ' this call.
            FMDocuments.UpdateDocument(ds, doc, security.CurrentUser.ID)
            statusCode = HttpStatusCode.OK
        End If
        ' The response carries the docId as a string whatever the outcome; only the status code
        ' differs.
        Return New TORTERIOWebResponse(Nothing, CStr(docId), statusCode)
    End Function

    ''' <summary>
    ''' 170629
    '''N/A, Batch zu Vergleichszwecken wird hier ausgelesen, daher keine Codepflege in RKVView
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetQuickActions(ds As TORTERIODataSource) As DataTable
        Dim dt As DataTable = Nothing
        ' Any query error is logged and the method returns Nothing instead of throwing, so callers
        ' must handle Nothing.
        Try
            ' Returns every quick action row unfiltered, with its source and target status
            ' numbers.
            Dim sql = "SELECT [AutoID]
		,[DisplayNameKey]
		,[SourceStatusNum]
		,[TargetStatusNum]
	FROM [dbo].[T_FM_BAUDOKU_QUICKACTIONS]
"
            dt = ds.RunQuery(sql)
        Catch ex As Exception
            LogHandler.LogError(GetType(FMBauDoku), "Fehler beim Auslesen der Quickactions. ", ex)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' top 10 mMangeltexte anzeigen und autocomplete add
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTopMangelTexte(ds As TORTERIODataSource) As DataTable
        ' Null and empty texts are excluded through ISNULL. Identical texts are grouped and the
        ' ten most frequent are returned. Example: texts A×5, B×3 and C×1 come back in the order
        ' A, B, C.
        Dim sql = "
SELECT TOP 10 MANGEL_TEXT, COUNT(*) AS TXT_COUNT
FROM T_FM_BAUDOKU_MANGEL
WHERE ISNULL(MANGEL_TEXT, '') <> ''
GROUP BY MANGEL_TEXT
ORDER BY TXT_COUNT DESC

"
        Return ds.RunQuery(sql)
    End Function

    <WebFunction("baudoku", requestType:=WebFunction.RequestTypes.Post)>
    Public Shared Function RemoveMangelPosition(ds As TORTERIODataSource, positionUID As Guid) As TORTERIOWebResponse
        ' The deletion result is not checked, so the response is OK even when no position had this
        ' UID.
        Dim sql = "DELETE  from T_FM_BAUDOKU_POSITION where POS_UID = @puid"
        ds.RunQuery(sql, {ds.GetNewParameter("@puid", positionUID)})
        ' The UID is echoed back so the client can drop that position.
        Return New TORTERIOWebResponse(positionUID, HttpStatusCode.OK)
    End Function

    <WebFunction("baudoku", requestType:=WebFunction.RequestTypes.Post)>
    Public Shared Function saveMangelPositionHigh(ds As TORTERIODataSource, positionUID As Guid, value As Double) As TORTERIOWebResponse
        If Not String.IsNullOrEmpty(positionUID.ToString) Then
            ' Stores the given value as the relative height Z_REL of the matching position.
            Dim sql = "UPDATE T_FM_BAUDOKU_POSITION SET Z_REL = @zrel WHERE POS_UID = @puid"
            ds.RunQuery(sql, {ds.GetNewParameter("@zrel", value), ds.GetNewParameter("@puid", positionUID)})
            ' OK is returned without checking whether a row was updated.
            Return New TORTERIOWebResponse(HttpStatusCode.OK)
        Else
            Return New TORTERIOWebResponse(HttpStatusCode.BadRequest)
        End If
    End Function

    <WebFunction("baudoku", requestType:=WebFunction.RequestTypes.Get)>
    Public Shared Function GetFotoDokuAdditionalScenes(ds As TORTERIODataSource, ByVal standpunkte As String, ByVal excludeDocs As String) As Dictionary(Of String, Object)
        ' The result is keyed by DocID. Each value is a small dictionary with rkv_id and date.
        Dim lstDict As New Dictionary(Of String, Object)
        If Not String.IsNullOrWhiteSpace(standpunkte) Then
            ' A null or whitespace-only standpunkte returns an empty dictionary without querying.
            Dim arrStandpunkte() As String = standpunkte.Split(New Char() {";"c})
            Dim arrExcludeDocs() As String = excludeDocs.Split(New Char() {";"c})
            Dim allSzenen = New List(Of Integer)
            For Each exc In arrExcludeDocs
                Dim excId = -1
                ' Entries that are not numbers are silently skipped. For example, "12;x;15"
                ' excludes 12 and 15.
                If Integer.TryParse(exc, excId) Then
                    allSzenen.Add(excId)
                End If
            Next
            ' Receives the standpoint list together with the document IDs to exclude.
            Dim dtDocs = FMWebPlan.GetDokumente(ds, arrStandpunkte.ToList, allSzenen)
            If dtDocs?.Rows?.Count > 0 Then
                For Each row As DataRow In dtDocs.Rows
                    ' Only the first row per DocID is kept, so duplicates from several standpoints
                    ' collapse.
                    If Not lstDict.ContainsKey(row("DocID")) Then
                        Dim dict As New Dictionary(Of String, Object)
                        dict.Add("rkv_id", row("RKVID"))
                        dict.Add("date", row("DisplayDate"))
                        lstDict.Add(row("DocID"), dict)
                    End If
                Next
            End If
        End If
        Return lstDict
    End Function

    ''' <summary>
    ''' 170504, alles dabei für digitale Baustelle
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="security"></param>
    ''' <param name="ProjectId"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Der "FMSProjects" Parameter ist nicht sauber getrennt, da das API für're Projektverwaltung beim Bau gleichzeitig für die Baudokumentation verwendet wird. Es hat aber 
    ''' eine eigene Maskenzuweisung, in welcher die Aktivität in BauDoku aktiviert werden kann.
    ''' </remarks>
    <WebFunction("baudoku")>
    Public Shared Function Get360DokuMaengelAdditionalInfo(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, Optional ProjectId As Integer = -1) As JsonMangelAdditionalInfo
        ' ##171201, eigene Zuweisung
        Dim mAInfo As JsonMangelAdditionalInfo = GetJsonMangelAdditionalInfo(ds, security, FMWebLayer.GetWebConfigInteger(ds, "Baudoku_DokuATVBereichMaengel", WebConfigATVBereichMaengelDefault), ProjectId)
        ' ##170509, Standardfirma
        ' ##170510, Standardfirma wird nicht aus dem anstehenden Bereich geholt, sondern es wird auf Userbasis das Kontaktbauleiter gesucht. 
        Dim sql = "select DZWK from T_FMS_Person where PersType = 10005 and PNR = @PNR"
        ' GetValue yields a single value. When no matching person exists it returns Nothing, and
        ' StandardFirma keeps its prior value.
        Dim sd = ds.GetValue(sql, ds.GetNewParameter("@PNR", security.CurrentUser.PNR))
        If Not sd Is Nothing Then
            mAInfo.StandardFirma = sd.ToString
        End If
        ' Lowercased so the client can compare customer names without regard to case; it defaults
        ' to "".
        mAInfo.Customer = FMWebLayer.GetWebConfigProperty(ds, "RKVView_CustomerName", "").ToLower()
        ' 171025, aktuell keine Grenzwerte setzbar.

        Return mAInfo
    End Function

    <WebFunction("baudoku")>
    Public Shared Function GetBauProjects(ds As TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, projectId As Integer) As JsonBauProjects
        Dim bauProjs As New JsonBauProjects
        ' Starts from the projects the current user is a member of.
        Dim dtProjects As DataTable = FMProjektDigitaleBaustelle.GetProjectsMitglied(ds, security, Nothing)
        If dtProjects?.Rows.Count > 0 Then
            For Each row In dtProjects.Rows
                Dim pid As Integer = row("AutoID")
                Dim bauProj As New JsonBauProject(row)
                ' The user's group inside each project selects which assignment values apply to
                ' them.
                Dim mgmtGroup As Guid = FMProjektDigitaleBaustelle.GetGroupFromUser(ds, security.CurrentUser.ID, pid)
                ' Assignment values are semicolon-separated lists; empty entries are removed. For
                ' example, "3;;7;" becomes {"3","7"}.
                Dim projAssignList As String = FMProjektDigitaleBaustelle.GetAssignValue(ds, pid, mgmtGroup, FMProjektDigitaleBaustelle.ProjektMgmtAssignTypes.FMSProjects)
                ' If the list is empty, FMSProjects keeps whatever the JsonBauProject constructor
                ' set. Only projects whose FMSProjects contains projectId as a string are returned
                ' below.
                If projAssignList <> String.Empty Then
                    bauProj.FMSProjects = projAssignList.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries).ToHashSet
                End If
                ' Nur übernehmen, wenn Projektzuordnung passt
                If bauProj.FMSProjects.Contains(projectId.ToString) Then
                    '20260312, #WEB-1775
                    Dim firmenAssignList As String = FMProjektDigitaleBaustelle.GetAssignValue(ds, pid, mgmtGroup, FMProjektDigitaleBaustelle.ProjektMgmtAssignTypes.Firmen)
                    If firmenAssignList <> String.Empty Then
                        bauProj.Firmen = firmenAssignList.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries).ToHashSet
                    End If
                    Dim userAssignList As String = FMProjektDigitaleBaustelle.GetAssignValue(ds, pid, mgmtGroup, FMProjektDigitaleBaustelle.ProjektMgmtAssignTypes.Users)
                    If userAssignList <> String.Empty Then
                        bauProj.Users = userAssignList.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries).ToHashSet
                    End If
                    ' MaskControls is stored as the raw assignment string, without splitting.
                    bauProj.MaskControls = FMProjektDigitaleBaustelle.GetAssignValue(ds, pid, mgmtGroup, FMProjektDigitaleBaustelle.ProjektMgmtAssignTypes.MaskControls)
                    bauProjs.Projects.Add(bauProj.ID, bauProj)
                End If
            Next
        End If
        ' Returns an empty Projects collection when the user has no projects or none match
        ' projectId.
        Return bauProjs
    End Function

#Region "Helper Functions"

#End Region 'Helper Functions


End Class
