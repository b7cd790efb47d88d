' Serves the web functions for managing phone systems, their extensions (Klappen), the extension
' types and the time-bounded assignments of extensions to persons. Each function reads or writes
' its tables through TORTERIODataSource queries and InsertUpateManager commands. Most functions
' name a check function via securityFuncName; that check takes the same marked argument and
' resolves it to a phone system. Almost every check ends in IsAllowedPHSystem (read) or
' IsAllowedPHSystemWrite (write), which branch on the GroupLevel of the ProvidedName policy.
' Assignment checks also need the ProvidedName_Zuweisungen policy. Extensions and assignments are
' deleted by setting a flag, while extension types are removed outright, and only when no
' extension references them.
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure
Imports Secure.Interface
Imports System.Data.Common

''' <summary>
''' Only Shared members and no shared mutable state, so every call depends only on its arguments and
''' the database; the nested classes are the data objects passed to and from the web functions.
''' </summary>
Public Class FMPHSLayer


    Public Shared ReadOnly SystemType_IP As Guid = New Guid("5792D9A5-F2B8-4199-B844-4C9E4EF2F7D1") ' Fixer Wert, Kann nicht verändert werden.
    ''' <summary>
    ''' Key for the general policy, used both with GetInheritedSecPolicy (GroupLevel, AllowRead,
    ''' AllowWrite) and with GetInheritedSecPolicyProjectDependend for each RKV ID of a system.
    ''' </summary>
    Public Shared ReadOnly ProvidedName As String = "Klappenverwaltung" ' Angabe des ProvidedName aus dem Config
    ''' <summary>
    ''' Key for the second policy that gates reading and writing assignments and feeds the
    ''' Zuweisungen flags of the UI rights.
    ''' </summary>
    Public Shared ReadOnly ProvidedName_Zuweisungen As String = "Klappenverwaltung_Zuweisungen" ' Angabe des ProvidedName aus dem Config

    <WebFunction("phs")>
    Public Shared Function GetPHSysteme(ds As TORTERIODataSource, security As SecurityProviderBase) As List(Of PHS_PhoneSystem)
        Dim result As New List(Of PHS_PhoneSystem)
        Dim query = "Select * from T_PHS_SYSTEM where IS_ACTIVE = 1 order by Name asc"
        Dim table As DataTable = ds.RunQuery(query)
        If table.Rows.Count > 0 Then
            For Each row In table.Rows
                If IsAllowedPHSystem(ds, security, row("PHS_SYSTEM_UID")) Then
                    result.Add(New PHS_PhoneSystem(row))
                End If
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Read access to one system. GroupLevel 100 or below grants everything. At 500 it grants when
    ''' the project-dependent policy allows reading for any RKV ID stored on the system. At 600 the
    ''' user's PNR must appear in the responsibles or additional readers. Any other level, or an
    ''' unknown UID, gives False.
    ''' </summary>
    Public Shared Function IsAllowedPHSystem(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableGUID> systemUID As Guid) As Boolean
        Dim config = security.GetInheritedSecPolicy(ProvidedName)

        ' Returns before the row is read, so at these levels even a UID that does not exist
        ' passes.
        If config.GroupLevel <= 100 Then 'Level 100 -> Alles erlaubt
            Return True
        End If

        Dim query = "Select * from T_PHS_SYSTEM where PHS_SYSTEM_UID = @systemUID"
        Dim table As DataTable = ds.RunQuery(query, {ds.GetNewParameter("@systemUID", systemUID)})
        ' A missing table and zero rows both fall through to False.
        If table?.Rows.Count > 0 Then
            Dim row = table.Rows(0)
            ' The lists are semicolon-separated and compared element by element with exact
            ' equality. With "A1;B2", the PNR "B2" matches, but with "A1; B2" the element is " B2"
            ' and does not match.
            Dim rkvIDs() As String = row("ASSIGNED_RKV_IDS").ToString.Split(";")
            Dim responsiblesPNR() As String = row("RESPONSIBLES_PNR").ToString.Split(";")
            Dim readersPNR() As String = row("ADDITIONAL_READERS_PNR").ToString.Split(";")

            ' At level 500 the first RKV ID whose policy allows reading decides; the PNR lists are
            ' ignored at this level.
            If config.GroupLevel = 500 Then
                For Each rkv In rkvIDs
                    If security.GetInheritedSecPolicyProjectDependend(ProvidedName, rkv).AllowRead Then
                        Return True
                    End If
                Next
            ElseIf config.GroupLevel = 600 Then
                ' At level 600 only the PNR lists count. Example: responsibles "A1;B2", readers
                ' "C3", user PNR "C3" gives True through the readers list.
                Return responsiblesPNR.Contains(security.CurrentUser.PNR) OrElse readersPNR.Contains(security.CurrentUser.PNR)
            End If

        End If

        Return False
    End Function

    ''' <summary>
    ''' Write counterpart of IsAllowedPHSystem with the same level scheme. It uses AllowWrite at
    ''' level 500, and at 600 only the responsibles list counts, not the additional readers.
    ''' </summary>
    Public Shared Function IsAllowedPHSystemWrite(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableGUID> systemUID As Guid?) As Boolean
        Dim config = security.GetInheritedSecPolicy(ProvidedName)

        If config.GroupLevel <= 100 Then 'Level 100 -> Alles erlaubt
            Return True
        End If

        ' A system without UID is one not yet saved, so above level 100 creating a system is
        ' always refused.
        If systemUID.HasValue Then
            Dim query = "Select * from T_PHS_SYSTEM where PHS_SYSTEM_UID = @systemUID"
            Dim table As DataTable = ds.RunQuery(query, {ds.GetNewParameter("@systemUID", systemUID)})
            If table?.Rows.Count > 0 Then
                Dim row = table.Rows(0)
                Dim rkvIDs() As String = row("ASSIGNED_RKV_IDS").ToString.Split(";")
                Dim responsiblesPNR() As String = row("RESPONSIBLES_PNR").ToString.Split(";")

                If config.GroupLevel = 500 Then
                    For Each rkv In rkvIDs
                        If security.GetInheritedSecPolicyProjectDependend(ProvidedName, rkv).AllowWrite Then
                            Return True
                        End If
                    Next
                ElseIf config.GroupLevel = 600 Then
                    Return responsiblesPNR.Contains(security.CurrentUser.PNR)
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Maps the object sent to SavePHSystem onto the write check. A system whose SystemUID is
    ''' Nothing is new, and only GroupLevel 100 or below may create it.
    ''' </summary>
    Public Shared Function IsAllowedSavePHSystem(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableObject> system As PHS_PhoneSystem) As Boolean
        Return IsAllowedPHSystemWrite(ds, security, system.SystemUID)
    End Function

    <WebFunction("phs", securityFuncName:="IsAllowedSavePHSystem")>
    Public Shared Function SavePHSystem(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableObject> phsSystem As PHS_PhoneSystem) As Boolean
        Dim cmd As New InsertUpateManager(ds, "T_PHS_SYSTEM")
        cmd.AddDataParameter("SYSTEM_TYPE_ID", phsSystem.SystemType)
        cmd.AddDataParameter("NAME", phsSystem.Name)
        cmd.AddDataParameter("DESCRIPTION", phsSystem.Description)
        cmd.AddDataParameter("MAIN_LANDLINE_NUMBER", phsSystem.Landline_Number)
        cmd.AddDataParameter("MAIN_MOBILE_NUMBER", phsSystem.Mobile_Number)
        cmd.AddDataParameter("MAIN_FAX_NUMBER", phsSystem.Fax_Number)
        cmd.AddDataParameter("COMMISSIONING_DATE", phsSystem.Commisioning_Date)
        ' A missing decommissioning date is written as DBNull so the column stays NULL instead of
        ' receiving a default date.
        cmd.AddDataParameter("DECOMMISSIONING_DATE", If(phsSystem.Decommissioning_Date.HasValue, phsSystem.Decommissioning_Date, DBNull.Value))
        cmd.AddDataParameter("ASSIGNED_RKV_IDS", phsSystem.Assigned_RKV_Ids)
        cmd.AddDataParameter("RESPONSIBLES_PNR", phsSystem.Responsibles_PNR)
        cmd.AddDataParameter("ADDITIONAL_READERS_PNR", phsSystem.Additional_Readers_PNR)

        ' Creation parameters are added only on insert and change parameters only on update, both
        ' taken from the current user's ID.
        If Not phsSystem.SystemUID.HasValue Then
            cmd.AddCRParameters(security.CurrentUser.ID)
            cmd.AddDataParameter("PHS_SYSTEM_UID", Guid.NewGuid)
            cmd.PerformInsert()
        Else
            cmd.AddCHParameters(security.CurrentUser.ID)
            cmd.AddWhereParameter("PHS_SYSTEM_UID", phsSystem.SystemUID)
            cmd.PerformUpdate()
        End If


        Return True
    End Function

    <WebFunction("phs")>
    Public Shared Function GetAssignableRKVIDs(ds As TORTERIODataSource, security As SecurityProviderBase) As List(Of AssignableRKVID)
        ' UNION removes identical rows, and both halves share the LIEG column so the client can
        ' group objects under their property.
        Dim query = "select * from (
			select LIEGID as RKVID, Wirtschaftskoerper + ' (' + LIEGID + ')' as LIEG, Wirtschaftskoerper + ' (' + LIEGID + ')' as [Name] from T_LIEGENSCHAFT
			union
			select obj.LIEGID + '-' + obj.[OBJID], lig.Wirtschaftskoerper + ' (' + lig.LIEGID + ')', BEZ + ' (' + obj.LIEGID + '-' + obj.[OBJID] + ')' from T_OBJEKT obj
			inner join T_LIEGENSCHAFT lig on obj.LIEGID = lig.LIEGID
			) x
			order by RKVID"
        Dim table As DataTable = ds.RunQuery(query)
        Dim result As New List(Of AssignableRKVID)
        If table.Rows.Count > 0 Then
            For Each row As DataRow In table.Rows
                Dim rkvId = row("RKVID").ToString()
                If security.GetInheritedSecPolicyProjectDependend(ProvidedName, rkvId).AllowRead Then
                    result.Add(New AssignableRKVID(rkvId, row("LIEG").ToString(), row("Name").ToString()))
                End If
            Next
        End If
        Return result
    End Function

    <WebFunction("phs")>
    Public Shared Function GetExtensionTypes(ds As TORTERIODataSource, security As SecurityProviderBase) As Dictionary(Of Guid, Dictionary(Of Guid, String))
        Dim result As New Dictionary(Of Guid, Dictionary(Of Guid, String))
        Dim query As String = "Select * from T_PHS_EXTENSION_TYPE order by NAME asc"
        Dim table As DataTable = ds.RunQuery(query)
        If table.Rows.Count > 0 Then
            For Each row As DataRow In table.Rows
                Dim systemUID As Guid = row("PHS_SYSTEM_UID")
                If IsAllowedPHSystem(ds, security, systemUID) Then
                    Dim name As String = row("NAME").ToString()
                    If Not result.ContainsKey(systemUID) Then
                        result(systemUID) = New Dictionary(Of Guid, String)
                    End If
                    ' Assigning by key means a repeated type UID overwrites the earlier name
                    ' instead of failing.
                    result(systemUID)(row("PHS_EXTENSION_TYPE_UID")) = name

                End If
            Next
        End If
        Return result
    End Function

    <WebFunction("phs", securityFuncName:="IsAllowedPHSystemWrite")>
    Public Shared Function AddExtensionType(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableGUID> systemUID As Guid, name As String) As Guid
        Dim typeUID = Guid.NewGuid
        Dim cmd As New InsertUpateManager(ds, "T_PHS_EXTENSION_TYPE")
        cmd.AddDataParameter("PHS_SYSTEM_UID", systemUID)
        cmd.AddDataParameter("NAME", name)
        cmd.AddDataParameter("PHS_EXTENSION_TYPE_UID", typeUID)
        cmd.PerformInsert()
        Return typeUID
    End Function

    ''' <summary>
    ''' Resolves the type to its owning system and applies the write check to that system; an
    ''' unknown type UID gives False.
    ''' </summary>
    Public Shared Function IsAllowedExtensionTypeDelete(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableGUID> typeUID As Guid) As Boolean
        Dim query As String = "Select * from T_PHS_EXTENSION_TYPE WHERE PHS_EXTENSION_TYPE_UID = @typeUID"
        Dim table As DataTable = ds.RunQuery(query, {ds.GetNewParameter("@typeUID", typeUID)})
        If table?.Rows.Count > 0 Then
            Dim systemUID As Guid = table.Rows(0)("PHS_SYSTEM_UID")
            Return IsAllowedPHSystemWrite(ds, security, systemUID)
        End If
        Return False
    End Function

    <WebFunction("phs", securityFuncName:="IsAllowedExtensionTypeDelete")>
    Public Shared Function DeleteExtensionType(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableGUID> typeUID As Guid) As Boolean
        ' Deletion is refused with False while any extension still references the type. Disabled
        ' extensions are not filtered here, so they also block it.
        Dim query As String = "Select * from T_PHS_EXTENSION WHERE PHS_EXTENSION_TYPE_UID = @typeUID"
        Dim table As DataTable = ds.RunQuery(query, {ds.GetNewParameter("@typeUID", typeUID)})
        If table?.Rows.Count > 0 Then
            Return False
        Else
            query = "Delete from T_PHS_EXTENSION_TYPE WHERE PHS_EXTENSION_TYPE_UID = @typeUID"
            ds.ExcecuteNonQuery(query, {ds.GetNewParameter("@typeUID", typeUID)})
            Return True
        End If
    End Function

    <WebFunction("phs", securityFuncName:="IsAllowedPHSystem")>
    Public Shared Function GetKlappen(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableGUID> systemUID As Guid, onlyFree As Boolean) As List(Of PHS_Extension)
        Dim result As New List(Of PHS_Extension)
        Dim query = "Select ext.*,extType.NAME as ExtType_Name,extasg.DATE_FROM,extasg.DATE_TO,extasg.COMMENT as Comment_Assign,ISNULL(fms.IDENT, extasg.ASSIGN_NAME) as LetzterName
			from T_PHS_EXTENSION ext 
			left join
			(
										select * from T_PHS_EXTENSION_ASSIGNS asg
										where asg.IS_DELETED <> 1 and ((asg.DATE_FROM <= @date or asg.DATE_FROM is null) and (asg.DATE_TO >= @date or asg.DATE_TO is null))
			) extasg on ext.PHS_EXTENSION_UID = extasg.PHS_EXTENSION_UID
			left join T_FMS_Person fms on extasg.PNR = fms.PNR and fms.DVERNR = '1'
			left join T_PHS_EXTENSION_TYPE extType on ext.PHS_EXTENSION_TYPE_UID = extType.PHS_EXTENSION_TYPE_UID

			where ext.IS_DISABLED <> 1 and ext.PHS_SYSTEM_UID = @systemUID and (@onlyFrei = 0 or extasg.PHS_EXTENSION_ASSIGN_UID is null)
			order by ext.EXTENSION_NR asc
			"
        ' The Boolean onlyFree arrives in SQL as 0 or 1, and 0 switches the free-only filter off.
        ' @date carries the time of day as well as the date.
        Dim table As DataTable = ds.RunQuery(query, {ds.GetNewParameter("@systemUID", systemUID), ds.GetNewParameter("@date", DateTime.Now), ds.GetNewParameter("@onlyFrei", onlyFree)})


        If table.Rows.Count > 0 Then
            For Each row In table.Rows
                result.Add(New PHS_Extension(row))
            Next
        End If


        Return result
    End Function

    ''' <summary>
    ''' Write access to an extension is write access to the system named in the submitted object.
    ''' </summary>
    Public Shared Function IsAllowedSaveKlappe(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableObject> klappe As PHS_Extension)
        Return IsAllowedPHSystemWrite(ds, security, klappe.SystemUID)
    End Function

    <WebFunction("phs", securityFuncName:="IsAllowedSaveKlappe")>
    Public Shared Function SaveKlappe(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableObject> klappe As PHS_Extension) As Boolean

        Dim query = "select * from T_PHS_EXTENSION
			where PHS_SYSTEM_UID = @sysUID
			and EXTENSION_NR = @extNr
"
        Dim params As New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@sysUID", klappe.SystemUID))
        params.Add(ds.GetNewParameter("@extNr", klappe.ExtensionNr))
        ' When editing, the extension's own row is excluded. Example: a system has "101". A new
        ' extension with "101" finds that row and is refused, while re-saving the existing "101"
        ' finds nothing and updates.
        If klappe.ExtensionUID.HasValue Then
            query += " and PHS_EXTENSION_UID <> @extUID
"
            params.Add(ds.GetNewParameter("@extUID", klappe.ExtensionUID.Value))
        End If
        Dim table As DataTable = ds.RunQuery(query, params.ToArray)
        If table?.Rows.Count > 0 Then
            Return False
        Else
            Dim cmd As New InsertUpateManager(ds, "T_PHS_EXTENSION")
            cmd.AddDataParameter("PHS_SYSTEM_UID", klappe.SystemUID)
            cmd.AddDataParameter("EXTENSION_NR", klappe.ExtensionNr)
            ' An extension without type gets NULL, which the left join in GetKlappen turns into an
            ' empty type name.
            cmd.AddDataParameter("PHS_EXTENSION_TYPE_UID", If(klappe.ExtensionTypeUID.HasValue, klappe.ExtensionTypeUID.Value, DBNull.Value))
            cmd.AddDataParameter("COMMENT", klappe.Comment)
            cmd.AddDataParameter("CUSTOM_LANDLINE_NUMBER", klappe.Custom_Landline_Number)
            cmd.AddDataParameter("CUSTOM_MOBILE_NUMBER", klappe.Custom_Mobile_Number)
            cmd.AddDataParameter("CUSTOM_FAX_NUMBER", klappe.Custom_Fax_Number)
            ' The three flags are stored as sent; this layer does not check them against the
            ' custom numbers.
            cmd.AddDataParameter("IS_MAINLANDLINE_NUMBER_ASSIGNED", klappe.Is_Landline_Assigned)
            cmd.AddDataParameter("IS_MOBILE_NUMBER_ASSIGNED", klappe.Is_Mobile_Assigned)
            cmd.AddDataParameter("IS_FAX_NUMBER_ASSIGNED", klappe.Is_Fax_Assigned)
            If Not klappe.ExtensionUID.HasValue Then
                cmd.AddCRParameters(security.CurrentUser.ID)
                cmd.AddDataParameter("PHS_EXTENSION_UID", Guid.NewGuid)
                cmd.PerformInsert()
            Else
                cmd.AddCHParameters(security.CurrentUser.ID)
                cmd.AddWhereParameter("PHS_EXTENSION_UID", klappe.ExtensionUID)
                cmd.PerformUpdate()
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Resolves the extension to its system and requires write access there; an unknown extension
    ''' gives False.
    ''' </summary>
    Public Shared Function IsAllowedDeleteKlappe(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableGUID> extensionUID As Guid)
        Dim query = "Select * from T_PHS_EXTENSION where PHS_EXTENSION_UID = @extUID"
        Dim table As DataTable = ds.RunQuery(query, {ds.GetNewParameter("@extUID", extensionUID)})
        If table?.Rows.Count > 0 Then
            Dim systemUID As Guid = table.Rows(0)("PHS_SYSTEM_UID")
            Return IsAllowedPHSystemWrite(ds, security, systemUID)
        End If
        Return False
    End Function

    <WebFunction("phs", securityFuncName:="IsAllowedDeleteKlappe")>
    Public Shared Function DeleteKlappe(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableGUID> extensionUID As Guid) As Boolean
        Dim cmd As New InsertUpateManager(ds, "T_PHS_EXTENSION")
        cmd.AddDataParameter("IS_DISABLED", True)
        cmd.AddCHParameters(security.CurrentUser.ID)
        cmd.AddWhereParameter("PHS_EXTENSION_UID", extensionUID)
        cmd.PerformUpdate()
    End Function

    ''' <summary>
    ''' Requires read access on the assignment policy first; only then is the extension resolved to
    ''' its system and read access to that system checked. Both must pass.
    ''' </summary>
    Public Shared Function IsAllowedKlappenDetailRead(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableGUID> extensionUID As Guid)
        'Ist an der Zuweisungsmaske
        If security.GetInheritedSecPolicy(ProvidedName_Zuweisungen).AllowRead Then
            'Zur Klappe eine PhoneSystemUID
            Dim query = "Select * from T_PHS_EXTENSION where PHS_EXTENSION_UID = @extUID"
            Dim table As DataTable = ds.RunQuery(query, {ds.GetNewParameter("@extUID", extensionUID)})
            If table?.Rows.Count > 0 Then
                Dim systemUID As Guid = table.Rows(0)("PHS_SYSTEM_UID")
                Return IsAllowedPHSystem(ds, security, systemUID)
            End If
        End If

        Return False
    End Function

    <WebFunction("phs", securityFuncName:="IsAllowedKlappenDetailRead")>
    Public Shared Function GetKlappenDetails(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableGUID> extensionUID As Guid) As PHS_ExtensionDetails
        Dim list As New List(Of PHS_ExtensionAssign)

        Dim query = "select extasg.*, ISNULL(fms.IDENT, extasg.ASSIGN_NAME) as LetzterName from T_PHS_EXTENSION_ASSIGNS as extasg
			left join T_FMS_Person fms on extasg.PNR = fms.PNR and fms.DVERNR = '1'
			where extasg.IS_DELETED = 0 and extasg.PHS_EXTENSION_UID = @extUID
			order by DATE_FROM desc"
        Dim table As DataTable = ds.RunQuery(query, {ds.GetNewParameter("@extUID", extensionUID)})
        If table?.Rows.Count > 0 Then
            For Each row As DataRow In table.Rows
                list.Add(New PHS_ExtensionAssign(row))
            Next
        End If

        Dim details As New PHS_ExtensionDetails() With {
            .ExtensionUID = extensionUID,
            .FullNumber = "",
            .Assign = list
        }
        Return details
    End Function

    ''' <summary>
    ''' Assignment changes need write access on the assignment policy together with read access, not
    ''' write access, to the extension's system.
    ''' </summary>
    Public Shared Function IsAllowedZuweisungWrite(ds As TORTERIODataSource, security As SecurityProviderBase, extensionUID As Guid) As Boolean
        If security.GetInheritedSecPolicy(ProvidedName_Zuweisungen).AllowWrite Then
            Dim query = "Select * from T_PHS_EXTENSION where PHS_EXTENSION_UID = @extUID"
            Dim table As DataTable = ds.RunQuery(query, {ds.GetNewParameter("@extUID", extensionUID)})
            If table?.Rows.Count > 0 Then
                Dim systemUID As Guid = table.Rows(0)("PHS_SYSTEM_UID")
                Return IsAllowedPHSystem(ds, security, systemUID)
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Maps the submitted assignment onto its extension for IsAllowedZuweisungWrite.
    ''' </summary>
    Public Shared Function IsAllowedZuweisungenSave(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableObject> assign As PHS_ExtensionAssign) As Boolean
        Return IsAllowedZuweisungWrite(ds, security, assign.ExtensionUID)
    End Function

    <WebFunction("phs", securityFuncName:="IsAllowedZuweisungenSave")>
    Public Shared Function SaveKlappenAssign(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableObject> assign As PHS_ExtensionAssign) As Boolean

        Dim query = "SELECT * from T_PHS_EXTENSION_ASSIGNS
			where IS_DELETED = 0 and PHS_EXTENSION_UID = @extUID
			and ((@dateFrom is null) or (not (DATE_FROM < @dateFrom and DATE_TO IS NOT NULL and DATE_TO < @dateFrom))) -- Zeiten die eindeutig davor sind rausnehmen
			and ((@dateTo is null) or (not (DATE_FROM > @dateTo and DATE_FROM IS NOT NULL and DATE_TO > @dateTo))) -- Zeiten die eindeutig danach sind rausnehmen
