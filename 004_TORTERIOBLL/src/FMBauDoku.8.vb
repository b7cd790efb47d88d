' Static data-access helpers that run SQL through a TORTERIODataSource and return DataTables,
' scalars or domain objects. They cover project access checks and lists, per-document angle
' corrections and photo offsets, and 360° documentation records with their camera list. Lookups
' build parameterised SQL by appending optional "and" filters to a fixed where clause. Writes go
' either through InsertUpateManager, which collects column values and where keys before
' PerformInsert or PerformUpdate, or through raw statements. The 360 records span two tables tied
' by UID/DOKUUID, so the main row must be saved before its cameras are written.
Imports System.Data.Common
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.XMLStructure


Partial Public Class FMBauDoku


    ''' <summary>
    ''' Returns True when the person is linked to the project, either as SAP responsible (exact
    ''' match) or inside the Projektleiter text. Any exception is shown in a message box and the
    ''' result stays False, so callers cannot tell an error from no access.
    ''' </summary>
    Public Shared Function IsProjektAdmin(ds As TORTERIODataSource, projektnr As String, pnr As String) As Boolean
        Dim isadmin As Boolean = False
        Try

            ' A trailing semicolon is ensured so the LIKE search looks for the entry with its
            ' terminator, e.g. " 4711 " becomes "4711;".
            If Not pnr.Trim.EndsWith(";") Then
                pnr = pnr.Trim + ";"
            End If


            Dim params As New List(Of DbParameter)
            params.Add(ds.GetNewParameter("@prnr", projektnr))

            ' The equality test against Veranw_PNR needs the bare value, so every semicolon is
            ' removed again: "4711;" gives "4711".
            params.Add(ds.GetNewParameter("@Verapnr", pnr.Replace(";", "")))
            params.Add(ds.GetNewParameter("@pnr", pnr))

            Dim sql As String = "select distinct pd.Projektnr, a.veranw_pnr, pd.Projektleiter  from [dbo].[T_BAUP_PROJEKTDATEN] pd" & vbNewLine
            ' The left join keeps project rows without an SAP match, so the Projektleiter
            ' condition still applies to them. projektdefinition is compared to Projektnr after
            ' dropping its first three characters: SUBSTRING is 1-based, so a 10-character value
            ' yields its characters 4 to 10.
            sql = sql & "left join t_baup_sap_projekte a on substring(projektdefinition,4,len(projektdefinition))  = projektnr and Projektdefinition = left(PSP_Element_Identifikation,10)" & vbNewLine
            sql = sql & "where pd.Projektnr = @prnr and  (a.Veranw_PNR = @Verapnr or  pd.Projektleiter like '%' + @pnr + '%')"

            ' Only the presence of a row matters. The selected columns are never read.
            Dim dt As DataTable = ds.RunQuery(sql, params.ToArray)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                isadmin = True
            End If
        Catch ex As Exception
            MsgBox("Fehler beim Auslesen. " & ex.Message, MsgBoxStyle.Critical)
        End Try
        Return isadmin
    End Function


    ''' <summary>
    ''' Lists the projects a person is tied to through SAP responsibility, Projektleiter or
    ''' Beteiligte, optionally limited to one rkv_id. Returns Nothing after a message box if the
    ''' query throws.
    ''' </summary>
    Public Shared Function GetProjektsForUser(ds As TORTERIODataSource, pnr As String,
                                             Optional liegId As String = Nothing) As DataTable
        Dim dt_objects As DataTable = Nothing
        Try

            ' Same normalisation as in IsProjektAdmin: the LIKE parameter keeps the trailing
            ' semicolon and the equality parameter has none.
            If Not pnr.Trim.EndsWith(";") Then
                pnr = pnr.Trim + ";"
            End If

            Dim params As New List(Of DbParameter)
            params.Add(ds.GetNewParameter("@pnr", pnr))

            params.Add(ds.GetNewParameter("@Verapnr", pnr.Replace(";", "")))

            ' ProjektDisplay combines name and number as "Name (Nr)" for list display. Because
            ' a.veranw_pnr is selected, DISTINCT can still return one project more than once when
            ' several joined SAP rows carry different values.
            Dim sql As String = "select distinct pd.Projektnr, pd.Projektname, a.veranw_pnr, pd.Projektleiter, pd.Beteiligte, " _
                & "(pd.Projektname + ' (' + pd.Projektnr + ')') as ProjektDisplay  from [dbo].[T_BAUP_PROJEKTDATEN] pd" & vbNewLine
            sql = sql & "left join t_baup_sap_projekte a on substring(projektdefinition,4,len(projektdefinition))  = projektnr and Projektdefinition = left(PSP_Element_Identifikation,10)" & vbNewLine
            sql = sql & "where (a.Veranw_PNR = @Verapnr or pd.Projektleiter like '%' + @pnr + '%' or Beteiligte like '%' + @pnr +'%')" & vbNewLine
            ' In VB, Nothing = String.Empty is True, so leaving liegId at its default of Nothing
            ' or passing "" both skip the rkv_id filter.
            If liegId <> String.Empty Then
                params.Add(ds.GetNewParameter("@rkvid", liegId))
                sql = sql & "and pd.rkv_id = @rkvid" & vbNewLine
            End If
            dt_objects = ds.RunQuery(sql, params.ToArray)
        Catch ex As Exception
            MsgBox("Fehler beim Auslesen. " & ex.Message, MsgBoxStyle.Critical)
        End Try
        Return dt_objects
    End Function

    ''' <summary>
    ''' Returns number/name pairs for all projects with a non-empty Projektnr, or only the one
    ''' given. Errors are shown in a message box and give Nothing.
    ''' </summary>
    Public Shared Function GetProjekNrsConverter(ds As TORTERIODataSource, Optional projektNr As String = Nothing) As DataTable
        Dim dt_objects As DataTable = Nothing
        Try
            Dim params As New List(Of DbParameter)

            Dim sql As String = "select distinct Projektnr, Projektname" & vbNewLine
            sql = sql & "from [dbo].[T_BAUP_PROJEKTDATEN]" & vbNewLine
            ' ISNULL folds NULL into '' so a single comparison excludes both NULL and empty
            ' numbers.
            sql = sql & "where ISNULL(Projektnr,'') <> ''" & vbNewLine
            ' Nothing and "" both skip the filter, so the call returns every project.
            If projektNr <> String.Empty Then
                sql = sql & "and  ISNULL(Projektnr,'') = @prnr" & vbNewLine


                params.Add(ds.GetNewParameter("@prnr", projektNr))
            End If

            dt_objects = ds.RunQuery(sql, params.ToArray)
        Catch ex As Exception
            MsgBox("Fehler beim Auslesen. " & ex.Message, MsgBoxStyle.Critical)
        End Try
        Return dt_objects
    End Function


#Region "Winkelkorrektur"

    ''' <summary>
    ''' The three public overloads pick one key (UID, DOCID or path plus name) and forward to the
    ''' private method with the other keys left unset.
    ''' </summary>
    Public Shared Function SelectWinkelKorrektur(ds As TORTERIODataSource, uid As Guid) As DataTable
        Return SelectWinkelKorrektur(ds, Nothing, Nothing, Nothing, uid)
    End Function

    Public Shared Function SelectWinkelKorrektur(ds As TORTERIODataSource, docID As Integer) As DataTable
        Return SelectWinkelKorrektur(ds, Nothing, Nothing, docID, Nothing)
    End Function

    Public Shared Function SelectWinkelKorrektur(ds As TORTERIODataSource, dateiPath As String, dateiName As String) As DataTable
        Return SelectWinkelKorrektur(ds, dateiPath, dateiName, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Each supplied key adds an AND condition after "where 1=1", so the method works with any
    ''' combination. With no key at all it returns the whole table.
    ''' </summary>
    Private Shared Function SelectWinkelKorrektur(ds As TORTERIODataSource, Optional dateiPath As String = Nothing, Optional dateiName As String = Nothing,
                                                  Optional docID As Nullable(Of Integer) = Nothing, Optional uid As Nullable(Of Guid) = Nothing) As DataTable

        Dim params As New List(Of DbParameter)

        Dim sql As String = "select *" & vbNewLine
        sql = sql & "from DBO.T_FM_BAUDOKU_WINKELKORREKTUR" & vbNewLine
        sql = sql & "where 1=1" & vbNewLine
        ' Empty strings are treated like Nothing and do not filter.
        If dateiPath <> String.Empty Then
            sql = sql & "and DATEIPATH=@docpath" & vbNewLine
            params.Add(ds.GetNewParameter("@docpath", dateiPath))
        End If

        If dateiName <> String.Empty Then
            sql = sql & "and DATEINAME=@docname" & vbNewLine
            params.Add(ds.GetNewParameter("@docname", dateiName))
        End If

        If docID.HasValue Then
            sql = sql & "and DOCID=@DOCID" & vbNewLine
            params.Add(ds.GetNewParameter("@DOCID", docID))
        End If

        If uid.HasValue Then
            sql = sql & "and UID=@UID" & vbNewLine
            params.Add(ds.GetNewParameter("@UID", uid))
        End If

        Return ds.RunQuery(sql, params.ToArray)

    End Function


    ''' <summary>
    ''' These overloads reduce the matching rows to a single angle in GRAD.
    ''' </summary>
    Public Shared Function GetWinkelKorrektur(ds As TORTERIODataSource, uid As Guid) As Double
        Return GetWinkelKorrektur(SelectWinkelKorrektur(ds, uid))
    End Function

    Public Shared Function GetWinkelKorrektur(ds As TORTERIODataSource, docID As Integer) As Double
        Return GetWinkelKorrektur(SelectWinkelKorrektur(ds, docID))
    End Function

    Public Shared Function GetWinkelKorrektur(ds As TORTERIODataSource, dateiPath As String, dateiName As String) As Double
        Return GetWinkelKorrektur(SelectWinkelKorrektur(ds, dateiPath, dateiName))
    End Function

    ''' <summary>
    ''' Only the first row is read. A Nothing table or an empty result gives 0, so "no correction
    ''' stored" and "correction of 0" look the same to callers.
    ''' </summary>
    Private Shared Function GetWinkelKorrektur(dt As DataTable) As Double
        Dim result As Double = 0
        ' dt?.Rows.Count yields Nothing for a Nothing table. The comparison then becomes Nothing,
        ' which If treats as False.
        If dt?.Rows.Count > 0 Then
            result = CDbl(dt.Rows.Item(0)("GRAD"))
        End If
        Return result

    End Function


    ''' <summary>
    ''' Duplicates every correction row stored for the path and file name, giving each copy a fresh
    ''' NEWID() and the new docid. If no row matches, nothing is inserted. If several match, each is
    ''' copied.
    ''' </summary>
    Public Shared Sub CopyWinkelKorrektur(ds As TORTERIODataSource, path As String, fileName As String, docid As Integer)

        Dim sql As String = "insert into T_FM_BAUDOKU_WINKELKORREKTUR ([UID], RKVID, DATEINAME, DATEIPATH, DOCID, GRAD)" & vbNewLine
        sql = sql & "select NEWID(), RKVID, DATEINAME, DATEIPATH, @docid, GRAD from T_FM_BAUDOKU_WINKELKORREKTUR where DATEINAME = @name and DATEIPATH = @path" & vbNewLine
        ds.ExcecuteNonQuery(sql, {ds.GetNewParameter("@path", path), ds.GetNewParameter("@name", fileName), ds.GetNewParameter("@docid", docid)})

    End Sub

    ''' <summary>
    ''' Adds a new correction row with a generated UID. Keys that are zero, negative or empty are
    ''' written as NULL, so a row can be tied to a document, a file or an rkvId alone.
    ''' </summary>
    Public Shared Sub InsertWinkelKorrektur(ds As TORTERIODataSource, docID As Integer, dateiName As String,
                                            dateiPath As String, rkvId As String, winkel As Double)

        Dim xDocID As Object = DBNull.Value
        Dim xDateiName As Object = DBNull.Value
        Dim xDateiPath As Object = DBNull.Value
        Dim xObjectID As Object = DBNull.Value

        ' docID <= 0 is stored as NULL rather than as a number.
        If Not IsDBNull(docID) AndAlso docID > 0 Then
            xDocID = docID
        End If
        ' Nothing or "" compare equal to String.Empty, so both give DBNull.
        If Not IsDBNull(dateiName) AndAlso dateiName <> String.Empty Then
            xDateiName = dateiName
        End If
        If Not IsDBNull(dateiPath) AndAlso dateiPath <> String.Empty Then
            xDateiPath = dateiPath
        End If
        If Not IsDBNull(rkvId) AndAlso rkvId <> String.Empty Then
            xObjectID = rkvId
        End If

        Dim dataMng As New InsertUpateManager(ds, "DBO.T_FM_BAUDOKU_WINKELKORREKTUR")
        dataMng.AddDataParameter("UID", Guid.NewGuid)
        dataMng.AddDataParameter("RKVID", xObjectID)
        dataMng.AddDataParameter("DOCID", xDocID)
        dataMng.AddDataParameter("DATEINAME", xDateiName)
        dataMng.AddDataParameter("DATEIPATH", xDateiPath)
        dataMng.AddDataParameter("GRAD", winkel)
        dataMng.PerformInsert()
    End Sub

    ''' <summary>
    ''' Changes only GRAD of the row with this UID. The key values stay as they were inserted.
    ''' </summary>
    Public Shared Sub UpdateWinkelKorrektur(ds As TORTERIODataSource, uid As Guid, winkel As Double)
        Dim dataMng As New InsertUpateManager(ds, "DBO.T_FM_BAUDOKU_WINKELKORREKTUR")
        dataMng.AddDataParameter("GRAD", winkel)
        dataMng.AddWhereParameter("UID", uid)
        dataMng.PerformUpdate()
    End Sub

    Public Shared Sub DeleteWinkelKorrektur(ds As TORTERIODataSource, uid As Guid)

        ds.ExcecuteNonQuery("DELETE FROM DBO.T_FM_BAUDOKU_WINKELKORREKTUR where UID=@UID",
                     {ds.GetNewParameter("UID", uid)})
    End Sub

#End Region

#Region "FotoOffset"


    ''' <summary>
    ''' Looks up a stored photo offset with the same optional key filters as SelectWinkelKorrektur.
    ''' It returns the first matching row's UID and X/Y/Z as a point, or Nothing when no row
    ''' matches. Callers need the UID to call UpdateFotoOffset or DeleteFotoOffset.
    ''' </summary>
    Public Shared Function GetFotoOffset(ds As TORTERIODataSource, Optional dateiPath As String = Nothing, Optional dateiName As String = Nothing,
                                         Optional docID As Nullable(Of Integer) = Nothing, Optional uid As Nullable(Of Guid) = Nothing) As Tuple(Of Guid, TORTERIOPoint)
        Dim result As Tuple(Of Guid, TORTERIOPoint) = Nothing

        Dim params As New List(Of DbParameter)

        Dim sql As String = "select * from T_FM_BAUDOKU_OFFSET" & vbNewLine
        ' "where 1 = 1" lets every optional condition below start with "and". With no key given,
        ' the first row of the table is used.
        sql = sql & "where 1 = 1" & vbNewLine

        If dateiPath <> String.Empty Then
            sql = sql & "and DATEIPATH = @docpath" & vbNewLine
            params.Add(ds.GetNewParameter("@docpath", dateiPath))
        End If

        If dateiName <> String.Empty Then
            sql = sql & "and DATEINAME = @docname" & vbNewLine
            params.Add(ds.GetNewParameter("@docname", dateiName))
        End If

        If docID.HasValue Then
            sql = sql & "and DOCID = @DOCID" & vbNewLine
            params.Add(ds.GetNewParameter("@DOCID", docID))
        End If

        If uid.HasValue Then
            sql = sql & "and UID = @UID" & vbNewLine
            params.Add(ds.GetNewParameter("@UID", uid))
        End If

        Dim dt As DataTable = ds.RunQuery(sql, params.ToArray)
        ' A Nothing table makes the null-conditional comparison Nothing, which counts as False, so
        ' the result stays Nothing.
        If dt?.Rows.Count > 0 Then
            With dt.Rows.Item(0)
                result = New Tuple(Of Guid, TORTERIOPoint)(CType(.Item("UID"), Guid), New TORTERIOPoint(CDbl(.Item("X_OFFSET")), CDbl(.Item("Y_OFFSET")), CDbl(.Item("Z_OFFSET"))))
            End With
        End If
        Return result
    End Function


    ''' <summary>
    ''' Inserts a new offset row under a generated UID. As in InsertWinkelKorrektur, zero or empty
    ''' keys become NULL, and X, Y and Z go into separate columns.
    ''' </summary>
    Public Shared Sub InsertFotoOffset(ds As TORTERIODataSource, docID As Integer, dateiName As String,
                                       dateiPath As String, rkvId As String, offset As TORTERIOPoint)

        Dim xDocID As Object = DBNull.Value
        Dim xDateiName As Object = DBNull.Value
        Dim xDateiPath As Object = DBNull.Value
        Dim xObjectID As Object = DBNull.Value

        If Not IsDBNull(docID) AndAlso docID > 0 Then
            xDocID = docID
        End If
        If Not IsDBNull(dateiName) AndAlso dateiName <> String.Empty Then
            xDateiName = dateiName
        End If
        If Not IsDBNull(dateiPath) AndAlso dateiPath <> String.Empty Then
            xDateiPath = dateiPath
        End If
        If Not IsDBNull(rkvId) AndAlso rkvId <> String.Empty Then
            xObjectID = rkvId
        End If

        Dim dataMng As New InsertUpateManager(ds, "DBO.T_FM_BAUDOKU_OFFSET")
        dataMng.AddDataParameter("UID", Guid.NewGuid)
        dataMng.AddDataParameter("RKVID", xObjectID)
        dataMng.AddDataParameter("DOCID", xDocID)
        dataMng.AddDataParameter("DATEINAME", xDateiName)
        dataMng.AddDataParameter("DATEIPATH", xDateiPath)
        dataMng.AddDataParameter("X_OFFSET", offset.X)
        dataMng.AddDataParameter("Y_OFFSET", offset.Y)
        dataMng.AddDataParameter("Z_OFFSET", offset.Z)
        dataMng.PerformInsert()
    End Sub


    ''' <summary>
    ''' Overwrites all three offset components of the row with this UID and leaves its keys
    ''' untouched.
    ''' </summary>
    Public Shared Sub UpdateFotoOffset(ds As TORTERIODataSource, uid As Guid, offset As TORTERIOPoint)
        Dim dataMng As New InsertUpateManager(ds, "DBO.T_FM_BAUDOKU_OFFSET")
        dataMng.AddDataParameter("X_OFFSET", offset.X)
        dataMng.AddDataParameter("Y_OFFSET", offset.Y)
        dataMng.AddDataParameter("Z_OFFSET", offset.Z)
        dataMng.AddWhereParameter("UID", uid)
        dataMng.PerformUpdate()
    End Sub

    Public Shared Sub DeleteFotoOffset(ds As TORTERIODataSource, uid As Guid)

        ds.ExcecuteNonQuery("DELETE FROM DBO.T_FM_BAUDOKU_OFFSET where UID=@UID",
                     {ds.GetNewParameter("UID", uid)})
    End Sub

#End Region

#Region "360-Dokumentation"

    ''' <summary>
    ''' The main record is saved first because a new record gets its UID only there. Writing the
    ''' cameras before that would store them under Guid.Empty.
    ''' </summary>
    Public Shared Function InsertUpdate360Dokumentation(ds As TORTERIODataSource, ByRef dokuInfo As Doku360Info) As Guid
        Dim dokuid As Guid = InsertUpdateMain360Dokumentation(ds, dokuInfo)
        InsertUpdate360DokumentationCams(ds, dokuInfo)
        Return dokuid
    End Function

    ''' <summary>
    ''' Inserts the record when dokuInfo.UID is empty and updates it otherwise, writing the change
    ''' user and time back into the ByRef object. Returns the record's UID, or Guid.Empty when
    ''' dokuInfo is Nothing.
    ''' </summary>
    Public Shared Function InsertUpdateMain360Dokumentation(ds As TORTERIODataSource, ByRef dokuInfo As Doku360Info) As Guid
        Dim uid As Guid = Guid.Empty
        If dokuInfo IsNot Nothing Then
            Dim dataMng As New InsertUpateManager(ds, Table360Doku)
            ' Change user and time are set on both paths, so after an insert CHDAT and CRDAT hold
            ' the same timestamp.
            dokuInfo.CHUID = PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID
            dokuInfo.CHDAT = Now

            dataMng.AddDataParameter("Name", dokuInfo.Name)
            dataMng.AddDataParameter("Description", dokuInfo.Description)
            dataMng.AddDataParameter("DisplayName", dokuInfo.DisplayName)
            dataMng.AddDataParameter("CloudUrl", dokuInfo.CloudUrl)
            dataMng.AddDataParameter("CHUID", dokuInfo.CHUID)
            dataMng.AddDataParameter("CHDAT", dokuInfo.CHDAT)
            dataMng.AddDataParameter("ElementSameRoom", dokuInfo.ElementsFromSameRoom)
            dataMng.AddDataParameter("ShowInfoPointsInPlan", dokuInfo.ShowInfoPointsInPlan)
            dataMng.AddDataParameter("LIEGID", dokuInfo.LiegId)
            dataMng.AddDataParameter("ViewModus", dokuInfo.ExportType)
            dataMng.AddDataParameter("ViewDist", dokuInfo.NavDist)
            dataMng.AddDataParameter("ViewTolerance", dokuInfo.ViewToleranz)
            dataMng.AddDataParameter("IsTuerNav", dokuInfo.IsDoorNav)
            dataMng.AddDataParameter("MangelView", dokuInfo.MangelView)
            dataMng.AddDataParameter("ShowCamDescription", dokuInfo.ShowCamDescription)
            dataMng.AddDataParameter("DWF_NAME", dokuInfo.DWFName)
            dataMng.AddDataParameter("DWG_NAME", dokuInfo.DWGName)
            dataMng.AddDataParameter("DWF_PATH", dokuInfo.DWFPath)
            dataMng.AddDataParameter("DWG_PATH", dokuInfo.DWGPath)
            dataMng.AddDataParameter("StartWithPlan", dokuInfo.StartWithPlan)
            dataMng.AddDataParameter("HideMinimap", dokuInfo.HideMinimap)
            dataMng.AddDataParameter("StartPitch", dokuInfo.StartPitch)
            dataMng.AddDataParameter("StartYaw", dokuInfo.StartYaw)
            dataMng.AddDataParameter("StartHfov", dokuInfo.StartHfov)
            dataMng.AddDataParameter("DoorDist", dokuInfo.DoorDist)
            dataMng.AddDataParameter("SymbScale", dokuInfo.SymbScale)
            dataMng.AddDataParameter("MinSymbScale", dokuInfo.MinSymbScale)
            dataMng.AddDataParameter("MaxSymbScale", dokuInfo.MaxSymbScale)
            dataMng.AddDataParameter("ExportFotoStart", dokuInfo.ExportFotoStart)
            dataMng.AddDataParameter("ExportFotoEnd", dokuInfo.ExportFotoEnd)

            ' On insert the caller's object receives the new UID and creation stamps. The update
            ' branch never writes CRDAT or CRUID, so the original creation data is kept.
            If dokuInfo.UID = Guid.Empty Then
                dokuInfo.UID = Guid.NewGuid
                dokuInfo.CRUID = PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID
                dokuInfo.CRDAT = dokuInfo.CHDAT


                dataMng.AddDataParameter("UID", dokuInfo.UID)
                dataMng.AddDataParameter("CRDAT", dokuInfo.CRDAT)
                dataMng.AddDataParameter("CRUID", dokuInfo.CRUID)
                dataMng.PerformInsert()
            Else
                dataMng.AddWhereParameter("UID", dokuInfo.UID)
                dataMng.PerformUpdate()
            End If
            uid = dokuInfo.UID
        End If
        Return uid
    End Function


    ''' <summary>
    ''' Replaces the camera list: all existing rows for the UID are deleted, then one row is
    ''' inserted per entry in Cams. A Nothing or empty Cams list therefore leaves the record with no
    ''' cameras.
    ''' </summary>
    Public Shared Sub InsertUpdate360DokumentationCams(ds As TORTERIODataSource, dokuInfo As Doku360Info)
        If dokuInfo IsNot Nothing Then
            Delete360DokumentationCams(ds, dokuInfo.UID)
            If dokuInfo.Cams?.Count > 0 Then
                ' A single manager is reused. Its three parameters are added once, and only their
                ' values change before each PerformInsert.
                Dim dataMng As New InsertUpateManager(ds, Table360DokuCams)
                dataMng.AddDataParameter("DOKUUID", dokuInfo.UID)
                dataMng.AddDataParameter("CAMERA_RKVID", "")
                dataMng.AddDataParameter("IS_START_CAM", False)

                For Each cam As String In dokuInfo.Cams
                    dataMng.DataParameters("camera_rkvid").Value = cam
                    ' Only a camera equal to StartCam is flagged. Any other camera, or every
                    ' camera when StartCam is Nothing, gets False.
                    If dokuInfo.StartCam IsNot Nothing AndAlso dokuInfo.StartCam = cam Then
                        dataMng.DataParameters("is_start_cam").Value = True
                    Else
                        dataMng.DataParameters("is_start_cam").Value = False
                    End If
                    dataMng.PerformInsert()
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Soft delete: the main row stays with IsDelete = 1 and is then hidden by Get360Dokus, but its
    ''' camera rows are removed outright.
    ''' </summary>
    Public Shared Sub SetDeleted360Dokumentation(ds As TORTERIODataSource, dokuUid As Guid)
        Dim sql As String = "update T_FM_BAUDOKU_360DOKUMENTATION set IsDelete = 1 where UID = @uid"
        ds.RunQuery(sql, {ds.GetNewParameter("@uid", dokuUid)})
        Delete360DokumentationCams(ds, dokuUid)
    End Sub

    ''' <summary>
    ''' Hard delete of the main row and of its camera rows.
    ''' </summary>
    Public Shared Sub Delete360Dokumentation(ds As TORTERIODataSource, dokuUid As Guid)
        Dim sql As String = "delete from T_FM_BAUDOKU_360DOKUMENTATION where UID = @uid"
        ds.RunQuery(sql, {ds.GetNewParameter("@uid", dokuUid)})
        Delete360DokumentationCams(ds, dokuUid)
    End Sub

    Public Shared Sub Delete360DokumentationCams(ds As TORTERIODataSource, dokuUid As Guid)
        Dim sql As String = "delete from T_FM_BAUDOKU_360DOKUMENTATION_CAMS where DOKUUID = @uid"
        ds.RunQuery(sql, {ds.GetNewParameter("@uid", dokuUid)})
    End Sub

    ''' <summary>
    ''' Builds a Doku360Info from the first row with this UID, or returns Nothing when none exists.
    ''' Camera rows are read separately through GetDoku360InfoCams.
    ''' </summary>
    Public Shared Function GetDoku360Info(ds As TORTERIODataSource, dokuUid As Guid) As Doku360Info
        Dim result As Doku360Info = Nothing

        Dim sql As String = "select * from T_FM_BAUDOKU_360DOKUMENTATION" & vbNewLine
        sql = sql & "where UID = @uid" & vbNewLine

        Dim dt As DataTable = ds.RunQuery(sql, {ds.GetNewParameter("@uid", dokuUid)})
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            result = New Doku360Info(dt.Rows(0))
        End If

        Return result
    End Function

    Public Shared Function GetDoku360InfoCams(ds As TORTERIODataSource, dokuUid As Guid) As DataTable
        Dim sql As String = "select * from T_FM_BAUDOKU_360DOKUMENTATION_CAMS" & vbNewLine
        sql = sql & "where DOKUUID = @uid" & vbNewLine

        Return ds.RunQuery(sql, {ds.GetNewParameter("@uid", dokuUid)})
    End Function

    ''' <summary>
    ''' Adds two computed columns: IsInCloud is a bit that is 1 when cloudurl is neither NULL nor
    ''' empty, and CloudURLText holds the link caption in that case and '' otherwise. Soft-deleted
    ''' records are left out unless showDeleted is True, and rows come back in creation order.
    ''' </summary>
    Public Shared Function Get360Dokus(ds As TORTERIODataSource, Optional showDeleted As Boolean = False) As DataTable
        Dim sql As String = "select *, convert(bit,(case when isnull(cloudurl,'') <> '' then 1 else 0 end)) as IsInCloud ,(case when isnull(cloudurl,'') <> '' then 'In Cloud öffnen' else '' end) as CloudURLText from T_FM_BAUDOKU_360DOKUMENTATION" & vbNewLine
        sql = sql & "where 1=1" & vbNewLine
        If Not showDeleted Then
            sql = sql & "and  IsDelete = 0" & vbNewLine
        End If
        sql = sql & "order by CRDAT" & vbNewLine
        Return ds.RunQuery(sql)
    End Function

    ''' <summary>
    ''' Changes only CloudUrl of the record with this UID and leaves the change stamps untouched.
    ''' </summary>
    Public Shared Sub Set360DokumentationtCloudUrl(ds As TORTERIODataSource, uid As Guid, cloudUrl As String)

        Dim dataMng As New InsertUpateManager(ds, Table360Doku)
        dataMng.AddDataParameter("CloudUrl", cloudUrl)
        dataMng.AddWhereParameter("UID", uid)
        dataMng.PerformUpdate()
    End Sub


#End Region

End Class
