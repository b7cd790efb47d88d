Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure

''' <summary>
''' T-SQL constructs that the stand-in rewrites, grouped, each through a 004 method that uses it.
''' Covered elsewhere: TOP (FMEnergiemanagement.GetLetzteAblesungDatum, FMWebPlan.GetRkvIdFromPoint),
''' ISNULL / string + / CONVERT style 104 (FMWebPlan.GetProjectWithName and GetDokumente,
''' FMFirmen.GetVirtuelleFirmaAssignedTimeRanges), table variables, DECLARE, CROSS APPLY spSplitString,
''' hash join and dbo.ResolvePNRs (FMAuftragsverwaltung.FilterAuftraegeForUser), IF NOT EXISTS
''' (FMProzessDokumente.AssignPMDocToHID), FromX8Date_DDMMYYYY (FMPerson.GetPersonAbgelaufen),
''' ResolveVirtFirmaName (FMFirmen.SelectFirmen), RKV.IsPointInArea (FMWebPlan).
''' </summary>
Public Class BllSqlTests

    ''' <summary>STUFF((SELECT ',' + ... FOR XML PATH('')), 1, 1, '') with GROUP BY: the versions of a property combined over its positions.</summary>
    <Fact>
    Public Sub StuffForXmlPath_CombinesVersionsOfProperty()
        Dim ds = TestDatabase.Create()
        Dim a = FMVersionLayer.NewVersion(ds, 3, "Plan", "", "000001.001", 1, Nothing, Nothing)
        Dim b = FMVersionLayer.NewVersion(ds, 3, "Plan", "", "000001.002", 1, Nothing, Nothing)
        FMVersionLayer.NewVersion(ds, 3, "Plan", "", "000002.001", 1, Nothing, Nothing)
        Dim row = Assert.Single(FMVersionLayer.GetCombinedVersionsByLieg(ds, 3, "000001").Rows)
        Assert.Equal(a & "," & b, row("VERSION_IDS"))
        Assert.Equal("000001.001,000001.002", row("RKV_IDS"))
        Assert.Equal("000001.001__" & a & ",000001.002__" & b, row("VERSION_RKV_IDS"))
    End Sub

    ''' <summary>PIVOT over ROW_NUMBER() OVER (PARTITION BY ...) and dbo.PnrsToNames: the responsibles of an object in numbered columns.</summary>
    <Fact>
    Public Sub Pivot_ObjectResponsiblesInColumns()
        Dim ds = TestDatabase.Create()
        ds.ExcecuteNonQuery("insert into T_OBJEKT (LIEGID, OBJID, BEZ) values ('000001', '001', 'Haus A'), ('000001', '002', 'Haus B')")
        ds.ExcecuteNonQuery("insert into T_FMS_PERSON (PNR, FNAM, VNAM, IDENT) values ('P1', 'Berger', 'Anna', 'Berger Anna'), ('P2', 'Huber', 'Max', 'Huber Max')")
        ds.ExcecuteNonQuery("insert into t_objekt_verantwortliche (rkvid, pnr, Beschreibung, Kategorie) values ('000001-001', 'P1;', 'Hausverwaltung', 'HV'), ('000001-001', 'P2;', 'Technik', 'TE')")
        Dim rows = FMObjektLayer.GetObjUniverseData(ds, "000001-001,000001-002").Rows.Cast(Of DataRow).ToDictionary(Function(r) r("obj_txt_OBJID").ToString)
        Dim a = rows("001")
        Assert.Equal({"Hausverwaltung", "Technik"}, {a("Beschreibung 1").ToString, a("Beschreibung 2").ToString}.OrderBy(Function(s) s))
        Assert.Contains("Berger", a("Name 1").ToString & a("Name 2").ToString)
        Assert.True(IsDBNull(a("Name 3")))
        Assert.True(IsDBNull(rows("002")("Name 1")))
    End Sub

    ''' <summary>
    ''' DECLARE @d = dateadd(month, -n, getdate()), a table variable filled by INSERT ... SELECT ... GROUP BY and
    ''' CROSS APPLY dbo.spSplitString over its rows: the persons named on recently changed orders of a property.
    ''' </summary>
    <Fact>
    Public Sub DateAddTableVariableCrossApply_RecentPersonsOfOrders()
        Dim ds = TestDatabase.Create()
        ds.ExcecuteNonQuery("insert into T_FMS_PERSON (PNR, DVERNR, IDENT, AUSDAT) values ('P1', '1', 'Berger Anna', ''), ('P2', '1', 'Huber Max', '01.01.2000'), ('P3', '1', 'Alt Otto', ''), ('P4', '1', 'Fremd Eva', '')")
        Dim save = Sub(standort As String, auftraggeber As String, chdat As Date)
                       Dim id = BllRulesTests.NewAuftrag(ds, standort, auftraggeber)
                       ds.ExcecuteNonQuery("update ATV_Auftrag set CHDAT = @d where ID = @id", ds.GetNewParameter("@d", chdat), ds.GetNewParameter("@id", id))
                   End Sub
        save("000001.001", "P1;P2;", Date.Now)
        save("000001.002", "P3;", Date.Now.AddMonths(-8))
        save("000002.001", "P4;", Date.Now)
        Dim names = FMAuftragsverwaltung.SelectPersonHistoryWithTimeSpan(ds, New List(Of String) From {"000001"}, 1, "Auftraggeber", 6, False)
        Assert.Equal({"Berger Anna"}, names.Rows.Cast(Of DataRow).Select(Function(r) r("Name").ToString))
        Assert.Equal(2, FMAuftragsverwaltung.SelectPersonHistoryWithTimeSpan(ds, New List(Of String) From {"000001"}, 1, "Auftraggeber", 12, False).Rows.Count)
    End Sub

    ''' <summary>Nested scalar functions dbo.PnrsToEmails(dbo.ResolvePNRs(...)): the mail addresses of real and virtual persons.</summary>
    <Fact>
    Public Sub Functions_MailAddressesOfVirtualPersons()
        Dim ds = TestDatabase.Create()
        ds.ExcecuteNonQuery("update ixUser set PNR = 'P1', Email = 'admin@x.at' where Id = 1")
        ds.ExcecuteNonQuery("insert into T_telvz_vwMitarbeiterErw (Id, Email) values ('P2', 'p2@x.at'), ('P3', '')")
        ds.ExcecuteNonQuery("insert into T_FMS_PERSON_VIRTUELLE (RefPNR, ZuwPNR) values ('TEAM', 'P1;P2;P3;')")
        Dim mails = FMCommon.GetEmailsFromPNRs(ds, "TEAM").Split(","c)
        Assert.Equal({"admin@x.at", "p2@x.at"}, mails.OrderBy(Function(m) m))
        Assert.Equal("", FMCommon.GetEmailsFromPNRs(ds, "P9"))
    End Sub

    ''' <summary>DECLARE/SELECT @v = @param, DATEDIFF(MINUTE, ...), TORTERIO_DOX.GetFullElementName: the report universe of orders.</summary>
    <Fact>
    Public Sub DeclareDateDiffAndElementName_OrderReportData()
        Dim ds = TestDatabase.Create()
        Dim row = FMAuftragsverwaltung.GetNextAuftrag(ds)
        row("Kurztitel") = "Dach"
        row("Bereich") = 1
        row("StatusNum") = 10
        row("Anlage") = "Lift"
        row("Beginndatum") = New Date(2024, 3, 5, 8, 0, 0)
        Dim id = FMAuftragsverwaltung.SaveAuftrag(ds, row, 1)
        Dim data = FMAuftragsverwaltung.GetAtvUniverseData(ds, CStr(id))
        Dim r = data.Rows(0)
        Assert.Equal("Dach", r("atv_txt_Kurztitel"))
        Assert.Equal("Lift", r("atv_txt_AnlageName"))
        Assert.Equal(Date.Now.Year.ToString, r("atv_txt_AUFTRAGSNUMMER_JAHR").ToString)
    End Sub

End Class
