Imports TORTERIO.BLL
Imports TORTERIO.BLL.DRARALIO
Imports TORTERIO.BLL.Documents
Imports TORTERIO.PlugInLib

''' <summary>
''' The screens of the menu "Dokumente" (documents, keywords, companies, persons) through their own
''' handlers on a fresh database. Message boxes are answered from a timer and their texts kept.
''' </summary>
Public Class Screens1Tests

    ''' <summary>
    ''' Runs action; each message box that shows meanwhile is answered and its text collected, and
    ''' each other modal dialog is handed once to dialog (which fills and closes it).
    ''' </summary>
    Private Shared Function Answering(action As Action, Optional answer As DialogResult = DialogResult.OK, Optional dialog As Action(Of Form) = Nothing) As List(Of String)
        Dim texts As New List(Of String)
        Dim handled As New List(Of Form)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                                   If f.GetType().Name = "MessageBoxForm" Then
                                       texts.Add(CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
                                       f.DialogResult = answer
                                   ElseIf dialog IsNot Nothing AndAlso f.Modal AndAlso Not handled.Contains(f) Then
                                       handled.Add(f)
                                       dialog(f)
                                   End If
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
        If Not frm.Visible AndAlso Not frm.Modal Then frm.Show() : Application.DoEvents()
        Return CType(frm.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Types a value into a bound grid cell and leaves the row, as a user does.</summary>
    Private Shared Sub SetCell(grid As DataGridView, row As Integer, column As String, value As Object)
        grid.Rows(row).Cells(column).Value = value
        CType(grid.Rows(row).DataBoundItem, DataRowView).EndEdit()
    End Sub

    ''' <summary>Clicks a cell of the grid (its CellContentClick handler, as the form wires it).</summary>
    Private Shared Sub ClickCell(frm As Form, grid As DataGridView, row As Integer, column As String)
        Dim handler = frm.GetType().GetMethod(grid.Name & "_CellContentClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        handler.Invoke(frm, {grid, New DataGridViewCellEventArgs(grid.Columns(column).Index, row)})
    End Sub

    Private Shared Sub AddCategory(ds As XMLStructure.TORTERIODataSource)
        ds.ExcecuteNonQuery("INSERT INTO T_DOC_CAT (CategoryID, Category, ProvidedName) VALUES (10, 'Vertraege', 'Liegenschaftsmanagement')")
        ds.ExcecuteNonQuery("INSERT INTO T_DOC_WORDTOCAT (CategoryID, WID, WORD) VALUES (10, 1, 'Mietvertrag')")
    End Sub

#Region "Dokumente"

    <Fact>
    Public Sub DocKategorieEdit_SavesChangedCategory()
        Dim ds = TestDatabase.Create()
        AddCategory(ds)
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
    Public Sub Doc_AddsDocumentThroughDocAddAndListsIt()
        Dim ds = TestDatabase.Create()
        AddCategory(ds)
        ds.ExcecuteNonQuery("INSERT INTO T_FIRMENVERWALTUNG (Firma, liegid, geloescht) VALUES ('Bau GmbH', '-2', 0)")
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "Mietvertrag-" & Guid.NewGuid().ToString("N") & ".pdf")
        IO.File.WriteAllText(file, "%PDF-1.4")
        Using frm As New FDoc(ds, PlugInManager.Instance, 10, 1, "100001", True)
            Dim grid = Find(Of DataGridView)(frm, "dgDoc")
            Assert.Equal(0, grid.Rows.Count)
            Dim texts = Answering(Sub() Find(Of Button)(frm, "cmdDocAdd").PerformClick(),
                                  dialog:=Sub(dlg)
                                              Find(Of TextBox)(dlg, "txtFile").Tag = file
                                              Find(Of TextBox)(dlg, "txtFile").Text = "Mietvertrag"
                                              Find(Of TextBox)(dlg, "txtName").Text = "Mietvertrag EG"
                                              Find(Of TextBox)(dlg, "txtBezeichnung").Text = "Mietvertrag"
                                              Find(Of ComboBox)(dlg, "cmbFirma").SelectedValue = 1
                                              Find(Of Button)(dlg, "OK_Button").PerformClick()
                                          End Sub)
            Assert.Empty(texts)
            Assert.Equal(1, grid.Rows.Count)
            Assert.Equal("Mietvertrag EG", grid.Rows(0).Cells("colBez").Value)
            Assert.Equal("Bau GmbH", grid.Rows(0).Cells("colFirma").FormattedValue)
        End Using
        Assert.Equal("Mietvertrag EG", ds.GetValue("SELECT Bezeichnung FROM T_DOC_EXT WHERE RKV_ID = '100001' AND CategoryID = 10 AND WID = 1"))
    End Sub

    <Fact>
    Public Sub Doc_KeywordsOfDocumentSavedFromItsDialog()
        Dim ds = TestDatabase.Create()
        AddCategory(ds)
        ds.ExcecuteNonQuery("INSERT INTO T_DOC_SCHLAGWORT (Schlagwort, Typ) VALUES ('Brandschutz', 'Schlagwort'), ('Wartung', 'Schlagwort')")
        Dim docId = FMDocuments.InsertDocument(ds, New Document With {.Key = "100001", .Category = 10, .Word = 1, .Name = "Plan", .Bezeichnung = "Plan", .Schlagwoerter = "Wartung"}, 1, Nothing)
        Using frm As New FDoc(ds, PlugInManager.Instance, 10, 1, "100001", True)
            Dim grid = Find(Of DataGridView)(frm, "dgDoc")
            Dim texts = Answering(Sub() ClickCell(frm, grid, 0, "colEditSchlagwort"),
                                  dialog:=Sub(dlg)
                                              Dim list = dlg.Controls.OfType(Of CheckedListBox)().First()
                                              Assert.Equal({False, True}, Enumerable.Range(0, 2).Select(Function(i) list.GetItemChecked(i)))
                                              list.SetItemChecked(0, True)
                                              dlg.AcceptButton.PerformClick()
                                          End Sub)
            Assert.Empty(texts)
            Assert.Equal("Brandschutz;Wartung", grid.Rows(0).Cells("colSchlagwoerter").Value)
        End Using
        Assert.Equal("Brandschutz;Wartung", ds.GetValue("SELECT Schlagwoerter FROM T_DOC_EXT WHERE DocID = @id", ds.GetNewParameter("id", docId)))
    End Sub

#End Region

End Class
