' Drives the inventory, group picker, tree picker and automatic area-assignment screens against
' fresh databases. WithProperty seeds one property with one object for the screens that need a
' real property; the other tests insert only the rows they use. Each test sets control values and
' clicks buttons, then checks both the grid contents and the rows written. Returned id lists are
' sorted first because only their content is checked.
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure

''' <summary>Screens of the menu "Liegenschaften": inventory reports, reference sizes, pickers.</summary>
Public Class Screens2PropertyTests

    ''' <summary>
    ''' Returns a fresh database holding property 100001 of type Büro with its object 001, the base
    ''' data for the inventory and assignment tests.
    ''' </summary>
    Private Shared Function WithProperty() As TORTERIODataSource
        Dim ds = TestDatabase.Create()
        ds.ExcecuteNonQuery("insert into T_LIEGENSCHAFT (LIEGID, Wirtschaftskoerper, Strasse, Hausnr, PLZ, Ort, Objekttyp) values ('100001', 'Amtsgebäude', 'Hauptstraße', '1', '1010', 'Wien', 'Büro')")
        ds.ExcecuteNonQuery("insert into T_OBJEKT (LIEGID, OBJID, BEZ) values ('100001', '001', 'Haus A')")
        Return ds
    End Function

    <Fact>
    Public Sub InventarUebersicht_AddsNumberedReportsOfTheQuarter()
        Dim ds = WithProperty()
        Dim f = Shown(New FInventarUebersicht(ds, "100001", 1, "Administrator", True))
        Ctl(Of ComboBox)(f, "cbJahr").Text = "2024"
        ' Two clicks create two reports of the same quarter. The trailing number counts up, 1 then
        ' 2, so the two names stay distinct.
        Ctl(Of Button)(f, "cmdAdd").PerformClick()
        Ctl(Of Button)(f, "cmdAdd").PerformClick()
        Dim dg = Ctl(Of DataGridView)(f, "dgInventar")
        Assert.Equal(2, dg.Rows.Count)
        Assert.Equal({"2024-1. Quartal-1", "2024-1. Quartal-2"}, ds.RunQuery("select name from t_liegenschaft_inventarisierung where liegid = '100001' order by id").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        f.Close()
    End Sub

    <Fact>
    Public Sub Inventar_SavesMeasuresAndInfoAndRejectsSameName()
        Dim ds = WithProperty()
        ' Seeds the inventory that the screen opens. As the first row of the table it gets id 1,
        ' the id passed to FInventar and used in the checks below.
        ds.ExcecuteNonQuery("insert into t_liegenschaft_inventarisierung (name, liegid, abschluss, nameid) values ('2024-1. Quartal-1', '100001', 0, 1)")
        Dim f = Shown(New FInventar(ds, 1, "100001", "2024-1. Quartal-1", 1, "Administrator", True))
        Ctl(Of TextBox)(f, "tbMassnahme").Text = "Dach saniert"
        Ctl(Of CheckBox)(f, "chkinBau").Checked = True
        ' The first add stores the measure. The second add, with the same text, is refused with
        ' the duplicate-name message and adds no grid row.
        Ctl(Of Button)(f, "cmdAdd").PerformClick()
        Dim msgs = Answer(DialogResult.OK, Sub() Ctl(Of Button)(f, "cmdAdd").PerformClick())
        Assert.Equal({"Maßnahme bereits vorhanden. Bitte wählen Sie einen Anderen Namen aus."}, msgs)
        Dim dg = Ctl(Of DataGridView)(f, "dgMassnahmen")
        Assert.Equal(1, dg.Rows.Count)
        Assert.Equal(True, dg.Rows(0).Cells("colBau").Value)
        Ctl(Of TextBox)(f, "tbBetriebsInfo").Text = "Neue Heizung"
        ' cmdSave writes the operating info onto inventory 1. The measure's in-construction tick
        ' is stored as inbau = 1.
        Ctl(Of Button)(f, "cmdSave").PerformClick()
        Assert.Equal("Neue Heizung", CStr(ds.GetValue("select betriebsinfo from t_liegenschaft_inventarisierung where id = 1")))
        Assert.Equal(1, CInt(ds.GetValue("select count(*) from t_liegenschaft_inventar_massnahme where inventarid = 1 and name = 'Dach saniert' and inbau = 1")))
    End Sub

    <Fact>
    Public Sub Groups_PreticksGivenGroupsAndReturnsTicked()
        Dim ds = TestDatabase.Create()
        ds.ExcecuteNonQuery("insert into ixGroup (Name, Remark) values ('Planer', 'Planung')")
        Dim f = Shown(New FGroups("1", ds))
        Dim dg = Ctl(Of DataGridView)(f, "dgvGroups")
        ' The grid's colName shows the group's Remark, so the group named Planer is found by its
        ' remark Planung.
        Dim planer = dg.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("colName").Value) = "Planung")
        Edit(dg, planer.Index, "colSelected", True)
        Ctl(Of Button)(f, "OK_Button").PerformClick()
        Assert.Equal(DialogResult.OK, f.DialogResult)
        ' Group "1" was passed pre-ticked to the constructor and stays in the result next to the
        ' new group's id 2.
        Assert.Equal("1;2", String.Join(";", f.SelectedGroups.Split(";"c).OrderBy(Function(x) x)))
    End Sub

    <Fact>
    Public Sub TreeAuswahl_TicksParentsAndReturnsTickedNodes()
        Dim ds = TestDatabase.Create()
        ' Three nodes are chained by ParentId: root 1, property 2 below it, and object 3 below
        ' that. The ids follow the order of insertion into a fresh table.
        ds.ExcecuteNonQuery("insert into fmsProject (Name, RKV_KEY, ParentId, ClassId, NameSort) values ('Liegenschaften', '000000', 0, 1, '0'), ('Amtsgebäude', '100001', 1, 2, '1'), ('Haus A', '100001-001', 2, 3, '2')")
        Dim f = Shown(New FormTreeAuswahl(ds, "", True, New List(Of String) From {"2"}))
        Dim tree = Ctl(Of TreeView)(f, "trvFMS")
        Dim root = tree.Nodes(0)
        Assert.Equal("Liegenschaften", root.Text)
        ' Only id 2 was passed as pre-selected, yet its parent, the root, is ticked as well.
        Assert.True(root.Checked)
        root.Nodes(0).Nodes(0).Checked = True
        Ctl(Of Button)(f, "cmdClose").PerformClick()
        ' Ticking the grandchild adds id 3, so SelNodes holds the root, the pre-selected node and
        ' the new node.
        Assert.Equal({"1", "2", "3"}, f.SelNodes.OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub AutomZuweisung_AssignsAreaUsageFromReferenceDataIntoNewVersion()
        Dim ds = WithProperty()
        ds.ExcecuteNonQuery("insert into T_FLNORM (FLNORM_TEXT) values ('DIN 277')")
        ds.ExcecuteNonQuery("insert into T_FLNUTZ (FLNUTZ_ID, FLNORM_ID, FLNUTZ_TEXT, FLNUTZ_KAT) values (10, 1, 'Büroraum', '2'), (11, 1, 'Lager', '4')")
        ' The reference data for type Büro and usage Büro counts usage 10 five times and usage 11
        ' once.
        ds.ExcecuteNonQuery("insert into T_FM_FLMAN_REFDATA (objekttyp, nutzung, beleg_id, anzahl) values ('Büro', 'Büro', 10, 5), ('Büro', 'Büro', 11, 1)")
        ds.ExcecuteNonQuery("insert into QRR_RAUM (RKV_ID, TUERSNR, NUTZUNG, FLAECHE) values ('100001-001-01-001', '1.01', 'Büro', 20), ('100001-001-01-002', '1.02', 'WC', 5)")
        Dim f As FAutomZuweisung = Nothing
        ' The form is created inside the callback, so any message box shown while it opens would
        ' be collected; none is expected.
        Assert.Empty(Answer(DialogResult.OK, Sub() f = Shown(New FAutomZuweisung(ds, "100001", "", True, "100001"))))
        Assert.Equal("Referenzdaten", Ctl(Of ComboBox)(f, "cmbZuweisung").Text)
        Ctl(Of ComboBox)(f, "cmbObjekttypRefTabelle").SelectedValue = "Büro"
        Ctl(Of Button)(f, "cmdVorschau").PerformClick()
        Dim dg = Ctl(Of DataGridView)(f, "dgDaten")
        ' The most frequent reference usage of the object type goes to the office room; the WC has none.
        Assert.Equal({"10", ""}, dg.Rows.Cast(Of DataGridViewRow).Select(Function(r) Convert.ToString(r.Cells("colcmb").Value)))
        Assert.Equal({"Zuweisungen durchgeführt"}, Answer(DialogResult.OK, Sub() Ctl(Of Button)(f, "cmdSave").PerformClick()))
        ' The save is expected to create a version for area 3 of the property and to store usage
        ' 10 for the office room in it.
        Assert.Equal(1, CInt(ds.GetValue("select count(*) from T_FM_VERSION where BER_ID = 3 and RKV_ID = '100001'")))
        Assert.Equal(10, CInt(ds.GetValue("select beleg_id from T_FM_BELEGFLAECHE where rkv_id = '100001-001-01-001' and ber_id = 3")))
        f.Close()
    End Sub

End Class
