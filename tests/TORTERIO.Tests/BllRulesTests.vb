' Helpers write users, groups, policies and projects straight into the security tables, and create
' orders through the order module; the tests then check login, policy decisions, order filtering,
' transaction rollback and process events against those rows. AddUser and NewAuftrag are Friend so
' other test classes can build the same setup. Each test works on its own fresh database.
Imports TORTERIO.BLL
Imports TORTERIO.PM.Runtime.ClientInterface
Imports TORTERIO.SecurityService
Imports TORTERIO.XMLStructure

''' <summary>
''' The rules of the product libraries as 004 uses them: transactions of the data source, policy
''' levels (inherited, project dependent), process events and the login.
''' </summary>
Public Class BllRulesTests

    ''' <summary>
    ''' Reads the newest key right after an insert; this relies on the table name being a fixed test
    ''' constant and on no other inserts in between.
    ''' </summary>
    Private Shared Function Id(ds As TORTERIODataSource, table As String) As Integer
        Return CInt(ds.GetValue("select max(Id) from " & table))
    End Function

    ''' <summary>A user in a group of its own with one policy; the group may be assigned to the project of projectKey.</summary>
    Friend Shared Function AddUser(ds As TORTERIODataSource, login As String, pnr As String, providedName As String, level As Integer, read As Boolean, write As Boolean, Optional projectKey As String = Nothing, Optional password As String = Nothing) As Integer
        ' Rows in ixXTab link the records: XId 1 pairs user and group, 9 group and policy, and 4
        ' project and group.
        ds.ExcecuteNonQuery("insert into ixGroup (Name) values (@n)", ds.GetNewParameter("@n", "G_" & login))
        Dim gid = Id(ds, "ixGroup")
        Dim hash As Object = DBNull.Value
        ' The stored password is 128 derived bytes in Base64, then ";" and the salt; without a
        ' password DBNull is stored.
        If password IsNot Nothing Then hash = Convert.ToBase64String(Crypto.PasswordDeriveBytes.DeriveBytes(128, password, "salz")) & ";salz"
        ' Status 10 marks the user active; the login test shows that status 20 refuses it.
        ds.ExcecuteNonQuery("insert into ixUser ([User], [Name], PNR, Status, Password) values (@u, @u, @p, 10, @pw)",
                            ds.GetNewParameter("@u", login), ds.GetNewParameter("@p", pnr), ds.GetNewParameter("@pw", hash))
        Dim uid = Id(ds, "ixUser")
        ds.ExcecuteNonQuery("insert into t_rkvvsecpolicy (Description, ProvidedName, GroupLevel, AllowRead, AllowWrite) values ('Test', @n, @l, @r, @w)",
                            ds.GetNewParameter("@n", providedName), ds.GetNewParameter("@l", level), ds.GetNewParameter("@r", read), ds.GetNewParameter("@w", write))
        ds.ExcecuteNonQuery("insert into ixXTab (XId, Id1, Id2) values (1, @u, @g), (9, @g, @p)",
                            ds.GetNewParameter("@u", uid), ds.GetNewParameter("@g", gid), ds.GetNewParameter("@p", Id(ds, "t_rkvvsecpolicy")))
        If projectKey IsNot Nothing Then
            ' Name and RKV_KEY of the project are both set to projectKey.
            ds.ExcecuteNonQuery("insert into fmsProject (Name, RKV_KEY) values (@k, @k)", ds.GetNewParameter("@k", projectKey))
            ds.ExcecuteNonQuery("insert into ixXTab (XId, Id1, Id2) values (4, @p, @g)", ds.GetNewParameter("@p", Id(ds, "fmsProject")), ds.GetNewParameter("@g", gid))
        End If
        Return uid
    End Function

    Friend Shared Function NewAuftrag(ds As TORTERIODataSource, standort As String, Optional auftraggeber As String = Nothing, Optional uid As Integer = 1) As Integer
        ' GetNextAuftrag supplies a fresh row; uid becomes the creator that the order filter later
        ' checks.
        Dim row = FMAuftragsverwaltung.GetNextAuftrag(ds, Nothing, Nothing, uid)
        row("Bereich") = 1
        row("StatusNum") = 10
        ' A missing site is stored as DBNull, which gives the "nosite" order in the filter test.
        row("Standort") = If(standort, DBNull.Value)
        If auftraggeber IsNot Nothing Then row("Auftraggeber") = auftraggeber
        Return FMAuftragsverwaltung.SaveAuftrag(ds, row, uid)
    End Function

    <Fact>
    Public Sub Login_RefusesUnknownUserWrongPasswordAndInactiveUser()
        Dim ds = TestDatabase.Create()
        Dim uid = AddUser(ds, "DOM\hans", "P1", "", 500, True, False, password:="geheim")
        Assert.Equal(uid, SecurityProvider.Login(ds, "hans", "geheim").CurrentUser.ID)
        ' The login matches with or without the domain prefix.
        Assert.Equal(uid, SecurityProvider.Login(ds, "DOM\hans", "geheim").CurrentUser.ID)
        ' A password differing only in case is refused.
        Assert.Null(SecurityProvider.Login(ds, "hans", "Geheim"))
        Assert.Null(SecurityProvider.Login(ds, "grete", "geheim"))
        Assert.Null(SecurityProvider.Login(ds, "admin", ""))
        ' Setting status 20 makes the same credentials fail.
        ds.ExcecuteNonQuery("update ixUser set Status = 20 where Id = @id", ds.GetNewParameter("@id", uid))
        Assert.Null(SecurityProvider.Login(ds, "hans", "geheim"))
    End Sub

    ''' <summary>The web login: a first user without password is refused until the program sets one; wrong or unknown is refused; forms login can be switched off.</summary>
    <Fact>
    Public Sub WebLogin_RefusesUntilPasswordSetAndWhenFormsLoginDisabled()
        Dim ds = TestDatabase.Create()
        ' User 1 starts without a password, so even an empty one is refused.
        Assert.Null(FMWebLayer.GetUserRowFromLogin(ds, "admin", False, ""))
        FMWebLayer.SetPassword(ds, 1, "Start#1")
        Assert.Equal(1, CInt(FMWebLayer.GetUserRowFromLogin(ds, "admin", False, "Start#1")("Id")))
        Assert.Null(FMWebLayer.GetUserRowFromLogin(ds, "admin", False, "start#1"))
        Assert.Null(FMWebLayer.GetUserRowFromLogin(ds, "niemand", False, "Start#1"))
        ' The desktop login accepts the password set through the web layer.
        Assert.Equal(1, CInt(SecurityProvider.Login(ds, "admin", "Start#1").CurrentUser.ID))
        ' This WebConfig entry turns the forms login off for all users.
        ds.ExcecuteNonQuery("insert into WebConfig (NAME, VALUE) values ('RKVView_DisableFormsLogin', 'True')")
        Assert.Null(FMWebLayer.GetUserRowFromLogin(ds, "admin", False, "Start#1"))
    End Sub

    ''' <summary>A project's web functions: administrators always, others by the read right of the group assigned to the project's property.</summary>
    <Fact>
    Public Sub Policy_ProjectDependentReadDecidesProjectAccess()
        Dim ds = TestDatabase.Create()
        ' Both users belong to groups assigned to key 000001; one has read but not write, the
        ' other write but not read.
        Dim reader = New SecurityProvider(ds, AddUser(ds, "leser", "P1", "FMSBaum", 300, True, False, "000001"))
        Dim blind = New SecurityProvider(ds, AddUser(ds, "blind", "P2", "FMSBaum", 300, False, True, "000001"))
        ds.ExcecuteNonQuery("insert into fmsProject (Name, RKV_KEY) values ('Bau', '000001.001'), ('Fremd', '000002.001')")
        ' own is the project keyed "000001.001", which lies below the assigned key; own + 1 is the
        ' "000002.001" one.
        Dim own = Id(ds, "fmsProject") - 1
        Dim admin = New SecurityProvider(ds, 1)
        Assert.True(FMWebPlan.IsAllowedProject(ds, reader, own))
        Assert.False(FMWebPlan.IsAllowedProject(ds, reader, own + 1))
        Assert.False(FMWebPlan.IsAllowedProject(ds, blind, own))
        Assert.True(FMWebPlan.IsAllowedProject(ds, admin, own + 1))
        ' An unknown project id is refused.
        Assert.False(FMWebPlan.IsAllowedProject(ds, reader, 999))
    End Sub

    ''' <summary>Writing a property: the write right of a group assigned to it, or the module-wide write right at level 100 or below.</summary>
    <Theory>
    <InlineData(300, True, True, "000001", True)>
    <InlineData(300, True, True, "000002", False)>
    <InlineData(300, True, False, "000001", False)>
    <InlineData(100, True, True, "000002", True)>
    <InlineData(100, True, False, "000002", False)>
    Public Sub Policy_WriteRightPerPropertyOrModuleAdministrator(level As Integer, read As Boolean, write As Boolean, liegId As String, allowed As Boolean)
        ' Rows of the theory: level 300 writes only where its group is assigned and write is
        ' granted, while level 100 writes any property when write is granted.
        Dim ds = TestDatabase.Create()
        Dim user = New SecurityProvider(ds, AddUser(ds, "u", "P1", FMLiegenschaftsLayer.ProvidedName, level, read, write, "000001"))
        Assert.Equal(allowed, FMLiegenschaftsLayer.IsLiegenschaftWriteAllowed(ds, user, liegId))
    End Sub

    ''' <summary>
    ''' The order list of a user below administrator level: an order stays where the user created it,
    ''' may read its site (project dependent, the order right inherited from the general one) or is
    ''' named in it (also through a virtual person); reservations never show.
    ''' </summary>
    <Fact>
    Public Sub Policy_OrdersFilteredByInheritedAndProjectRights()
        Dim ds = TestDatabase.Create()
        Dim uid = AddUser(ds, "sach", "P7", "", 300, True, True, "000001")
        Dim user = New SecurityProvider(ds, uid)
        ' The order module has no policy of its own here, so it inherits level 300 from the
        ' general policy with the empty name.
        Assert.Equal(300, user.GetInheritedSecPolicy(FMAuftragsverwaltung.ProvidedName).GroupLevel)
        ' The virtual person TEAM lists P7, so orders naming TEAM count as naming this user.
        ds.ExcecuteNonQuery("insert into T_FMS_PERSON_VIRTUELLE (RefPNR, ZuwPNR) values ('TEAM', 'P7;P8;')")
        ds.ExcecuteNonQuery("insert into T_FMS_PERSON (PNR, PersType) values ('TEAM', 11000)")
        ' Only "foreign", on an unrelated site, and "nosite", without one, are expected to be
        ' filtered out.
        Dim ids = New Dictionary(Of String, Integer) From {
            {"site", NewAuftrag(ds, "000001.001.EG.001")}, {"foreign", NewAuftrag(ds, "000002.001.EG.001")},
            {"own", NewAuftrag(ds, "000002.001.EG.002", uid:=uid)}, {"named", NewAuftrag(ds, "000002.001", "P9;P7;")},
            {"team", NewAuftrag(ds, "000002.001", "TEAM;")}, {"nosite", NewAuftrag(ds, Nothing)}}
        ' This unsaved call leaves a reservation as the next id, which the loop below also loads.
        FMAuftragsverwaltung.GetNextAuftrag(ds)
        ' Loads ids 1 to ids.Count + 1 into one table by importing each row into the first row's
        ' table.
        Dim table = Function()
                        Dim dt = FMAuftragsverwaltung.GetAuftragFromID(ds, 1).Row.Table
                        For i = 2 To ids.Count + 1
                            dt.ImportRow(FMAuftragsverwaltung.GetAuftragFromID(ds, i).Row)
                        Next
                        Return dt
                    End Function
        Dim filtered = table()
        FMAuftragsverwaltung.FilterAuftraegeForUser(ds, filtered, user, Nothing)
        ' Filtering marks rows deleted; AcceptChanges removes them so the remaining ids can be
        ' compared in order.
        filtered.AcceptChanges()
        Assert.Equal({"site", "own", "named", "team"}.Select(Function(k) ids(k)), filtered.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))))
        Dim all = table()
        FMAuftragsverwaltung.FilterAuftraegeForUser(ds, all, New SecurityProvider(ds, 1), Nothing)
        ' For user 1 no row is deleted, so all seven rows, the reservation included, remain.
        Assert.Equal(ids.Count + 1, all.Rows.Cast(Of DataRow).Count(Function(r) r.RowState <> DataRowState.Deleted))
    End Sub

    ''' <summary>Copying an order runs in one transaction: a failing child leaves no copy behind and no transaction open.</summary>
    <Fact>
    Public Sub Transaction_FailedOrderCopyRolledBack()
        Dim ds = TestDatabase.Create()
        Dim id = NewAuftrag(ds, "000001")
        ' The position gives the order a child for the copy to fail on.
        FMAuftragsverwaltung.InsertPosition(ds, "1", "Pos", "", "", "", 10, "Offen", 1, Nothing, "", "", Nothing, id)
        Dim before = CInt(ds.GetValue("select count(*) from ATV_Auftrag"))
        ' Passing "Bereich" makes the copy throw; afterwards no transaction may be open and the
        ' order count must be unchanged.
        Assert.ThrowsAny(Of Exception)(Function() FMAuftragsverwaltung.CopyAuftrag(ds, id, 10, 1, 1, New List(Of String) From {"Bereich"}))
        Assert.False(ds.HasTransaction)
        Assert.Equal(before, CInt(ds.GetValue("select count(*) from ATV_Auftrag")))
        Dim copy = FMAuftragsverwaltung.CopyAuftrag(ds, id, 10, 1, 1)
        ' A successful copy raises the order count by two.
        Assert.Equal(before + 2, CInt(ds.GetValue("select count(*) from ATV_Auftrag")))
        Assert.NotEqual(id, copy)
    End Sub

    ''' <summary>
    ''' Closing a year's waste submission asks for the next year only where the maintenance task exists,
    ''' once; reopening aborts that request; saving an order aborts its earlier saved event.
    ''' </summary>
    <Fact>
    Public Sub PMEvents_CreatedOnlyWithTaskAndAbortedOnReopen()
        Dim ds = TestDatabase.Create()
        ds.ExcecuteNonQuery("insert into T_ABM_ZUW (RKV_ID, JAHR, Abgeschlossen) values ('000001', '2024', 0), ('000002', '2024', 0)")
        ' The maintenance task exists only for 000001, so only that site may produce a follow-up
        ' event.
        ds.ExcecuteNonQuery("insert into T_PM_TASK (RKV_Id, Range, Task) values ('000001', @r, @t)", ds.GetNewParameter("@r", FMAbfallLayer.PMTaskRange), ds.GetNewParameter("@t", FMAbfallLayer.PMTaskTask))
        Assert.False(FMAbfallLayer.CloseSubmission(ds, "000002", 2024, 1, "Abfall"))
        Assert.Empty(PMClient.GetEvents(ds, "Abfall", FMAbfallLayer.PMSubmissionRequired, "000002"))
        Assert.True(FMAbfallLayer.CloseSubmission(ds, "000001", 2024, 1, "Abfall"))
        Assert.True(FMAbfallLayer.SubmissionClosed(ds, "000001", 2024))
        Dim ev = Assert.Single(PMClient.GetEvents(ds, "Abfall", FMAbfallLayer.PMSubmissionRequired, "000001")).Key
        ' The event's parameter asks for the year after the closed one, 2024 giving 2025.
        Assert.Equal(2025, PMClient.GetEventParam(Of AbfallEingabe)(ds, ev).Year)
        ' Closing an already closed submission returns False and adds no second event.
        Assert.False(FMAbfallLayer.CloseSubmission(ds, "000001", 2024, 1, "Abfall"))
        FMAbfallLayer.ReOpenSubmission(ds, "000001", 2024, "Abfall")
        Assert.Empty(PMClient.GetEvents(ds, "Abfall", FMAbfallLayer.PMSubmissionRequired, "000001"))
        Assert.False(FMAbfallLayer.SubmissionClosed(ds, "000001", 2024))

        ' Saving an order raises an "AuftragSaved" event keyed by the order id.
        Dim auftrag = NewAuftrag(ds, "000001")
        Dim first = Assert.Single(PMClient.GetEvents(ds, "Auftragsverwaltung_1", "AuftragSaved", CStr(auftrag))).Key
        FMAuftragsverwaltung.SaveAuftrag(ds, FMAuftragsverwaltung.GetAuftragFromID(ds, auftrag).Row, 1)
        ' Saving again replaces the event: still one, but with a new key.
        Assert.NotEqual(first, Assert.Single(PMClient.GetEvents(ds, "Auftragsverwaltung_1", "AuftragSaved", CStr(auftrag))).Key)
    End Sub

End Class
