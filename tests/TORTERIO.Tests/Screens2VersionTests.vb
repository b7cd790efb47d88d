' Opens the version administration for area 3 of a seeded property and drives it like a user:
' creating, copying, renaming and trying to delete versions, linking a version of another area,
' and comparing versions in a report. OpenAdmin switches on every Allow flag of the admin control
' before any button is pressed. NewVersion serves the new, copy and edit buttons alike, since each
' is followed by the same name and description input found on the form. Non-public handlers for
' drag-and-drop and for report data are invoked by reflection.
Imports System.Reflection
Imports TORTERIO.BLL

''' <summary>Version administration (FVersionAdmin with ucVersionAdmin, ucNewVersion, ucVersionRelations) of the menu "Liegenschaften".</summary>
Public Class Screens2VersionTests

    Private Shared Function OpenAdmin(ds As XMLStructure.TORTERIODataSource) As FVersionAdmin
        ds.ExcecuteNonQuery("insert into T_LIEGENSCHAFT (LIEGID, Wirtschaftskoerper, Objekttyp) values ('100001', 'Amtsgebäude', 'Büro')")
        ' The constructor arguments select area 3 and property 100001. The Allow flags set next
        ' must be in place before any button is clicked.
        Dim f = Shown(New FVersionAdmin(ds, 3, "100001", 1))
        Dim va = f.VersionAdmin
        va.AllowNew = True : va.AllowEdit = True : va.AllowCopy = True : va.AllowDelete = True : va.AllowBestand = True
        Return f
    End Function

    ''' <summary>
    ''' txtName, txtDesc and cmdOK are looked up on the whole form rather than on the admin control,
    ''' which is where the input panel opened by the button is found.
    ''' </summary>
    Private Shared Sub NewVersion(f As FVersionAdmin, button As String, name As String)
        Ctl(Of Button)(f.VersionAdmin, button).PerformClick()
        Ctl(Of TextBox)(f, "txtName").Text = name
        Ctl(Of TextBox)(f, "txtDesc").Text = "Umbau"
        Ctl(Of Button)(f, "cmdOK").PerformClick()
    End Sub

    <Fact>
    Public Sub VersionAdmin_NewCopyEditAndKeepsBestand()
        Dim ds = TestDatabase.Create()
        Dim f = OpenAdmin(ds)
        NewVersion(f, "cmdNew", "Planung 2025")
        Dim dg = Ctl(Of DataGridView)(f.VersionAdmin, "dgVersion")
        Assert.Equal(1, dg.Rows.Count)
        ' The copy is taken while the first version is the current row. After it the grid holds
        ' two versions.
        NewVersion(f, "cmdCopy", "Variante B")
        ' Making row 1 current turns the copy into the target of the edit. The edit renames it in
        ' place, so the table still has two rows afterwards.
        dg.CurrentCell = dg.Rows(1).Cells("colName")
        NewVersion(f, "cmdEdit", "Variante C")
        Assert.Equal({"Planung 2025", "Variante C"}, ds.RunQuery("select NAME from T_FM_VERSION where BER_ID = 3 and RKV_ID = '100001' order by ID").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        Assert.Equal(2, dg.Rows.Count)
        ' The first version of a position is the Bestand version; the presenter refuses to delete it.
        dg.CurrentCell = dg.Rows(0).Cells("colName")
        Assert.Equal({"Eine Bestandsversion kann nicht gelöscht werden!"}, Answer(DialogResult.OK, Sub() Ctl(Of Button)(f.VersionAdmin, "cmdDelete").PerformClick()))
        f.Close()
    End Sub

    <Fact>
    Public Sub VersionRelations_LinksVersionOfAnotherArea()
        Dim ds = TestDatabase.Create()
        ' Version ids follow the order of insertion: id 1 belongs to area 3, the area opened
        ' below, and id 2 to area 2.
        ds.ExcecuteNonQuery("insert into T_FM_VERSION (NAME, VERSION, BER_ID, Bestand, RKV_ID, REF_ID) values ('Flächen 2025', 1, 3, 1, '100001', 1), ('Personal 2025', 1, 2, 1, '100001', 2)")
        Dim f = OpenAdmin(ds)
        Ctl(Of Button)(f.VersionAdmin, "cmdVersionRelations").PerformClick()
        ' Lets queued UI work run, so the relations panel opened by the button exists before it is
        ' searched.
        Application.DoEvents()
        Dim rel = f.Controls.Find("lstDest", True)(0).Parent
        ' Find returns the nested list. Climbing its parents reaches the relations control that
        ' owns the other controls used below.
        While Not TypeOf rel Is ucVersionRelations : rel = rel.Parent : End While
        Dim cmb = Ctl(Of ComboBox)(rel, "cmbRanges")
        ' Choosing area 2 is expected to fill the source list with that area's versions only.
        cmb.SelectedValue = 2
        Dim src = Ctl(Of ListView)(rel, "lstSrc")
        Assert.Equal({"Personal 2025"}, src.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
        ' Drag the version from the source list onto the destination list.
        Dim dest = Ctl(Of ListView)(rel, "lstDest")
        ' The payload is version id 2, stored under the full name of the Integer type.
        Dim data As New DataObject(GetType(Integer).FullName, 2)
        GetType(Control).GetMethod("OnDragDrop", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(dest, {New DragEventArgs(data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)})
        Assert.Equal({"Detailbelegung - Personal 2025"}, dest.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
        ' The stored relation has the opened area's version 1 as source and the dropped version 2
        ' as destination.
        Assert.Equal(1, CInt(ds.GetValue("select count(*) from T_FM_VERSION_RELATION where SRC_VERS_ID = 1 and DEST_VERS_ID = 2")))
        f.Close()
    End Sub

    <Fact>
    Public Sub Versionsvergleich_ReportListsPersonsWithOtherDoor()
        Dim ds = TestDatabase.Create()
        ds.ExcecuteNonQuery("insert into T_LIEGENSCHAFT (LIEGID, Wirtschaftskoerper) values ('100001', 'Amtsgebäude')")
        ds.ExcecuteNonQuery("insert into T_FM_VERSION (NAME, VERSION, BER_ID, Bestand, RKV_ID, REF_ID) values ('Bestand', 1, 3, 1, '100001', 1), ('Planung', 2, 3, 0, '100001', 2)")
        ds.ExcecuteNonQuery("insert into QRR_RAUM (RKV_ID, TUERSNR) values ('100001-001-01-001', '1.04'), ('100001-001-02-001', '2.10')")
        ' The same person sits in room 1 in version 1 and in room 2 in version 2. Their door
        ' numbers, 1.04 and 2.10, are the old and new values the report row must show.
        ds.ExcecuteNonQuery("insert into T_FM_BELEGPERS_RAUM (RAUMNR, VERSION_ID, RKV_ID) values ('1', 1, '100001-001-01-001'), ('2', 2, '100001-001-02-001')")
        ds.ExcecuteNonQuery("insert into T_FM_BELEGPERS (IPA_PNR, IDENT, RAUMNR, VERSION_ID, ABT_ID, DESK, APFREI) values ('0000123', 'Muster', '1', 1, 5, 1, 0), ('0000123', 'Muster', '2', 2, 5, 1, 0)")
        Dim f = Shown(New Versionsvergleich(ds, "100001", Nothing, "Administrator", "Flaechenmanagement", 3))
        Assert.Equal({"Bestand", "Planung"}, Ctl(Of ComboBox)(f, "cmbZielversion").Items.Cast(Of DataRowView).Select(Function(r) CStr(r("name"))))
        Ctl(Of ComboBox)(f, "cmbZielversion").SelectedIndex = 1
        ' No plan is open and no report file is installed: the report window says so, then asks the screen for its data set.
        Assert.Equal({"Keine Objekte in dem Plan vorhanden!!", "Berichtsdatei wurde nicht gefunden!"}, Answer(DialogResult.OK, Sub() Ctl(Of Button)(f, "cmdShowReport").PerformClick()))
        Dim rep = Application.OpenForms.OfType(Of DRARALIO.FReports)().Single()
        ' The event arguments carry the data set and the report names, and the handler is expected
        ' to fill UpdatedData on them.
        Dim e As New Reporting.UpdateReportDataSetEventArgs(ds, Nothing, "fm_beleg_belegversion_changesmodified", "versionsvergleich", ".rdlc", "")
        ' The handler is non-public, so it is called by reflection with the report window as
        ' sender.
        rep.GetType().GetMethod("OnUpdateReportDataSetEvent", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(rep, {rep, e})
        Dim row = e.UpdatedData.Rows.Cast(Of DataRow).Single()
        Assert.Equal({"0000123", "1.04", "2.10", "Amtsgebäude"}, {row("PNR"), row("TSNR_Old"), row("TSNR"), row("LiegName")})
        rep.Close()
        f.Close()
    End Sub

End Class
