Imports TORTERIO.BLL
Public Class Screens2Scratch
    <Fact>
    Public Sub Dbg()
        System.Diagnostics.Trace.Listeners.Add(New ConsoleTraceListener())
        Dim ds = TestDatabase.Create()
        ds.ExcecuteNonQuery("insert into T_LIEGENSCHAFT (LIEGID, Wirtschaftskoerper, Objekttyp) values ('100001', 'Amtsgebäude', 'Büro'), ('100002', 'Schule', 'Schule')")
        ds.ExcecuteNonQuery("insert into T_OBJEKT (LIEGID, OBJID, BEZ) values ('100001', '001', 'Haus A')")
        ds.ExcecuteNonQuery("insert into t_umw_items (berid, nr, massnahmen, liegid, objekttyp) values (4, '1', 'Abfallkonzept', '100002,', 'Schule,')")
        Dim item As New Uwm.CatalogItemRightsRef() With {.Id = 1, .DbId = 1}
        Dim f = Shown(New FLiegItemZuw(ds, item, Nothing, FLiegItemZuw.TableModes.UmwItems))
    End Sub
End Class
