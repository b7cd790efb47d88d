' Provides the data and permission layer for construction project management: it creates projects,
' copies groups and assignments from a template project, checks read and write access, exports
' projects to Excel and maintains milestones and their assignment to projects. Creating a project
' runs in one transaction: a project number from GetNextProjectNr, the insert in
' InsertProjektData, then CopyProjectGroupData and CopyProjectZuw for each template group. Access
' checks start from the policy stored under ProvidedName. IsAllowedProjekt filters GetAlleProjekte
' and guards project endpoints, and IsAllowedProjektWrite combines it with the general write
' check. Milestone methods treat STATUS 30, which DeleteMileStone writes, as deleted, and scope
' project assignments by MilestoneToProjektAssignUid.
Imports TORTERIO.PlugInLib
Imports TORTERIO.PlugInLib.ContextSystem
Imports TORTERIO.BLL.WebApiBase
Imports Secure.Interface
Imports System.Text
Imports System.Data.Common
Imports TORTERIO.XMLStructure

Public Class FMProjektLayer

    ''' <summary>
    ''' Key under which the security policy for project management is looked up in every permission
    ''' check of this class.
    ''' </summary>
    Public Const ProvidedName As String = "Projektmanagement"
    ''' <summary>
    ''' Written to the XID column of T_BAUP_MILESTONE_ASSIGNS so that milestone-to-project rows (ID1
    ''' = milestone UID, ID2 = project AutoID) are kept apart from other assignment kinds in the
    ''' same table.
    ''' </summary>
    Public Const MilestoneToProjektAssignUid As String = "A9084ECD-04D1-40D4-9DCD-6F75EB82DA63"


    'Digitale Baustelle
    Public Shared Function SelectOpenProjectBearbeiter(ByVal ds As TORTERIODataSource, ByVal ID As Integer) As String
        ' The integer ID is concatenated straight into the SQL and the single BearbeitetVon value
        ' of the matching open project is returned.
        Return ds.GetValue("SELECT BearbeitetVon FROM T_BAUP_OFFENE_PROJEKTE WHERE AutoID=" & ID)
    End Function


    Public Shared Function InsertProjektData(ByVal ds As TORTERIODataSource,
                                             ByVal projektLeiter As String,
                                             ByVal projektNummer As String,
                                             ByVal eldatia_id As String,
                                             ByVal projektName As String,
                                             ByVal manuelleAnlage As Integer,
                                             ByVal projektBeginnDatum As String) As Integer

        ' Inserts one project row and returns its AutoID; blank optional values are stored as NULL
        ' instead of empty strings.
        Dim insert As New InsertUpateManager(ds, "T_BAUP_PROJEKTDATEN")

        insert.AddDataParameter("projektnr", projektNummer)
        ' A blank or whitespace-only property id becomes DBNull, so the column is NULL rather than
        ' an empty string; the same applies to the project leader and the start date below.
        insert.AddDataParameter("eldatia_id", If(Not String.IsNullOrWhiteSpace(eldatia_id), eldatia_id, DBNull.Value))
        insert.AddDataParameter("projektleiter", If(Not String.IsNullOrWhiteSpace(projektLeiter), projektLeiter, DBNull.Value))
        insert.AddDataParameter("projektname", projektName)
        insert.AddDataParameter("manuelleAnlage", manuelleAnlage)
        insert.AddDataParameter("Projektbeginn", If(Not String.IsNullOrWhiteSpace(projektBeginnDatum), projektBeginnDatum, DBNull.Value))

        insert.PerformInsert()

        ' The new project's id is read back as the highest AutoId in the table after the insert;
        ' ProjektAnlegen uses it as the target of the template copy.
        InsertProjektData = insert.SelectMaxId("AutoId")

    End Function


    ''' <summary>
    ''' Copies every group of the template project into the new project, then copies each group's
    ''' assignments; the new group must exist first because its Guid is the target of
    ''' CopyProjectZuw.
    ''' </summary>
    Public Shared Sub CopyProjectGroupData(ByVal ds As TORTERIODataSource, ByVal security As SecurityProviderBase, projektVorlageId As Integer, newProjectId As Integer)

        Dim dtGroups = ds.RunQuery("select * from T_BAUP_GROUPS where PROJECT_ID = @prjektId",
                                   ds.GetNewParameter("@prjektId", projektVorlageId))
        ' A null result or a template without groups leaves the new project without groups and
        ' copies nothing.
        If dtGroups?.Rows.Count > 0 Then
            For Each row In dtGroups.Rows
                ' Guid.Empty is passed as the group id together with the template group's name,
                ' and the Guid returned is used as the new group's id.
                Dim newGroupId As Guid = FMProjektDigitaleBaustelle.SetOrUpdateProjectGroup(ds, security.CurrentUser.ID, newProjectId, Guid.Empty, row("NAME").ToString())
                CopyProjectZuw(ds, security, newProjectId, newGroupId, row("GROUP_UID"), row("PROJECT_ID"))
            Next
        End If

    End Sub

    Public Shared Sub CopyProjectZuw(ByVal ds As TORTERIODataSource, ByVal security As SecurityProviderBase, newProjectId As Integer, newGroupId As Guid, oldGroupId As Guid, oldProjectId As Integer)
        ' One batch of two INSERT…SELECT statements: the first copies the template group's
        ' assignment rows to the new project and group, the second copies rows matching its own
        ' filter with PROJECT_GROUP set to NULL. Both stamp the current user and getdate() as
        ' creator and changer.
        Dim Query As String = "
							insert into [dbo].[T_BAUP_PROJECT_ASSIGN]  ([PROJECT_ID],[ASSIGN_TYPE],[ASSIGN_VALUE],[PROJECT_GROUP],[CRUID],[CRDAT],[CHUID],[CHDAT])
							select  
										@newprojectid [PROJECT_ID]
										,[ASSIGN_TYPE]
										,[ASSIGN_VALUE]
										,@newgroupid [PROJECT_GROUP]
										,@userid [CRUID]
										,getdate() [CRDAT]
										,@userid [CHUID]
										,getdate() [CHDAT] from [dbo].[T_BAUP_PROJECT_ASSIGN]
							where [PROJECT_GROUP] = @oldgroupid and [PROJECT_ID] = @oldprojectid

							insert into [dbo].[T_BAUP_PROJECT_ASSIGN]  ([PROJECT_ID],[ASSIGN_TYPE],[ASSIGN_VALUE],[PROJECT_GROUP],[CRUID],[CRDAT],[CHUID],[CHDAT])
							select  
										@newprojectid [PROJECT_ID]
										,[ASSIGN_TYPE]
										,[ASSIGN_VALUE]
										,NULL [PROJECT_GROUP]
										,@userid [CRUID]
										,getdate() [CRDAT]
										,@userid [CHUID]
										,getdate() [CHDAT] from [dbo].[T_BAUP_PROJECT_ASSIGN]
							where [PROJECT_GROUP] = NULL and [PROJECT_ID] = @oldprojectid"


        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@newprojectid", newProjectId))
        params.Add(ds.GetNewParameter("@newgroupid", newGroupId))
        params.Add(ds.GetNewParameter("@userid", security.CurrentUser.ID))
        params.Add(ds.GetNewParameter("@oldprojectid", oldProjectId))
        params.Add(ds.GetNewParameter("@oldgroupid", oldGroupId))

        ' RunQuery runs the whole batch; its returned table is not used.
        ds.RunQuery(Query, params.ToArray())

    End Sub

    ''' <summary>
    ''' Inserts an SAP project row with system status "FREI", a start date of today in yyyyMMdd form
    ''' and an end of "00000000".
    ''' </summary>
    Public Shared Sub InsertSAPProjektData(ByVal ds As TORTERIODataSource, ByVal projektDefinition As String, ByVal identy As String, ByVal identyBez As String, ByVal jahr As String, ByVal veranw_pnr As String, ByVal gruppierung As String, ByVal projektBezeichnung As String)
        Dim insert As New InsertUpateManager(ds, "T_BAUP_SAP_PROJEKTE")

        insert.AddDataParameter("Projektdefinition", projektDefinition)

        insert.AddDataParameter("PSP_Element_Identifikation", identy)
        insert.AddDataParameter("PSP_Bezeichnung", identyBez)
        insert.AddDataParameter("jahr", jahr)
        insert.AddDataParameter("gruppierung", gruppierung)
        insert.AddDataParameter("projektbezeichnung", projektBezeichnung)
        insert.AddDataParameter("systemStatus", "FREI")
        ' Month and day are left-padded to two digits, e.g. month 3 gives Right("003", 2) = "03",
        ' so the value is always eight characters.
        insert.AddDataParameter("beginn", Now.Year & Right("00" & Now.Month, 2) & Right("00" & Now.Day, 2))
        insert.AddDataParameter("ende", "00000000")
        insert.AddDataParameter("Veranw_pnr", veranw_pnr)

        insert.PerformInsert()

    End Sub


    ''' <summary>
    ''' Returns the first matching project row, or Nothing when the AutoID does not exist.
    ''' </summary>
    Public Shared Function GetProjekt(ByVal ds As TORTERIODataSource, ByVal projektID As Integer) As DataRow
        Dim dt_Projekte As DataTable = ds.RunQuery("SELECT * FROM T_BAUP_PROJEKTDATEN where AutoID = @proj", ds.GetNewParameter("@proj", projektID))
        If dt_Projekte.Rows.Count > 0 Then
            Return dt_Projekte.Rows(0)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Lists the site-manager PNRs assigned to a department head through the department-assignment
    ''' table; IsAllowedProjekt uses them for the department-head level.
    ''' </summary>
    Public Shared Function GetBauleiterPNRsFromRefLtg(ByVal ds As TORTERIODataSource, ByVal PNR As String) As List(Of String)
        Dim query = "select RefZuw.BauleiterPNR from T_BAUP_REFERATSLEITER AS RefLTG" + vbCrLf
        query = query + "inner join T_BAUP_REFERATSZUWEISUNGEN AS RefZuw on RefLTG.AutoID = RefZuw.ReferatsleiterID" + vbCrLf
        query = query + "where ReferatsleiterPNR=@pnr"
        ' A Nothing PNR is sent as an empty string so the parameter always has a value.
        Dim dt As DataTable = ds.RunQuery(query, ds.GetNewParameter("@pnr", If(PNR, String.Empty)))
        Dim result = New List(Of String)
        ' No matches, or a null table, yield an empty list rather than Nothing.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            For Each row As DataRow In dt.Rows
                result.Add(row("BauleiterPNR").ToString())
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Decides read access to one project from the user's project-management group level: 100 or
    ''' lower always sees everything, levels 500, 600, 700 and the department-head level each use
    ''' their own rule, and any other level gets False.
    ''' </summary>
    Public Shared Function IsAllowedProjekt(ByVal ds As TORTERIODataSource, ByVal security As SecurityProviderBase,
                                    <SecurableProjectID> ByVal projectId As Integer) As Boolean

        Dim result As Boolean = False

        Dim prjMgmtPolicy = security.GetInheritedSecPolicy(FMProjektLayer.ProvidedName)

        ' Group level 100 or below passes without loading the project.
        If prjMgmtPolicy.GroupLevel <= 100 Then
            result = True

        Else
            ' GruppenRechte prüfen
            ' Projektdaten
            Dim projektDat As DataRow = GetProjekt(ds, projectId)
            ' Above level 100 the project row must exist, since its ELDATIA_ID and Projektleiter
            ' columns are read directly.
            Dim lieg_id As String = projektDat("ELDATIA_ID")
            ' Only the first six characters of ELDATIA_ID are used as the property id, e.g.
            ' "1234567" becomes "123456".
            If lieg_id.Length > 6 Then lieg_id = lieg_id.Substring(0, 6)

            ' Level 500 defers to the project-dependent policy for the shortened property id and
            ' takes its read flag.
            If prjMgmtPolicy.GroupLevel = FMCommon.EDVGruppenLevel.Gruppe_500 Then
                ' Liegenschaftsreferate
                result = security.GetInheritedSecPolicyProjectDependend(FMProjektLayer.ProvidedName, lieg_id).AllowRead

            ElseIf prjMgmtPolicy.GroupLevel = FMCommon.EDVGruppenLevel.Gruppe_600 Then
                ' Immobiliencenter
                Dim sSQL As String = "select dbo.ResolvePNRs(cafm_betr,';') as cafm_betr from T_OBJEKT where LIEGID = @lieg"
                ' Level 600 resolves the PNR list of the property's objects through
                ' dbo.ResolvePNRs with ';' as separator and searches the first row's list for the
                ' user's PNR.
                Dim dt_liegObjekte As DataTable = ds.RunQuery(sSQL, ds.GetNewParameter("@lieg", lieg_id))
                ' When dt_liegObjekte is Nothing, the null-conditional yields Nothing, the
                ' comparison and the Not stay Nothing, and the If treats that as False, so a
                ' missing table grants nothing.
                If Not dt_liegObjekte?.Rows.Count = 0 Then
                    Dim cafmPnrs As String = dt_liegObjekte.Rows(0)("cafm_betr").ToString()
                    ' IndexOf must return a position greater than 0 for the check to succeed.
                    If cafmPnrs.IndexOf(security.CurrentUser.PNR) > 0 Then
                        result = True
                    End If
                End If

            ElseIf prjMgmtPolicy.GroupLevel = FMCommon.EDVGruppenLevel.Gruppe_700 Then
                ' Projektleiter
                result = projektDat("Projektleiter").ToString().Contains(security.CurrentUser.PNR)

            ElseIf prjMgmtPolicy.GroupLevel = FMCommon.EDVGruppenLevel.Referatsleiter Then
                ' Department heads see a project when any of their assigned site managers' PNRs
                ' appears in the project's Projektleiter text; the loop stops at the first match.
                Dim bauleiterPNRs = GetBauleiterPNRsFromRefLtg(ds, security.CurrentUser.PNR)
                For Each bauleiterPnr In bauleiterPNRs
                    ' Contains is a substring check, so a Projektleiter value holding several PNRs
                    ' (the report strips ';' from it) still matches one of them.
                    If projektDat("Projektleiter").ToString().Contains(bauleiterPnr) Then
                        result = True
                        Exit For
                    End If
                Next
            End If

        End If
        Return result
    End Function

    ''' <summary>
    ''' Überprüft die Schreibrechte auf Projektmanagement
    ''' </summary>
    <WebFunction("projektmanagement")>
    Public Shared Function IsAllowedProjektmanagementWrite(ByVal ds As TORTERIODataSource, ByVal security As SecurityProviderBase) As Boolean

        ' Write access to project management in general, independent of a specific project.
        Dim prjMgmtPolicy = security.GetInheritedSecPolicy(FMProjektLayer.ProvidedName)

        ' Level 100 or below returns the policy's write flag directly.
        If prjMgmtPolicy.GroupLevel <= 100 Then
            Return prjMgmtPolicy.AllowWrite

        Else

            ' The negated chain of inequalities is true exactly when the level is 500, 600, 700 or
            ' 800; together with the department-head level these return the write flag, and every
            ' other level gets False.
            If Not (prjMgmtPolicy.GroupLevel <> FMCommon.EDVGruppenLevel.Gruppe_500 AndAlso
                 prjMgmtPolicy.GroupLevel <> FMCommon.EDVGruppenLevel.Gruppe_600 AndAlso
                prjMgmtPolicy.GroupLevel <> FMCommon.EDVGruppenLevel.Gruppe_700 AndAlso
                prjMgmtPolicy.GroupLevel <> FMCommon.EDVGruppenLevel.Gruppe_800) OrElse
                prjMgmtPolicy.GroupLevel = FMCommon.EDVGruppenLevel.Referatsleiter Then

                Return prjMgmtPolicy.AllowWrite
            End If
        End If
        Return False
    End Function


    <WebFunction("projektmanagement", requestType:=WebFunction.RequestTypes.requestGet)>
    Public Shared Function IsAllowedProjektWrite(ByVal ds As TORTERIODataSource, ByVal security As SecurityProviderBase,
                                    <SecurableProjectID> ByVal projectId As Integer) As Boolean
        ' Not (x = False) equals x, so write access needs both general write permission and read
        ' access to this project.
        Return IsAllowedProjektmanagementWrite(ds, security) AndAlso Not IsAllowedProjekt(ds, security, projectId) = False
    End Function


    ''' <summary>
    ''' Creates a project, optionally copying groups and assignments from a template project; the
    ''' write check named in the attribute guards the call.
    ''' </summary>
    <WebFunction("projektmanagement", requestType:=WebFunction.RequestTypes.requestGet, securityFuncName:="IsAllowedProjektmanagementWrite")>
    Public Shared Sub ProjektAnlegen(ByVal ds As TORTERIODataSource, ByVal security As SecurityProviderBase,
                                 ByVal projektBez As String,
                                 ByVal projektDatum As String,
                                 ByVal projektVorlageId As Integer?,
                                 ByVal projektLeiter As String,
                                 ByVal liegID As String)

        ' projekt speichern
        ds.BeginTransaction()
        ' Number generation, insert and template copy share one transaction, so a failure in the
        ' copy also removes the new project row.
        Try
            ' The value 1 marks the project as created manually, and the project number comes from
            ' GetNextProjectNr inside the same transaction.
            Dim projId As Integer = InsertProjektData(ds, projektLeiter, GetNextProjectNr(ds), liegID, projektBez, 1, projektDatum)
            'Gruppendaten kopieren.
            If projektVorlageId.HasValue Then
                ' The nullable id is converted to Integer here, which is valid only after the
                ' HasValue check.
                CopyProjectGroupData(ds, security, projektVorlageId, projId)
            End If
            ds.CommitTransaction()

        Catch ex As Exception
            ds.RollbackTransaction()
            ' The original exception is kept as the inner exception after the rollback.
            Throw New Exception("Fehler beim Anlegen des Projektes.", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the next seven-digit project number from the largest numeric prefix of existing
    ''' numbers.
    ''' </summary>
    Public Shared Function GetNextProjectNr(ByVal ds As TORTERIODataSource) As String
        ' Only the first seven characters count, and numbers whose prefix is not numeric are
        ' ignored.
        Const query As String = "SELECT MAX(CAST(SUBSTRING(Projektnr, 1, 7) AS INT)) FROM T_BAUP_PROJEKTDATEN WHERE ISNUMERIC(SUBSTRING(Projektnr, 1, 7)) = 1"
        Dim value = ds.GetValue(query)
        ' With a maximum of 41 the result is 42 formatted as "0000042"; with no numeric numbers
        ' MAX returns NULL and the result is "0000001".
        Return ((If(IsDBNull(value), 0, Convert.ToInt32(value))) + 1).ToString("D7")
    End Function

    ''' <summary>
    ''' Returns all projects with the leader's names, reduced to those IsAllowedProjekt lets the
    ''' current user read.
    ''' </summary>
    <WebFunction("projektmanagement", requestType:=WebFunction.RequestTypes.requestGet)>
    Public Shared Function GetAlleProjekte(ByVal ds As TORTERIODataSource, ByVal security As SecurityProviderBase) As DataTable

        Dim cmd As String = "select AutoID, Projektbeginn, Projektname, Projektnr, FNAM, VNAM, ELDATIA_ID from T_BAUP_PROJEKTDATEN " +
            "left Join T_FMS_Person on T_FMS_Person.PNR = T_BAUP_PROJEKTDATEN.Projektleiter"

        Dim dt_projektedata = ds.RunQuery(cmd)

        ' An empty or null result is returned unchanged.
        If dt_projektedata?.Rows.Count > 0 Then
            For Each row As DataRow In dt_projektedata.Rows

                ' IsAllowedProjekt runs once per row, so each project may cause its own queries.
                If Not IsAllowedProjekt(ds, security, row("AutoID")) Then
                    ' For rows loaded unchanged, Delete only marks the row, so the For Each over
                    ' Rows can continue.
                    row.Delete()
                End If
            Next

            ' AcceptChanges removes the rows marked as deleted, so the caller receives only
            ' permitted projects.
            dt_projektedata.AcceptChanges()
        End If

        Return dt_projektedata

    End Function

    ''' <summary>
    ''' Saves an assignment value for a project group; values saved in a named group are also merged
    ''' into the project's global entry stored under Guid.Empty.
    ''' </summary>
    <WebFunction("projektmanagement", requestType:=WebFunction.RequestTypes.requestAny, securityFuncName:="IsAllowedProjektWrite")>
    Public Shared Sub SaveProjectAssign(ByVal ds As TORTERIODataSource,
                                    <SecurableProjectID> ByVal projectID As Integer,
                                    ByVal groupUID As System.Guid,
                                    ByVal assignValue As String,
                                    ByVal assignType As FMProjektDigitaleBaustelle.ProjektMgmtAssignTypes)

        Try

            ' An undefined enum value is logged and turned into Invalid, which leads to the
            ' exception below; the catch logs again and wraps it.
            If Not [Enum].IsDefined(GetType(FMProjektDigitaleBaustelle.ProjektMgmtAssignTypes), assignType) Then

                LogHandler.LogError(GetType(FMProjektLayer), String.Format("Fehler beim Speichern der Daten ({0}), kein gültiger Zuweisungstyp.", assignType.ToString()))
                assignType = FMProjektDigitaleBaustelle.ProjektMgmtAssignTypes.Invalid
            End If

            If assignType <> FMProjektDigitaleBaustelle.ProjektMgmtAssignTypes.Invalid Then

                If groupUID <> Guid.Empty Then
                    'Wenn innerhalb einer Gruppe gespeichert wird, werden die Werte auch in die globale Gruppe Eingetragen.
                    'Dann werden bereits bestehende Projektzuweisungen vom Typ assignType sowie die Werte aus assignValue zusammengefasst...
                    Dim gAss As String = FMProjektDigitaleBaustelle.GetAssignValue(ds, projectID, Guid.Empty, assignType)
                    ' Merge example: global "A;B" and new value "B;C" give "A;B;C"; values already
                    ' present are not added twice, and existing global values are never removed.
                    If Not String.IsNullOrWhiteSpace(gAss) Then
                        'Gibt es schon Werte?
                        Dim vals() = gAss.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                        Dim saveVals() = assignValue.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                        'prüfen, ob neue Werte enthalten sind, die noch nicht in Global gespeichert wurden
                        For Each val As String In saveVals
                            If Not vals.Contains(val) Then
                                gAss = gAss & ";" & val
                            End If
                        Next
                        ' The leading separator can only come from a stored global value that
                        ' itself began with ';', and it is cut off.
                        If gAss.StartsWith(";") Then
                            gAss = gAss.Substring(1)
                        End If
                    Else
                        ' Without a global value the group's value becomes the global one
                        ' unchanged.
                        gAss = assignValue
                    End If
                    ' The global entry is written before the group entry; a save with Guid.Empty
                    ' skips the merge and writes only the global entry.
                    FMProjektDigitaleBaustelle.SetOrUpdateAssignValue(ds, projectID, Guid.Empty, assignType, gAss)
                End If

                ' The group's own entry is overwritten with exactly the value given, not merged.
                FMProjektDigitaleBaustelle.SetOrUpdateAssignValue(ds, projectID, groupUID, assignType, assignValue)

            Else
                Throw New Exception("Kein gültiger Zuweisungstyp gefunden.")
            End If

        Catch ex As Exception

            ' The message names the assignment type, and the exception is logged before being
            ' rethrown wrapped.
            LogHandler.LogError(GetType(FMProjektLayer), String.Format("Fehler beim Speichern der Daten ({0}).", assignType.ToString()) + vbNewLine + ex.Message, ex)
            Throw New Exception(String.Format("Fehler beim Speichern der Daten ({0}).", assignType.ToString()), ex)
        End Try
    End Sub

    ''' <summary>
    ''' The attribute names IsAllowedProjekt as the security function for this read and the next
    ''' two.
    ''' </summary>
    <WebFunction("projektmanagement", requestType:=WebFunction.RequestTypes.requestGet, securityFuncName:="IsAllowedProjekt")>
    Public Shared Function GetUsersFuerProjekt(ByVal ds As TORTERIODataSource, <SecurableProjectID> ByVal projectID As Integer, ByVal groupUID As System.Guid) As DataTable
        Return FMProjektDigitaleBaustelle.GetProjektUser(ds, projectID, groupUID)

    End Function

    <WebFunction("projektmanagement", requestType:=WebFunction.RequestTypes.requestGet, securityFuncName:="IsAllowedProjekt")>
    Public Shared Function GetMaskControlsForProjekt(ByVal ds As TORTERIODataSource, <SecurableProjectID> ByVal projectID As Integer, ByVal groupUID As System.Guid) As String

        ' Mask controls are stored as an assignment value of type MaskControls for the project and
        ' group.
        Return FMProjektDigitaleBaustelle.GetAssignValue(ds, projectID, groupUID, FMProjektDigitaleBaustelle.ProjektMgmtAssignTypes.MaskControls)
    End Function

    <WebFunction("projektmanagement", requestType:=WebFunction.RequestTypes.requestGet, securityFuncName:="IsAllowedProjekt")>
    Public Shared Function GetAllProjectGroups(ByVal ds As TORTERIODataSource, <SecurableProjectID> ByVal projectID As Integer) As DataTable

        Dim query = "select GROUP_UID, PROJECT_ID, NAME
			from t_baup_groups
			Where PROJECT_ID = @projektid"

        Return ds.RunQuery(query, ds.GetNewParameter("@projektid", projectID))
    End Function

    ''' <summary>
    ''' Builds an Excel report of all projects through late-bound COM automation: the target range
    ''' is read into one array, filled in memory and written back in one assignment before the
    ''' workbook is saved and Excel quit.
    ''' </summary>
    Public Shared Sub ExcelReportAusgabe(ByVal ds As TORTERIODataSource,
                                         ByVal ExcelSpeicherort As String)


        Try
            'Excel Objekt deklarieren und öffen
            Dim excelapp As Object = CreateObject("Excel.Application")
            excelapp.Visible = True
            excelapp.Workbooks.Add()

            Dim xlWkBk As Object = excelapp.Workbooks(1)
            ' Both sheet and workbook are taken by index 1, the ones created by Workbooks.Add on
            ' the new application.
            Dim xlWkSht As Object = excelapp.Worksheets(1)
            xlWkSht.Select()

            Dim xlRng As Object = xlWkSht.Range("A1")

            Dim sSQL As String = ""
            sSQL += "select a.*,daten.*,b.*,lieg.wirtschaftskoerper,firma1.firma as firmenname1,firma2.firma as firmenname2," & vbCrLf
            sSQL += "firma1.ansp1 as ansp1,firma2.ansp1 as ansp2,daten.Projektnr as projnr,rtrim(pers.IDENT) as ident" & vbCrLf
            sSQL += "from t_baup_projektdaten daten" & vbCrLf
            sSQL += "left join t_baup_projektstammdaten a  on a.projektnr = daten.projektnr " & vbCrLf
            sSQL += "left join t_baup_projektstammdaten_kosten b on a.projektnr = b.projektnr " & vbCrLf
            sSQL += "left join t_liegenschaft lieg on lieg.liegid = daten.eldatia_id" & vbCrLf
            sSQL += "left join t_firmenverwaltung firma1 on firma1.autoid = a.firma" & vbCrLf
            sSQL += "left join t_firmenverwaltung firma2 on firma2.autoid = a.firma2" & vbCrLf
            ' The project leader's PNR is compared after removing ';' from the Projektleiter
            ' column.
            sSQL += "left join T_FMS_Person pers on pers.PNR =replace(daten.Projektleiter,';','')" & vbCrLf
            ' Project numbers are left-padded to ten characters for sorting, e.g. "42" becomes
            ' "0000000042", so shorter numbers sort before longer ones.
            sSQL += "order by right('0000000000' + daten.projektnr ,10),symbol" & vbCrLf

            Dim dt As DataTable = ds.RunQuery(sSQL)

            'Überschriften
            Dim idxRow As Integer = 1
            Dim idxCol As Integer = 1
            Dim prevRow As Integer = idxRow
            Dim prevCol As Integer = idxCol

            ' Columns F and G get a date format because the loop below writes the start and end
            ' dates into columns 6 and 7.
            xlRng = xlWkSht.Columns("F:F")
            xlRng.NumberFormat = "dd.MM.yyyy"
            xlRng = xlWkSht.Columns("G:G")
            xlRng.NumberFormat = "dd.MM.yyyy"

            Dim xlVal As Array = xlWkSht.UsedRange.Value2
            ' The range A1:Z(n+5) holds the header row plus n data rows with spare rows; Value2
            ' returns a 1-based two-dimensional array indexed (row, column).
            xlVal = xlWkSht.Range("A1:Z" & "" & dt.Rows.Count + 5).Value2

            ' Fills the header into row 1; the columns written in the loop must keep the same
            ' order as UeberschriftReport.
            UeberschriftReport(xlVal, prevRow, prevCol)

            ' Data starts in row 2, directly below the header.
            prevRow += 1

            For Each row As DataRow In dt.Rows
                ' Each project row restarts at column 1 and fills 23 columns, A to W.
                prevCol = idxCol

                xlVal(prevRow, prevCol) = row("projnr")
                prevCol += 1

                xlVal(prevRow, prevCol) = row("projektname")
                prevCol += 1

                xlVal(prevRow, prevCol) = row("ident")
                prevCol += 1

                xlVal(prevRow, prevCol) = row("eldatia_id")
                prevCol += 1

                xlVal(prevRow, prevCol) = row("wirtschaftskoerper")
                prevCol += 1

                ' A NULL or empty start date leaves the cell unset; otherwise the value goes
                ' through FMCommon.FromX8Date.
                If Not IsDBNull(row("projektbeginn")) AndAlso row("projektbeginn") <> String.Empty Then xlVal(prevRow, prevCol) = FMCommon.FromX8Date(row("projektbeginn"))
                prevCol += 1

                If Not IsDBNull(row("projektende")) AndAlso row("projektende") <> String.Empty Then xlVal(prevRow, prevCol) = FMCommon.FromX8Date(row("projektende"))
                prevCol += 1

                ' Amounts go through AnzeigeDoubleWerte so Excel receives numbers and empty
                ' strings become blank cells.
                xlVal(prevRow, prevCol) = AnzeigeDoubleWerte(row("schaetzkosten").ToString)
                prevCol += 1

                xlVal(prevRow, prevCol) = row("symbol")
                prevCol += 1

                xlVal(prevRow, prevCol) = row("beschreibung")
                prevCol += 1

                xlVal(prevRow, prevCol) = AnzeigeDoubleWerte(row("auftragssumme").ToString)
                prevCol += 1

                xlVal(prevRow, prevCol) = AnzeigeDoubleWerte(row("auftragssumme2").ToString)
                prevCol += 1

                xlVal(prevRow, prevCol) = AnzeigeDoubleWerte(row("bewilligteSumme").ToString)
                prevCol += 1

                xlVal(prevRow, prevCol) = row("Firmenname1")
                prevCol += 1

                xlVal(prevRow, prevCol) = row("Ansp1")
                prevCol += 1
                xlVal(prevRow, prevCol) = row("Firmenname2")
                prevCol += 1
                xlVal(prevRow, prevCol) = row("Ansp2")
                prevCol += 1

                xlVal(prevRow, prevCol) = row("bewilligungdurch")
                prevCol += 1

                xlVal(prevRow, prevCol) = AnzeigeDoubleWerte(row("bewilligteSumme2").ToString)
                prevCol += 1

                xlVal(prevRow, prevCol) = row("bewilligungdurch2")
                prevCol += 1

                xlVal(prevRow, prevCol) = AnzeigeDoubleWerte(row("auftragssumme3").ToString)
                prevCol += 1

                xlVal(prevRow, prevCol) = AnzeigeDoubleWerte(row("bewilligteSumme3").ToString)
                prevCol += 1

                xlVal(prevRow, prevCol) = row("bewilligungdurch3")
                prevCol += 1

                prevRow += 1

            Next

            'Datenmatrix zurückspielen
            xlWkSht.Range("A1:Z" & "" & dt.Rows.Count + 5).Value2 = xlVal
            xlWkSht.Columns("A:Z").EntireColumn.AutoFit
            xlWkBk.saveas(FileName:=ExcelSpeicherort)

            excelapp.quit()

            ' References are cleared after Quit; any exception in the block is shown through
            ' LogHandler.ShowError and not rethrown.
            xlVal = Nothing
            xlRng = Nothing
            xlWkSht = Nothing
            xlWkBk = Nothing
            excelapp = Nothing

        Catch ex As Exception
            LogHandler.ShowError(GetType(FMProjektLayer), "Fehler beim Report" & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the 23 report headers into one row of the array starting at idxCol; their order must
    ''' match the data columns of ExcelReportAusgabe.
    ''' </summary>
    Public Shared Sub UeberschriftReport(ByRef x As Object,
                                         ByVal idxRow As Integer,
                                         ByVal idxCol As Integer)

        ' idxCol is passed ByVal, so the increments here do not move the caller's column counter.
        Try
            x(idxRow, idxCol) = "Projektnr"
            idxCol += 1
            x(idxRow, idxCol) = "Projektname"
            idxCol += 1
            x(idxRow, idxCol) = "Projektleiter"
            idxCol += 1
            x(idxRow, idxCol) = "ELDATIA_ID"
            idxCol += 1
            x(idxRow, idxCol) = "Wirtschaftskörper"
            idxCol += 1
            x(idxRow, idxCol) = "Baubeginn"
            idxCol += 1
            x(idxRow, idxCol) = "Bauende"
            idxCol += 1
            x(idxRow, idxCol) = "Schätzkosten"
            idxCol += 1
            x(idxRow, idxCol) = "Symbol"
            idxCol += 1
            x(idxRow, idxCol) = "Symbolbeschreibung"
            idxCol += 1
            x(idxRow, idxCol) = "Auftragssumme"
            idxCol += 1
            x(idxRow, idxCol) = "Auftragssumme 2"
            idxCol += 1
            x(idxRow, idxCol) = "Bewilligte Summe"
            idxCol += 1
            x(idxRow, idxCol) = "Firma 1"
            idxCol += 1
            x(idxRow, idxCol) = "Ansprechpartner 1"
            idxCol += 1
            x(idxRow, idxCol) = "Firma 2"
            idxCol += 1
            x(idxRow, idxCol) = "Ansprechpartner 2"
            idxCol += 1
            x(idxRow, idxCol) = "Bewilligung durch"
            idxCol += 1
            x(idxRow, idxCol) = "Bewilligte Summe 2"
            idxCol += 1
            x(idxRow, idxCol) = "Bewilligung durch 2"
            idxCol += 1
            x(idxRow, idxCol) = "Auftragssumme 3"
            idxCol += 1
            x(idxRow, idxCol) = "Bewilligte Summe 3"
            idxCol += 1
            x(idxRow, idxCol) = "Bewilligung durch 3"
            idxCol += 1

        Catch ex As Exception


            LogHandler.ShowError(GetType(FMProjektLayer), "Fehler beim Report/Überschrift" & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Converts a text amount for the report: an empty string stays "", anything else goes through
    ''' CDbl, which parses using the current culture.
    ''' </summary>
    Public Shared Function AnzeigeDoubleWerte(ByVal Wert As String)

        Dim result As Object

        Try

            If Wert = String.Empty Then
                result = ""
            Else
                result = CDbl(Wert)
            End If

            Return result
        Catch ex As Exception
            LogHandler.ShowError(GetType(FMProjektLayer), " " & vbCrLf & ex.Message, ex)
            Return Nothing
        End Try

    End Function

    '**************************************Milestone Matrix******************************

    Public Shared Function GetProjektMatrixFilter(ByVal ds As TORTERIODataSource, Optional showDeleted As Boolean = False) As DataTable

        ' Lists, for a filter, only projects that have at least one milestone assignment under
        ' MilestoneToProjektAssignUid, sorted by name.
        Dim query As String = "select AutoID [VALUE], Projektname DISPLAY" & vbCrLf

        query &= "from [dbo].[T_BAUP_PROJEKTDATEN] p" & vbCrLf
        query &= "where p.AutoID in" & vbCrLf
        query &= "(" & vbCrLf
        query &= vbTab & "select ID2 from [dbo].[T_BAUP_MILESTONE_ASSIGNS] ass where ass.XID=@xid" & vbCrLf
        query &= ")" & vbCrLf
        query &= "order by p.Projektname" & vbCrLf

        Dim dt = ds.RunQuery(query, ds.GetNewParameter("@xid", MilestoneToProjektAssignUid))

        ' Captions give the VALUE and DISPLAY columns readable headers for the consumer of the
        ' table.
        dt.Columns("VALUE").Caption = "Projekt Nr."
        dt.Columns("DISPLAY").Caption = "Projektname"

        Return dt

    End Function

    ''' <summary>
    ''' Returns top-level milestones (no parent), leaving out those soft-deleted with STATUS 30
    ''' unless showDeleted is set.
    ''' </summary>
    Public Shared Function GetMileStones(ByVal ds As TORTERIODataSource, Optional showDeleted As Boolean = False) As DataTable

        Dim query As String = "select * from T_BAUP_MILESTONE" & vbCrLf
        query &= "where parent_UID is null" & vbCrLf
        If Not showDeleted Then
            query &= "and STATUS <> 30" & vbCrLf
        End If
        query &= "order by MILESTONE" & vbCrLf

        Return ds.RunQuery(query)

    End Function

    ''' <summary>
    ''' Returns the child milestones of one parent, ordered by input assistance text, with the same
    ''' STATUS 30 filter.
    ''' </summary>
    Public Shared Function GetSubMileStones(ByVal ds As TORTERIODataSource, ByVal parentUid As Guid, Optional showDeleted As Boolean = False) As DataTable

        Dim query As String = "select * from T_BAUP_MILESTONE" & vbCrLf
        query &= "where parent_UID = @pid" & vbCrLf
        If Not showDeleted Then
            query &= "and STATUS <> 30" & vbCrLf
        End If
        query &= "order by INPUT_ASSISTANCE" & vbCrLf

        Return ds.RunQuery(query, ds.GetNewParameter("pid", parentUid))
    End Function

    ''' <summary>
    ''' Returns the active sub-milestones of every milestone assigned to the project, shown as
    ''' "Milestone - Input assistance" with the child's UID as value.
    ''' </summary>
    Public Shared Function GetMileStonesForMatrix(ByVal ds As TORTERIODataSource, ByVal projectID As Integer, Optional showDeleted As Boolean = False) As DataTable

        Dim query As String = "select  (isnull(m.MILESTONE,'') + ' - ' + isnull(sm.INPUT_ASSISTANCE,'')) DISPLAY ,sm.UID as VALUE" & vbCrLf
        query &= "from T_BAUP_MILESTONE m" & vbCrLf
        query &= "inner join [dbo].[T_BAUP_MILESTONE_ASSIGNS] ass on m.UID = ass.ID1 and ass.XID=@xid and ass.ID2 = @pid" & vbCrLf
        ' The STATUS 30 filter on the child is in the join, so deleted children are always
        ' excluded regardless of showDeleted.
        query &= "left  join T_BAUP_MILESTONE sm on m.UID = sm.PARENT_UID and sm.STATUS <> 30" & vbCrLf
        ' Requiring a child UID turns the left join into an inner one, so an assigned milestone
        ' without active children does not appear.
        query &= "where sm.UID is not null" & vbCrLf
        If Not showDeleted Then
            query &= "and m.STATUS <> 30" & vbCrLf
        End If
        query &= "order by (isnull(m.MILESTONE,'') + ' - ' + isnull(sm.INPUT_ASSISTANCE,''))" & vbCrLf


        Return ds.RunQuery(query, ds.GetNewParameter("@pid", projectID), ds.GetNewParameter("@xid", MilestoneToProjektAssignUid))
    End Function

    Public Shared Function GetMileStonesProjektAssign(ByVal ds As TORTERIODataSource, ByVal projId As Integer) As DataTable
        ' Returns all active milestones of both levels with a Checked flag of 1 where the project
        ' already has an assignment, children shown indented under their parent.
        Dim query As String = "select (case when ms.id is null then 0 else 1 end) as Checked, " &
            "(case when m.PARENT_UID is null then m.MILESTONE else " & " '        ' + char(149) + m.INPUT_ASSISTANCE end) DisplayName, m.*,ms.* " & vbCrLf 'char(149) = bulet listings "•" 
        query &= "from [dbo].[T_BAUP_MILESTONE] m" & vbCrLf
        query &= "left join [dbo].[T_BAUP_MILESTONE] p on m.PARENT_UID = p.UID" & vbCrLf
        query &= "left join [dbo].[T_BAUP_MILESTONE_ASSIGNS] ms on ms.xid = @xid and ms.id1 = m.uid and ms.id2 = @prid" & vbCrLf
        ' A child whose parent has STATUS 30 is also hidden; a missing parent counts as status 10
        ' and passes.
        query &= "where m.status <> 30 and isnull(p.STATUS,10) <> 30  --and m.PARENT_UID is null" & vbCrLf

        ' Sort key example: parent "Bau" gives "Bau ", its child "Abnahme" gives "Bau Abnahme" and
        ' a child with empty text gives "Bau _", so every parent sorts before its children.
        ' Milestones without a name sort last under "zzz".
        query &= "order by COALESCE(NULLIF(p.MILESTONE,''), COALESCE(NULLIF(m.MILESTONE,''),'zzz')) + ' ' + COALESCE(NULLIF(m.INPUT_ASSISTANCE,''), case when p.uid is null then '' else '_' end)" & vbCrLf


        Return ds.RunQuery(query, ds.GetNewParameter("@xid", MilestoneToProjektAssignUid), ds.GetNewParameter("@prid", projId))
    End Function

    Public Shared Function DeleteMileStone(ByVal ds As TORTERIODataSource, ByVal msUid As Guid) As DataTable
        ' Deletion is soft: STATUS becomes 30, which the queries above filter out, and children
        ' are not updated.
        Dim query As String = "update T_BAUP_MILESTONE set STATUS = 30 where UID = @uid"
        Return ds.RunQuery(query, ds.GetNewParameter("@uid", msUid))
    End Function

    ''' <summary>
    ''' Inserts the milestone when the row's UID is NULL and updates it otherwise, returning the UID
    ''' in both cases.
    ''' </summary>
    Public Shared Function InsertUpdateMileStone(ByVal ds As TORTERIODataSource, ByVal row As DataRow) As Guid

        Dim uid As Guid = If(IsDBNull(row("UID")), Guid.Empty, row("UID"))
        Dim updater As New InsertUpateManager(ds, "T_BAUP_MILESTONE")

        updater.AddDataParameter("MILESTONE", row("MILESTONE"))
        updater.AddDataParameter("CONDITION", row("CONDITION"))
        updater.AddDataParameter("INPUT_ASSISTANCE", row("INPUT_ASSISTANCE"))
        updater.AddDataParameter("MIN", row("MIN"))
        updater.AddDataParameter("MAX", row("MAX"))
        updater.AddDataParameter("DESCRIPTION", row("DESCRIPTION"))
        ' A NULL status is saved as 10.
        updater.AddDataParameter("STATUS", If(IsDBNull(row("STATUS")), 10, row("STATUS")))
        updater.AddDataParameter("CHDAT", Now())
        updater.AddDataParameter("CHUID", PlugInManager.Instance().SecurityProvider.CurrentUser.ID())
        updater.AddDataParameter("PARENT_UID", row("PARENT_UID"))

        ' New rows get a fresh Guid and creation fields; updates keep the creation fields and only
        ' refresh the change fields set above.
        If uid = Guid.Empty Then
            uid = Guid.NewGuid()
            updater.AddDataParameter("UID", uid)
            updater.AddDataParameter("CRDAT", Now())
            updater.AddDataParameter("CRUID", PlugInManager.Instance().SecurityProvider.CurrentUser.ID())
            updater.PerformInsert()
        Else
            updater.AddWhereParameter("UID", row("UID"))
            updater.PerformUpdate()
        End If

        Return uid

    End Function

    ''' <summary>
    ''' Replaces the project's milestone assignments: all existing ones under
    ''' MilestoneToProjektAssignUid are deleted, then one row is inserted per checked row.
    ''' </summary>
    Public Shared Sub InsertUpdateMileStoneAssign(ByVal ds As TORTERIODataSource, ByVal assigns As DataTable, ByVal projId As Integer)

        'erst alles löschen..
        Dim query As String = "delete from T_BAUP_MILESTONE_ASSIGNS" + vbCrLf
        query &= "where XID = @xid and ID2 = @id2" & vbCrLf
        ds.RunQuery(query, ds.GetNewParameter("@xid", MilestoneToProjektAssignUid), ds.GetNewParameter("@id2", projId))

        'und die checked wieder eintragen
        Dim checkedAssigns() As DataRow = assigns.Select("checked = 1")

        If Not checkedAssigns Is Nothing AndAlso checkedAssigns.Count > 0 Then

            query = "Insert into T_BAUP_MILESTONE_ASSIGNS (XID,ID1,ID2,DUE_DATE) values(@xid,@id1,@id2,@ddate)"

            For Each assign As DataRow In checkedAssigns

                ' Each checked milestone's UID goes into ID1 and the project id into ID2, together
                ' with its due date.
                ds.RunQuery(query, ds.GetNewParameter("@xid", MilestoneToProjektAssignUid),
                                   ds.GetNewParameter("@id2", projId),
                                   ds.GetNewParameter("@id1", assign("UID")),
                                   ds.GetNewParameter("@ddate", assign("DUE_DATE")))
            Next
        End If

    End Sub

    ''' <summary>
    ''' Joins the names of the given project ids with ", ", skipping ids whose name is blank; a null
    ''' or empty list returns an empty string.
    ''' </summary>
    Public Shared Function BauProjectIdsToNames(ByVal ds As TORTERIODataSource, ByVal bauprojektIDs As List(Of Integer)) As String
        Dim result As String = String.Empty

        If bauprojektIDs?.Count > 0 Then
            Dim u2n = New ProjectIdToNameConverter(ds)
            Const delim = ", "
            For Each pid In bauprojektIDs
                Dim n = u2n.Convert(pid, GetType(String), Nothing, Nothing)
                If Not String.IsNullOrWhiteSpace(n) Then
                    result &= delim & n
                End If
            Next
            If result.StartsWith(delim) Then
                ' The loop prefixes every name with the delimiter, so ids with names "A" and "B"
                ' give ", A, B", trimmed here to "A, B".
                result = result.Substring(delim.Length)
            End If
        End If
        Return result

    End Function

End Class
