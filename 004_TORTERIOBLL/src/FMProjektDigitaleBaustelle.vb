' Reads and writes project data in three tables: the master row in T_BAUP_PROJEKTDATEN, named
' groups in T_BAUP_GROUPS, and per-project, per-group assignments in T_BAUP_PROJECT_ASSIGN. Each
' assignment type keeps a semicolon-separated id list in assign_value. Getters such as
' GetProjektFirmen fetch that list through GetAssignValue and then resolve it against the matching
' table via dbo.spSplitString. SetOrUpdateAssignValue writes the list back, and both sides address
' a row without a group with Guid.Empty. Other helpers narrow the project list from
' FMBauDoku.GetProjectNrs by the current user's membership, Users assignments and security
' policies.
Imports System.Data.Common
Imports TORTERIO.BLL.WebApiBase

Public Class FMProjektDigitaleBaustelle

    Public Const ProvidedName As String = "ProjektmanagementDigitaleBaustelle"
    Public Const ProvidedNameAtuomRechte As String = "ProjektmanagementDigitaleBaustelleAutomRechte"


    ''' <summary>
    ''' Assignment kinds. The member name, via ToString, is the text stored in and compared against
    ''' the assign_type column, so renaming a member makes existing rows of that type unreachable.
    ''' Invalid comes first, so the default value 0 maps to it rather than to a real type.
    ''' </summary>
    <WebDataType>
    Public Enum ProjektMgmtAssignTypes
        Invalid
        FMSProjects
        Users
        Firmen
        MaskControls
        Ansprechpersonen
        Postfaecher
    End Enum

    ''' <summary>
    ''' Returns the raw assign_value list for one project, group and type, with a NULL value turned
    ''' into '' by isnull. Stored NULL groups are folded to the zero GUID, so passing Guid.Empty
    ''' selects the ungrouped row. That is the same row SetOrUpdateAssignValue writes when its group
    ''' is Nothing or empty.
    ''' </summary>
    Public Shared Function GetAssignValue(ds As XMLStructure.TORTERIODataSource, projectID As Integer, groupUid As Guid, key As ProjektMgmtAssignTypes) As String
        Return ds.GetValue("select isnull(assign_value,'') from T_BAUP_PROJECT_ASSIGN where project_id = @projectId and assign_type = @assType and isnull(PROJECT_GROUP,'00000000-0000-0000-0000-000000000000') = @group",
                              ds.GetNewParameter("@projectId", projectID),
                              ds.GetNewParameter("@assType", key.ToString),
                              ds.GetNewParameter("@group", groupUid))
    End Function

    ''' <summary>
    ''' Returns the first row of the joined master data, or Nothing when no project has this AutoID.
    ''' Projektleiter is joined to the employee view after all ';' are stripped, so a stored '4711;'
    ''' matches the person with Id 4711. The FMS person is joined only on its record with DVERNR
    ''' '1'.
    ''' </summary>
    <WebFunction("digitaleBaustelle", SecurityFuncName:="IsAllowedProjekt", SecurityFuncType:=GetType(FMProjektLayer))>
    Public Shared Function GetProjektStammdaten(ds As XMLStructure.TORTERIODataSource, <SecurableProjectID> projectID As Integer) As DataRow

        ' The project dates are stored in the form read by dbo.FromX14Date and converted back
        ' here. The last column joins description and RKV_ID, e.g. 'Haus A (100200)'; CONCAT
        ' treats a NULL from the left join as empty, giving ' (100200)'.
        Dim sql = "select projekt.RKV_ID, per.Email as projektleiteremail, fms.FNAM as nachname, fms.VNAM as vorname,fms.IDENT fmsident, projekt.bauleiter_vollstaendig,
			per.Handy as projektleitertelefon, 
			dbo.FromX14Date(projekt.Projektbeginn) as Projektbeginn,
			dbo.FromX14Date(projekt.Projektende) as Projektende,
			projekt.Projektname,
			projekt.Projektleiter,
			projekt.Bemerkung,
			projekt.Kategorie,
			projekt.AutoID,
			projekt.Projektnr,
			lig.Wirtschaftskoerper as Liegenschaft_Beschreibung
			,CONCAT( lig.Wirtschaftskoerper, ' (', projekt.RKV_ID,')') as Liegenschaft_Beschreibung_RKVId
			from T_BAUP_PROJEKTDATEN as projekt 
			left join T_telvz_vwMitarbeiterErw as per on  per.Id = replace(projekt.Projektleiter,';','')
			left join T_FMS_Person fms on fms.PNR = per.Id and fms.DVERNR = '1'
			left join T_LIEGENSCHAFT lig on projekt.RKV_ID = lig.LIEGID
			where projekt.AutoID = @projectId"
        Dim dt = ds.RunQuery(sql, ds.GetNewParameter("@projectId", projectID))
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then Return dt.Rows(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Overwrites only Projektbeginn, Projektende, RKV_ID, Projektname and Projektleiter of the row
    ''' whose AutoID is projectID; other columns stay as they are. A date left Nothing clears its
    ''' column rather than keeping the old value, so callers must send every field they want to
    ''' keep.
    ''' </summary>
    <WebFunction("digitaleBaustelle", SecurityFuncName:="IsAllowedProjektWrite", SecurityFuncType:=GetType(FMProjektLayer))>
    Public Shared Sub SaveProjektStammdaten(ds As XMLStructure.TORTERIODataSource, <SecurableProjectID> projectID As Integer, projektDaten As ProjektMgmtStammdaten)
        Dim man As New InsertUpateManager(ds, "T_BAUP_PROJEKTDATEN")
        ' The cast to Object gives both branches of If a common type, since DBNull and the
        ' converted date have none.
        man.AddDataParameter("Projektbeginn", If(projektDaten.Projektbeginn Is Nothing, DBNull.Value, CType(FMCommon.ToX14Date(projektDaten.Projektbeginn.Value), Object)))
        man.AddDataParameter("Projektende", If(projektDaten.Projektende Is Nothing, DBNull.Value, CType(FMCommon.ToX14Date(projektDaten.Projektende.Value), Object)))
        man.AddDataParameter("RKV_ID", projektDaten.RKV_ID)
        man.AddDataParameter("Projektname", projektDaten.Projektname)
        man.AddDataParameter("Projektleiter", projektDaten.Projektleiter)
        man.AddWhereParameter("AutoID", projectID)
        man.PerformUpdate()

    End Sub

    ''' <summary>
    ''' Returns contact persons whose AutoID appears in the group's Ansprechpersonen list, joined
    ''' with their company. It returns Nothing, not an empty table, when the list is missing or
    ''' blank, so callers have to test for Nothing.
    ''' </summary>
    <WebFunction("digitaleBaustelle", SecurityFuncName:="IsAllowedProjekt", SecurityFuncType:=GetType(FMProjektLayer))>
    Public Shared Function GetProjektAnsprechpersonen(ds As XMLStructure.TORTERIODataSource, <SecurableProjectID> projectID As Integer, projektGroupUID As Guid) As DataTable
        Dim dt As DataTable = Nothing
        Dim strAssign As String = GetAssignValue(ds, projectID, projektGroupUID, ProjektMgmtAssignTypes.Ansprechpersonen)
        If Not String.IsNullOrWhiteSpace(strAssign) Then
            ' The list is split on ';' by dbo.spSplitString and its PNR column is matched against
            ' the contact AutoID.
            Dim sqlAnsp = "SELECT fw.Firma, fwansp.FirmenID, fw.Gewerk, Ansprechperson, fwansp.Email, Telefon, Mobil, fwansp.AutoID As AnspID
                                            From T_FIRMENVERWALTUNG_ANSPRECHPARTNER fwansp
                                            Inner Join T_FIRMENVERWALTUNG fw On FirmenID = fw.AutoId
                                            WHERE fwansp.AutoID IN (select PNR from dbo.spSplitString(@assvalue,';'))"
            dt = ds.RunQuery(sqlAnsp, ds.GetNewParameter("@assvalue", strAssign))
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Same flow and query as GetProjektAnsprechpersonen, but the ids come from the Postfaecher
    ''' assignment and are resolved against the same contact and company tables.
    ''' </summary>
    <WebFunction("digitaleBaustelle", SecurityFuncName:="IsAllowedProjekt", SecurityFuncType:=GetType(FMProjektLayer))>
    Public Shared Function GetProjektPostfaecher(ds As XMLStructure.TORTERIODataSource, <SecurableProjectID> projectID As Integer, projektGroupUID As Guid) As DataTable
        Dim dt As DataTable = Nothing
        Dim strAssign As String = GetAssignValue(ds, projectID, projektGroupUID, ProjektMgmtAssignTypes.Postfaecher)
        If Not String.IsNullOrWhiteSpace(strAssign) Then
            Dim sqlAnsp = "SELECT fw.Firma, fwansp.FirmenID, fw.Gewerk, Ansprechperson, fwansp.Email, Telefon, Mobil, fwansp.AutoID As AnspID
                                            From T_FIRMENVERWALTUNG_ANSPRECHPARTNER fwansp
                                            Inner Join T_FIRMENVERWALTUNG fw On FirmenID = fw.AutoId
                                            WHERE fwansp.AutoID IN (select PNR from dbo.spSplitString(@assvalue,';'))"
            dt = ds.RunQuery(sqlAnsp, ds.GetNewParameter("@assvalue", strAssign))
        End If
        Return dt
    End Function
    ''' <summary>
    ''' Builds a one-column table whose DocRKVID joins RKV_ID, '-000-' and Projektnr; for example,
    ''' 100200 and 17 give '100200-000-17'. An unknown project yields an empty table.
    ''' </summary>
    <WebFunction("digitaleBaustelle", SecurityFuncName:="IsAllowedProjekt", SecurityFuncType:=GetType(FMProjektLayer))>
    Public Shared Function GetProjektDocId(ds As XMLStructure.TORTERIODataSource, <SecurableProjectID> projectID As Integer) As DataTable

        Dim sql = "select  top(1) CONCAT(RKV_ID, '-000-', projektnr) DocRKVID From T_BAUP_PROJEKTDATEN where AutoID = @projectId"

        Return ds.RunQuery(sql, ds.GetNewParameter("@projectId", projectID))
    End Function

    ''' <summary>
    ''' Resolves the Firmen list into company rows sorted by Firma, or returns Nothing when no list
    ''' is stored.
    ''' </summary>
    <WebFunction("digitaleBaustelle", SecurityFuncName:="IsAllowedProjekt", SecurityFuncType:=GetType(FMProjektLayer))>
    Public Shared Function GetProjektFirmen(ds As XMLStructure.TORTERIODataSource, <SecurableProjectID> projectID As Integer, projektGroupUID As Guid) As DataTable
        Dim dt As DataTable = Nothing
        Dim strAssign As String = GetAssignValue(ds, projectID, projektGroupUID, ProjektMgmtAssignTypes.Firmen)
        If Not String.IsNullOrWhiteSpace(strAssign) Then

            Dim sql = "SELECT fw.Autoid AS FirmenID, fw.Firma, fw.Gewerk, fw.Adresse
                                          FROM T_FIRMENVERWALTUNG fw
                                          WHERE fw.Autoid IN (select PNR from dbo.spSplitString(@assvalue,';')) 
                                          order by fw.Firma"
            dt = ds.RunQuery(sql, ds.GetNewParameter("@assvalue", strAssign))
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Resolves the Users list into ixUser rows with Id renamed to UserID, or returns Nothing when
    ''' no list is stored.
    ''' </summary>
    <WebFunction("digitaleBaustelle", SecurityFuncName:="IsAllowedProjekt", SecurityFuncType:=GetType(FMProjektLayer))>
    Public Shared Function GetProjektUser(ds As XMLStructure.TORTERIODataSource, <SecurableProjectID> projectID As Integer, projektGroupUID As Guid) As DataTable
        Dim dt As DataTable = Nothing
        Dim strAssign As String = GetAssignValue(ds, projectID, projektGroupUID, ProjektMgmtAssignTypes.Users)
        If Not String.IsNullOrWhiteSpace(strAssign) Then
            Dim sql = "SELECT id As UserID, [User], Name FROM ixUser WHERE Id IN (select PNR from dbo.spSplitString(@assvalue,';'))"
            dt = ds.RunQuery(sql, ds.GetNewParameter("@assvalue", strAssign))
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Resolves the FMSProjects list into fmsProject rows ordered by LIEGID. The property is found
    ''' by matching the first six characters of RKV_KEY, so key '100200-01' joins LIEGID '100200'. A
    ''' key without a match still appears, with NULL property columns, through the left join.
    ''' </summary>
    <WebFunction("digitaleBaustelle", SecurityFuncName:="IsAllowedProjekt", SecurityFuncType:=GetType(FMProjektLayer))>
    Public Shared Function GetProjektPlane(ds As XMLStructure.TORTERIODataSource, <SecurableProjectID> projectid As Integer, groupUid As Guid) As DataTable
        Dim dt As DataTable = Nothing
        Dim strAssign As String = GetAssignValue(ds, projectid, groupUid, ProjektMgmtAssignTypes.FMSProjects)
        If Not String.IsNullOrWhiteSpace(strAssign) Then
            Dim sql = "
				SELECT fmsp.Id, lieg.LIEGID, lieg.Wirtschaftskoerper, fmsp.Name, fmsp.DWF, fmsp.RKV_KEY FROM fmsProject fmsp
				LEFT JOIN T_LIEGENSCHAFT lieg ON LEFT(fmsp.RKV_KEY, 6) = lieg.LIEGID WHERE fmsp.Id IN (select PNR from dbo.spSplitString(@assvalue,';'))
				Order by lieg.LIEGID"
            dt = ds.RunQuery(sql, ds.GetNewParameter("@assvalue", strAssign))
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Returns the assigned FMS projects plus all their ancestors, limited to the groups the user
    ''' has in the project. The recursive CTE starts at every project that has a parent, tags it
    ''' with its own ID as GrandParentId and climbs ParentID links keeping that tag. The filter
    ''' keeps chains whose start is assigned: assigned 30 under 20 under root 10 yields 30, 20 and
    ''' 10. An assigned project with ParentID NULL or 0 is never a start row, so it yields nothing.
    ''' </summary>
    Public Shared Function GetFmsProjectsList(ds As XMLStructure.TORTERIODataSource, userId As Integer, projectID As Integer?) As DataTable
        Dim strSql As String
        strSql = "													
													WITH cte (ID, ParentID, RKV_KEY, Depth, GrandParentId) as
													(
															SELECT ID, ParentID, RKV_KEY , 0 Depth, ID as GrandParentId
															FROM fmsProject aroot
															WHERE not (aroot.ParentID is null or aroot.ParentID = 0)

															UNION ALL

															SELECT asub.ID, asub.ParentID, asub.RKV_KEY, cte.Depth + 1, cte.GrandParentId
															FROM cte
															INNER JOIN  fmsProject AS asub ON cte.ParentID = asub.Id
													)


													select distinct cte.ID,cte.RKV_KEY from cte
													where GrandParentId in 
													(
															select distinct fmsProj.Id
															from  T_BAUP_PROJECT_ASSIGN asg
															cross apply dbo.spSplitString(asg.assign_value,';') asgSplit
															left join fmsProject fmsProj on fmsProj.id = asgSplit.PNR
															where (asg.project_id = @projectId or asg.project_Id = null) and asg.assign_type = @assType and isnull(asg.project_group, '00000000-0000-0000-0000-000000000000') 
															in (select isnull(GRROUP_UID,'00000000-0000-0000-0000-000000000000') from fn_BAUP_PROJECT_USER_GROUPS(@projectId, @userId))
													);
													"

        ' A Nothing projectID is sent as DBNull. The user's groups come from
        ' fn_BAUP_PROJECT_USER_GROUPS for the same project and user, with NULL groups folded to
        ' the zero GUID on both sides of the IN.
        Return ds.RunQuery(strSql, ds.GetNewParameter("@projectId", If(projectID Is Nothing, DBNull.Value, CType(projectID, Object))), ds.GetNewParameter("@assType", ProjektMgmtAssignTypes.FMSProjects.ToString), ds.GetNewParameter("@userId", userId))
    End Function

    ''' <summary>
    ''' Lists the distinct project ids whose Users assignment value equals the user id as a whole
    ''' value. The type literal is the enum name, the same text SetOrUpdateAssignValue writes.
    ''' </summary>
    Public Shared Function GetProjectsFromUser(ds As XMLStructure.TORTERIODataSource, userId As Integer) As DataTable
        Dim strSql As String
        strSql = $"select DISTINCT PROJECT_ID from Q_BAUP_PROJECT_ASSIGN qproj
