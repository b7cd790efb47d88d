' Each test gets a fresh database from TestDatabase.Create, writes through one module's shared
' save or insert method, then reads back through that module's own getters and asserts single
' column values. No state is shared between tests. Where the module only reads a table, the rows
' are seeded first with raw SQL through ExcecuteNonQuery. Methods that take a caller get the
' provider built by Admin.
Imports TORTERIO.BLL
Imports TORTERIO.SecurityService
Imports TORTERIO.XMLStructure

''' <summary>
''' Per FM module a job that saves through the module's own methods and loads again, on the SQL
''' Server stand-in with the shipped schema. Documents, orders and the web plan are in BllClassesTests.
''' </summary>
Public Class BllModulesTests

    ''' <summary>
    ''' Wraps user 1; the company test shows this caller's name, "Administrator", in the chuid
    ''' column of listed rows.
    ''' </summary>
    Private Shared Function Admin(ds As TORTERIODataSource) As SecurityProvider
        Return New SecurityProvider(ds, 1)
    End Function

    ''' <summary>
    ''' The ticket starts with status "Neu" although no status is passed, and the type Guid
    ''' round-trips through GetTicketType.
    ''' </summary>
    <Fact>
    Public Sub Tickets_InsertedAndLoaded()
        Dim ds = TestDatabase.Create()
        Dim type = Guid.NewGuid()
        Dim id = FMTicketLayer.InsertTicket(ds, Admin(ds), "Heizung kalt", type, 1)
        Dim row = FMTicketLayer.GetTicketByID(ds, id)
        Assert.Equal("Heizung kalt", row("Ticket"))
        Assert.Equal("Neu", row("Status"))
        Assert.Equal(type, FMTicketLayer.GetTicketType(ds, id))
    End Sub

    ''' <summary>Companies: inserted, changed, listed; a virtual company shows the company assigned to it for today.</summary>
    <Fact>
    Public Sub Firmen_SavedAndListedWithVirtualAssignment()
        Dim ds = TestDatabase.Create()
        ' An id of 0 inserts a new company and returns its generated id.
        Dim id = FMFirmen.UpdateInsertFirma(ds, 1, 0, "000001", "Elektro", "Huber", "Wien", "Gasse 1", "1010", "01", "0664", "h@x.at", "", "", "")
        ' Passing the returned id updates the same row, and the method returns that id unchanged
        ' rather than a new one.
        Assert.Equal(id, FMFirmen.UpdateInsertFirma(ds, 1, id, "000001", "Elektro", "Huber GmbH", "Wien", "Gasse 2", "1010", "01", "0664", "h@x.at", "", "", ""))
        Dim row = FMFirmen.GetFirmaForEdit(ds, id).Rows(0)
        Assert.Equal("Huber GmbH", row("Firma"))
        Assert.Equal("Gasse 2", row("Adresse"))
        ' Filtering by "000001" must yield exactly one row; chuid shows the changing user's name
        ' rather than the number passed.
        Dim listed = Assert.Single(FMFirmen.SelectFirmen(ds, Admin(ds), "000001", False, False).Rows)
        Assert.Equal("Administrator", listed("chuid"))
        Dim virt = FMFirmen.NewFirma(ds, "Hausdienst", "")
        ' The range runs from yesterday to tomorrow, so today lies inside it and the assignment
        ' applies when the list is built.
        FMFirmen.CreateVirtuelleFirmaAssignmentTimeRange(ds, virt, id, Date.Today.AddDays(-1), Date.Today.AddDays(1), 1)
        ' The list overload takes ids and is turned into an AutoId-to-name map so each company can
        ' be checked on its own.
        Dim names = FMFirmen.SelectFirmen(ds, New List(Of Integer) From {id, virt}).Rows.Cast(Of DataRow).ToDictionary(Function(r) CInt(r("AutoId")), Function(r) r("Firma").ToString)
        Assert.Equal("Huber GmbH", names(id))
        ' The virtual company's name gets the suffix "(zugew. " plus the assigned company's
        ' current name, so the earlier rename shows here.
        Assert.Equal("Hausdienst (zugew. Huber GmbH)", names(virt))
        Dim ranges = FMFirmen.GetVirtuelleFirmaAssignedTimeRanges(ds, virt)
        ' DisplayName joins both range ends, each formatted dd.MM.yyyy, with " - ".
        Assert.Equal(Date.Today.AddDays(-1).ToString("dd.MM.yyyy") & " - " & Date.Today.AddDays(1).ToString("dd.MM.yyyy"), ranges.Rows(0)("DisplayName"))
    End Sub

    ''' <summary>Persons: inserted and read by PNR; a leaving date (dd.MM.yyyy) in the past makes the person expired.</summary>
    <Fact>
    Public Sub Personen_InsertedAndExpiredByLeavingDate()
        Dim ds = TestDatabase.Create()
        ' InsertPerson reports success as True; the last argument becomes PersType.
        Assert.True(FMPerson.InsertPerson(ds, "4711", "Anna", "Berger", "01", False, 10))
        Dim row = FMPerson.GetPersonByPNR(ds, "4711").Rows(0)
        ' ident is built as last name, a space, then first name.
        Assert.Equal("Berger Anna", row("ident"))
        Assert.Equal(10, CInt(row("PersType")))
        ' Without a leaving date the person is not expired.
        Assert.False(FMPerson.GetPersonAbgelaufen(ds, "4711"))
        ' A leaving date five days ahead still counts as active; only the later call, five days
        ' back, flips the result, so the date is compared with today.
        FMPerson.UpdatePersonAusDat(ds, "4711", "01", Date.Today.AddDays(5))
        Assert.False(FMPerson.GetPersonAbgelaufen(ds, "4711"))
        FMPerson.UpdatePersonAusDat(ds, "4711", "01", Date.Today.AddDays(-5))
        Assert.True(FMPerson.GetPersonAbgelaufen(ds, "4711"))
    End Sub

    <Fact>
    Public Sub Veranstaltungen_CourseInsertedAndLoaded()
        Dim ds = TestDatabase.Create()
        Dim autoId As Integer
        ' autoId is passed ByRef and is filled with the new course's key by InsertKurs.
        Assert.True(FMEventmanagement.InsertKurs(ds, "EH", "Erste Hilfe", "G1", "K1", autoId, True, "4711", 12.5, "Grundkurs", "1;2"))
        Dim row = FMEventmanagement.GetKursByKursAutoid(ds, autoId)
        Assert.Equal("Erste Hilfe", row("langbez"))
        ' grpid is stored as the two group arguments joined by a colon, "G1" and "K1" giving
        ' "G1:K1".
        Assert.Equal("G1:K1", row("grpid"))
        Assert.Equal(autoId, CInt(row("kursAutoID")))
    End Sub

    <Fact>
    Public Sub Umwelt_CatalogInsertedAndLoaded()
        Dim ds = TestDatabase.Create()
        ' The connection is opened explicitly before the catalog calls, which take the data source
        ' as their last argument.
        ds.OpenConnection()
        Dim id = FMUmweltLayer.InsertCatalog("Rechtsregister", "Gesetze", "000001", True, ds)
        Dim row = FMUmweltLayer.SelectCatalog(id, ds)
        Assert.Equal("Rechtsregister", row("Name"))
        Assert.Equal("Gesetze", row("description"))
        Assert.True(CBool(row("public")))
    End Sub

    <Fact>
    Public Sub Abfall_PurchaserSavedAndListed()
        Dim ds = TestDatabase.Create()
        ' Nothing as id inserts and returns the new key; passing that key again renames the same
        ' purchaser, so one row remains.
        Dim id = FMAbfallLayer.SavePurchaser(ds, Nothing, "Recycling AG")
        FMAbfallLayer.SavePurchaser(ds, id, "Recycling GmbH")
        Assert.Equal("Recycling GmbH", Assert.Single(FMAbfallLayer.GetPurchasers(ds).Rows)("Name"))
    End Sub

    <Fact>
    Public Sub Parkplatz_TypeAddedAndListed()
        Dim ds = TestDatabase.Create()
        ' The type is kept with its name in BEZ and the area in RKV_ID; both the filtered and the
        ' unfiltered query see exactly one row.
        FMParkplatzLayer.AddParkplatztyp(ds, "E-Auto", "000001")
        Dim typ = Assert.Single(FMParkplatzLayer.GetParkplatztypenByRkvId(ds, "000001").Rows)
        Assert.Equal("E-Auto", typ("BEZ"))
        Assert.Equal("000001", typ("RKV_ID"))
        Assert.Single(FMParkplatzLayer.GetParkplatztypen(ds).Rows)
    End Sub

    <Fact>
    Public Sub Reinigung_CategoryInsertedAndListed()
        Dim ds = TestDatabase.Create()
        ' The two categories get REINKAT_ID 1 and 2 in insert order, which the update below relies
        ' on.
        Reinigung.FMReinigungLayer.InsertReinKat(ds, "Büro", "wöchentlich")
        Reinigung.FMReinigungLayer.InsertReinKat(ds, "Gang", "täglich")
        ' Setting the last value to "120" on category 2 makes its listed NAME "Gang (120 m2/h)",
        ' while category 1 without it keeps its plain name.
        Reinigung.FMReinigungLayer.UpdateReinKat(ds, "2", "Gang", "täglich", "", "120")
        Dim rows = Reinigung.FMReinigungLayer.GetReinCategories(ds).Rows.Cast(Of DataRow).ToList
        Assert.Equal({"Büro", "Gang (120 m2/h)"}, rows.Select(Function(r) r("NAME").ToString))
        Assert.Equal({"1", "2"}, rows.Select(Function(r) r("REINKAT_ID").ToString))
    End Sub

    <Fact>
    Public Sub Versionen_NewVersionListedForArea()
        Dim ds = TestDatabase.Create()
        ' The manager is bound to user 1; NewVersion on area 3 returns the id looked up among that
        ' area's versions.
        Dim vm As New FMVersionManager(ds, 1)
        Dim id = vm.NewVersion(3, "Plan 2025", "Umbau", "000001", 1)
        Dim row = vm.GetVersionsByBerID(3).Rows.Cast(Of DataRow).Single(Function(r) CInt(r("ID")) = id)
        Assert.Equal("Plan 2025", row("Name"))
    End Sub

    <Fact>
    Public Sub Liegenschaften_SavedAndLoadedWithDetails()
        Dim ds = TestDatabase.Create()
        ' The property row must exist before SaveLiegenschaft is called with its id.
        ds.ExcecuteNonQuery("insert into T_LIEGENSCHAFT (LIEGID) values ('000001')")
        Dim lieg As New FMLiegenschaftsLayer.Liegenschaftsmanagement_Liegenschaft With {
            .Wirtschaftskoerper = "Amtshaus", .PLZ = "1010", .Ort = "Wien", .Verkehrswert = 1250000.5, .Datum_erinnerung = New Date(2025, 6, 30)}
        Assert.True(FMLiegenschaftsLayer.SaveLiegenschaft(ds, Admin(ds), "000001", lieg))
        Dim details = FMLiegenschaftsLayer.GetLiegDetails(ds, Admin(ds), "000001")
        Assert.Equal("Amtshaus", details.Liegenschaft.Wirtschaftskoerper)
        ' The decimal value and the nullable reminder date both round-trip unchanged through save
        ' and GetLiegDetails.
        Assert.Equal(1250000.5, details.Liegenschaft.Verkehrswert)
        Assert.Equal(New Date(2025, 6, 30), details.Liegenschaft.Datum_erinnerung.Value)
        Assert.Equal("Wien", FMLiegenschaftsLayer.GetLiegDatenByLIEGID(ds, "000001").Rows(0)("Ort"))
    End Sub

    <Fact>
    Public Sub Flaechen_RentalStateSavedAndLoaded()
        Dim ds = TestDatabase.Create()
        ' The first call marks the space rented with a comment; the second call for the same id
        ' overrides the rental state.
        FMFlaechenLayer.SaveMietflaechen(ds, "000001.001.EG.001", True, "an Firma X", "1", 2, 1)
        FMFlaechenLayer.SaveMietflaechen(ds, "000001.001.EG.001", False, "", "0", 2, 1)
        FMFlaechenLayer.SaveMietflaechen(ds, "000001.001.EG.002", False, "", "1", 2, 1)
        Dim rows = FMFlaechenLayer.SelectMietflaechen(ds, New List(Of String) From {"000001.001.EG.001", "000001.001.EG.002"}, 2, 1).Rows.Cast(Of DataRow).OrderBy(Function(r) r("RKV_ID").ToString).ToList
        ' Ordered by id, the first space reads False but keeps the comment from the first save,
        ' since the second passed an empty one; the second space reads True from its "1" argument
        ' although its Boolean was False.
        Assert.Equal({"False an Firma X", "True "}, rows.Select(Function(r) r("VERMIETET").ToString & " " & r("VERMIETET_KOMMENTAR").ToString))
        ' The same space queried with 3 instead of 2 finds nothing, so that number is part of the
        ' lookup key.
        Assert.Empty(FMFlaechenLayer.SelectMietflaechen(ds, New List(Of String) From {"000001.001.EG.001"}, 3, 1).Rows)
    End Sub

    <Fact>
    Public Sub Belegung_DepartmentInsertedAndLoaded()
        Dim ds = TestDatabase.Create()
        ' InsertAbteilung returns the new id, and the head count 5 is stored in KOPF.
        Dim id = FMBelegungLayer.InsertAbteilung(ds, "IT", "IT", "Informationstechnik", 5, "000001", "", "", "D1")
        Dim row = FMBelegungLayer.GetAbteilungByID(ds, id).Rows(0)
        Assert.Equal("Informationstechnik", row("NAME_LANG"))
        Assert.Equal(5, CInt(row("KOPF")))
    End Sub

    <Fact>
    Public Sub Energie_ReadingAddedAndLastReadingLoaded()
        Dim ds = TestDatabase.Create()
        ' Meter 7 is seeded with EBB_ID 3; adding a reading returns a table whose first row
        ' carries that EBB_ID.
        ds.ExcecuteNonQuery("insert into T_EM_ZAEHLER (ZAEHLER_ID, ZAEHLER_NR, EBB_ID) values (7, 'Z-7', 3)")
        Assert.Equal(3, CInt(FMEnergiemanagement.AddNewDataRowToZaehler(ds, Admin(ds), 7, 120.5, "2024.01.01", "2024.01.31").Rows(0)("EBB_ID")))
        FMEnergiemanagement.AddNewDataRowToZaehler(ds, Admin(ds), 7, 99, "2024.02.01", "2024.02.29")
        Dim last As DataRow = FMEnergiemanagement.GetLetzteAblesungDatum(ds, 7)
        ' Dates go in as yyyy.MM.dd strings and Zeit_bis comes back as yyyyMMdd; the February
        ' reading is the latest, so its end date and value 99 are returned.
        Assert.Equal("20240229", last("Zeit_bis"))
        Assert.Equal(99.0, CDbl(last("Verbrauchswert")))
    End Sub

    ''' <summary>Delivery note: header and positions saved, an emptied position deleted, both loaded for the report.</summary>
    <Fact>
    Public Sub Lieferscheine_SavedAndLoadedForReport()
        Dim ds = TestDatabase.Create()
        ' The header row with this number must exist before SaveLieferschein writes to it.
        ds.ExcecuteNonQuery("insert into T_LF (T_LF_ScheinNR) values ('AB0001')")
        ' Builds the positions argument: a JSON array of position objects under the key "data".
        Dim pos = Function(json As String) New Dictionary(Of String, Object) From {{"data", Newtonsoft.Json.Linq.JArray.Parse(json)}}
        FMLieferscheine.SaveLieferschein(ds, Admin(ds), "AB0001", "Stadt", "K1", "Wien", New Date(2024, 3, 5), "Huber", "", "A-1", "", True, "", False, "",
            pos("[{t_lf_bes_anzahl:'2', t_lf_bes_einheit:'Stk', t_lf_bes_beschreibung:'Kabel', t_lf_bes_servicenr:'S1'}, {t_lf_bes_anzahl:'1', t_lf_bes_einheit:'h', t_lf_bes_beschreibung:'Montage', t_lf_bes_servicenr:''}]"))
        ' The header list filters by the prefix "AB" and a date range containing the delivery
        ' date; its one row also carries the first position's description.
        Dim head = Assert.Single(FMLieferscheine.GetLfvUniverseData(ds, "AB", "2024.01.01", "2024.12.31").Rows)
        Assert.Equal("Stadt", head("lfv_txt_T_LF_Kunde"))
        Assert.Equal("Kabel", head("lfv_txt_T_LF_BES_BESCHREIBUNG"))
        ' The key of the "Kabel" position is read here so the next save can address it.
        Dim kabel = FMLieferscheine.GetLfpUniverseData(ds, "AB0001").Rows.Cast(Of DataRow).First(Function(r) r("Beschreibung").ToString = "Kabel")
        ' Sending only that position's id with an empty description deletes it, leaving "Montage"
        ' as the only position.
        FMLieferscheine.SaveLieferschein(ds, Admin(ds), "AB0001", "Stadt", "K1", "Wien", New Date(2024, 3, 5), "Huber", "R-9", "A-1", "", True, "", False, "",
            pos("[{t_lf_bes_id:'" & kabel("lfp_num_T_LF_BES_ID").ToString & "', t_lf_bes_beschreibung:''}]"))
        Assert.Equal("Montage", Assert.Single(FMLieferscheine.GetLfpUniverseData(ds, "AB0001").Rows)("Beschreibung"))
        ' A range that excludes the delivery date yields no header rows.
        Assert.Empty(FMLieferscheine.GetLfvUniverseData(ds, "AB", "2025.01.01", "2025.12.31").Rows)
    End Sub

    ''' <summary>Construction documentation: a defect inserted with a new UID, changed, listed; deleted ones only on request.</summary>
    <Fact>
    Public Sub Baudoku_DefectSavedAndLoaded()
        Dim ds = TestDatabase.Create()
        ' The query with an empty Guid only serves to get the table's schema, from which a new row
        ' is built.
        Dim row = FMBauDoku.SelectMaengel(ds, Guid.Empty.ToString, True).NewRow()
        row("MANGEL_TEXT") = "Riss in Wand"
        row("STATUS") = 10
        ' An empty RKV_ID is stored as DBNull, as checked after loading.
        row("RKV_ID") = ""
        row("ProjektID") = 7
        ' InsertUpdateMaengel returns the saved row, which carries the newly generated MANGEL_UID.
        Dim uid = CType(FMBauDoku.InsertUpdateMaengel(ds, row, 1)("MANGEL_UID"), Guid)
        Dim saved = Assert.Single(FMBauDoku.SelectMaengel(ds, uid.ToString).Rows)
        Assert.Equal("Riss in Wand", saved("MANGEL_TEXT"))
        Assert.True(IsDBNull(saved("RKV_ID")))
        ' VisibilityLevel comes back as 100 although the row never set it.
        Assert.Equal(100, CInt(saved("VisibilityLevel")))
        saved("STATUS") = 30
        ' Saving the loaded row again updates it by its UID instead of inserting a second defect.
        FMBauDoku.InsertUpdateMaengel(ds, saved, 1)
        Assert.Equal(30, CInt(Assert.Single(FMBauDoku.SelectMaengel(ds, uid.ToString, True).Rows)("STATUS")))
    End Sub

    ''' <summary>Inventory: the SAP assets (written by the import, outside 004) read for the report with their room's property and building.</summary>
    <Fact>
    Public Sub Inventar_AssetsLoadedForReport()
        Dim ds = TestDatabase.Create()
        ' The column name with a space is bracketed; the report exposes it as "inv_txt_Bezeichnung
        ' 2", text columns prefixed inv_txt_ and decimal ones inv_dez_.
        ds.ExcecuteNonQuery("insert into T_UM_INVENTAR_SAP (Anlagennummer, Bezeichnung, [Bezeichnung 2], IXFMS_RKVID, AWERT) values ('A-1', 'Tisch', 'Eiche', '000001.001.EG.001', 250.5)")
        Dim row = Assert.Single(FMInventar.GetInventarData(ds).Rows)
        Assert.Equal("Eiche", row("inv_txt_Bezeichnung 2"))
        Assert.Equal(250.5, CDbl(row("inv_dez_AWERT")))
    End Sub

    ''' <summary>Library: the books (kept outside 004) listed and one read with its documents, its issue and its history.</summary>
    <Fact>
    Public Sub Buecher_ListedAndDetailsLoaded()
        Dim ds = TestDatabase.Create()
        Dim bib = Guid.NewGuid()
        ds.ExcecuteNonQuery("insert into T_BU_BIBLIOTHEK (UID, NAME, LIEGID, ONLINE_FREIGABE) values (@b, 'Fachbibliothek', '000001', 1)", ds.GetNewParameter("@b", bib))
        ' B-2 is flagged del = 1, so only B-1 should be listed.
        ds.ExcecuteNonQuery("insert into T_BU_INVENTAR (InvNr, Titel, BIBL_ID, standort, anzahl, del) values ('B-1', 'Baurecht', @b, '000001', 1, 0), ('B-2', 'Alt', @b, '000001', 1, 1)", ds.GetNewParameter("@b", bib))
        ' Two documents belong to B-1 with WID 10 and one with WID 11; the details keep only the
        ' WID 10 ones, joined as "5;6;".
        ds.ExcecuteNonQuery("insert into T_DOC_EXT (DocID, CategoryID, WID, RKV_ID) values (5, 2085, 10, 'B-1'), (6, 2085, 10, 'B-1'), (7, 2085, 11, 'B-1')")
        ' An issue without a person number is shown as "Freier Text: " plus its text, and its date
        ' as dd.MM.yyyy.
        ds.ExcecuteNonQuery("insert into T_BU_AUSGABE (BuchID, VergebenAnPNR, VergebenAnText, AusgabeWann) values (1, NULL, 'Gast', @d)", ds.GetNewParameter("@d", New Date(2024, 3, 5)))
        Dim list = FMBuecher.SelectBuecher(ds, New SecurityProvider(ds, 1), False, False, False, -1, Date.MinValue, Date.MaxValue)
        Assert.Equal("Baurecht", Assert.Single(list.Rows)("Titel"))
        ' Book id 1 is the first book inserted above.
        Dim details = FMBuecher.GetBuchDetails(ds, 1)
        Dim row = CType(details("row"), Dictionary(Of String, Object))
        Assert.Equal("5;6;", row("docids"))
        Assert.Equal("Fachbibliothek", row("bibliothekname"))
        Dim ausgabe = Assert.Single(CType(details("ausgabe"), DataTable).Rows)
        Assert.Equal("Freier Text: Gast", ausgabe("ausgegebenan"))
        Assert.Equal("05.03.2024", ausgabe("ausgegebenwannformated"))
        Assert.Empty(CType(details("historie"), DataTable).Rows)
    End Sub

    <Fact>
    Public Sub ProzessDokumente_ContractAssignedToElement()
        Dim ds = TestDatabase.Create()
        ds.ExcecuteNonQuery("insert into T_PM_DOC (NrExtern) values ('V-1')")
        FMProzessDokumente.AssignPMDocToHID(ds, 1, "A.B.C", "u1")
        ' Assigning the same document to the same element twice still leaves one assignment.
        FMProzessDokumente.AssignPMDocToHID(ds, 1, "A.B.C", "u1")
        Assert.Equal("V-1", Assert.Single(FMProzessDokumente.GetAssignedPMDocFromHID(ds, "A.B.C")).Value)
        ' The seeded document's external number resolves back to id 1.
        Assert.Equal(1, FMProzessDokumente.GetVertragIDFromNrExtern(ds, "V-1"))
    End Sub

End Class
