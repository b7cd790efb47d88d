Imports System.Reflection
Imports TORTERIO.BLL

''' <summary>Version administration (FVersionAdmin with ucVersionAdmin, ucNewVersion, ucVersionRelations) of the menu "Liegenschaften".</summary>
Public Class Screens2VersionTests

    Private Shared Function OpenAdmin(ds As XMLStructure.TORTERIODataSource) As FVersionAdmin
        ds.ExcecuteNonQuery("insert into T_LIEGENSCHAFT (LIEGID, Wirtschaftskoerper, Objekttyp) values ('100001', 'Amtsgebäude', 'Büro')")
        ds.ExcecuteNonQuery("insert into T_FM_VERSION_BEREICH (NAME) values ('Objekte'), ('Personal'), ('Flächen')")
        Dim f = Shown(New FVersionAdmin(ds, 3, "100001", 1))
        Dim va = f.VersionAdmin
        va.AllowNew = True : va.AllowEdit = True : va.AllowCopy = True : va.AllowDelete = True : va.AllowBestand = True
        Return f
    End Function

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
        NewVersion(f, "cmdCopy", "Variante B")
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
        ds.ExcecuteNonQuery("insert into T_FM_VERSION (NAME, VERSION, BER_ID, Bestand, RKV_ID, REF_ID) values ('Flächen 2025', 1, 3, 1, '100001', 1), ('Personal 2025', 1, 2, 1, '100001', 2)")
        Dim f = OpenAdmin(ds)
        Ctl(Of Button)(f.VersionAdmin, "cmdVersionRelations").PerformClick()
        Application.DoEvents()
        Dim rel = f.Controls.Find("lstDest", True)(0).Parent
        While Not TypeOf rel Is ucVersionRelations : rel = rel.Parent : End While
        Dim cmb = Ctl(Of ComboBox)(rel, "cmbRanges")
        cmb.SelectedValue = 2
        Dim src = Ctl(Of ListView)(rel, "lstSrc")
        Assert.Equal({"Personal 2025"}, src.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
        ' Drag the version from the source list onto the destination list.
        Dim dest = Ctl(Of ListView)(rel, "lstDest")
        Dim data As New DataObject(GetType(Integer).FullName, 2)
        GetType(Control).GetMethod("OnDragDrop", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(dest, {New DragEventArgs(data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)})
        Assert.Equal({"Personal - Personal 2025"}, dest.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
        Assert.Equal(1, CInt(ds.GetValue("select count(*) from T_FM_VERSION_RELATION where SRC_VERS_ID = 1 and DEST_VERS_ID = 2")))
        f.Close()
    End Sub

End Class