where qproj.ASSIGN_TYPE = '{ProjektMgmtAssignTypes.Users.ToString}' and ASSIGN_VALUE = @userid"
        Return ds.RunQuery(strSql, ds.GetNewParameter("@userid", userId))
    End Function

    Public Shared Function GetGroupsFromUser(ds As XMLStructure.TORTERIODataSource, userId As Integer, projectID As Integer?) As DataTable
        Dim strSql As String
        strSql = $"select PROJECT_GROUP from Q_BAUP_PROJECT_ASSIGN qproj
where qproj.ASSIGN_TYPE = '{ProjektMgmtAssignTypes.Users.ToString}' and ASSIGN_VALUE = @userid and (PROJECT_ID = @projID or @projID is null) and PROJECT_GROUP is not null"
        Return ds.RunQuery(strSql, ds.GetNewParameter("@userid", userId), ds.GetNewParameter("@projID", If(projectID Is Nothing, DBNull.Value, CType(projectID, Object))))

    End Function

    ''' <summary>
    ''' Takes the first group from GetGroupsFromUser, or returns Guid.Empty when there is none or
    ''' the value is blank. With several groups the pick follows row order, since the query has no
    ''' ORDER BY.
    ''' </summary>
    Public Shared Function GetGroupFromUser(ds As XMLStructure.TORTERIODataSource, userId As Integer, projectID As Integer?) As Guid
        Dim ret As New Guid
        Dim groupTable As DataTable = GetGroupsFromUser(ds, userId, projectID)
        ' A Nothing table makes the ?. comparison Nothing, which If treats as False, so Guid.Empty
        ' is returned.
        If groupTable?.Rows.Count > 0 AndAlso Not String.IsNullOrWhiteSpace(groupTable.Rows(0)("PROJECT_GROUP").ToString) Then
            ret = groupTable.Rows(0)("PROJECT_GROUP")
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Keeps the projects from FMBauDoku.GetProjectNrs that the current user is linked to. A
    ''' project stays if veranw_pnr equals the user's PNR, if Projektleiter or Beteiligte contains
    ''' the PNR followed by ';', or if its AutoID is among the user's Users assignments.
    ''' </summary>
    Public Shared Function GetProjectsMitglied(ds As XMLStructure.TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, Optional liegId As String = Nothing) As DataTable
        Dim tabelleProjekte = FMBauDoku.GetProjectNrs(ds, liegId)

        If tabelleProjekte?.Rows.Count > 0 Then

            Dim dtBerechtigungenLiegenschaften = GetProjectsFromUser(ds, security.CurrentUser.ID)

            ' Holds the assigned project ids so each project row is checked with one Contains
            ' call.
            Dim listLiegenschaft As New HashSet(Of Integer)

            If dtBerechtigungenLiegenschaften.Rows.Count > 0 Then
                For Each dr In dtBerechtigungenLiegenschaften.Rows
                    If Not listLiegenschaft.Contains(dr("PROJECT_ID")) Then listLiegenschaft.Add(dr("PROJECT_ID"))
                Next
            End If

            ' Like '*4711;*' matches '0815;4711;' but not a bare '4711', so each stored entry
            ' needs its trailing ';'. With no Users assignment at all, the last clause is true and
            ' only the person checks decide removal.
            Dim listDataRowToRemove = (From tProjekt In tabelleProjekte.Rows
                                            Where tProjekt("veranw_pnr").ToString <> security.CurrentUser.PNR _
                                                AndAlso Not tProjekt("Projektleiter").ToString Like "*" & security.CurrentUser.PNR & ";*" _
                                                AndAlso Not tProjekt("Beteiligte").ToString Like "*" & security.CurrentUser.PNR & ";*" _
                                                AndAlso (listLiegenschaft.Count <= 0 OrElse Not listLiegenschaft.Contains(tProjekt("AutoID")))
                                            Select tProjekt)

            If listDataRowToRemove?.Count > 0 Then
                For Each dataRow As DataRow In listDataRowToRemove
                    dataRow.Delete()
                Next
            End If
            ' Delete only marks rows as deleted; AcceptChanges removes them, so the returned table
            ' holds just the kept rows and no pending deletions.
            tabelleProjekte.AcceptChanges()
        End If
        Return tabelleProjekte
    End Function

    ''' <summary>
    ''' Filters GetProjectNrs by policy and returns only Projektnr, Projektname and ProjektDisplay.
    ''' At a Baudokumentation GroupLevel of 100 or below every project is kept. Above 100 each
    ''' project needs read rights in the Projektmanagement policy for its RKV_ID.
    ''' </summary>
    Public Shared Function GetProjectsBerechtigt(ds As XMLStructure.TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, Optional liegId As String = Nothing) As DataTable
        Dim tabelleProjekte = FMBauDoku.GetProjectNrs(ds, liegId)

        If tabelleProjekte?.Rows.Count > 0 Then
            Dim secPolicy = security.GetInheritedSecPolicy("Baudokumentation")

            If secPolicy.GroupLevel > 100 Then
                For Each dataRow As DataRow In tabelleProjekte.Rows
                    ' The project-dependent policy is resolved per row from RKV_ID, so rows
                    ' sharing an RKV_ID get the same decision.
                    Dim projektSec = security.GetInheritedSecPolicyProjectDependend("Projektmanagement", dataRow("RKV_ID").ToString)

                    If projektSec.AllowRead = False Then
                        dataRow.Delete()
                    End If
                Next
                ' This removes the unreadable rows before the query below reads their columns,
                ' since reading a column of a deleted DataRow throws.
                tabelleProjekte.AcceptChanges()

                If secPolicy.GroupLevel >= 600 Then

                    Dim dtBerechtigungenLiegenschaften = GetProjectsFromUser(ds, security.CurrentUser.ID)

                    Dim listLiegenschaft As New HashSet(Of Integer)

                    If dtBerechtigungenLiegenschaften.Rows.Count > 0 Then
                        For Each dr In dtBerechtigungenLiegenschaften.Rows
                            If Not listLiegenschaft.Contains(dr("PROJECT_ID")) Then listLiegenschaft.Add(dr("PROJECT_ID"))
                        Next
                    End If

                    ' Unlike GetProjectsMitglied, membership through veranw_pnr, Projektleiter or
                    ' Beteiligte is required here. A non-empty Users assignment list narrows the
                    ' result further instead of adding projects.
                    Dim listDataRowToRemove = (From tProjekt In tabelleProjekte.Rows
                                               Where Not (tProjekt("veranw_pnr").ToString = security.CurrentUser.PNR OrElse tProjekt("Projektleiter").ToString Like "*" & security.CurrentUser.PNR & ";*" OrElse tProjekt("Beteiligte").ToString Like "*" & security.CurrentUser.PNR & ";*") _
                                           OrElse (listLiegenschaft.Count > 0 AndAlso Not listLiegenschaft.Contains(tProjekt("AutoID")))
                                               Select tProjekt)

                    If listDataRowToRemove?.Count > 0 Then
                        For Each dataRow As DataRow In listDataRowToRemove
                            dataRow.Delete()
                        Next
                    End If
                End If
                tabelleProjekte.AcceptChanges()
            End If

            ' Runs at every level, including 100 and below, and keeps one row per remaining
            ' project in view order. ToTable throws if GetProjectNrs lacks any of these three
            ' columns.
            tabelleProjekte = tabelleProjekte.DefaultView.ToTable(tabelleProjekte.TableName,
                                                                  False,
                                                                  "Projektnr", "Projektname", "ProjektDisplay")
        End If
        Return tabelleProjekte
    End Function

    ''' <summary>
    ''' Returns one MaskControls value for project and group. Unlike GetAssignValue, the group is
    ''' compared directly without folding NULL, and TOP 1 takes a single row if several exist.
    ''' </summary>
    Public Shared Function GetMaskControls(ds As XMLStructure.TORTERIODataSource, projectid As Integer, groupUid As Guid?) As String
        Return ds.GetValue("Select TOP 1 ASSIGN_VALUE From T_BAUP_PROJECT_ASSIGN Where ASSIGN_TYPE = 'MaskControls' AND PROJECT_ID = @projektid and PROJECT_GROUP = @pgroup", ds.GetNewParameter("@projektId", projectid), ds.GetNewParameter("@pgroup", If(groupUid Is Nothing, DBNull.Value, CType(groupUid, Object))))
    End Function

    ''' <summary>
    ''' With groupGUID equal to Guid.Empty it inserts a group with a fresh GUID, the project id and
    ''' AddCRParameters for userId. Otherwise it renames the group matching both project and GUID,
    ''' with AddCHParameters. It returns the GUID used, so a caller creating a group learns its new
    ''' key.
    ''' </summary>
    Public Shared Function SetOrUpdateProjectGroup(ds As XMLStructure.TORTERIODataSource, userId As Integer, projectId As Integer, groupGUID As Guid, name As String) As Guid

        Dim manager As New InsertUpateManager(ds, "T_BAUP_GROUPS")
        manager.AddDataParameter("Name", name)

        If groupGUID = Guid.Empty Then
            groupGUID = Guid.NewGuid
            manager.AddCRParameters(userId)
            manager.AddDataParameter("PROJECT_ID", projectId)
            manager.AddDataParameter("GROUP_UID", groupGUID)
            manager.PerformInsert()
        Else
            manager.AddCHParameters(userId)
            ' The project id is part of the filter, so a GUID belonging to another project updates
            ' no row.
            manager.AddWhereParameter("PROJECT_ID", projectId)
            manager.AddWhereParameter("GROUP_UID", groupGUID)
            manager.PerformUpdate()
        End If

        Return groupGUID
    End Function

    ''' <summary>
    ''' Passes Guid.Empty so SetOrUpdateProjectGroup inserts. The new GUID it returns is discarded,
    ''' so callers must reload the groups to learn it.
    ''' </summary>
    <WebFunction("digitaleBaustelle", SecurityFuncName:="IsAllowedProjektWrite", SecurityFuncType:=GetType(FMProjektLayer))>
    Public Shared Sub InsertProjektGroup(ds As XMLStructure.TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <SecurableProjectID> projectId As Integer, groupName As String)
        Call SetOrUpdateProjectGroup(ds, security.CurrentUser.ID, projectId, Guid.Empty, groupName)
    End Sub

    ''' <summary>
    ''' Deletes only after confirming the group belongs to projektId, then removes the group row and
    ''' every assignment row of that group. An unknown GUID, or one from another project, changes
    ''' nothing.
    ''' </summary>
    <WebFunction("digitaleBaustelle", SecurityFuncName:="IsAllowedProjektWrite", SecurityFuncType:=GetType(FMProjektLayer))>
    Public Shared Sub DeleteProjektGroup(ds As XMLStructure.TORTERIODataSource, <SecurableProjectID> projektId As Integer, groupGUID As Guid)

        Dim strsql = "select * from T_BAUP_GROUPS where PROJECT_ID = @projectID and GROUP_UID = @groupid"

        Dim datatableTmp = ds.RunQuery(strsql, ds.GetNewParameter("@projectID", projektId), ds.GetNewParameter("@groupid", groupGUID))

        If datatableTmp.Rows.Count > 0 Then
            ' These deletes filter on GROUP_UID alone, relying on the project check above.
            strsql = "delete from T_BAUP_GROUPS where GROUP_UID = @groupid"
            Call ds.RunQuery(strsql, ds.GetNewParameter("@groupid", groupGUID))

            strsql = "delete from T_BAUP_PROJECT_ASSIGN where PROJECT_GROUP = @groupid"
            Call ds.RunQuery(strsql, ds.GetNewParameter("@groupid", groupGUID))
        End If

    End Sub

    ''' <summary>
    ''' Renames an existing group; passing Guid.Empty here would create a new group instead, because
    ''' SetOrUpdateProjectGroup treats the empty GUID as an insert.
    ''' </summary>
    <WebFunction("digitaleBaustelle", SecurityFuncName:="IsAllowedProjektWrite", SecurityFuncType:=GetType(FMProjektLayer))>
    Public Shared Sub EditProjektGroup(ds As XMLStructure.TORTERIODataSource, security As Secure.Interface.SecurityProviderBase, <SecurableProjectID> projectid As Integer, groupName As String, groupUid As Guid)
        Call SetOrUpdateProjectGroup(ds, security.CurrentUser.ID, projectid, groupUid, groupName)
    End Sub

    ''' <summary>
    ''' Upserts one assignment list: it looks up ASSIGN_UID for project, group and type, then
    ''' updates assign_value or inserts a new row. A Nothing or empty group is stored as NULL, and
    ''' the lookup folds NULL back to the zero GUID. Repeated calls for the ungrouped row therefore
    ''' update one record instead of adding duplicates.
    ''' </summary>
    Public Shared Sub SetOrUpdateAssignValue(ds As XMLStructure.TORTERIODataSource, projectID As Integer, groupUid As Guid?, key As ProjektMgmtAssignTypes, value As String)
        If groupUid Is Nothing Then
            groupUid = Guid.Empty
        End If
        Dim assgn_uid As Guid? = CType(ds.GetValue("SELECT ASSIGN_UID FROM T_BAUP_PROJECT_ASSIGN WHERE Project_ID = @projektid AND isnull(PROJECT_GROUP,'00000000-0000-0000-0000-000000000000') = @group AND ASSIGN_TYPE = @key",
                     ds.GetNewParameter("@projektId", projectID),
                     ds.GetNewParameter("@group", groupUid),
                     ds.GetNewParameter("@key", key.ToString())), Guid?)
        Dim man As New InsertUpateManager(ds, "T_BAUP_PROJECT_ASSIGN")
        man.AddDataParameter("assign_value", value)
        ' The change fields get user 0 and the local time from Now on both paths; the creation
        ' fields are filled only when inserting.
        man.AddDataParameter("chuid", 0)
        man.AddDataParameter("chdat", Now)
        If assgn_uid IsNot Nothing Then

            man.AddWhereParameter("assign_uid", assgn_uid.Value)
            man.PerformUpdate()
        Else
            man.AddDataParameter("project_id", projectID)
            ' Guid.Empty is stored as DBNull and any other group as its GUID, matching the isnull
            ' lookup above.
            man.AddDataParameter("PROJECT_GROUP", If(CType(groupUid = Guid.Empty, Boolean?), DBNull.Value, CType(groupUid, Object)))
            man.AddDataParameter("assign_type", key.ToString)
            man.AddDataParameter("cruid", 0)
            man.AddDataParameter("crdat", Now)

            man.PerformInsert()
        End If
    End Sub

    ''' <summary>
    ''' Returns the whole project row by AutoID, or Nothing when it is absent or RunQuery yields no
    ''' table.
    ''' </summary>
    Public Shared Function GetProjectByID(ds As XMLStructure.TORTERIODataSource, id As Integer) As DataRow

        Dim sql = "select * from [dbo].[T_BAUP_PROJEKTDATEN] where AutoID = @id
"
        Dim dt = ds.RunQuery(sql, ds.GetNewParameter("@id", id))
        If dt?.Rows.Count > 0 Then Return dt.Rows(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Input for SaveProjektStammdaten: a Nothing date clears its column, and the three strings are
    ''' written unchanged.
    ''' </summary>
    <WebDataType>
    Public Class ProjektMgmtStammdaten
        Public Property Projektbeginn As Date?
        Public Property Projektende As Date?
        Public Property RKV_ID As String
        Public Property Projektname As String
        Public Property Projektleiter As String

    End Class


End Class
