' Tests the business classes against a fresh test database per test, calling them as their callers
' do. The helpers AddStatus and NewAuftrag insert status rows and save orders through
' FMAuftragsverwaltung, starting from the reserved row that GetNextAuftrag hands out. Other tests
' store and remove documents, query project plans and rooms, and run the selection dialog's filter
' box with a live message loop. One test loads the defect-form data. Each test inserts the rows it
' needs with SQL on TestDatabase.Create(), so tests share no data.
Imports TORTERIO.BLL
Imports TORTERIO.PM.Runtime.ClientInterface

''' <summary>
''' The classes written for 004, through the callers that join them: orders (FMAuftragsverwaltung),
''' documents (DocumentHelper/FMDocuments), virtual persons, web plan, grid controls, defect forms.
''' </summary>
Public Class BllClassesTests

    ''' <summary>
    ''' The closed flag of a status row is what keeps an order out of the due-date marking in the
    ''' escalation test.
    ''' </summary>
    Private Shared Sub AddStatus(ds As XMLStructure.TORTERIODataSource, num As Integer, text As String, closed As Boolean)
        ds.ExcecuteNonQuery("insert into ATV_Status (StatusNum, StatusText, ClosedState) values (@n, @t, @c)",
                            ds.GetNewParameter("@n", num), ds.GetNewParameter("@t", text), ds.GetNewParameter("@c", closed))
    End Sub

    Private Shared Function NewAuftrag(ds As XMLStructure.TORTERIODataSource, titel As String, status As Integer, ende As Date?, Optional auftraggeber As String = Nothing) As Integer
        ' Starts from the reserved row, then overwrites the fields the tests rely on.
        Dim row = FMAuftragsverwaltung.GetNextAuftrag(ds)
        row("Kurztitel") = titel
        row("Bereich") = 1
        row("StatusNum") = status
        ' A missing end date is stored as DBNull, and the order list leaves such orders unmarked.
        row("Endedatum") = If(ende, DBNull.Value)
        If auftraggeber IsNot Nothing Then row("Auftraggeber") = auftraggeber
        ' Returns the ID of the saved order, which the tests use as the key for their lookups.
        Return FMAuftragsverwaltung.SaveAuftrag(ds, row, 1)
    End Function

    ''' <summary>The order list marks open orders by their end date (closed ones and those without end date stay unmarked) and resolves virtual persons.</summary>
    <Fact>
    Public Sub Auftraege_EscalationByEndDateAndVirtualPersonsResolved()
        Dim ds = TestDatabase.Create()
        AddStatus(ds, 10, "Offen", False)
        AddStatus(ds, 90, "Erledigt", True)
        ' The virtual person V1 stands for P1 and P2, so an order whose client is V1;P3; resolves
        ' to P1;P2;P3;.
        ds.ExcecuteNonQuery("insert into T_FMS_PERSON_VIRTUELLE (RefPNR, ZuwPNR) values ('V1', 'P1;P2;')")
        ' Six orders set relative to today: due today, one day and three days overdue, due
        ' tomorrow, closed with status 90, and without an end date.
        Dim ids = New Dictionary(Of String, Integer) From {
            {"heute", NewAuftrag(ds, "heute", 10, Date.Today, "V1;P3;")},
            {"gestern", NewAuftrag(ds, "gestern", 10, Date.Today.AddDays(-1))},
            {"vor3", NewAuftrag(ds, "vor3", 10, Date.Today.AddDays(-3))},
            {"morgen", NewAuftrag(ds, "morgen", 10, Date.Today.AddDays(1))},
            {"zu", NewAuftrag(ds, "zu", 90, Date.Today.AddDays(-3))},
            {"ohne", NewAuftrag(ds, "ohne", 10, Nothing)}}
        Dim dt = FMAuftragsverwaltung.GetAuftraege(ds, "", False, "", "", True, 1, False, "")
        ' Finds an order in the list by ID. DataTable.Select returns an empty array when the ID is
        ' missing, so indexing 0 then throws.
        Dim row = Function(k As String) dt.Select("ID = " & ids(k))(0)
        Assert.Equal("heute fällig", row("heute")("STATUS_DELAY_TEXT"))
        ' One day reads Tag and more days read Tagen, and the three-day case also gets the colour
        ' #FF0000.
        Assert.Equal("überfällig seit 1 Tag", row("gestern")("STATUS_DELAY_TEXT"))
        Assert.Equal("überfällig seit 3 Tagen", row("vor3")("STATUS_DELAY_TEXT"))
        Assert.Equal("#FF0000", row("vor3")("STATUS_DELAY_COLOR"))
        For Each k In {"morgen", "zu", "ohne"}
            ' ToString turns DBNull into an empty string, so both a null and an empty text pass.
            Assert.Equal("", row(k)("STATUS_DELAY_TEXT").ToString)
        Next
        Assert.Equal("P1;P2;P3;", row("heute")("AUFTRAGGEBER_VIRTRESPNR"))
    End Sub

    <Fact>
    Public Sub Auftrag_ReservedOrderSavedWithPositionAndReadBack()
        Dim ds = TestDatabase.Create()
        AddStatus(ds, 10, "Offen", False)
        Dim row = FMAuftragsverwaltung.GetNextAuftrag(ds)
        ' A freshly reserved order carries status 999 until it is saved with a real status.
        Assert.Equal(999, CInt(row("StatusNum")))
        row("Kurztitel") = " Heizung prüfen "
        row("Bereich") = 1
        row("StatusNum") = 10
        row("Beginndatum") = Date.Today
        row("Endedatum") = Date.Today.AddDays(7)
        Dim id = FMAuftragsverwaltung.SaveAuftrag(ds, row, 1)
        ' The position goes under the order with parent ID id, unit 3 taken from the string
        ' argument, and value 2.5.
        Dim posId = FMAuftragsverwaltung.InsertPosition(ds, "1", "Ventil", "", "", "", 10, "Offen", 1, Nothing, "Std", "3", 2.5, id)

        Dim saved = FMAuftragsverwaltung.GetAuftragFromID(ds, id)
        ' The blanks around the title are gone after saving.
        Assert.Equal("Heizung prüfen", saved("Kurztitel"))
        Assert.Equal(Date.Today.AddDays(7), CDate(saved("Endedatum")))
        Dim pos = FMAuftragsverwaltung.GetAuftragFromID(ds, posId)
        Assert.True(CBool(pos("IsPos")))
        Assert.Equal(id, CInt(pos("ParentID")))
        Assert.Equal(2.5, CDbl(pos("Wert")))
        Assert.Equal(3, CInt(pos("EinheitID")))
        ' From a position, the grandparent lookup reaches the top order.
        Assert.Equal(id, FMAuftragsverwaltung.GetAuftragGrandParentId(ds, posId))
        Assert.Equal(saved("Auftragsnummer"), FMAuftragsverwaltung.GetAuftragFromAuftragsnummer(ds, saved("Auftragsnummer").ToString)("Auftragsnummer"))
        ' leaving the reservation (999) raises NewAuftrag; every save AuftragSaved
        Assert.Single(PMClient.GetEvents(ds, "Auftragsverwaltung_1", "NewAuftrag", CStr(id)))
        Assert.Single(PMClient.GetEvents(ds, "Auftragsverwaltung_1", "AuftragSaved", CStr(id)))
    End Sub

    ''' <summary>A copied order gets new numbers below it, the new status, the suffix on its own title, its sub-orders and positions, and drops the excluded columns.</summary>
    <Fact>
    Public Sub Auftrag_CopiedWithSubOrdersAndPositions()
        Dim ds = TestDatabase.Create()
        Dim top = NewAuftrag(ds, "Dach", 10, Date.Today)
        ' Anlage is set only so the copy can show it dropped.
        ds.ExcecuteNonQuery("update ATV_Auftrag set Anlage = 'A1' where ID = @id", ds.GetNewParameter("@id", top))
        ' The sub-order is created under top and then saved like any order.
        Dim subRow = FMAuftragsverwaltung.NewSubAuftrag(ds, New TORTERIO.SecurityService.SecurityProvider(ds, 1), top)
        subRow("Bereich") = 1
        Dim subId = FMAuftragsverwaltung.SaveAuftrag(ds, subRow, 1)
        FMAuftragsverwaltung.InsertPosition(ds, "1", "Ziegel", "", "", "", 10, "Offen", 1, Nothing, "", "", 3, subId)
        FMAuftragsverwaltung.InsertPosition(ds, "2", "Rinne", "", "", "", 10, "Offen", 1, Nothing, "", "", 1, subId)

        ' Copies with new status 20, the Anlage column excluded and the suffix appended to the
        ' title.
        Dim copy = FMAuftragsverwaltung.CopyAuftrag(ds, top, 20, 1, 1, New List(Of String) From {"Anlage"}, " (Kopie)")
        Dim c = FMAuftragsverwaltung.GetAuftragFromID(ds, copy)
        Dim topNr = FMAuftragsverwaltung.GetAuftragFromID(ds, top)("Auftragsnummer").ToString
        Assert.NotEqual(topNr, c("Auftragsnummer").ToString)
        Assert.Equal("Dach (Kopie)", c("Kurztitel"))
        Assert.Equal(20, CInt(c("StatusNum")))
        ' The end date is carried over unchanged.
        Assert.Equal(Date.Today, CDate(c("Endedatum")))
        Assert.True(IsDBNull(c("Anlage")))
        ' GetValue returns a single value, so this relies on the copy having exactly one
        ' sub-order.
        Dim subCopy = CInt(ds.GetValue("select ID from ATV_Auftrag where ParentID = @p", ds.GetNewParameter("@p", copy)))
        ' The sub-order's number is the copied order's number followed by .1.
        Assert.Equal(c("Auftragsnummer").ToString & ".1", FMAuftragsverwaltung.GetAuftragsNummerFromID(ds, subCopy))
        Assert.Equal(copy, FMAuftragsverwaltung.GetAuftragGrandParentId(ds, subCopy))
        Dim positions = ds.RunQuery("select Auftragsnummer, Kurztitel, StatusNum from ATV_Auftrag where ParentID = @p order by Auftragsnummer", ds.GetNewParameter("@p", subCopy))
        ' Positions keep their number and title and take the new status 20. Joining ItemArray with
        ' spaces gives "1 Ziegel 20".
        Assert.Equal({"1 Ziegel 20", "2 Rinne 20"}, positions.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)))
    End Sub

    ''' <summary>A report goes into the database compressed and comes back as it was.</summary>
    <Fact>
    Public Sub Document_ReportStoredInDatabaseAndLoaded()
        Dim ds = TestDatabase.Create()
        ' A unique temp file name keeps test runs from colliding.
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pdf")
        IO.File.WriteAllText(file, "Bericht Inhalt")
        ' Stored under the keys 20, 3 and 000001, which GetAlleDokumente is queried with.
        Assert.True(Report.Functions.AddReportToDocuments(file, ds, "20", "3", "000001"))
        Dim row = Assert.Single(FMDocuments.GetAlleDokumente(ds, "000001", 20, 3).Rows)
        Dim doc = Documents.DocumentHelper.GetDocumentWeb(CInt(row("DocID")), ds, True)
        ' Loaded with data, the bytes equal the file's, and the name is the file name without its
        ' extension.
        Assert.Equal(IO.File.ReadAllBytes(file), doc.Data)
        Assert.Equal(IO.Path.GetFileNameWithoutExtension(file), doc.Bezeichnung)
        Assert.Equal(Documents.DocumentHelper.DocumentDataType.Database, doc.DataType)
        Assert.Equal(Documents.DocumentHelper.GetMD5Hash(doc.Data), doc.MD5Hash)
        ' A path that does not exist returns False rather than throwing.
        Assert.False(Report.Functions.AddReportToDocuments(file & ".fehlt", ds, "20", "3", "000001"))
    End Sub

    ''' <summary>A file document stays a file in its folder; contract dates, assignments and the clipboard go with it; removing drops rows and file.</summary>
    <Fact>
    Public Sub Document_FileWithDatesAndAssignsRemovedWithItsFile()
        Dim ds = TestDatabase.Create()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        ' The source file lies in its own temp folder, apart from the destination folder.
        Dim src = IO.Path.Combine(IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName, "Vertrag.txt")
        IO.File.WriteAllText(src, "Vertrag")
        Dim mangel = Guid.NewGuid()
        Dim doc As New Documents.Document With {
            .KeyType = Documents.DocumentHelper.DocumentKeyType.RKV, .Key = "00000100", .SourceFile = src,
            .DestFile = IO.Path.Combine(folder, "Vertrag.txt"), .DataType = Documents.DocumentHelper.DocumentDataType.File,
            .Category = 5, .Word = 1, .DatumVertrag = New Date(2024, 3, 5), .DatumEnde = New Date(2025, 12, 31), .Firma = 0,
            .DocumentAssigns = {New Documents.DocumentAssign With {.AssignType = Documents.DocumentAssignType.Mangel, .AssignKeyUid = mangel}}}
        ' Returns the new document ID, which the clipboard entry for user 1 then uses.
        Dim id = Documents.DocumentHelper.AddDocument(doc, ds, Nothing, 1)
        FMDocuments.InsertDocumentToClipboard(ds, id, 1)

        Dim loaded = Documents.DocumentHelper.LoadDocument(id, ds)
        Assert.Equal(IO.Path.Combine(folder, "Vertrag.txt"), loaded.DestFile)
        Assert.Equal(New Date(2024, 3, 5), loaded.DatumVertrag.Value)
        Assert.Equal(New Date(2025, 12, 31), loaded.DatumEnde.Value)
        Assert.Null(loaded.DatumBegin)
        ' Firma is stored as 0 and reads back as -1.
        Assert.Equal(-1, loaded.Firma)
        ' A file document carries no data in its row; its content comes from the file.
        Assert.Null(loaded.Data)
        ' TempDownloadDocument returns a path whose content is the original text.
        Assert.Equal("Vertrag", IO.File.ReadAllText(Documents.DocumentHelper.TempDownloadDocument(id, ds, True, folder, True, False)))
        Dim assign = Assert.Single(FMDocuments.SelectDocumentAssigns(ds, Documents.DocumentAssignType.Mangel, Nothing, Nothing, mangel))
        Assert.Equal(id, assign.DocId)
        ' Both checks return counts of existing rows: one assignment and one clipboard entry.
        Assert.Equal(1, FMDocuments.ExistsDocumentAssign(ds, assign))
        Assert.Equal(1, FMDocuments.ExistsDocumentInClipboard(ds, id, 1))

        ' Removing returns True, and the document row, its file, its assignments and its clipboard
        ' entry are all gone afterwards.
        Assert.True(Documents.DocumentHelper.RemoveDocument(ds, id, Nothing))
        Assert.Null(Documents.DocumentHelper.LoadDocument(id, ds))
        Assert.False(IO.File.Exists(IO.Path.Combine(folder, "Vertrag.txt")))
        Assert.Empty(FMDocuments.SelectDocumentAssigns(ds, Documents.DocumentAssignType.Mangel, Nothing, Nothing, mangel))
        Assert.Equal(0, FMDocuments.ExistsDocumentInClipboard(ds, id, 1))
    End Sub

    ''' <summary>The current plan of a project, its rooms, the smallest room at a point, the view from the rooms and the photos.</summary>
    <Fact>
    Public Sub WebPlan_ProjectRoomsPointAndView()
        Dim ds = TestDatabase.Create()
        ds.ExcecuteNonQuery("insert into T_LIEGENSCHAFT (LIEGID, Wirtschaftskoerper) values ('000001', 'Amtshaus')")
        ds.ExcecuteNonQuery("insert into T_OBJEKT (LIEGID, OBJID, BEZ) values ('000001', '001', 'Haus A')")
        ' Project 1's key matches the property and object rows above, while project 2's key has no
        ' such rows.
        ds.ExcecuteNonQuery("insert into fmsProject (Name, RKV_KEY) values ('Umbau', '000001.001'), ('Neubau', '000002.001')")
        Dim planId = Guid.NewGuid()
        ' Project 1 has two plans, one with an end date and one open, and the open one counts as
        ' current.
        ds.ExcecuteNonQuery("insert into fmsProjectWebPlan (PLAN_ID, PROJECT_ID, DWG_NAME, END_DATE) values (@old, 1, 'alt.dwg', @end), (@id, 1, 'eg.dwg', NULL)",
                            ds.GetNewParameter("@old", Guid.NewGuid()), ds.GetNewParameter("@end", Date.Today), ds.GetNewParameter("@id", planId))
        ' Points are "x y" pairs joined by ";". On eg.dwg, HALLE is 20 x 20, WC is 4 x 4 inside
        ' it, and ALT spans HALLE's area; X belongs to alt.dwg.
        ds.ExcecuteNonQuery("insert into rkv.T_ITEMS_AREA (DWG_NAME, GEWERK_ID, RKV_ID, AREA, POINTS) values " &
                            "('eg.dwg', 49, 'HALLE', 400, '0 0;20 0;20 20;0 20'), ('eg.dwg', 49, 'WC', 16, '2 2;6 2;6 6;2 6'), " &
                            "('eg.dwg', 49, 'ALT', 1, '0 0;20 0;20 20;0 20'), ('alt.dwg', 49, 'X', 1, '0 0;30 0;30 30;0 30')")
        ' ALT gets an end date, so it drops out of the room lists.
        ds.ExcecuteNonQuery("update rkv.T_ITEMS_AREA set END_DATE = @d where RKV_ID = 'ALT'", ds.GetNewParameter("@d", Date.Today))

        ' The full name joins property, object and project with " - ". True gives only the project
        ' name, and so does a project without property rows.
        Assert.Equal("Amtshaus - Haus A - Umbau", FMWebPlan.GetProjectWithName(ds, 1, False)("Fullname"))
        Assert.Equal("Umbau", FMWebPlan.GetProjectWithName(ds, 1, True)("Fullname"))
        Assert.Equal("Neubau", FMWebPlan.GetProjectWithName(ds, 2, False)("Fullname"))
        Assert.Equal(planId, FMWebPlan.SelectWebPlanByProjectId(ds, 1)("PLAN_ID"))
        Dim rooms = FMWebPlan.GetAreas(ds, 1, 49, Nothing)
        ' Only HALLE and WC remain, because ALT has ended and X belongs to the old plan.
        Assert.Equal({"HALLE", "WC"}, rooms.Select(Function(r) r.RkvId).OrderBy(Function(k) k))
        Assert.Equal(4, rooms.First(Function(r) r.RkvId = "WC").Points.Count)
        ' A list of room IDs narrows the result to those rooms.
        Assert.Single(FMWebPlan.GetAreas(ds, 1, 49, {"WC"}))
        Assert.Empty(FMWebPlan.GetAreas(ds, 2, 49, Nothing))
        ' (3,3) lies in both WC and HALLE, and the smaller room wins: WC with area 16 against 400.
        ' (25,10) lies in no room and gives an empty string.
        Assert.Equal("WC", FMWebPlan.GetRoomIdFromPoint(ds, "eg.dwg", 3, 3, 0))
        Assert.Equal("HALLE", FMWebPlan.GetRoomIdFromPoint(ds, "eg.dwg", 10, 10, 0))
        Assert.Equal("", FMWebPlan.GetRoomIdFromPoint(ds, "eg.dwg", 25, 10, 0))
        Dim vi = FMWebPlan.GetViewInfo(ds, planId)
        ' The view bounds are the rooms' bounding box, from 0,0 to 20,20.
        Assert.Equal({0.0, 0.0, 20.0, 20.0}, {vi.viewLeft, vi.viewBottom, vi.viewRight, vi.viewTop})

        ' Two photos on key CAM1, inserted with the same date; only the first carries a contract
        ' date.
        Dim photo = FMDocuments.InsertDocument(ds, New Documents.Document With {.Key = "CAM1", .Name = "f", .Ext = "jpg", .DatumVertrag = New Date(2024, 3, 5)}, 1, New Date(2024, 1, 2))
        Dim other = FMDocuments.InsertDocument(ds, New Documents.Document With {.Key = "CAM1", .Name = "g", .Ext = "jpg"}, 1, New Date(2024, 1, 2))
        ' The ID list excludes documents. Leaving out other returns only photo, whose display date
        ' is its contract date. Leaving out photo returns other, which falls back to the date
        ' passed at insert.
        Dim photos = FMWebPlan.GetDokumente(ds, New List(Of String) From {"CAM1"}, New List(Of Integer) From {other})
        Assert.Equal("05.03.2024", Assert.Single(photos.Rows)("DisplayDate"))
        Assert.Equal("02.01.2024", FMWebPlan.GetDokumente(ds, New List(Of String) From {"CAM1"}, New List(Of Integer) From {photo}).Rows(0)("DisplayDate"))
    End Sub

    ''' <summary>The selection dialog's filter box filters its grid by the typed text (after its delay), combined with the area filter; % is a plain character.</summary>
    <Fact>
    Public Sub FilterBox_FiltersSelectionGridWithAreaFilter()
        Dim dt As New DataTable
        dt.Columns.Add("Name") : dt.Columns.Add("Bereich") : dt.Columns.Add("Nr", GetType(Integer))
        dt.Rows.Add("Müller", "Nord", 1) : dt.Rows.Add("Maier", "Süd", 2) : dt.Rows.Add("Müllner", "Süd", 3) : dt.Rows.Add("50% Rabatt", "Nord", 4)
        Dim sp As New dtSpalten
        sp.AddNeueSpalte("colName", "Name", "Name", 100, DataGridViewAutoSizeColumnMode.None)
        Dim areas As New DataTable
        areas.Columns.Add("ID") : areas.Columns.Add("Text")
        areas.Rows.Add("-1", "Alle") : areas.Rows.Add("S", "Süd")
        ' The dialog gets the data, the column definition, the key column Nr, and an area filter
        ' table whose -1 row means all areas.
        Using f As New FAuswahl(TestDatabase.Create(), "Auswahl", New Bitmap(16, 16), "Test", dt, sp, "Nr") With {.dtFilter1 = areas, .dtFilter1DisplayMember = "Text", .dtFilter1ValueMember = "ID"}
            f.Show()
            Dim box = CType(f.Controls.Find("DataGridFilterBox1", True)(0), DataGridFilterBox)
            ' A short delay keeps each wait in type short.
            box.FilterDelay = 20
            Dim count = CType(f.Controls.Find("lbAnzahl", True)(0), Label)
            Dim area = CType(f.Controls.Find("cmbFilter1", True)(0), ComboBox)
            ' Sets the filter text, then pumps the message loop for the delay plus 200 ms so the
            ' delayed filter has run before the next assertion.
            Dim type = Sub(text As String)
                           box.SetFiltertext = text
                           Dim until = Now.AddMilliseconds(box.FilterDelay + 200)
                           While Now < until : Application.DoEvents() : End While
                       End Sub
            ' "ll" matches Müller and Müllner, two of the four rows.
            type("ll")
            Assert.Equal("2 von 4 Datensätzen", count.Text)
            ' Index 1 selects Süd, so "Mü" then leaves only Müllner, because Müller is in Nord.
            area.SelectedIndex = 1
            type("Mü")
            Assert.Equal("Müllner", Assert.Single(dt.DefaultView.Cast(Of DataRowView))("Name"))
            ' "50% Rabatt" is in Nord, so under Süd nothing matches.
            type("50%")
            Assert.Equal("keine Daten gefunden!", count.Text)
            area.SelectedIndex = 0
            ' Back to all areas, "0%" finds the row that contains the percent sign.
            type("0%")
            Assert.Equal("50% Rabatt", Assert.Single(dt.DefaultView.Cast(Of DataRowView))("Name"))
            ' Empty text removes the filter, and all four rows show again.
            type("")
            Assert.Equal(4, dt.DefaultView.Count)
        End Using
    End Sub

    ''' <summary>The additional data of the defect forms: lookups, states (enum descriptions), the project's companies, report texts and users, order states.</summary>
    <Fact>
    Public Sub MangelAdditionalInfo_LoadsFormData()
        Dim ds = TestDatabase.Create()
        ' User 1 gets PNR P1, who leads only project B-7.
        ds.ExcecuteNonQuery("update ixUser set PNR = 'P1' where Id = 1")
        ds.ExcecuteNonQuery("insert into T_BAUP_PROJEKTDATEN (Projektnr, Projektname, Projektleiter) values ('B-7', 'Schule', 'P1;'), ('B-8', 'Bad', 'P2;')")
        Dim sec As New TORTERIO.SecurityService.SecurityProvider(ds, 1)
        Dim gewerk = Guid.NewGuid()
        ' The lookup config "Farbe;rot" comes back as an entry read under the lowercase key farbe.
        ds.ExcecuteNonQuery("insert into BGH.RG_LOOKUP (ID, Bereich, Subbereich, VALUE_STR, CONFIG, IsDeleted, SORT) values (@id, 'BauDokuMangel', 'Gewerke', 'Elektro', 'Farbe;rot', 0, 1)", ds.GetNewParameter("@id", gewerk))
        ' Three firms, the last one marked deleted; only Elektro Huber is assigned to project 7.
        ds.ExcecuteNonQuery("insert into T_FIRMENVERWALTUNG (Firma, Gewerk, geloescht) values ('Elektro Huber', 'Elektro', 0), ('Bau AG', '', 0), ('Alt GmbH', 'Bau', 1)")
        ds.ExcecuteNonQuery("insert into T_BAUP_FIRMENZUW (ProjektID, FirmenID) values (7, 1)")
        ' Project 7 has Riss twice and weg with status 30; project 8 has its own defect.
        ds.ExcecuteNonQuery("insert into T_FM_BAUDOKU_MANGEL (ProjektID, MANGEL_TEXT, FIRMA_TEXT, Status, CRUID) values (7, 'Riss', 'Huber', 10, 1), (7, 'Riss', 'Huber', 20, 1), (7, 'weg', 'x', 30, 1), (8, 'anders', 'y', 10, 1)")
        AddStatus(ds, 10, "Offen", False)
        ds.ExcecuteNonQuery("insert into ATV_Bereich_Assign (BereichId, TypeName, AssignedKeyType, AssignedKey) values (1, 'Status', 'StatusNum', 10)")

        ' Loaded for user 1 and project 7 through the security provider.
        Dim info = FMBauDoku.GetJsonMangelAdditionalInfo(ds, sec, 1, 7)
        Assert.Equal("Elektro", info.Gewerk(gewerk))
        Assert.Equal("rot", info.LookupConfigs(gewerk)("farbe"))
        ' The states come from the enum descriptions, in the order 10, 20, 30.
        Assert.Equal({"10:Offen", "20:Geschlossen", "30:Gelöscht"}, info.Status.Select(Function(kv) kv.Key & ":" & kv.Value))
        Assert.Equal({"1:Elektro Huber"}, info.Firmen.Select(Function(kv) kv.Key & ":" & kv.Value))
        Assert.Equal({"1:Elektro"}, info.FirmenGewerke.Select(Function(kv) kv.Key & ":" & kv.Value))
        ' Texts are distinct, so the two Riss rows give one entry; weg, with status 30, and
        ' project 8's text do not appear.
        Assert.Equal({"Riss"}, info.ReportMangelTexte)
        Assert.Equal({"Huber"}, info.ReportFirmaTexte)
        ' Creators are resolved to user names: CRUID 1 is Administrator.
        Assert.Equal("Administrator", info.ReportUsers(1))
        Assert.Equal("Offen", info.ATVStatus(10))
        ' Only B-7, led by P1, appears, shown as name with the number in brackets.
        Assert.Equal("Schule (B-7)", Assert.Single(info.Projects).Value)
        ' With no security provider and -1 ids, the list returns two firms, the two not marked
        ' deleted.
        Assert.Equal(2, FMBauDoku.GetJsonMangelAdditionalInfo(ds, Nothing, -1, -1).Firmen.Count)
    End Sub

End Class
