' Imports Mangel records and their positions from JSON import objects into the Mangel and position
' tables, raises PM events through PMClient, and offers small point lookups and a delete.
' ImportMaengelFromDoku drives the flow. It builds new DataRows on a table shape obtained from
' SelectMaengel and may redirect conflicting entries to fresh copy UIDs. It saves each row through
' InsertUpdateMaengel, then writes the positions, and finally hands every saved row to
' ProcessMangelForAuftrag. The Mangel loop must run before the position loop, because it fills the
' replacement-UID map that the position loop reads.
Imports System.Data.Common
Imports System.Drawing
Imports System.IO
Imports System.Windows.Media.Media3D
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.XMLStructure
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Win32

Partial Public Class FMBauDoku
    ''' <summary>
    ''' Provider name passed by all three PmEvent methods; NewMangel, ChangedMangel and
    ''' DocAddedMangel below are the event names they send with it.
    ''' </summary>
    Public Const ProvidedName As String = "Baudokumentation"
    Public Const ProvidedNameFotos As String = "BaudokumentationFotos"
    Public Const ProvidedNameMarkup As String = "Markup"
    Public Const DebugProvidedName As String = "BaudokumentationDebug"
    Public Const NewMangel As String = "NewMangel"
    Public Const ChangedMangel As String = "ChangedMangel"
    Public Const DocAddedMangel As String = "DocAddedMangel"

    ''' <summary>
    ''' Table that InsertUpdateMaengel writes through InsertUpateManager.
    ''' </summary>
    Public Const TableMangel As String = "T_FM_BAUDOKU_MANGEL"
    Private Const TablePosition As String = "T_FM_BAUDOKU_POSITION"
    Public Const TmpFolderName As String = "RKVView_Mangel_Report_Temp"
    ''' <summary>
    ''' Fallback for the web config key Baudoku_DokuATVBereichMaengel, read both in
    ''' ImportMaengelFromDoku and in ProcessMangelForAuftrag.
    ''' </summary>
    Public Const WebConfigATVBereichMaengelDefault As Integer = 10000

    Private Const SymbolKameraName As String = "AL_FO_STANPUNKT"
    Private Const Symbol360KameraName As String = "AL_FO_STANPUNKT_360"
    Private Const TableFotoPosition As String = "T_FM_BAUDOKU_FOTO_POS"
    Private Const Table360Doku As String = "T_FM_BAUDOKU_360DOKUMENTATION"
    Private Const Table360DokuCams As String = "T_FM_BAUDOKU_360DOKUMENTATION_CAMS"
    Private Shared m_DataSource As TORTERIODataSource

    ''' <summary>
    ''' An atvStatus of zero or below is sent as Nothing, so the event carries no status value:
    ''' atvStatus 0 gives Nothing, atvStatus 3 gives 3.
    ''' </summary>
    Public Shared Sub PmEventMangelCreated(ds As TORTERIODataSource, mangeluid As String, uId As Integer, atvStatus As Integer)
        Dim status As Object = Nothing
        If atvStatus > 0 Then
            status = atvStatus
        End If
        PMClient.CreateEventAbortExsisting(ds, ProvidedName, NewMangel, mangeluid, status, uId)
    End Sub

    ''' <summary>
    ''' Same call as PmEventMangelCreated, but with the ChangedMangel event name and never a status
    ''' value.
    ''' </summary>
    Public Shared Sub PmEventMangelChanged(ds As TORTERIODataSource, mangeluid As String, uId As Integer)
        PMClient.CreateEventAbortExsisting(ds, ProvidedName, ChangedMangel, mangeluid, Nothing, uid)
    End Sub

    ''' <summary>
    ''' Unlike the other two, this uses CreateEvent rather than CreateEventAbortExsisting and passes
    ''' docId in the slot the others use for the status.
    ''' </summary>
    Public Shared Sub PmEventMangelDocAdded(ds As TORTERIODataSource, mangeluid As String, uId As Integer, docId As Integer)
        PMClient.CreateEvent(ds, ProvidedName, DocAddedMangel, mangeluid, docId, uid)
    End Sub

#Region "Delete"
    ''' <summary>
    ''' Removes every T_FM_BAUDOKU_FOTOPOSITION row bound to the given position UID; the affected
    ''' row count is not returned.
    ''' </summary>
    Public Shared Sub DeletePosCam(ds As TORTERIODataSource, posUID As Guid)
        Dim sql As String = "delete from T_FM_BAUDOKU_FOTOPOSITION where pos_uid = @posuid"
        ds.ExcecuteNonQuery(sql, ds.GetNewParameter("posuid", posUID))
    End Sub
#End Region

#Region "Import"
    ''' <summary>
    ''' Returns a map from original Mangel UID to the copy UID created for each conflicting entry.
    ''' The map is empty when there are no conflicts or when either input is Nothing. viewInfos is
    ''' keyed by ZuRkvID, and the empty-string key serves as the default entry.
    ''' </summary>
    Public Shared Function ImportMaengelFromDoku(ds As TORTERIODataSource, tMaengel As JsonMaengel, tMaengelPos As JsonMaengelPosition, uid As Integer, Optional viewInfos As Dictionary(Of String, ViewInfo) = Nothing, Optional useDefaultViewInfo As Boolean = False, Optional checkForConflictsAndDuplicate As Boolean = False) As Dictionary(Of Guid, Guid)
        Dim replacementMangelUids As New Dictionary(Of Guid, Guid)
        If tMaengel IsNot Nothing AndAlso tMaengelPos IsNot Nothing Then
            Dim newMangelRows As New List(Of DataRow)
            'Mängel
            If tMaengel.Maengel?.Count > 0 Then
                ' A freshly generated Guid almost certainly matches no stored Mangel, so the
                ' result acts as an empty table whose columns give NewRow its layout.
                Dim t As DataTable = SelectMaengel(ds, Guid.NewGuid.ToString, False)
                If t IsNot Nothing Then
                    ' InsertUpdateMaengel only sends FallbackATVStatus when this column exists, so
                    ' it is added before any row is created.
                    If Not t.Columns.Contains("ATVStatus") Then
                        t.Columns.Add("ATVStatus")
                    End If

                    For Each t_maengel In tMaengel.Maengel.Values
                        ' Only entries marked Added are written here; entries in any other state
                        ' are skipped.
                        If t_maengel?.State = MangelState.Added Then
                            Dim newRow As DataRow = t.NewRow

                            newRow.Item("MANGEL_UID") = t_maengel.UID
                            ' If(value, DBNull.Value) turns a Nothing from the JSON object into a
                            ' database null for the nullable fields.
                            newRow.Item("ART_UID") = If(t_maengel.Art, DBNull.Value)
                            newRow.Item("STATUS") = t_maengel.Status
                            newRow.Item("MASSNAHME_TEXT") = If(t_maengel.Massnahme, DBNull.Value)
                            If t_maengel.Veranlassung.HasValue Then
                                newRow.Item("MASSNAHME_VERANLDT") = t_maengel.Veranlassung
                            Else
                                newRow.Item("MASSNAHME_VERANLDT") = DBNull.Value
                            End If
                            If t_maengel.Erledigung.HasValue Then
                                newRow.Item("MASSNAHME_ERLEDIGTDT") = t_maengel.Erledigung
                            Else
                                newRow.Item("MASSNAHME_ERLEDIGTDT") = DBNull.Value
                            End If
                            newRow.Item("MASSNAHME_ZUS") = t_maengel.MassnahmeZusatz
                            newRow.Item("DRINGLICHKEIT") = If(t_maengel.Dringlichkeit, DBNull.Value)
                            newRow.Item("OERTLICHKEIT") = t_maengel.Oertlichkeit
                            newRow.Item("GEWERK") = If(t_maengel.Gewerk, DBNull.Value)
                            newRow.Item("GROBKOSTENSCHAETZUNG") = t_maengel.Kosten
                            newRow.Item("GEFAEHRDUNG") = If(t_maengel.Gefaehrdung, DBNull.Value)
                            newRow.Item("FIRMA") = t_maengel.Firma
                            newRow.Item("FirmaAnsprechId") = t_maengel.FirmaAnsprechId
                            newRow.Item("FirmaPostId") = t_maengel.FirmaPostId
                            newRow.Item("KOMMENTAR") = t_maengel.Kommentar
                            newRow.Item("MANGEL_TEXT") = t_maengel.Mangel
                            newRow.Item("MANGEL_ZUS") = t_maengel.MangelZusatz
                            newRow.Item("SCHADEN") = t_maengel.Schaden
                            newRow.Item("FIRMA_TEXT") = t_maengel.FirmaText
                            newRow.Item("RKV_ID") = t_maengel.RKVID
                            newRow.Item("ProjektNr") = t_maengel.ProjektNR
                            newRow.Item("ProjektID") = If(t_maengel.ProjektId, DBNull.Value)
                            newRow.Item("VERANTWORTLICHER") = t_maengel.Verantwortlicher
                            ' This JSON CHDAT only feeds the conflict comparison below;
                            ' InsertUpdateMaengel stores Now as CHDAT whatever the row holds.
                            newRow.Item("CHDAT") = t_maengel.CHDAT
                            newRow.Item("CRDAT") = Now
                            newRow.Item("CHUID") = uid
                            newRow.Item("CRUID") = uid
                            newRow.Item("DOKU_UID") = If(t_maengel.DOKU_UID, DBNull.Value)
                            newRow.item("ATVStatus") = t_maengel.ATVStatus
                            newRow.Item("HID") = t_maengel.HID
                            newRow.Item("VisibilityLevel") = t_maengel.VisibilityLevel
                            newRow.Item("ATVNummerIntern") = t_maengel.ATVNummerIntern
                            newRow.Item("Endedatum") = If(t_maengel.ErledigungBis, DBNull.Value)

                            ' A conflict is a stored Mangel with the same UID whose CHDAT differs
                            ' from the imported CHDAT. In that case the row is saved as a new copy
                            ' under a new Guid, COPYFROM_MANGEL_UID keeps the original UID, and a
                            ' dated note is appended to KOMMENTAR.
                            If checkForConflictsAndDuplicate Then
                                Dim existingMangel As DataTable = SelectMaengel(ds, t_maengel.UID.ToString, False)
                                If existingMangel?.Rows?.Count > 0 AndAlso existingMangel?.Rows(0)("CHDAT") <> t_maengel.CHDAT Then
                                    Dim copyMangelGuid As Guid = Guid.NewGuid
                                    ' Dictionary.Add throws if two imported entries with the same
                                    ' UID both conflict.
                                    replacementMangelUids.Add(newRow.Item("MANGEL_UID"), copyMangelGuid)
                                    newRow.Item("COPYFROM_MANGEL_UID") = newRow.Item("MANGEL_UID")
                                    newRow.Item("MANGEL_UID") = copyMangelGuid
                                    newRow.Item("KOMMENTAR") = newRow.Item("KOMMENTAR") & vbNewLine & " Kopie eines Mangels wegen Konflikt vom " & Now.ToString("dd.MM.yyyy")
                                End If
                            End If

                            ' With forceInsert True, the row is inserted under its own UID unless
                            ' that UID already exists, in which case it is updated; the returned
                            ' rows are kept for Auftrag processing at the end.
                            newMangelRows.Add(InsertUpdateMaengel(ds, newRow, uid, True))
                        End If
                    Next
                End If
            End If

            'Mängelpositionen
            If tMaengelPos?.Positions?.Count > 0 Then
                For Each t_mangelPos In tMaengelPos.Positions.Values
                    Dim isReplacementUid As Boolean = False

                    ' Positions of a copied Mangel are re-pointed to the copy. Each gets a new
                    ' UID, X shifted by 0.2, and state Added, so it is inserted beside the
                    ' original marker instead of updating it.
                    If replacementMangelUids.ContainsKey(t_mangelPos.MangelUID) Then
                        t_mangelPos.MangelUID = replacementMangelUids(t_mangelPos.MangelUID)
                        t_mangelPos.UID = Guid.NewGuid
                        t_mangelPos.X += 0.2
                        t_mangelPos.State = MangelState.Added
                        isReplacementUid = True
                    End If

                    If t_mangelPos IsNot Nothing AndAlso t_mangelPos.State = MangelState.Added Then
                        ' Plan-point conversion runs only for non-replacement, non-360 positions
                        ' that have a ViewInfo under their ZuRkvID, or a default one under the
                        ' empty key when useDefaultViewInfo is set.
                        If Not isReplacementUid AndAlso Not t_mangelPos.Is360 AndAlso (If(viewInfos?.ContainsKey(t_mangelPos.ZuRkvID), False) OrElse (useDefaultViewInfo AndAlso If(viewInfos?.ContainsKey(""), False))) Then
                            Dim vi As ViewInfo
                            ' When useDefaultViewInfo is True, the empty-key entry is used even if
                            ' an entry for ZuRkvID exists.
                            If useDefaultViewInfo Then
                                vi = viewInfos(String.Empty)
                            Else
                                vi = viewInfos(t_mangelPos.ZuRkvID)
                            End If
                            If vi IsNot Nothing Then
                                Dim pt As TORTERIOPoint = vi.GetReversePlanPoint(New TORTERIOPoint(t_mangelPos.X, t_mangelPos.Y))
                                t_mangelPos.X = pt.X
                                t_mangelPos.Y = pt.Y
                            End If
                        End If
                        ' A position that already exists has only its coordinates and 360 flag
                        ' updated; otherwise it is inserted with all its drawing and file data.
                        Dim t As DataTable = SelectPosition(ds, t_mangelPos.UID, MangelPosRefType.Alle, True)
                        If t IsNot Nothing AndAlso t.Rows.Count > 0 Then
                            UpdatePosition(ds, t_mangelPos.UID, t_mangelPos.X, t_mangelPos.Y, t_mangelPos.Z_Rel, t_mangelPos.CoordSystem, t_mangelPos.Z, t_mangelPos.Is360)
                        Else
                            InsertPosition(ds, t_mangelPos.MangelUID, t_mangelPos.DwgPath, t_mangelPos.DwgName, t_mangelPos.DwfPath, t_mangelPos.DwfName, t_mangelPos.X, t_mangelPos.Y, t_mangelPos.Z_Rel, t_mangelPos.CoordSystem, t_mangelPos.DocID, t_mangelPos.DateiName, t_mangelPos.DateiPath, t_mangelPos.ZuRkvID, t_mangelPos.Z, t_mangelPos.Is360, t_mangelPos.UID)

                            ' 360 Doku auslesen = Problem weil Mangel immer an einen Stempunkt gekoppelt ist
                            If t_mangelPos.Is360 AndAlso FMWebLayer.GetWebConfigBoolean(ds, "Baudoku_CreateMangelPosition", False) Then
                                Dim stempunkt360 As TORTERIOPoint = Nothing
                                'Positionmit DocID 
                                If t_mangelPos.DocID > -1 Then
                                    stempunkt360 = Get360FotoPositionWithDocID(ds, t_mangelPos.DocID)
                                    'Wenn kein Doc dann über Json Dateiname herausbekommen und passende RKV suchen 
                                ElseIf Not String.IsNullOrWhiteSpace(t_mangelPos.DateiName) Then
                                    ' The part before the first dot is taken as the RKV id, and
                                    ' underscores become hyphens: a DateiName of "AB_12.jpg" gives
                                    ' "AB_12" and then "AB-12".
                                    Dim rkvId As String = t_mangelPos.DateiName.Split("."c)(0)
                                    If rkvId.Contains("_") Then
                                        rkvId = rkvId.Replace("_", "-")
                                    End If
                                    stempunkt360 = Get360FotoPositionWithRKVID(ds, rkvId)
                                End If

                                If stempunkt360 IsNot Nothing Then
                                    ' Adds a second, non-360 position at the standpoint
                                    ' coordinates, with empty file name and path and Nothing as
                                    ' UID.
                                    InsertPosition(ds, t_mangelPos.MangelUID, t_mangelPos.DwgPath, t_mangelPos.DwgName, t_mangelPos.DwfPath, t_mangelPos.DwfName, stempunkt360.X, stempunkt360.Y, t_mangelPos.Z_Rel, t_mangelPos.CoordSystem, t_mangelPos.DocID, String.Empty, String.Empty, t_mangelPos.ZuRkvID, t_mangelPos.Z, False, Nothing)
                                    ' For 360 positions this is the only RKV update of the Mangel,
                                    ' since the call below is skipped for them.
                                    UpdateMangelRKVIDFromPosition(ds, t_mangelPos.MangelUID, t_mangelPos.UID, Path.Combine(t_mangelPos.DwgPath, t_mangelPos.DwgName), stempunkt360.X, stempunkt360.Y, stempunkt360.Z)
                                End If
                            End If
                        End If
                        ' Non-360 positions update the Mangel's RKV assignment from their own
                        ' final coordinates, after any ViewInfo conversion.
                        If Not t_mangelPos.Is360 Then
                            UpdateMangelRKVIDFromPosition(ds, t_mangelPos.MangelUID, t_mangelPos.UID, Path.Combine(t_mangelPos.DwgPath, t_mangelPos.DwgName), t_mangelPos.X, t_mangelPos.Y, t_mangelPos.Z)
                        End If
                    End If
                Next
            End If

            ' Auftrag processing runs only after all positions are stored. The config value is
            ' read once and passed as bereich, so ProcessMangelForAuftrag does not read it again
            ' for each row.
            If newMangelRows.Count > 0 Then
                Dim atvBereichMaengel = FMWebLayer.GetWebConfigInteger(ds, "Baudoku_DokuATVBereichMaengel", WebConfigATVBereichMaengelDefault)
                For Each newMangelRow In newMangelRows
                    ProcessMangelForAuftrag(ds, newMangelRow, uid, atvBereichMaengel)
                Next
            End If
        End If
        Return replacementMangelUids
    End Function

    ''' <summary>
    ''' Joins the document's RKVID to T_ITEMS_POINT and returns X and Y of the first matching row,
    ''' or Nothing if there is none; Z is left at its default.
    ''' </summary>
    Public Shared Function Get360FotoPositionWithDocID(ds As TORTERIODataSource, docId As String) As TORTERIOPoint
        Dim sql As String = "SELECT point.x as X, point.y as Y from ixDoc as doc " & vbCrLf &
            "inner join T_ITEMS_POINT as point " & vbCrLf &
            "On doc.RKVID = point.RKV_ID " & vbCrLf &
            "where doc.ID = @docId"
        Dim t As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@docId", docId))

        If t?.Rows?.Count > 0 Then
            Dim pt As New TORTERIOPoint()
            pt.X = CDbl(t.Rows(0)("X"))
            pt.Y = CDbl(t.Rows(0)("Y"))
            Return pt
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same lookup as Get360FotoPositionWithDocID, but keyed directly on the RKV id.
    ''' </summary>
    Public Shared Function Get360FotoPositionWithRKVID(ds As TORTERIODataSource, rkvId As String) As TORTERIOPoint
        Dim sql As String = "SELECT x as X, y as Y from T_ITEMS_POINT" & vbCrLf &
            "where T_ITEMS_POINT.rkv_id = @rkvId"

        Dim t As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@rkvId", rkvId))

        If t?.Rows?.Count > 0 Then
            Dim pt As New TORTERIOPoint()
            pt.X = CDbl(t.Rows(0)("X"))
            pt.Y = CDbl(t.Rows(0)("Y"))
            Return pt
        End If
        Return Nothing
    End Function


#End Region

#Region "InsertUpdate"
    ''' <summary>
    ''' Saves one Mangel row to TableMangel. It inserts when MANGEL_UID is null or empty, or when
    ''' forced and not yet stored; otherwise it updates by MANGEL_UID. Every column read here must
    ''' exist in the row's table, because DataRow.Item throws for unknown names; only ATVStatus is
    ''' checked first. Returns the same row, with MANGEL_UID filled after an insert.
    ''' </summary>
    Public Shared Function InsertUpdateMaengel(ds As TORTERIODataSource, row As DataRow, uid As Integer, Optional forceInsertMangel As Boolean = False) As DataRow
        ' A null MANGEL_UID becomes Guid.Empty, which marks the row as new below.
        Dim mangelUid As Guid = If(IsDBNull(row.Item("MANGEL_UID")), Guid.Empty, row.Item("MANGEL_UID"))

        Dim iu As New InsertUpateManager(ds, TableMangel)

        Dim erledigtDt_backup As Object = row.Item("MASSNAHME_ERLEDIGTDT")

        iu.AddDataParameter("ART_UID", row.Item("ART_UID"))
        iu.AddDataParameter("STATUS", row.Item("STATUS"))
        iu.AddDataParameter("MASSNAHME_TEXT", row.Item("MASSNAHME_TEXT"))
        iu.AddDataParameter("MASSNAHME_VERANLDT", row.Item("MASSNAHME_VERANLDT"))
        iu.AddDataParameter("MASSNAHME_ZUS", row.Item("MASSNAHME_ZUS"))
        iu.AddDataParameter("DRINGLICHKEIT", row.Item("DRINGLICHKEIT"))
        iu.AddDataParameter("OERTLICHKEIT", row.Item("OERTLICHKEIT"))
        iu.AddDataParameter("GEWERK", row.Item("GEWERK"))
        iu.AddDataParameter("GROBKOSTENSCHAETZUNG", row.Item("GROBKOSTENSCHAETZUNG"))
        iu.AddDataParameter("GEFAEHRDUNG", row.Item("GEFAEHRDUNG"))
        iu.AddDataParameter("FIRMA", row.Item("FIRMA"))
        iu.AddDataParameter("FirmaAnsprechId", row.Item("FirmaAnsprechId"))
        iu.AddDataParameter("FirmaPostId", row.Item("FirmaPostId"))
        iu.AddDataParameter("KOMMENTAR", row.Item("KOMMENTAR"))
        iu.AddDataParameter("MANGEL_TEXT", row.Item("MANGEL_TEXT"))
        iu.AddDataParameter("MANGEL_ZUS", row.Item("MANGEL_ZUS"))
        iu.AddDataParameter("SCHADEN", row.Item("SCHADEN"))
        iu.AddDataParameter("FIRMA_TEXT", row.Item("FIRMA_TEXT"))
        ' An empty RKV_ID, or a DBNull, whose ToString is also empty, is stored as a database
        ' null; HID below is handled the same way.
        iu.AddDataParameter("RKV_ID", If(row.Item("RKV_ID").ToString = String.Empty, DBNull.Value, row.Item("RKV_ID")))
        ' CHDAT is always the time of saving, not the value held in the row.
        iu.AddDataParameter("CHDAT", Now)
        iu.AddDataParameter("CHUID", uid)
        iu.AddDataParameter("ProjektNr", row.Item("ProjektNr"))
        iu.AddDataParameter("ProjektID", row.Item("ProjektID"))
        iu.AddDataParameter("DOKU_UID", row.Item("DOKU_UID"))
        iu.AddDataParameter("VERANTWORTLICHER", row.Item("VERANTWORTLICHER"))
        iu.AddDataParameter("HID", If(row.Item("HID").ToString = String.Empty, DBNull.Value, row.Item("HID")))
        ' A null VisibilityLevel is stored as 100.
        iu.AddDataParameter("VisibilityLevel", If(row.Item("VisibilityLevel") Is DBNull.Value, 100, row.Item("VisibilityLevel")))
        iu.AddDataParameter("COPYFROM_MANGEL_UID", row.Item("COPYFROM_MANGEL_UID"))

        iu.AddDataParameter("MASSNAHME_ERLEDIGTDT", erledigtDt_backup)

        'Check if has atv status
        If row.Table.Columns.Contains("ATVStatus") Then
            ' The row's ATVStatus is stored under the column FallbackATVStatus.
            iu.AddDataParameter("FallbackATVStatus", row.Item("ATVStatus"))
        End If

        ' A forced insert falls back to an update if the UID is already stored, so re-importing an
        ' existing UID does not insert a second row with it.
        If forceInsertMangel AndAlso mangelUid <> Guid.Empty Then
            Dim table As DataTable = SelectMaengel(ds, mangelUid.ToString, True)
            If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
                forceInsertMangel = False
            End If
        End If
        If mangelUid = Guid.Empty OrElse forceInsertMangel = True Then
            ' A new Guid is generated only when none was given; a forced insert keeps the caller's
            ' UID.
            If mangelUid = Guid.Empty Then
                mangelUid = Guid.NewGuid
            End If
            iu.AddDataParameter("MANGEL_UID", mangelUid)
            iu.AddDataParameter("CRDAT", Now)
            iu.AddDataParameter("CRUID", uid)

            iu.PerformInsert()

            ' The generated UID is written back so that callers such as ProcessMangelForAuftrag
            ' see the stored key.
            row.Item("MANGEL_UID") = mangelUid
        Else
            ' Updates send neither CRDAT nor CRUID, so the creation data stays unchanged.
            iu.AddWhereParameter("MANGEL_UID", row.Item("MANGEL_UID"))
            iu.PerformUpdate()
        End If
        Return row
    End Function

    ''' <summary>
    ''' A negative bereich, the default -1, means the value is read from web config; a config value
    ''' below zero disables Auftrag creation. Errors from CreateOrUpdateMangelAuftrag are logged and
    ''' not rethrown, so one failing Mangel does not stop the import loop that calls this for each
    ''' row.
    ''' </summary>
    Public Shared Sub ProcessMangelForAuftrag(ds As TORTERIODataSource, mangelRow As DataRow, userid As Integer, Optional bereich As Integer = -1)
        If bereich < 0 Then
            bereich = FMWebLayer.GetWebConfigInteger(ds, "Baudoku_DokuATVBereichMaengel", WebConfigATVBereichMaengelDefault)
        End If
        If bereich > -1 Then
            Try
                CreateOrUpdateMangelAuftrag(ds, bereich, mangelRow("MANGEL_UID").ToString, userid, mangelRow)
            Catch ex As Exception
                LogHandler.LogError(GetType(FMBauDoku), "Fehler beim Erstellen eines Auftrags zum Mangel", ex)
            End Try
        End If
    End Sub
#End Region
End Class
