' Shared members of the partial FMBauDoku class that read and write Mangel rows
' (T_FM_BAUDOKU_MANGEL), their positions (T_FM_BAUDOKU_POSITION) and the Auftrag rows assigned to
' them through ATV_Auftrag_Zuw. CreateOrUpdateMangelAuftrag finds the Auftrag already assigned to
' a Mangel or creates one. It fills it from configurable stored procedures, saves it, and only
' then writes the assignment rows, because those need the saved id. The Select functions build SQL
' text piece by piece from a "where 1 = 1" base so each optional filter can be appended with AND,
' and they return the DataTable from ds.RunQuery. Room ids found from plan coordinates are written
' to both the Mangel and its position through InsertUpateManager.
Imports TORTERIO.XMLStructure
Imports System.Data.Common
Imports TORTERIO.FMDB

Partial Class FMBauDoku

    ''' <summary>
    ''' The mangelRow is only read here, never written; a changed Standort is written to the
    ''' database through UpdateMangelRKVID instead. The passed bereich is not used by the steps
    ''' below.
    ''' </summary>
    Public Shared Sub CreateOrUpdateMangelAuftrag(ds As XMLStructure.TORTERIODataSource, bereich As Integer, mangelUID As String, userid As Integer, mangelRow As DataRow)
        ' The lookup goes through the typed assignment view filtered on ASSIGN_TYPE 'MANGEL_UID',
        ' which is the same KEY written by the insert further down for newly created Auftrag rows.
        Dim query = "select AuftragID from ATV_Auftrag_Zuw_Typed where ASSIGN_TYPE = 'MANGEL_UID' and ASSIGN_VALUE_UID = @mangelUID"
        Dim atvID As Object = ds.GetValue(query, ds.GetNewParameter("@mangelUID", mangelUID))
        Dim atvIDint As Integer = -1
        Dim atvRow As DataRow
        Dim autoCreateRefAtv = False

        ' A missing, DBNull or non-integer result leads to a new Auftrag. Example: atvID = 42
        ' parses to atvIDint = 42, and Auftrag 42 is loaded in the Else branch instead.
        If IsNothing(atvID) OrElse IsDBNull(atvID) OrElse Not Integer.TryParse(atvID, atvIDint) Then
            'create new Auftrag for Mangel
            atvRow = TORTERIO.BLL.FMAuftragsverwaltung.GetNextAuftrag(ds, Nothing, Nothing, userid)

            'get default values for Button
            Dim dtDefaults As DataTable = ds.ExcecuteProcedureQuery(TORTERIO.BLL.FMWebLayer.GetWebConfigProperty(ds, "Baudoku_CreateMangelValuesProcedure", "spGetCreateAuftragFromMangel_Standard"), ds.GetNewParameter("@MangelID", mangelUID))
            ' The procedure name comes from the web config property, falling back to the _Standard
            ' name. If dtDefaults is Nothing, the null-conditional comparison yields Nothing,
            ' which If treats as False, so no defaults are applied.
            If dtDefaults?.Rows.Count > 0 Then
                'set default values
                Dim defaultRow = dtDefaults.Rows(0)
                ' Each result column is copied into the Auftrag row by name, so every column the
                ' procedure returns must exist in atvRow.
                For Each c As DataColumn In defaultRow.Table.Columns
                    atvRow(c.ColumnName) = defaultRow(c)
                Next

                'set values from mangel
                If mangelRow.Table.Columns.Contains("ATVStatus") Then atvRow("StatusNum") = mangelRow("ATVStatus")
            End If

            'create new Reference to Auftrag in Mangel
            autoCreateRefAtv = True
        Else
            'get Auftrag for existing Reference in mangel
            atvRow = TORTERIO.BLL.FMAuftragsverwaltung.GetAuftragFromID(ds, atvIDint)?.Row
        End If

        'update Atv-Row
        If Not atvRow Is Nothing Then
            'update Atv-Row from Standort
            Dim defaultsStandort As DataTable = ds.ExcecuteProcedureQuery(TORTERIO.BLL.FMWebLayer.GetWebConfigProperty(ds, "Baudoku_UpdateMangelValuesProcedure", "spGetUpdateAuftragFromMangel_Standard"), ds.GetNewParameter("@MangelID", mangelUID))
            ' This update procedure runs for new and existing Auftrag rows alike and after the
            ' create defaults, so its values win over them. The Mangel's own ATV columns are
            ' applied afterwards and win over both. None of these assignments happen if the
            ' procedure returns no row.
            If defaultsStandort?.Rows.Count > 0 Then
                Dim defaultRow = defaultsStandort.Rows(0)
                For Each c As DataColumn In defaultRow.Table.Columns
                    atvRow(c.ColumnName) = defaultRow(c)
                Next

                If mangelRow.Table.Columns.Contains("ATVStatus") Then atvRow("StatusNum") = mangelRow("ATVStatus")
                If mangelRow.Table.Columns.Contains("ATVNummerIntern") Then atvRow("NummerIntern") = mangelRow("ATVNummerIntern")
                If mangelRow.Table.Columns.Contains("EndeDatum") Then atvRow("EndeDatum") = mangelRow("EndeDatum")

                'update Mangel.RKV_ID from Standort
                If defaultsStandort.Columns.Contains("Standort") Then
                    ' Only when the procedure returns a Standort column that differs from the
                    ' Mangel's current RKV_ID is the Mangel's RKV_ID in the database overwritten
                    ' with it.
                    Dim standortID As String = defaultRow("Standort").ToString()
                    If standortID <> mangelRow("RKV_ID").ToString() Then
                        FMBauDoku.UpdateMangelRKVID(ds, mangelRow("MANGEL_UID"), standortID)
                    End If
                End If
            End If

            'save Auftrag
            atvIDint = FMAuftragsverwaltung.SaveAuftrag(ds, atvRow, userid)
            ' The reference row is written only for a newly created Auftrag, and only after
            ' SaveAuftrag, because atvIDint must hold the saved id. An existing Auftrag already
            ' has one, which is how it was found.
            If autoCreateRefAtv Then
                'add references to AtvID
                Dim insertQuery = "INSERT INTO ATV_Auftrag_Zuw (AuftragID,RKV_ID,HID,[KEY],VALUE) VALUES (@ATV_ID,'','','MANGEL_UID',@MangelID)"
                ds.ExcecuteNonQuery(insertQuery, ds.GetNewParameter("@ATV_ID", atvIDint), ds.GetNewParameter("@MangelID", mangelUID))
            End If
            ' A 'Projekt' assignment is inserted only if the Auftrag has none yet, so repeated
            ' calls add no duplicates. An existing one is left unchanged even when the Mangel's
            ' ProjektID has changed since.
            If Not IsDBNull(mangelRow("ProjektID")) AndAlso mangelRow("ProjektID") IsNot Nothing Then
                Dim dt As DataTable
                dt = ds.RunQuery("Select * from ATV_Auftrag_Zuw WHERE AuftragID = @ATV_ID AND [KEY] = @key", ds.GetNewParameter("@ATV_ID", atvIDint), ds.GetNewParameter("@key", "Projekt".ToString()))
                If dt?.Rows.Count > 0 Then
                    'nothing
                Else
                    Dim insertQuery = "INSERT INTO ATV_Auftrag_Zuw (AuftragID,[KEY],VALUE) VALUES (@ATV_ID,@key,@val)"
                    ds.ExcecuteNonQuery(insertQuery, ds.GetNewParameter("@ATV_ID", atvIDint),
                                        ds.GetNewParameter("@key", "Projekt".ToString()), ds.GetNewParameter("@val", mangelRow("ProjektID")))
                End If

            End If

            ' Same check-then-insert pattern for the HID, keyed on the HID value itself, with KEY
            ' and VALUE left NULL. A second, different HID gets its own row.
            If mangelRow.Table.Columns.Contains("HID") _
                AndAlso Not IsNothing(mangelRow("HID")) _
                AndAlso Not IsDBNull(mangelRow("HID")) Then

                Dim dt As DataTable
                dt = ds.RunQuery("Select * from ATV_Auftrag_Zuw WHERE AuftragID = @ATV_ID AND HID = @HID", ds.GetNewParameter("@ATV_ID", atvIDint), ds.GetNewParameter("@HID", mangelRow("HID")))
                If dt?.Rows.Count > 0 Then
                    'nothing
                Else
                    Dim insertQuery = "INSERT INTO ATV_Auftrag_Zuw (AuftragID,RKV_ID,HID,[KEY],VALUE) VALUES (@ATV_ID,'',@HID,NULL,NULL)"
                    ds.ExcecuteNonQuery(insertQuery, ds.GetNewParameter("@ATV_ID", atvIDint), ds.GetNewParameter("@HID", mangelRow("HID")))
                End If
            End If

        Else
            ' Reached when GetNextAuftrag or GetAuftragFromID gave no row; nothing is saved or
            ' assigned in that case.
            LogHandler.LogError(GetType(FMBauDoku), "Auftrag für Mangel " & mangelUID & " konnte nicht geladen oder erstellt werden!")
        End If
    End Sub

    ''' <summary>
    ''' The copy itself is done entirely by the stored procedure named in the web config, with the
    ''' _Standard procedure as fallback.
    ''' </summary>
    Public Shared Sub CopyMangelDocumentToAuftrag(ds As XMLStructure.TORTERIODataSource, mangelUID As Guid, docId As Integer)
        Dim copyDocProcedureName As String = TORTERIO.BLL.FMWebLayer.GetWebConfigProperty(ds, "Baudoku_CopyMangelDocumentsProcedure", "spCopyMangelDocumentToAuftrag_Standard")
        ds.ExcecuteProcedure(copyDocProcedureName, ds.GetNewParameter("@MangelID", mangelUID), ds.GetNewParameter("@DocID", docId))
    End Sub

    ''' <summary>
    ''' Wraps the single UID in a one-element list for the list overload.
    ''' </summary>
    Public Shared Function SelectMaengel(ds As TORTERIO.XMLStructure.TORTERIODataSource, mangelUID As String, Optional showDeleted As Boolean = False) As DataTable
        Return SelectMaengel(ds, New List(Of String) From {mangelUID}, showDeleted)
    End Function


    ''' <summary>
    ''' The join converts MANGEL_UID to nvarchar(36) because ATV_Auftrag_Zuw.VALUE holds the UID as
    ''' text. A Mangel without an assigned Auftrag still appears, with NULL Auftrag and status
    ''' columns.
    ''' </summary>
    Public Shared Function SelectMaengel(ds As TORTERIO.XMLStructure.TORTERIODataSource, Optional mangelUIDs As List(Of String) = Nothing, Optional showDeleted As Boolean = False) As DataTable

        Dim params As New List(Of DbParameter)
        Dim query = "select *, st.StatusNum as StatusNr, st.Color as StatusColor, auf.ID ATVID, auf.NummerIntern ATVNummerIntern from T_FM_BAUDOKU_MANGEL m" & vbNewLine
        query &= "left join ATV_Auftrag_Zuw azu On convert(nvarchar(36),m.MANGEL_UID) = azu.[VALUE] And azu.[KEY] = 'MANGEL_UID'" & vbNewLine
        query &= "left join ATV_Auftrag as auf on azu.AuftragID = auf.ID" & vbNewLine
        query &= "left join ATV_Status as st on auf.StatusNum = st.StatusNum" & vbNewLine
        query &= "where 1 = 1" & vbNewLine

        ' Nothing or an empty list adds no UID filter, so every Mangel row is returned. Otherwise
        ' the UIDs travel as one parameter, e.g. {"a","b"} becomes "a;b", and are split again in
        ' SQL by spSplitString.
        If mangelUIDs?.Count > 0 Then
            query &= "and MANGEL_UID in (select * from dbo.spSplitString(@muids,';'))" & vbNewLine
            params.Add(ds.GetNewParameter("@muids", String.Join(";", mangelUIDs)))
        End If

        query &= " order by m.CRDAT desc" & vbNewLine

        Return ds.RunQuery(query, params.ToArray())

    End Function

    ''' <summary>
    ''' Matches on VALUE alone without checking KEY and returns the first AuftragID found. It
    ''' returns -1 when no row matches or the query returns Nothing.
    ''' </summary>
    Public Shared Function GetAuftragIdZuMangel(ds As XMLStructure.TORTERIODataSource, mangelUid As String) As Integer

        Dim query As String = "SELECT azu.AuftragID from ATV_Auftrag_Zuw as azu WHERE azu.VALUE = @mangelUID"

        Dim auftragszuweisungen As DataTable = ds.RunQuery(query, ds.GetNewParameter("@mangelUID", mangelUid))

        If auftragszuweisungen?.Rows?.Count > 0 Then
            Return auftragszuweisungen.Rows(0).Item("AuftragID")
        End If

        Return -1

    End Function

    ''' <summary>
    ''' All list parameters must be non-Nothing, since String.Join throws on a null list; an empty
    ''' list simply adds no filter. additionalMangelUID lets one Mangel be returned in addition to
    ''' whatever the filters select.
    ''' </summary>
    Public Shared Function SelectMaengelForDokumentation(ds As XMLStructure.TORTERIODataSource, atvStatus As List(Of Integer),
                                                         projectNr As List(Of Integer),
                                                         art As List(Of Guid), firma As List(Of Integer),
                                                         dateFrom As Nullable(Of Date),
                                                         dateTo As Nullable(Of Date),
                                                         gefaehrdung As List(Of Guid),
                                                         createUsers As List(Of Integer),
                                                         Optional showOpen As Boolean = True,
                                                         Optional showDeleted As Boolean = False,
                                                         Optional showClosed As Boolean = False,
                                                         Optional showAusgeblendete As Boolean = False, Optional viewInfo As String = Nothing,
                                                         Optional additionalMangelUID As Guid = Nothing) As DataTable

        Dim params As New List(Of DbParameter)
        Dim query = "select m.*,auf.statusnum,auf.auftragsnummer,auf.bearbeiter,auf.Beginndatum,auf.Endedatum, auf.Erledigungsdatum, ixu.Name as ErstellerName, " +
            "objP.Name as ObjektName, auf.NummerIntern, auf.Bereich, qrr.TUERSNR, qrr.NUTZUNG, coalesce(NULLIF(qrr.TUERSNR, ''), NULLIF(qrr.NUTZUNG, ''), NULLIF(qrr.RKV_ID, '')) RoomText from T_FM_BAUDOKU_MANGEL m" & vbNewLine
        query &= "left join ATV_Auftrag_Zuw_Typed azu on m.MANGEL_UID = azu.ASSIGN_VALUE_UID and azu.ASSIGN_TYPE = 'MANGEL_UID'" & vbNewLine
        query &= "left join ATV_Auftrag as auf on azu.AuftragID = auf.ID" & vbNewLine
        query &= "left join ixUser ixu on m.CRUID = ixu.Id" & vbNewLine
        query &= "left join fmsProject objP on LEFT(m.RKV_ID,10) = objP.RKV_KEY" & vbNewLine
        query &= "left join qrr_raum qrr on m.RKV_ID = qrr.RKV_ID" & vbNewLine

        query &= "where 1 = 1" & vbNewLine
        ' With an extra UID the WHERE clause takes the shape "1 = 1 and m.MANGEL_UID = 'x' or (
        ' <filters> )". The parenthesis is closed or removed further down.
        If (additionalMangelUID <> System.Guid.Empty) Then
            query &= " and m.MANGEL_UID = '" & additionalMangelUID.ToString & "' or ( "
        End If

        Dim filter As String = ""

        ' A viewInfo that fails to deserialize is ignored, so no plan filter is applied. A parsed
        ' one keeps only Mangel rows having a 360 position or a drawing reference on that plan.
        ' Only the plan's file name is compared, since GetFileName strips the path.
        If Not String.IsNullOrWhiteSpace(viewInfo) Then
            Dim info As ViewInfo = Nothing
            Try
                info = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ViewInfo)(viewInfo)
            Catch ex As Exception
                'nix
            End Try

            If Not info Is Nothing Then
                filter &= "AND MANGEL_UID in (select MANGEL_UID from T_FM_BAUDOKU_POSITION where IS360 = 1 or (DWF_NAME = @dwfName  and DOC_ID is NULL and DATEINAME is null and IS360 = 0))" & vbNewLine
                params.Add(ds.GetNewParameter("@dwfName", System.IO.Path.GetFileName(info.dwfName)))
            End If
        End If

        ' Each show flag adds one Mangel status code: open 10, closed 20, deleted 30. With all
        ' three False the list is empty and no status filter is added, so every status is
        ' returned.
        Dim showStatus = New List(Of String)
        If showOpen Then
            showStatus.Add(10)
        End If
        If showClosed Then
            showStatus.Add(20)
        End If
        If showDeleted Then
            showStatus.Add(30)
        End If
        Dim filterStatus As String = String.Join(",", showStatus)
        Dim filterAtvStatus As String = String.Join(",", atvStatus)
        ' Text-typed filters are joined with "','" and wrapped in quotes below. Example: projectNr
        ' {5, 7} gives "5','7", which becomes "m.ProjektID in ('5','7')".
        Dim filterProjectNr As String = String.Join("','", projectNr)
        Dim filterArt As String = String.Join("','", art)
        Dim filterFirma As String = String.Join(",", firma)
        Dim filterGefaehrdung As String = String.Join("','", gefaehrdung)
        Dim filterCreateUsers As String = String.Join("','", createUsers)
        ' When GetDateFilter returns an empty string, no date condition is added.
        Dim filterDateFrom As String = FMAuftragsverwaltung.GetDateFilter(dateFrom, dateTo)

