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

End Class