"
        Dim params = New List(Of DbParameter)
        params.Add(ds.GetNewParameter("@extUID", assign.ExtensionUID))
        params.Add(ds.GetNewParameter("@dateFrom", If(assign.DateFrom.HasValue, assign.DateFrom, DBNull.Value)))
        params.Add(ds.GetNewParameter("@dateTo", If(assign.DateTo.HasValue, assign.DateTo, DBNull.Value)))

        ' When editing, the assignment's own row is excluded so changing its range does not
        ' collide with itself.
        If assign.AssignUID.HasValue Then
            query += " and PHS_EXTENSION_ASSIGN_UID <> @assignUID
"
            params.Add(ds.GetNewParameter("@assignUID", assign.AssignUID.Value))
        End If

        Dim table As DataTable = ds.RunQuery(query, params.ToArray)
        ' The one tolerated conflict is a single open-ended assignment when the new one has a
        ' start date. It is closed on the day before the new start, and the save continues.
        If table?.Rows.Count = 1 AndAlso IsDBNull(table.Rows(0)("DATE_TO")) AndAlso assign.DateFrom.HasValue Then
            ' Example: an existing assignment starts on day 1 with no end, and the new one starts
            ' on day 10. The existing one gets DATE_TO day 9 and the new one is written. If the
            ' existing one started on day 10 or later, the result is False.
            If IsDBNull(table.Rows(0)("DATE_FROM")) OrElse table.Rows(0)("DATE_FROM") < assign.DateFrom Then
                Dim cmd As New InsertUpateManager(ds, "T_PHS_EXTENSION_ASSIGNS")
                cmd.AddDataParameter("DATE_TO", assign.DateFrom.Value.AddDays(-1))
                cmd.AddWhereParameter("PHS_EXTENSION_ASSIGN_UID", table.Rows(0)("PHS_EXTENSION_ASSIGN_UID"))
                cmd.PerformUpdate()
            Else
                Return False
            End If
        ElseIf table?.Rows.Count > 0 Then
            Return False
        End If

        Dim insert As New InsertUpateManager(ds, "T_PHS_EXTENSION_ASSIGNS")
        insert.AddDataParameter("PHS_EXTENSION_UID", assign.ExtensionUID)
        insert.AddDataParameter("PNR", assign.PNR)
        insert.AddDataParameter("ASSIGN_NAME", assign.AssignName)
        insert.AddDataParameter("COMMENT", assign.Comment)
        ' IS_DELETED is written as False on both insert and update.
        insert.AddDataParameter("IS_DELETED", False)
        insert.AddDataParameter("DATE_FROM", If(assign.DateFrom.HasValue, assign.DateFrom, DBNull.Value))
        insert.AddDataParameter("DATE_TO", If(assign.DateTo.HasValue, assign.DateTo, DBNull.Value))

        If Not assign.AssignUID.HasValue Then
            insert.AddCRParameters(security.CurrentUser.ID)
            insert.AddDataParameter("PHS_EXTENSION_ASSIGN_UID", Guid.NewGuid)
            insert.PerformInsert()
        Else
            insert.AddCHParameters(security.CurrentUser.ID)
            insert.AddWhereParameter("PHS_EXTENSION_ASSIGN_UID", assign.AssignUID)
            insert.PerformUpdate()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Resolves the assignment to its extension and then reuses IsAllowedZuweisungWrite, which
    ''' looks up the extension's system; an unknown assignment gives False.
    ''' </summary>
    Public Shared Function IsAllowedZuweisungenDelete(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableGUID> assignUID As Guid) As Boolean
        Dim query = "Select * from T_PHS_EXTENSION_ASSIGNS where PHS_EXTENSION_ASSIGN_UID = @assgUID"
        Dim table As DataTable = ds.RunQuery(query, {ds.GetNewParameter("@assgUID", assignUID)})
        If table?.Rows.Count > 0 Then
            Dim extensionUID As Guid = table.Rows(0)("PHS_EXTENSION_UID")
            Return IsAllowedZuweisungWrite(ds, security, extensionUID)
        End If
        Return False
    End Function

    <WebFunction("phs", securityFuncName:="IsAllowedZuweisungenDelete")>
    Public Shared Function DeleteZuweisung(ds As TORTERIODataSource, security As SecurityProviderBase, <SecurableGUID> assignUID As Guid) As Boolean
        Dim cmd As New InsertUpateManager(ds, "T_PHS_EXTENSION_ASSIGNS")
        cmd.AddDataParameter("IS_DELETED", True)
        cmd.AddCHParameters(security.CurrentUser.ID)
        cmd.AddWhereParameter("PHS_EXTENSION_ASSIGN_UID", assignUID)
        cmd.PerformUpdate()
    End Function

    <WebFunction("phs")>
    Public Shared Function GetKlappenverwaltungUIRechte(ds As TORTERIODataSource, security As SecurityProviderBase) As KlappenverwaltungUIRechte
        Dim psGeneral As ISecurityPolicy = security.GetInheritedSecPolicy(ProvidedName)
        Dim psZuweisungen As ISecurityPolicy = security.GetInheritedSecPolicy(ProvidedName_Zuweisungen)
        Dim uid As New List(Of Guid)

        If psGeneral.GroupLevel > 100 Then
            Dim query As String = "Select * from T_PHS_SYSTEM"
            Dim table As DataTable = ds.RunQuery(query)
            If table?.Rows.Count > 0 Then
                For Each row As DataRow In table.Rows
                    Dim rkvIDs() As String = row("ASSIGNED_RKV_IDS").ToString.Split(";")
                    Dim responsiblesPNR() As String = row("RESPONSIBLES_PNR").ToString.Split(";")

                    If psGeneral.GroupLevel = 500 Then
                        For Each rkv In rkvIDs
                            If security.GetInheritedSecPolicyProjectDependend(ProvidedName, rkv).AllowWrite Then
                                uid.Add(row("PHS_SYSTEM_UID"))
                                ' Stops at the first RKV ID that grants writing so each system UID
                                ' is added at most once.
                                Exit For
                            End If
                        Next
                    ElseIf psGeneral.GroupLevel = 600 Then
                        If responsiblesPNR.Contains(security.CurrentUser.PNR) Then
                            uid.Add(row("PHS_SYSTEM_UID"))
                        End If
                    End If
                Next


            End If
        End If
        ' At level 100 or below WriteableSystems stays empty, and CanWriteAllgemein stands for all
        ' systems. It also requires AllowWrite, whereas IsAllowedPHSystemWrite grants at these
        ' levels without it.
        Return New KlappenverwaltungUIRechte() With {
            .CanWriteAllgemein = psGeneral.GroupLevel <= 100 AndAlso psGeneral.AllowWrite,
            .CanReadZuweisungen = psZuweisungen.AllowRead,
            .CanWriteZuweisungen = psZuweisungen.AllowWrite,
            .WriteableSystems = uid
        }
    End Function

    <WebDataType()>
    Public Class PHS_PhoneSystem
        Public Property SystemUID As Guid?
        Public Property SystemType As Guid
        Public Property Name As String
        Public Property Description As String
        Public Property Landline_Number As String
        Public Property Mobile_Number As String
        Public Property Fax_Number As String
        Public Property Commisioning_Date As Date
        Public Property Decommissioning_Date As Date?
        ''' <summary>
        ''' These three strings keep the semicolon-separated form of the columns, which the access
        ''' checks split and compare exactly.
        ''' </summary>
        Public Property Assigned_RKV_Ids As String
        Public Property Responsibles_PNR As String
        Public Property Additional_Readers_PNR As String

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Expects non-null PHS_SYSTEM_UID, SYSTEM_TYPE_ID and COMMISSIONING_DATE, since these are
        ''' converted directly and a DBNull fails the conversion. Text columns turn DBNull into an
        ''' empty string through ToString.
        ''' </summary>
        Public Sub New(row As DataRow)
            SystemUID = row("PHS_SYSTEM_UID")
            SystemType = row("SYSTEM_TYPE_ID")
            Name = row("NAME").ToString()
            Description = row("DESCRIPTION").ToString()
            Landline_Number = row("MAIN_LANDLINE_NUMBER").ToString()
            Mobile_Number = row("MAIN_MOBILE_NUMBER").ToString()
            Fax_Number = row("MAIN_FAX_NUMBER").ToString()
            Commisioning_Date = row("COMMISSIONING_DATE")
            ' A NULL decommissioning date becomes Nothing instead of a default date, matching the
            ' DBNull mapping on save.
            Decommissioning_Date = If(IsDBNull(row("DECOMMISSIONING_DATE")), Nothing, row("DECOMMISSIONING_DATE"))
            Assigned_RKV_Ids = row("ASSIGNED_RKV_IDS").ToString()
            Responsibles_PNR = row("RESPONSIBLES_PNR").ToString()
            Additional_Readers_PNR = row("ADDITIONAL_READERS_PNR").ToString()

        End Sub
    End Class

    ''' <summary>
    ''' One selectable RKV ID with its property label and display name, as produced by
    ''' GetAssignableRKVIDs.
    ''' </summary>
    Public Class AssignableRKVID
        Public Property RKVID As String
        Public Property Lieg As String
        Public Property Name As String

        Public Sub New()

        End Sub

        Public Sub New(rkvid As String, lieg As String, name As String)
            Me.RKVID = rkvid
            Me.Lieg = lieg
            Me.Name = name
        End Sub
    End Class

    <WebDataType()>
    Public Class PHS_Extension
        Public Property ExtensionUID As Guid?
        Public Property SystemUID As Guid
        Public Property ExtensionTypeUID As Guid?
        Public Property ExtensionTypeName As String
        Public Property ExtensionNr As String
        Public Property Comment As String
        Public Property Custom_Landline_Number As String
        Public Property Custom_Mobile_Number As String
        Public Property Custom_Fax_Number As String

        'Letzte Zuweisung
        Public Property DateFrom As String
        ''' <summary>
        ''' Filled from the assignment valid at query time, as dd.MM.yyyy text, and empty when there
        ''' is none; the three assignment values are ignored by SaveKlappe.
        ''' </summary>
        Public Property DateTo As String
        Public Property LetztePersonName As String
        Public Property Is_Landline_Assigned As Boolean
        Public Property Is_Mobile_Assigned As Boolean
        Public Property Is_Fax_Assigned As Boolean


        Public Sub New()

        End Sub

        Public Sub New(row As DataRow)
            ExtensionUID = row("PHS_EXTENSION_UID")
            SystemUID = row("PHS_SYSTEM_UID")
            ExtensionTypeUID = If(IsDBNull(row("PHS_EXTENSION_TYPE_UID")), Nothing, row("PHS_EXTENSION_TYPE_UID"))
            ExtensionTypeName = row("ExtType_Name").ToString
            ' Assigned without ToString, so a NULL EXTENSION_NR would fail here; SaveKlappe's
            ' uniqueness check relies on this number.
            ExtensionNr = row("EXTENSION_NR")
            Comment = row("COMMENT").ToString
            Custom_Landline_Number = row("CUSTOM_LANDLINE_NUMBER").ToString
            Custom_Mobile_Number = row("CUSTOM_MOBILE_NUMBER").ToString
            Custom_Fax_Number = row("CUSTOM_FAX_NUMBER").ToString
            DateFrom = If(IsDBNull(row("DATE_FROM")), "", CDate(row("DATE_FROM")).ToString("dd.MM.yyyy"))
            DateTo = If(IsDBNull(row("DATE_TO")), "", CDate(row("DATE_TO")).ToString("dd.MM.yyyy"))
            LetztePersonName = row("LetzterName").ToString
            Is_Landline_Assigned = row("IS_MAINLANDLINE_NUMBER_ASSIGNED")
            Is_Mobile_Assigned = row("IS_MOBILE_NUMBER_ASSIGNED")
            Is_Fax_Assigned = row("IS_FAX_NUMBER_ASSIGNED")
        End Sub
    End Class

    <WebDataType()>
    Public Class PHS_ExtensionDetails
        Public Property ExtensionUID As Guid?
        Public Property FullNumber As String
        Public Property Assign As New List(Of PHS_ExtensionAssign)
    End Class

    <WebDataType()>
    Public Class PHS_ExtensionAssign
        Public Property AssignUID As Guid?
        Public Property ExtensionUID As Guid
        Public Property PNR As String
        Public Property AssignName As String
        ''' <summary>
        ''' Read from the joined LetzterName column and never written back by SaveKlappenAssign.
        ''' </summary>
        Public Property PersonName As String
        Public Property DateFrom As Date?
        Public Property DateTo As Date?
        Public Property Comment As String

        Public Sub New()

        End Sub

        Public Sub New(row As DataRow)
            AssignUID = row("PHS_EXTENSION_ASSIGN_UID")
            ExtensionUID = row("PHS_EXTENSION_UID")
            PNR = row("PNR").ToString
            AssignName = row("ASSIGN_NAME").ToString
            PersonName = row("LetzterName").ToString
            DateFrom = If(IsDBNull(row("DATE_FROM")), Nothing, row("DATE_FROM"))
            DateTo = If(IsDBNull(row("DATE_TO")), Nothing, row("DATE_TO"))
            Comment = row("COMMENT").ToString
        End Sub
    End Class

    ''' <summary>
    ''' Flags returned by GetKlappenverwaltungUIRechte for the client. The server-side checks are
    ''' the ones named in securityFuncName.
    ''' </summary>
    Public Class KlappenverwaltungUIRechte
        Public Property CanWriteAllgemein As Boolean
        Public Property CanReadZuweisungen As Boolean
        Public Property CanWriteZuweisungen As Boolean
        Public Property WriteableSystems As List(Of Guid)
    End Class

End Class
