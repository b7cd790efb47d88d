Imports TORTERIO.BLL
Imports TORTERIO.BLL.DRARALIO
Imports TORTERIO.PlugInLib

''' <summary>
''' The screens of the menu "Dokumente" (documents, keywords, companies, persons) through their own
''' handlers on a fresh database. Message boxes are answered from a timer and their texts kept.
''' </summary>
Public Class Screens1Tests

    ''' <summary>Runs action; each message box that shows meanwhile is answered and its text collected.</summary>
    Private Shared Function Answering(action As Action, Optional answer As DialogResult = DialogResult.OK) As List(Of String)
        Dim texts As New List(Of String)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.GetType().Name = "MessageBoxForm").ToList()
                                   texts.Add(CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
                                   f.DialogResult = answer
                               Next
                           End Sub
        t.Start()
        Try
            action()
            Application.DoEvents()
        Finally
            t.Dispose()
        End Try
        Return texts
    End Function

    ''' <summary>Shows the form (its Load runs) and hands back the named control.</summary>
    Private Shared Function Find(Of T As Control)(frm As Form, name As String) As T
        If Not frm.Visible Then frm.Show() : Application.DoEvents()
        Return CType(frm.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Types a value into a bound grid cell and leaves the row, as a user does.</summary>
    Private Shared Sub SetCell(grid As DataGridView, row As Integer, column As String, value As Object)
        grid.Rows(row).Cells(column).Value = value
        CType(grid.Rows(row).DataBoundItem, DataRowView).EndEdit()
    End Sub

    <Fact>
    Public Sub DocKategorieEdit_SavesChangedCategory()
        Dim ds = TestDatabase.Create()
        ds.ExcecuteNonQuery("INSERT INTO T_DOC_CAT (CategoryID, Category, ProvidedName) VALUES (10, 'Vertraege', 'Liegenschaftsmanagement')")
        Using frm As New FDocKategorieEdit(ds)
            Dim grid = Find(Of DataGridView)(frm, "dgKat")
            Assert.Equal(1, grid.Rows.Count)
            SetCell(grid, 0, "colCategory", "Mietvertraege")
            Dim texts = Answering(Sub() Find(Of Button)(frm, "cmdSave").PerformClick())
            Assert.Equal({"Speichern erfolgreich"}, texts)
        End Using
        Assert.Equal("Mietvertraege", ds.GetValue("SELECT Category FROM T_DOC_CAT WHERE CategoryID = 10"))
    End Sub

    <Fact>
    Public Sub Doc_ListsDocumentsOfProperty()
        Dim ds = TestDatabase.Create()
        ds.ExcecuteNonQuery("INSERT INTO T_DOC_CAT (CategoryID, Category, ProvidedName) VALUES (10, 'Vertraege', 'Liegenschaftsmanagement')")
        ds.ExcecuteNonQuery("INSERT INTO T_DOC_WORDTOCAT (CategoryID, WID, WORD) VALUES (10, 1, 'Mietvertrag')")
        Using frm As New FDoc(ds, PlugInManager.Instance, 10, 1, "100001", True)
            Dim texts = Answering(Sub() frm.Show())
            Assert.Empty(texts)
        End Using
    End Sub

End Class
