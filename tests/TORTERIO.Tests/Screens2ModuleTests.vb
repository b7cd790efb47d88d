' Exercises the waste entry, item assignment and consumption report screens and one waste-property
' query, each on a fresh database seeded by direct SQL inserts. The screen tests type into
' controls, click buttons and confirm dialogs, then read the results both from the grid and from
' the tables the screen writes. A key press on a grid has no public trigger, so its protected
' handler is invoked by reflection. The last test calls the business layer directly and opens no
' screen.
Imports TORTERIO.BLL

''' <summary>Waste, environment and energy screens of the menu "Liegenschaften".</summary>
Public Class Screens2ModuleTests

    <Fact>
    Public Sub AbfallEingabe_AddsDeletesAndSumsValues()
        Dim ds = TestDatabase.Create()
        Dim f = Shown(New FAbfallEingabe(ds, "Abfallmanagement", "100001", "Papier 2024", "2024", "Gewicht"))
        ' Three entries are added, 2,5 + 4 + 10 = 16.5 in total, before the delete below.
        For Each wert In {"2,5", "4", "10"}
            Ctl(Of TextBox)(f, "tbWert").Text = wert
            Assert.Equal({"Speichern erfolgreich "}, Answer(DialogResult.OK, Sub() Ctl(Of Button)(f, "cmdAdd").PerformClick()))
        Next
        Dim dg = Ctl(Of DataGridView)(f, "dgEingabe")
        Assert.Equal(3, dg.Rows.Count)
        ' Row index 2 is the third entry, 10. After the confirmed delete the expected sum is 2.5 +
        ' 4 = 6.5, so the comma in "2,5" must be read as a decimal separator.
        Answer(DialogResult.Yes, Sub() ClickCell(dg, 2, "colDelete"))
        Assert.Equal(2, dg.Rows.Count)
        ' After Button1, both the shared PSumme and the SQL sum over the remaining rows of this
        ' detail, year and kind must be 6.5.
        Ctl(Of Button)(f, "Button1").PerformClick()
        Assert.Equal(6.5, FAbfallEingabe.PSumme)
        Assert.Equal(6.5, CDbl(ds.GetValue("select sum(valuefloat) from T_ABM_EINGABEHILFE where detailid = '100001' and jahr = 2024 and art = 'Gewicht'")))
    End Sub

    <Fact>
    Public Sub LiegItemZuw_SavesTickedPropertiesAndTemplates()
        Dim ds = TestDatabase.Create()
        ds.ExcecuteNonQuery("insert into T_LIEGENSCHAFT (LIEGID, Wirtschaftskoerper, Objekttyp) values ('100001', 'Amtsgebäude', 'Büro'), ('100002', 'Schule', 'Schule')")
        ds.ExcecuteNonQuery("insert into T_OBJEKT (LIEGID, OBJID, BEZ) values ('100001', '001', 'Haus A')")
        ' The catalog item already lists property 100002 and type Schule as comma-terminated
        ' strings, and the tree is expected to open with exactly these ticked.
        ds.ExcecuteNonQuery("insert into t_umw_items (berid, nr, massnahmen, liegid, objekttyp) values (4, '1', 'Abfallkonzept', '100002,', 'Schule,')")
        ' Id and DbId 1 refer to the t_umw_items row inserted just above. As the first row of a
        ' fresh table, it is the row read back later as autoid 1.
        Dim item As New Uwm.CatalogItemRightsRef() With {.Id = 1, .DbId = 1}
        Dim f = Shown(New FLiegItemZuw(ds, item, Nothing, FLiegItemZuw.TableModes.UmwItems))
        Dim tree = Ctl(Of TreeView)(f, "trv1")
        ' The top-level nodes are the object types of the properties. Properties and their objects
        ' sit below, keyed by LIEGID and by LIEGID-OBJID, such as 100001-001.
        Assert.Equal({"Büro", "Schule"}, tree.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Assert.True(tree.Nodes("Schule").Checked)
        Assert.True(tree.Nodes("Schule").Nodes("100002").Checked)
        Dim buero = tree.Nodes("Büro")
        buero.Checked = True
        buero.Nodes("100001").Checked = True
        buero.Nodes("100001").Nodes("100001-001").Checked = True
        ' The save writes every ticked property and object as one comma-terminated string, keeping
        ' the pre-ticked 100002, and writes the ticked types the same way.
        Assert.Equal({"Zuweisung erfolgreich gespeichert."}, Answer(DialogResult.OK, Sub() Ctl(Of Button)(f, "cmdSave").PerformClick()))
        Dim row = ds.RunQuery("select liegid, objekttyp from t_umw_items where autoid = 1").Rows(0)
        Assert.Equal("100001,100001-001,100002,", CStr(row("liegid")))
        Assert.Equal("Büro,Schule,", CStr(row("objekttyp")))
        Ctl(Of TextBox)(f, "tbVorlage").Text = "Alle Schulen"
        Assert.Equal({"Vorlage angelegt"}, Answer(DialogResult.OK, Sub() Ctl(Of Button)(f, "cmdVorlageAdd").PerformClick()))
        Dim cmb = Ctl(Of ComboBox)(f, "cmbVorlage")
        ' After the template is added the combo holds two entries, and the template stores the
        ' same id list that the item save just wrote.
        Assert.Equal(2, cmb.Items.Count)
        Assert.Equal("100001,100001-001,100002,", CStr(ds.GetValue("select liegids from T_UMW_FILTER_VORLAGEN where bezeichung = 'Alle Schulen'")))
        f.Close()
    End Sub

    <Fact>
    Public Sub Verbrauchsreport_ComparesYearsAndOpensFunctionPanel()
        Dim ds = TestDatabase.Create()
        ds.ExcecuteNonQuery("insert into T_EM_EBB (BEZEICHNUNG, LIEGID) values ('Amtsgebäude', '100001')")
        ds.ExcecuteNonQuery("insert into T_EM_ENERGIE (ENT_ID, EN_ART) values (1, 'E')")
        ds.ExcecuteNonQuery("insert into T_EM_TARIF (ME_VERGLEICH, FO_VERGLEICH) values ('kWh', 1)")
        ds.ExcecuteNonQuery("insert into T_EM_ZAEHLER (ZAEHLER_NAME, EBB_ID, ENERGIETRAEGER, TARIF_ID) values ('Strom', 1, '1', 1)")
        ' Three yearly rows are inserted for meter 1. The 2019 row lies before the start year
        ' passed to the report below, so only 2023 and 2024 are expected.
        ds.ExcecuteNonQuery("insert into Q_SU_VB (ZAEHLER_ID, EBB_ID, JAHR, GMEH, GMKO, GMKONETTO, Tage, T) values (1, 1, 2023, 1000, 200, 180, 365, 1), (1, 1, 2024, 1200, 300, 270, 366, 1), (1, 1, 2019, 900, 100, 90, 365, 1)")
        Dim uc = Shown(New ucVerbrauchsreport(ds, 1, "2020"))
        Dim dg = Ctl(Of DataGridView)(uc, "dgReport")
        Assert.Equal({"2023", "2024"}, dg.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("colJahr").Value)))
        ' For 2024 against 2023 the expected figures match these sums: quantity (1200 − 1000) /
        ' 1000 = 20 %, cost (300 − 200) / 200 = 50 %, and cost per unit 300 / 1200 = 0.25. The
        ' expected strings are built with ToString, so they use the current culture's number
        ' format.
        Assert.Equal((20.0).ToString("N2"), dg.Rows(1).Cells("colAgmeh").Value)
        Assert.Equal((50.0).ToString("N2"), dg.Rows(1).Cells("colAgmeh2").Value)
        Assert.Equal((0.25).ToString("N6"), dg.Rows(1).Cells("colKosten").Value)
        ' Ctrl+Shift on the grid opens the function panel of part 002 (Excel export, print).
        GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(dg, {New KeyEventArgs(Keys.ShiftKey Or Keys.Control)})
        ' The panel is looked up among the grid's own child controls. Single also requires that
        ' exactly one such panel exists.
        Dim panel = dg.Controls.Cast(Of Control).Single(Function(c) c.Name = "ucDGVSPFunc")
        Assert.True(Ctl(Of Button)(panel, "cmdExcel").Visible)
        uc.ParentForm.Close()
    End Sub

    <Fact>
    Public Sub AbfallLiegenschaften_ListPropertiesObjectsAndAreas()
        Dim ds = TestDatabase.Create()
        ds.ExcecuteNonQuery("insert into T_LIEGENSCHAFT (LIEGID, Wirtschaftskoerper, Strasse, Hausnr, PLZ, Ort, Eigentuemer) values ('100001', 'Amtsgebäude', 'Hauptstraße', '1', '1010', 'Wien', 'Bund')")
        ds.ExcecuteNonQuery("insert into t_abm_bereichdef (bereichname) values ('Verwaltung')")
        ' The area is linked to the property through RKV_ID, which holds the LIEGID. bereichid 1
        ' is the area inserted just before, as the first row of a fresh table.
        ds.ExcecuteNonQuery("insert into T_ABM_BereichLiegZuw (RKV_ID, bereichid) values ('100001', 1)")
        Dim dt = FMAbfallLayer.GetAlleAbfallLiegenschaften(ds, False)
        Dim row = dt.Rows.Cast(Of DataRow).Single()
        Assert.Equal({"100001", "Verwaltung"}, {CStr(row("rkv_id")), CStr(row("bereichname"))})
    End Sub

End Class