#Region "Filter"
        If filterStatus <> String.Empty Then
            filter &= "AND m.STATUS in (" & filterStatus & ") " & vbNewLine
        End If

        If filterAtvStatus <> String.Empty Then
            filter &= "AND auf.StatusNum in (" & filterAtvStatus & ") " & vbNewLine
        End If

        If filterProjectNr <> String.Empty Then
            filter &= "AND m.ProjektID in ('" & filterProjectNr & "') " & vbNewLine
        End If

        If filterArt <> String.Empty Then
            filter &= "AND m.ART_UID in ('" & filterArt & "') " & vbNewLine
        End If

        If filterFirma <> String.Empty Then
            filter &= "AND m.Firma in (" & filterFirma & ") " & vbNewLine
        End If

        If filterGefaehrdung <> String.Empty Then
            filter &= "AND m.GEFAEHRDUNG in ('" & filterGefaehrdung & "') " & vbNewLine
        End If

        If filterCreateUsers <> String.Empty Then
            filter &= "AND m.CRUID in ('" & filterCreateUsers & "') " & vbNewLine
        End If

        ' By default only rows with VisibilityLevel 100 are returned.
        If Not showAusgeblendete Then
            filter &= "AND m.VisibilityLevel = 100 " & vbNewLine
        End If

        If filterDateFrom <> String.Empty Then
            filter &= "AND (" & filterDateFrom & ") " & vbNewLine
        End If
