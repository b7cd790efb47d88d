Imports TORTERIO.BLL
Imports TORTERIO.PM.Runtime.ClientInterface

''' <summary>
''' The classes written for 004, through the callers that join them: orders (FMAuftragsverwaltung),
''' documents (DocumentHelper/FMDocuments), virtual persons, web plan, grid controls, defect forms.
''' </summary>
Public Class BllClassesTests

    Private Shared Sub AddStatus(ds As XMLStructure.TORTERIODataSource, num As Integer, text As String, closed As Boolean)
        ds.ExcecuteNonQuery("insert into ATV_Status (StatusNum, StatusText, ClosedState) values (@n, @t, @c)",
                            ds.GetNewParameter("@n", num), ds.GetNewParameter("@t", text), ds.GetNewParameter("@c", closed))
    End Sub

    Private Shared Function NewAuftrag(ds As XMLStructure.TORTERIODataSource, titel As String, status As Integer, ende As Date?, Optional auftraggeber As String = Nothing) As Integer
        Dim row = FMAuftragsverwaltung.GetNextAuftrag(ds)
        row("Kurztitel") = titel
        row("Bereich") = 1
        row("StatusNum") = status
        row("Endedatum") = If(ende, DBNull.Value)
        If auftraggeber IsNot Nothing Then row("Auftraggeber") = auftraggeber
        Return FMAuftragsverwaltung.SaveAuftrag(ds, row, 1)
    End Function

    ''' <summary>The order list marks open orders by their end date (closed ones and those without end date stay unmarked) and resolves virtual persons.</summary>
    <Fact>
    Public Sub Auftraege_EscalationByEndDateAndVirtualPersonsResolved()
        Dim ds = TestDatabase.Create()
        AddStatus(ds, 10, "Offen", False)
        AddStatus(ds, 90, "Erledigt", True)
        ds.ExcecuteNonQuery("insert into T_FMS_PERSON_VIRTUELLE (RefPNR, ZuwPNR) values ('V1', 'P1;P2;')")
        Dim ids = New Dictionary(Of String, Integer) From {
            {"heute", NewAuftrag(ds, "heute", 10, Date.Today, "V1;P3;")},
            {"gestern", NewAuftrag(ds, "gestern", 10, Date.Today.AddDays(-1))},
            {"vor3", NewAuftrag(ds, "vor3", 10, Date.Today.AddDays(-3))},
            {"morgen", NewAuftrag(ds, "morgen", 10, Date.Today.AddDays(1))},
            {"zu", NewAuftrag(ds, "zu", 90, Date.Today.AddDays(-3))},
            {"ohne", NewAuftrag(ds, "ohne", 10, Nothing)}}
        ' GetAuftraege needs WPF (its converters) and can't run under Mono: its steps after the query, in its order
        Dim dt = FMAuftragsverwaltung.GetAuftragFromID(ds, ids("heute")).Row.Table
        For Each id In ids.Values.Skip(1)
            dt.ImportRow(FMAuftragsverwaltung.GetAuftragFromID(ds, id).Row)
        Next
        For Each [step] In {"ExtendATVTableColumns", "ResolveVirtualPersonsFromAuftraege", "ApplyEscalationLevel"}
            Dim m = GetType(FMAuftragsverwaltung).GetMethods(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).
                First(Function(x) x.Name = [step] AndAlso x.GetParameters().Last().ParameterType Is GetType(DataTable))
            m.Invoke(Nothing, If(m.GetParameters().Length = 1, {CObj(dt)}, {CObj(ds), dt}))
        Next
        Dim row = Function(k As String) dt.Select("ID = " & ids(k))(0)
        Assert.Equal("heute fällig", row("heute")("STATUS_DELAY_TEXT"))
        Assert.Equal("überfällig seit 1 Tag", row("gestern")("STATUS_DELAY_TEXT"))
        Assert.Equal("überfällig seit 3 Tagen", row("vor3")("STATUS_DELAY_TEXT"))
        Assert.Equal("#FF0000", row("vor3")("STATUS_DELAY_COLOR"))
        For Each k In {"morgen", "zu", "ohne"}
            Assert.Equal("", row(k)("STATUS_DELAY_TEXT").ToString)
        Next
        Assert.Equal("P1;P2;P3;", row("heute")("AUFTRAGGEBER_VIRTRESPNR"))
    End Sub

    <Fact>
    Public Sub Auftrag_ReservedOrderSavedWithPositionAndReadBack()
        Dim ds = TestDatabase.Create()
        AddStatus(ds, 10, "Offen", False)
        Dim row = FMAuftragsverwaltung.GetNextAuftrag(ds)
        Assert.Equal(999, CInt(row("StatusNum")))
        row("Kurztitel") = " Heizung prüfen "
        row("Bereich") = 1
        row("StatusNum") = 10
        row("Beginndatum") = Date.Today
        row("Endedatum") = Date.Today.AddDays(7)
        Dim id = FMAuftragsverwaltung.SaveAuftrag(ds, row, 1)
        Dim posId = FMAuftragsverwaltung.InsertPosition(ds, "1", "Ventil", "", "", "", 10, "Offen", 1, Nothing, "Std", "3", 2.5, id)

        Dim saved = FMAuftragsverwaltung.GetAuftragFromID(ds, id)
        Assert.Equal("Heizung prüfen", saved("Kurztitel"))
        Assert.Equal(Date.Today.AddDays(7), CDate(saved("Endedatum")))
        Dim pos = FMAuftragsverwaltung.GetAuftragFromID(ds, posId)
        Assert.True(CBool(pos("IsPos")))
        Assert.Equal(id, CInt(pos("ParentID")))
        Assert.Equal(2.5, CDbl(pos("Wert")))
        Assert.Equal(3, CInt(pos("EinheitID")))
        Assert.Equal(id, FMAuftragsverwaltung.GetAuftragGrandParentId(ds, posId))
        Assert.Equal(saved("Auftragsnummer"), FMAuftragsverwaltung.GetAuftragFromAuftragsnummer(ds, saved("Auftragsnummer").ToString)("Auftragsnummer"))
        ' leaving the reservation (999) raises NewAuftrag; every save AuftragSaved
        Assert.Single(PMClient.GetEvents(ds, "Auftragsverwaltung_1", "NewAuftrag", CStr(id)))
        Assert.Single(PMClient.GetEvents(ds, "Auftragsverwaltung_1", "AuftragSaved", CStr(id)))
    End Sub

    ''' <summary>A report goes into the database compressed and comes back as it was.</summary>
    <Fact>
    Public Sub Document_ReportStoredInDatabaseAndLoaded()
        Dim ds = TestDatabase.Create()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pdf")
        IO.File.WriteAllText(file, "Bericht Inhalt")
        Assert.True(Report.Functions.AddReportToDocuments(file, ds, "20", "3", "000001"))
        Dim row = Assert.Single(FMDocuments.GetAlleDokumente(ds, "000001", 20, 3).Rows)
        Dim doc = Documents.DocumentHelper.GetDocumentWeb(CInt(row("DocID")), ds, True)
        Assert.Equal(IO.File.ReadAllBytes(file), doc.Data)
        Assert.Equal(IO.Path.GetFileNameWithoutExtension(file), doc.Bezeichnung)
        Assert.Equal(Documents.DocumentHelper.DocumentDataType.Database, doc.DataType)
        Assert.Equal(Documents.DocumentHelper.GetMD5Hash(doc.Data), doc.MD5Hash)
        Assert.False(Report.Functions.AddReportToDocuments(file & ".fehlt", ds, "20", "3", "000001"))
    End Sub

    ''' <summary>A file document stays a file in its folder; contract dates, assignments and the clipboard go with it; removing drops rows and file.</summary>
    <Fact>
    Public Sub Document_FileWithDatesAndAssignsRemovedWithItsFile()
        Dim ds = TestDatabase.Create()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim src = IO.Path.Combine(IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName, "Vertrag.txt")
        IO.File.WriteAllText(src, "Vertrag")
        Dim mangel = Guid.NewGuid()
        Dim doc As New Documents.Document With {
            .KeyType = Documents.DocumentHelper.DocumentKeyType.RKV, .Key = "00000100", .SourceFile = src,
            .DestFile = IO.Path.Combine(folder, "Vertrag.txt"), .DataType = Documents.DocumentHelper.DocumentDataType.File,
            .Category = 5, .Word = 1, .DatumVertrag = New Date(2024, 3, 5), .DatumEnde = New Date(2025, 12, 31), .Firma = 0,
            .DocumentAssigns = {New Documents.DocumentAssign With {.AssignType = Documents.DocumentAssignType.Mangel, .AssignKeyUid = mangel}}}
        Dim id = Documents.DocumentHelper.AddDocument(doc, ds, Nothing, 1)
        FMDocuments.InsertDocumentToClipboard(ds, id, 1)

        Dim loaded = Documents.DocumentHelper.LoadDocument(id, ds)
        Assert.Equal(IO.Path.Combine(folder, "Vertrag.txt"), loaded.DestFile)
        Assert.Equal(New Date(2024, 3, 5), loaded.DatumVertrag.Value)
        Assert.Equal(New Date(2025, 12, 31), loaded.DatumEnde.Value)
        Assert.Null(loaded.DatumBegin)
        Assert.Equal(-1, loaded.Firma)
        Assert.Null(loaded.Data)
        Assert.Equal("Vertrag", IO.File.ReadAllText(Documents.DocumentHelper.TempDownloadDocument(id, ds, True, folder, True, False)))
        Dim assign = Assert.Single(FMDocuments.SelectDocumentAssigns(ds, Documents.DocumentAssignType.Mangel, Nothing, Nothing, mangel))
        Assert.Equal(id, assign.DocId)
        Assert.Equal(1, FMDocuments.ExistsDocumentAssign(ds, assign))
        Assert.Equal(1, FMDocuments.ExistsDocumentInClipboard(ds, id, 1))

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
        ds.ExcecuteNonQuery("insert into fmsProject (Name, RKV_KEY) values ('Umbau', '000001.001'), ('Neubau', '000002.001')")
        Dim planId = Guid.NewGuid()
        ds.ExcecuteNonQuery("insert into fmsProjectWebPlan (PLAN_ID, PROJECT_ID, DWG_NAME, END_DATE) values (@old, 1, 'alt.dwg', @end), (@id, 1, 'eg.dwg', NULL)",
                            ds.GetNewParameter("@old", Guid.NewGuid()), ds.GetNewParameter("@end", Date.Today), ds.GetNewParameter("@id", planId))
        ds.ExcecuteNonQuery("insert into rkv.T_ITEMS_AREA (DWG_NAME, GEWERK_ID, RKV_ID, AREA, POINTS) values " &
                            "('eg.dwg', 49, 'HALLE', 400, '0 0;20 0;20 20;0 20'), ('eg.dwg', 49, 'WC', 16, '2 2;6 2;6 6;2 6'), " &
                            "('eg.dwg', 49, 'ALT', 1, '0 0;20 0;20 20;0 20'), ('alt.dwg', 49, 'X', 1, '0 0;30 0;30 30;0 30')")
        ds.ExcecuteNonQuery("update rkv.T_ITEMS_AREA set END_DATE = @d where RKV_ID = 'ALT'", ds.GetNewParameter("@d", Date.Today))

        Assert.Equal("Amtshaus - Haus A - Umbau", FMWebPlan.GetProjectWithName(ds, 1, False)("Fullname"))
        Assert.Equal("Umbau", FMWebPlan.GetProjectWithName(ds, 1, True)("Fullname"))
        Assert.Equal("Neubau", FMWebPlan.GetProjectWithName(ds, 2, False)("Fullname"))
        Assert.Equal(planId, FMWebPlan.SelectWebPlanByProjectId(ds, 1)("PLAN_ID"))
        Dim rooms = FMWebPlan.GetAreas(ds, 1, 49, Nothing)
        Assert.Equal({"HALLE", "WC"}, rooms.Select(Function(r) r.RkvId).OrderBy(Function(k) k))
        Assert.Equal(4, rooms.First(Function(r) r.RkvId = "WC").Points.Count)
        Assert.Single(FMWebPlan.GetAreas(ds, 1, 49, {"WC"}))
        Assert.Empty(FMWebPlan.GetAreas(ds, 2, 49, Nothing))
        Assert.Equal("WC", FMWebPlan.GetRoomIdFromPoint(ds, "eg.dwg", 3, 3, 0))
        Assert.Equal("HALLE", FMWebPlan.GetRoomIdFromPoint(ds, "eg.dwg", 10, 10, 0))
        Assert.Equal("", FMWebPlan.GetRoomIdFromPoint(ds, "eg.dwg", 25, 10, 0))
        Dim vi = FMWebPlan.GetViewInfo(ds, planId)
        Assert.Equal({0.0, 0.0, 20.0, 20.0}, {vi.viewLeft, vi.viewBottom, vi.viewRight, vi.viewTop})

        Dim photo = FMDocuments.InsertDocument(ds, New Documents.Document With {.Key = "CAM1", .Name = "f", .Ext = "jpg", .DatumVertrag = New Date(2024, 3, 5)}, 1, New Date(2024, 1, 2))
        Dim other = FMDocuments.InsertDocument(ds, New Documents.Document With {.Key = "CAM1", .Name = "g", .Ext = "jpg"}, 1, New Date(2024, 1, 2))
        Dim photos = FMWebPlan.GetDokumente(ds, New List(Of String) From {"CAM1"}, New List(Of Integer) From {other})
        Assert.Equal("05.03.2024", Assert.Single(photos.Rows)("DisplayDate"))
        Assert.Equal("02.01.2024", FMWebPlan.GetDokumente(ds, New List(Of String) From {"CAM1"}, New List(Of Integer) From {photo}).Rows(0)("DisplayDate"))
    End Sub

End Class
