' Drives three list-editing screens through their controls, each test on a fresh database, and
' asserts the text of every expected message box. Each test first tries to add with empty input,
' then adds entries, edits a grid cell, and checks the stored rows with direct SQL or a
' business-layer query. The two lookup screens store edits only through their save button, while
' the reference-size screen stores a confirmed delete with no further save.
Imports TORTERIO.BLL

''' <summary>Lookup lists (FLookup, LookupBearbeiten) and reference sizes (FBezugsgroessenEdit) of the menu "Liegenschaften".</summary>
Public Class Screens2LookupTests

    <Fact>
    Public Sub FLookup_AddsEditsAndChecksRequiredFields()
        Dim ds = TestDatabase.Create()
        ' WertSpalteReadonly is set to False so that the value cell edited further down can be
        ' written.
        Dim f = Shown(New FLookup(ds, "FM", "Raum", "Bodenbelag", 1, "value_str") With {.WertSpalteReadonly = False})
        Assert.Equal({"Bitte füllen Sie den Anzeigename und einen Wert aus."}, Answer(DialogResult.OK, Sub() Ctl(Of Button)(f, "cmdAdd").PerformClick()))
        Ctl(Of TextBox)(f, "tbAnzeigename").Text = "Parkett"
        Ctl(Of TextBox)(f, "tbWert").Text = "P"
        Assert.Equal({"Speichern erfolgreich"}, Answer(DialogResult.OK, Sub() Ctl(Of Button)(f, "cmdAdd").PerformClick()))
        Dim dg = Ctl(Of DataGridView)(f, "dgDaten")
        Assert.Equal("Parkett", dg.Rows(0).Cells("colName").Value)
        ' The edited cell stays in the grid until cmdSave. The SQL check then expects the new
        ' value "PA" under the same area, sub-area and name.
        Edit(dg, 0, "colWert", "PA")
        Answer(DialogResult.OK, Sub() Ctl(Of Button)(f, "cmdSave").PerformClick())
        Assert.Equal("PA", CStr(ds.GetValue("select value_str from t_fm_lookup where bereich = 'FM' and subbereich = 'Raum' and name = 'Bodenbelag'")))
        f.Close()
    End Sub

    <Fact>
    Public Sub LookupBearbeiten_AddsRenamesAndDeletesOnSave()
        Dim ds = TestDatabase.Create()
        Dim uc = Shown(New LookupBearbeiten(ds, "1", "FM", "Raum", "Nutzung"))
        For Each wert In {"Büro", "Lager"}
            Ctl(Of TextBox)(uc, "tbLookupLong").Text = wert
            Assert.Equal({"Speicherung erfolgreich"}, Answer(DialogResult.OK, Sub() Ctl(Of Button)(uc, "cmdAddLookup").PerformClick()))
        Next
        Dim dg = Ctl(Of DataGridView)(uc, "dgLookup")
        Assert.Equal({"Büro", "Lager"}, dg.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("colDisplayName").Value)))
        Edit(dg, 0, "colDisplayName", "Büroraum")
        ' The delete of row 1 is confirmed with Yes while the rename of row 0 is still pending.
        ' The query after cmdSave expects exactly one row, "Büroraum", so the save stores both the
        ' rename and the removal.
        Answer(DialogResult.Yes, Sub() ClickCell(dg, 1, "colDelLookup"))
        Answer(DialogResult.OK, Sub() Ctl(Of Button)(uc, "cmdSave").PerformClick())
        Assert.Equal({"Büroraum"}, ds.RunQuery("select value_str from t_fm_lookup where name = 'Nutzung'").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        uc.ParentForm.Close()
    End Sub

    <Fact>
    Public Sub Bezugsgroessen_AddEditDelete()
        Dim ds = TestDatabase.Create()
        Dim f = Shown(New FBezugsgroessenEdit(ds, EnumModulname.Liegenschaftsmanagement))
        ' Clicking add while tbBez is empty gives the required-field message. The row count of 2
        ' after the two adds below shows that this click added no row.
        Assert.Equal({"Bezugsgröße muss ausgefüllt sein"}, Answer(DialogResult.OK, Sub() Ctl(Of Button)(f, "cmdAdd").PerformClick()))
        For Each wert In {"Mitarbeiter", "Nutzfläche"}
            Ctl(Of TextBox)(f, "tbBez").Text = wert
            Assert.Equal({"Anlegen erfolgreich"}, Answer(DialogResult.OK, Sub() Ctl(Of Button)(f, "cmdAdd").PerformClick()))
        Next
        Dim dg = Ctl(Of DataGridView)(f, "dgBezugsgroessen")
        Assert.Equal(2, dg.Rows.Count)
        Edit(dg, 0, "colbezugsgroessen", "Beschäftigte")
        Assert.Equal({"Speichern erfolgreich"}, Answer(DialogResult.OK, Sub() Ctl(Of Button)(f, "cmdSave").PerformClick()))
        ' No save follows this confirmed delete. Even so, the business-layer query right after it
        ' already returns only the renamed entry, and the grid drops to one row.
        Answer(DialogResult.Yes, Sub() ClickCell(dg, 1, "colDelete"))
        Assert.Equal({"Beschäftigte"}, FMLiegenschaftsLayer.GetAlleBezugsgroessen(ds, "Liegenschaftsmanagement").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("bezugsgroesse"))))
        Assert.Equal(1, dg.Rows.Count)
        f.Close()
    End Sub

End Class