#End Region

        ' With an extra UID, the leading "AND" of the first filter is cut off so the filter can
        ' follow "or ( " directly. Example: "AND m.STATUS in (10) " becomes " m.STATUS in (10) ".
        If filter.Length > 0 And filter.StartsWith("AND") And additionalMangelUID <> System.Guid.Empty Then
            query &= filter.Substring(3)
        Else
            query &= filter
        End If


        ' If no filter followed, the dangling "or ( " (5 characters) is removed; otherwise the
        ' parenthesis opened for the extra UID is closed here.
        If query.EndsWith("or ( ") Then query = query.Substring(0, query.Length - 5) Else If additionalMangelUID <> System.Guid.Empty Then query &= " ) "
        query &= "order by m.CRDAT desc" & vbNewLine

        Dim result As DataTable = ds.RunQuery(query, params.ToArray())

        ' StandortName is filled by one GetStandortForRaumID call per row. AcceptChanges then
        ' marks the rows unchanged again. An empty or Nothing result gets no StandortName column.
        If result?.Rows.Count > 0 Then
            result.Columns.Add("StandortName", GetType(String))
            For Each row In result.Rows
                row("StandortName") = FMWebLayer.GetStandortForRaumID(ds, row("RKV_ID").ToString())
            Next
            result.AcceptChanges()

        End If
        Return result
    End Function


    ''' <summary>
    ''' Returns all Mangel rows of one documentation with their assigned Auftrag columns, without
    ''' any status or visibility filter.
    ''' </summary>
    Public Shared Function SelectMaengelForDokumentation(ds As XMLStructure.TORTERIODataSource, dokuUID As Guid) As DataTable
        Dim query = "select * from T_FM_BAUDOKU_MANGEL m" & vbNewLine
        query &= "left join ATV_Auftrag_Zuw azu on convert(nvarchar(36),m.MANGEL_UID) = azu.[VALUE] and azu.[KEY] = 'MANGEL_UID'" & vbNewLine
        query &= "left join ATV_Auftrag as auf on azu.AuftragID = auf.ID" & vbNewLine

        query &= "where m.DOKU_UID = @dokuUID" & vbNewLine

        query &= " order by m.CRDAT desc" & vbNewLine

        Return ds.RunQuery(query, ds.GetNewParameter("@dokuUID", dokuUID))
    End Function

    ''' <summary>
    ''' select positions for given params
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="mangelUID">if no mangelUID is set, no result is possible</param>
    ''' <param name="is360"></param>
    ''' <param name="dwfName"></param>
    ''' <returns></returns>
    Public Shared Function SelectMaengelPos(ds As XMLStructure.TORTERIODataSource, mangelUID As HashSet(Of String), Optional is360 As Boolean? = Nothing, Optional dwfName As String = Nothing) As DataTable
        ' is360 and dwfName share one parenthesis joined by OR. Example: is360 = True and dwfName
        ' = "a.dwf" gives "AND (IS360 = @is360 OR (DWF_NAME = @dwfName and ...))". With neither
        ' set, no parenthesis is opened or closed.
        Dim params As New List(Of DbParameter)

        Dim query = $"select p.*, fp.Name Geschoss, fpp.Name Objekt, qrr.TUERSNR, qrr.NUTZUNG, coalesce(NULLIF(qrr.TUERSNR, ''), NULLIF(qrr.NUTZUNG, ''), NULLIF(qrr.RKV_ID, '')) RoomText from {TablePosition} p" & vbNewLine
        query &= "left join fmsProject fp on CONCAT(p.DWF_PATH, '\',  p.DWF_NAME) = fp.DWF and fp.ClassId = 4" & vbNewLine
        query &= "left join fmsProject fpp on fpp.Id = fp.ParentId and fpp.ClassId = 3" & vbNewLine
        query &= "left join qrr_raum qrr on p.ZU_RKV_ID = qrr.RKV_ID" & vbNewLine

        query &= "where 1 = 1" & vbNewLine

        If is360.HasValue Then
            query &= "AND (IS360 = @is360" & vbNewLine
            params.Add(ds.GetNewParameter("@is360", is360.Value))
        End If

        If dwfName IsNot Nothing Then
            If is360.HasValue Then
                query &= "OR" & vbNewLine
            Else
                query &= "AND (" & vbNewLine
            End If
            query &= "(DWF_NAME = @dwfName  and DOC_ID is NULL and DATEINAME is null and IS360 = 0)" & vbNewLine
            params.Add(ds.GetNewParameter("@dwfName", dwfName))
        End If

        If is360.HasValue OrElse dwfName IsNot Nothing Then query &= ")" & vbNewLine

        query &= "AND (MANGEL_UID in (select * from dbo.spSplitString(@muids,';')))" & vbNewLine

        ' The set is joined with ";" into one parameter and split again in SQL by spSplitString.
        params.Add(ds.GetNewParameter("@muids", If(mangelUID?.Count > 0, String.Join(";", mangelUID), DBNull.Value)))

        Dim result As DataTable = ds.RunQuery(query, params.ToArray())
        Return result
    End Function

    ''' <summary>
    ''' Wraps the single Guid as its string form in a one-element set for the set overload.
    ''' </summary>
    Public Shared Function SelectMaengelPos(ds As XMLStructure.TORTERIODataSource, mangelUID As Guid, Optional is360 As Boolean? = Nothing, Optional dwfName As String = Nothing) As DataTable
        Return SelectMaengelPos(ds, New HashSet(Of String) From {mangelUID.ToString()}, is360, dwfName)
    End Function

    ''' <summary>
    ''' Update RKV_ID by coordinates
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="mangelUID">update Mangel.RKV_ID</param>
    ''' <param name="poslUID">update Position.ZU_RKV_ID</param>
    ''' <param name="dwgName"></param>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <param name="z"></param>
    Public Shared Sub UpdateMangelRKVIDFromPosition(ds As XMLStructure.TORTERIODataSource, mangelUID As Guid, poslUID As Guid,
                                                    dwgName As String, x As Double, y As Double, z As Double)

        ' The room lookup is tried first, then GetRkvIdFromPoint with 61, 62 and 88 in that order;
        ' the first non-blank id wins. If all return blank, neither the Mangel nor the position is
        ' changed.
        Dim rkvId = TORTERIO.BLL.FMWebPlan.GetRoomIdFromPoint(ds, dwgName, x, y, z)

        If String.IsNullOrWhiteSpace(rkvId) Then
            rkvId = FMWebPlan.GetRkvIdFromPoint(ds, dwgName, 61, x, y, z)
        End If


        If String.IsNullOrWhiteSpace(rkvId) Then
            rkvId = FMWebPlan.GetRkvIdFromPoint(ds, dwgName, 62, x, y, z)
        End If

        If String.IsNullOrWhiteSpace(rkvId) Then
            rkvId = FMWebPlan.GetRkvIdFromPoint(ds, dwgName, 88, x, y, z)
        End If

        If Not String.IsNullOrWhiteSpace(rkvId) Then
            UpdateMangelRKVID(ds, mangelUID, rkvId)
            UpdateMangelPosRKVID(ds, poslUID, rkvId)
        End If
    End Sub

    Public Shared Sub UpdateMangelRKVID(ds As XMLStructure.TORTERIODataSource, mangelUID As Guid,
                                        rkvID As String)
        ' A blank id leaves the Mangel's existing RKV_ID untouched rather than clearing it.
        If String.IsNullOrWhiteSpace(rkvID) Then
            'no rkvId to update mangel
            Exit Sub
        End If
        Dim iuMgr As New InsertUpateManager(ds, "DBO.T_FM_BAUDOKU_Mangel")
        iuMgr.AddDataParameter("RKV_ID", rkvID)
        iuMgr.AddWhereParameter("MANGEL_UID", mangelUID)
        iuMgr.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Update Position.ZU_RKV_ID
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="poslUID"></param>
    ''' <param name="rkvID"></param>
    Public Shared Sub UpdateMangelPosRKVID(ds As XMLStructure.TORTERIODataSource, poslUID As Guid,
                                        rkvID As String)
        ' As for the Mangel, a blank id leaves the position's ZU_RKV_ID as it is.
        If String.IsNullOrWhiteSpace(rkvID) Then
            'no rkvId to update position
            Exit Sub
        End If
        Dim iuMgr As New InsertUpateManager(ds, "DBO.T_FM_BAUDOKU_POSITION")
        iuMgr.AddDataParameter("ZU_RKV_ID", rkvID)
        iuMgr.AddWhereParameter("POS_UID", poslUID)
        iuMgr.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Positions are left-joined, so a Mangel with several positions yields one row per position.
    ''' isnull(pos.IS360,0) = 0 keeps Mangel rows without any position and drops those whose only
    ''' positions are 360 ones.
    ''' </summary>
    Public Shared Function SelectMaengelForBCF(ds As XMLStructure.TORTERIODataSource, Optional mangelUIDs As List(Of String) = Nothing, Optional showDeleted As Boolean = False) As DataTable

        Dim params As New List(Of DbParameter)
        Dim query As String
        query = "select m.*, pos.*, auf.*, st.*, fir.*, fmsPlan.*, RKV.GetAttValue(ATTRIBUTES,'HOEHE_UEBER_0:') HOEHE_UEBER_0 from T_FM_BAUDOKU_MANGEL m" & vbNewLine
        query &= "left join T_FM_BAUDOKU_POSITION as pos on m.MANGEL_UID = pos.MANGEL_UID" & vbNewLine
        query &= "left join ATV_Auftrag_Zuw_Typed azu On m.MANGEL_UID = azu.[ASSIGN_VALUE_UID] And azu.[ASSIGN_TYPE] = 'MANGEL_UID'" & vbNewLine
        query &= "left join ATV_Auftrag as auf on azu.AuftragID = auf.ID" & vbNewLine
        query &= "left join ATV_Status as st on auf.StatusNum = st.StatusNum" & vbNewLine
        query &= "left join T_FIRMENVERWALTUNG as fir on m.firma = fir.autoid" & vbNewLine
        query &= "left join fmsProjectWebPlan fmsPlan on pos.DWF_PATH + '\' + pos.DWF_NAME = fmsPlan.DWF_NAME and fmsPlan.END_DATE is null" & vbNewLine
        query &= "left join RKV.T_ITEMS_AREA tg on pos.DWG_PATH + '\' + pos.DWG_NAME = tg.DWG_NAME and tg.END_DATE IS NULL AND tg.GEWERK_ID = 61 " & vbNewLine
        query &= "where isnull(pos.IS360,0) = 0" & vbNewLine


        If mangelUIDs?.Count > 0 Then
            query &= "and m.MANGEL_UID in (select * from dbo.spSplitString(@muids,';'))" & vbNewLine
            params.Add(ds.GetNewParameter("@muids", String.Join(";", mangelUIDs)))
        End If

        ' showDeleted switches between returning only status 30 and returning every status except
        ' 30.
        If showDeleted Then
            query &= "and m.STATUS = '" & 30 & "'" & vbNewLine
        Else
            query &= "and m.STATUS <> '" & 30 & "'" & vbNewLine
        End If

        query &= "order by m.CRDAT desc" & vbNewLine

        Return ds.RunQuery(query, params.ToArray())

    End Function

    ''' <summary>
    ''' REF_TYPE classifies a position by its columns. No DOC_ID and no DATEINAME gives
    ''' 'Zeichnungsreferenz'; otherwise IS360 = 1 gives '360° Fotoreferenz' and anything else
    ''' 'Fotoreferenz'. The inner join drops positions whose Mangel row is missing.
    ''' </summary>
    Public Shared Function SelectPosition(ds As XMLStructure.TORTERIODataSource, posUid As Guid, refType As MangelPosRefType, Optional loadDeleted As Boolean = False) As DataTable
        Dim query = $"select *" & vbNewLine
        query &= $",(case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) REF_TYPE" & vbNewLine
        query &= $"from DBO.{TablePosition} As pos" & vbNewLine
        query &= $"inner join DBO.T_FM_BAUDOKU_MANGEL As man on pos.MANGEL_UID = man.MANGEL_UID" & vbNewLine
        query &= $"where pos.POS_UID=@posUid" & vbNewLine
        If refType <> MangelPosRefType.None Then
            ' The refType filter repeats the REF_TYPE expression and compares it with the enum's
            ' description text, so that description must equal one of the three strings exactly.
            query &= $"and (case when (DOC_ID is NULL and DATEINAME is null) then 'Zeichnungsreferenz' else case when (IS360 = 1) then '360° Fotoreferenz' else 'Fotoreferenz' end end) = '{GetEnumDescription(refType)}'" & vbNewLine
        End If
        If Not loadDeleted Then
            query &= $"and man.Status <> 30" & vbNewLine
        End If

        Dim result As DataTable = ds.RunQuery(query, ds.GetNewParameter("@posUid", posUid))
        Return result
    End Function

    ''' <summary>
    ''' All coordinate columns are overwritten, so omitting z or is360 resets them to 0 and False.
    ''' </summary>
    Public Shared Sub UpdatePosition(ds As TORTERIO.XMLStructure.TORTERIODataSource, posUid As Guid, x As Double, y As Double, zrel As Double, coordSystem As String, Optional z As Double = 0.0, Optional is360 As Boolean = False)

        Dim mgr = New InsertUpateManager(ds, $"DBO.{TablePosition}")


        mgr.AddDataParameter("X", x)
        mgr.AddDataParameter("Y", y)
        mgr.AddDataParameter("Z", z)
        mgr.AddDataParameter("Z_REL", zrel)
        mgr.AddDataParameter("COORD_SYSTEM", coordSystem)
        mgr.AddDataParameter("IS360", is360)

        mgr.AddWhereParameter("POS_UID", posUid)

        mgr.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Empty strings and a docID of 0 or less are stored as NULL. The resulting NULLs in DOC_ID and
    ''' DATEINAME are what SelectPosition reads as a drawing reference.
    ''' </summary>
    Public Shared Sub InsertPosition(ds As XMLStructure.TORTERIODataSource, mangelUid As Guid, dwgPath As String, dwgName As String, dwfPath As String, dwfName As String, x As Double, y As Double, zrel As Double, coordSystem As String, docID As Integer, dateiName As String, dateiPath As String, rkvId As String, Optional z As Double = 0.0, Optional is360 As Boolean = False, Optional posUid As Guid = Nothing)


        Dim _dwgPath As Object = DBNull.Value
        Dim _dwgName As Object = DBNull.Value
        Dim _dwfPath As Object = DBNull.Value
        Dim _dwfName As Object = DBNull.Value
        Dim _docID As Object = DBNull.Value
        Dim _dateiName As Object = DBNull.Value
        Dim _dateiPath As Object = DBNull.Value
        Dim _rkvId As Object = DBNull.Value


        Dim _posUid = posUid

        If dwgPath <> String.Empty Then _dwgPath = dwgPath
        If dwgName <> String.Empty Then _dwgName = dwgName
        If dwfPath <> String.Empty Then _dwfPath = dwfPath
        If dwfName <> String.Empty Then _dwfName = dwfName
        If Not IsDBNull(docID) AndAlso docID > 0 Then _docID = docID
        If Not IsDBNull(dateiName) AndAlso dateiName <> String.Empty Then _dateiName = dateiName
        If Not IsDBNull(dateiPath) AndAlso dateiPath <> String.Empty Then _dateiPath = dateiPath
        If Not IsDBNull(rkvId) AndAlso rkvId <> String.Empty Then _rkvId = rkvId

        ' An omitted posUid arrives as Guid.Empty, so a new Guid is generated. A caller-supplied
        ' one is kept, which lets the caller know the key before the insert.
        If _posUid = Nothing OrElse _posUid = Guid.Empty Then
            _posUid = Guid.NewGuid()
        End If

        Dim mgr = New InsertUpateManager(ds, $"DBO.{TablePosition}")

        mgr.AddDataParameter("POS_UID", _posUid)
        mgr.AddDataParameter("MANGEL_UID", mangelUid)
        mgr.AddDataParameter("DWG_PATH", _dwgPath)
        mgr.AddDataParameter("DWG_NAME", _dwgName)
        mgr.AddDataParameter("DWF_PATH", _dwfPath)
        mgr.AddDataParameter("DWF_NAME", _dwfName)
        mgr.AddDataParameter("X", x)
        mgr.AddDataParameter("Y", y)
        mgr.AddDataParameter("Z", z)
        mgr.AddDataParameter("Z_REL", zrel)
        mgr.AddDataParameter("COORD_SYSTEM", coordSystem)
        mgr.AddDataParameter("ZU_RKV_ID", _rkvId)
        mgr.AddDataParameter("DOC_ID", _docID)
        mgr.AddDataParameter("DATEINAME", _dateiName)
        mgr.AddDataParameter("DATEIPATH", _dateiPath)
        mgr.AddDataParameter("IS360", is360)

        mgr.PerformInsert()
    End Sub

End Class
