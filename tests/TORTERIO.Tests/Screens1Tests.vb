' Drives the document, keyword, company and person screens by showing each form, finding controls
' by name and pressing buttons, then checks both what the grids show and what the screens wrote to
' the database. Each test creates its own database and seeds only the rows the screen reads.
' Message boxes and modal dialogs go through Answer from the shared helper module, and the tests
' compare the returned message texts exactly. Find shows a form before its first lookup, so Load
' and its timers have run before any control is read.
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
    ''' Shows the form (its Load runs, and its timers, such as a filter box's first filtering, have
    ''' their turn) and hands back the named control.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(frm As Form, name As String) As T
        ' A form that is already visible, or a modal dialog handed in by Answer, is searched as it
        ' stands and is not shown a second time.
        If Not frm.Visible AndAlso Not frm.Modal Then
            frm.Show()
            ' Pumps messages for about 400 ms in 10 ms steps so that work queued by Load, such as
            ' a filter box's first filtering, is done before the control is returned.
            Dim until = Now.AddMilliseconds(400)
            While Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
        End If
        ' Ctl searches nested controls and takes the first match, so a name that is not found
        ' throws IndexOutOfRangeException instead of returning Nothing.
        Return Ctl(Of T)(frm, name)
    End Function

    ''' <summary>
    ''' Category 10 with word 1 is the pair that the document tests pass to FDoc and FDocixfms and
    ''' later look for in T_DOC_EXT.
    ''' </summary>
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
            ' Edit commits the cell to the bound row, so the save sees the new name; the one
            ' message box, answered OK, must be the success text.
            Edit(grid, 0, "colCategory", "Mietvertraege")
            Dim texts = Answer(DialogResult.OK, Sub() Find(Of Button)(frm, "cmdSave").PerformClick())
            Assert.Equal({"Speichern erfolgreich"}, texts)
        End Using
        Assert.Equal("Mietvertraege", ds.GetValue("SELECT Category FROM T_DOC_CAT WHERE CategoryID = 10"))
    End Sub

    <Fact>
    Public Sub Doc_AddsDocumentThroughDocAddAndListsIt()
        Dim ds = TestDatabase.Create()
        AddCategory(ds)
        ' Company row for the add dialog's company list; SelectedValue 1 later picks this first
        ' inserted row by its ID.
        ds.ExcecuteNonQuery("INSERT INTO T_FIRMENVERWALTUNG (Firma, liegid, geloescht) VALUES ('Bau GmbH', '-2', 0)")
        ' A unique temp name keeps repeated runs apart; the content is only a PDF header line.
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "Mietvertrag-" & Guid.NewGuid().ToString("N") & ".pdf")
        IO.File.WriteAllText(file, "%PDF-1.4")
        Using frm As New FDoc(ds, PlugInManager.Instance, 10, 1, "100001", True)
            Dim grid = Find(Of DataGridView)(frm, "dgDoc")
            Assert.Equal(0, grid.Rows.Count)
            ' The dialog action runs once, when the add dialog opens modally: txtFile's Tag gets
            ' the full path and its Text a short name.
            Dim texts = Answer(DialogResult.OK, Sub() Find(Of Button)(frm, "cmdDocAdd").PerformClick(),
                                  dialog:=Sub(dlg)
                                              Find(Of TextBox)(dlg, "txtFile").Tag = file
                                              Find(Of TextBox)(dlg, "txtFile").Text = "Mietvertrag"
                                              Find(Of TextBox)(dlg, "txtName").Text = "Mietvertrag EG"
                                              Find(Of TextBox)(dlg, "txtBezeichnung").Text = "Mietvertrag"
                                              Find(Of ComboBox)(dlg, "cmbFirma").SelectedValue = 1
                                              Find(Of Button)(dlg, "OK_Button").PerformClick()
                                          End Sub)
            ' A successful add shows no message box, so any text here fails the test.
            Assert.Empty(texts)
            Assert.Equal(1, grid.Rows.Count)
            Assert.Equal("Mietvertrag EG", grid.Rows(0).Cells("colBez").Value)
            ' The company is checked by FormattedValue because the displayed name is what counts,
            ' not the value stored in the cell.
            Assert.Equal("Bau GmbH", grid.Rows(0).Cells("colFirma").FormattedValue)
        End Using
        Assert.Equal("Mietvertrag EG", ds.GetValue("SELECT Bezeichnung FROM T_DOC_EXT WHERE RKV_ID = '100001' AND CategoryID = 10 AND WID = 1"))
    End Sub

    <Fact>
    Public Sub Doc_KeywordsOfDocumentSavedFromItsDialog()
        Dim ds = TestDatabase.Create()
        AddCategory(ds)
        ds.ExcecuteNonQuery("INSERT INTO T_DOC_SCHLAGWORT (Schlagwort, Typ) VALUES ('Brandschutz', 'Schlagwort'), ('Wartung', 'Schlagwort')")
        ' The document is created directly with keyword Wartung, so its dialog opens with only the
        ' second of the two seeded keywords ticked.
        Dim docId = FMDocuments.InsertDocument(ds, New Document With {.Key = "100001", .Category = 10, .Word = 1, .Name = "Plan", .Bezeichnung = "Plan", .Schlagwoerter = "Wartung"}, 1, Nothing)
        Using frm As New FDoc(ds, PlugInManager.Instance, 10, 1, "100001", True)
            Dim grid = Find(Of DataGridView)(frm, "dgDoc")
            ' ClickCell raises CellContentClick on the keyword column, which opens the dialog that
            ' the action handles.
            Dim texts = Answer(DialogResult.OK, Sub() ClickCell(grid, 0, "colEditSchlagwort"),
                                  dialog:=Sub(dlg)
                                              Dim list = dlg.Controls.OfType(Of CheckedListBox)().First()
                                              Assert.Equal({False, True}, Enumerable.Range(0, 2).Select(Function(i) list.GetItemChecked(i)))
                                              list.SetItemChecked(0, True)
                                              dlg.AcceptButton.PerformClick()
                                          End Sub)
            Assert.Empty(texts)
            ' Ticked keywords are joined with ';' in list order: Brandschutz then Wartung.
            Assert.Equal("Brandschutz;Wartung", grid.Rows(0).Cells("colSchlagwoerter").Value)
        End Using
        Assert.Equal("Brandschutz;Wartung", ds.GetValue("SELECT Schlagwoerter FROM T_DOC_EXT WHERE DocID = @id", ds.GetNewParameter("id", docId)))
    End Sub

    <Fact>
    Public Sub Doc_ReminderWithoutMailAsksForPersonThroughIPASelect()
        Dim ds = TestDatabase.Create()
        AddCategory(ds)
        ds.ExcecuteNonQuery("INSERT INTO T_FMS_Person (PNR, FNAM, VNAM, IDENT) VALUES ('0001001', 'Huber', 'Anna', 'Huber Anna')")
        FMDocuments.InsertDocument(ds, New Document With {.Key = "100001", .Category = 10, .Word = 1, .Name = "Plan", .Bezeichnung = "Plan"}, 1, Nothing)
        ' Records which dialog the save opened, so that it can be checked after the form is
        ' disposed.
        Dim shown As String = Nothing
        Using frm As New FDoc(ds, PlugInManager.Instance, 10, 1, "100001", True)
            Dim grid = Find(Of DataGridView)(frm, "dgDoc")
            ' A reminder date with no mail address makes the save ask whether to add a person; Yes
            ' leads to FIPASelect, which is then cancelled.
            Edit(grid, 0, "colDatErinner", "31.12.2026")
            Dim texts = Answer(DialogResult.Yes, Sub() Find(Of Button)(frm, "cmdSave").PerformClick(),
                                  Sub(dlg)
                                      shown = dlg.GetType().Name
                                      dlg.DialogResult = DialogResult.Cancel
                                  End Sub)
            Assert.Single(texts)
            Assert.Equal("Wenn ein Erinnerungsdatum ausgefüllt ist, muss auch eine Emailadresse eingetragen sein" & vbCrLf & "Wollen Sie eine Person hinzufügen?", texts(0))
        End Using
        Assert.Equal("FIPASelect", shown)
        ' After the cancel no reminder date is stored; appending "" turns a DBNull or Nothing into
        ' "", so either compares equal.
        Assert.Equal("", ds.GetValue("SELECT Datum_Erinnerung FROM T_DOC_EXT") & "")
    End Sub

    <Fact>
    Public Sub EintragAdd_AddsKeywordRejectsDuplicateAndKeepsUsedOne()
        Dim ds = TestDatabase.Create()
        Dim spalten As New dtSpalten()
        spalten.AddNeueSpalte("colSchlagwort", "Schlagwort", "Schlagwort", 300, DataGridViewAutoSizeColumnMode.Fill)
        Using frm As New FEintragAdd(ds, "Schlagwörter", "Schlagwörter", "T_DOC_SCHLAGWORT", "Schlagwort", "AutoID", spalten) With {
                .WhereBedingungSQL = "where Typ = 'Schlagwort'", .UseZusatzSpalteFuerVorhandenAbfrage = True,
                .ZusatzFuerInsertStatements = New Dictionary(Of String, String) From {{"Typ", "Schlagwort"}}}
            Dim grid = Find(Of DataGridView)(frm, "dgEintrag")
            Find(Of TextBox)(frm, "tbEintrag").Text = "Brandschutz"
            Assert.Equal({"Eintrag eingefügt"}, Answer(DialogResult.OK, Sub() Find(Of Button)(frm, "cmdAdd").PerformClick()))
            Find(Of TextBox)(frm, "tbEintrag").Text = "Brandschutz"
            ' The same keyword entered a second time is refused with the duplicate text, and the
            ' grid still holds one row.
            Assert.Equal({"Eintrag bereits vorhanden."}, Answer(DialogResult.OK, Sub() Find(Of Button)(frm, "cmdAdd").PerformClick()))
            Assert.Equal(1, grid.Rows.Count)
            Assert.Equal("Brandschutz", grid.Rows(0).Cells("colSchlagwort").Value)

            ' A keyword that a document carries stays.
            ds.ExcecuteNonQuery("INSERT INTO T_DOC_EXT (DocID, Schlagwoerter) VALUES (1, 'Brandschutz;Wartung')")
            ' The keyword appears in a document's Schlagwoerter, so deleting it is refused; the
            ' refusal is the second message box text, deleted(1).
            Dim deleted = Answer(DialogResult.Yes, Sub() ClickCell(grid, 0, "colDelete"))
            Assert.Equal("Schlagwort ist noch mindestens einem Dokument zugewiesen. " & vbCrLf & "Schlagwort kann nicht gelöscht werden.", deleted(1))
        End Using
        ' Exactly one row is left, so the duplicate was not inserted and the delete was refused;
        ' the row also carries Typ 'Schlagwort' and CRUID 1.
        Assert.Equal(1, CInt(ds.GetValue("SELECT COUNT(*) FROM T_DOC_SCHLAGWORT WHERE Schlagwort = 'Brandschutz' AND Typ = 'Schlagwort' AND CRUID = 1")))
    End Sub

    <Fact>
    Public Sub Docixfms_FilesIxFmsDocumentUnderCategory()
        Dim ds = TestDatabase.Create()
        AddCategory(ds)
        ' RKVID '7' matches the 7 passed to the form; Categories and Words are empty until the
        ' document is attached.
        ds.ExcecuteNonQuery("INSERT INTO ixDoc (RKV, RKVID, Name, Label, Categories, Words, Ext) VALUES ('ixFMS', '7', 'Grundriss_EG', 'Grundriss Erdgeschoss', '', '', 'pdf')")
        Using frm As New FDocixfms("ixFMS", "100001", "000", 7, True, ds, PlugInManager.Instance)
            Dim list = Find(Of ListView)(frm, "lstixDocs")
            Assert.Equal("Grundriss_EG", list.Items(0).Text)
            list.Items(0).Selected = True
            Find(Of TextBox)(frm, "txtDesc").Text = "Grundriss EG"
            ' Attaching the selected document fills its category and word names into subitems 2
            ' and 3 of the list.
            Answer(DialogResult.OK, Sub() Find(Of Button)(frm, "cmdAttach").PerformClick())
            Assert.Equal("Vertraege", list.Items(0).SubItems(2).Text)
            Assert.Equal("Mietvertrag", list.Items(0).SubItems(3).Text)
        End Using
        Dim ext = ds.RunQuery("SELECT CategoryID, WID, RKV_ID, Bezeichnung FROM T_DOC_EXT WHERE DocID = 1").Rows(0)
        ' RKV_ID joins the form's key and suffix with a dash: "100001" and "000" give
        ' "100001-000"; category and word are those of AddCategory.
        Assert.Equal({"10", "1", "100001-000", "Grundriss EG"}, ext.ItemArray.Select(Function(v) v.ToString()))
    End Sub

    <Fact>
    Public Sub DocSign_ShowsDocumentNameWithoutLinkWhileSigningIsOff()
        Dim ds = TestDatabase.Create()
        ds.ExcecuteNonQuery("INSERT INTO ixDoc (RKV, RKVID, Name, Label) VALUES ('RKV', '100001', 'Vertrag', 'Mietvertrag 2024')")
        Using frm As New FDocSign(ds, 1, Signing.SignState.None)
            Dim link = Find(Of LinkLabel)(frm, "lblinkLabelUrl")
            Assert.Equal("Dokument unterschreiben: Mietvertrag 2024", link.Text)
            ' With SignState.None the label shows the ixDoc Label, not the Name, and no link
            ' carries LinkData, so nothing can be clicked to sign.
            Assert.Empty(link.Links.Cast(Of LinkLabel.Link)().Where(Function(l) l.LinkData IsNot Nothing))
        End Using
    End Sub

#End Region

#Region "Firmen und Personen"

    ''' <summary>
    ''' One company is tied to property 100001, one has liegid '-2' and one is marked deleted;
    ''' company 1 gets three contacts, the last of them inactive.
    ''' </summary>
    Private Shared Sub AddCompany(ds As XMLStructure.TORTERIODataSource)
        ds.ExcecuteNonQuery("INSERT INTO T_LIEGENSCHAFT (LIEGID, Wirtschaftskoerper) VALUES ('100001', 'Rathaus')")
        ds.ExcecuteNonQuery("INSERT INTO T_FIRMENVERWALTUNG (Firma, Gewerk, liegid, geloescht) VALUES ('Bau GmbH', 'Hochbau', '100001', 0), ('Elektro KG', 'Elektro', '-2', 0), ('Alt AG', 'Hochbau', '-2', 1)")
        ds.ExcecuteNonQuery("INSERT INTO T_FIRMENVERWALTUNG_ANSPRECHPARTNER (FirmenID, Ansprechperson, inaktiv) VALUES (1, 'Max Muster', 0), (1, 'Eva Stein', 0), (1, 'Ex Kollege', 1)")
    End Sub

    <Fact>
    Public Sub CompanyList_ListsCompaniesFiltersByPropertyAndDeleted()
        Dim ds = TestDatabase.Create()
        AddCompany(ds)
        Using frm As New FCompanyList(ds, PlugInManager.Instance.SecurityProvider) With {.SingleSelect = True}
            Dim grid = Find(Of DataGridView)(frm, "dgInv")
            ' At first only the two companies that are not deleted are listed; the names are
            ' sorted before comparing, so grid order is not tested.
            Assert.Equal({"Bau GmbH", "Elektro KG"}, grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("colFirma").Value)).OrderBy(Function(f) f))
            Dim combo = Find(Of ComboBox)(frm, "cmbLiegenschaft")
            ' Combo entries show the property name followed by its LIEGID in brackets.
            Assert.Equal("Rathaus (100001)", CType(combo.Items(1), DataRowView)("wirtschaftskoerper"))
            Find(Of CheckBox)(frm, "chkgeloescht").Checked = True
            ' PictureBox has no PerformClick, so its protected OnClick is called by reflection to
            ' raise Click as a real click would.
            Find(Of PictureBox)(frm, "picFilter").GetType().GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Find(Of PictureBox)(frm, "picFilter"), {EventArgs.Empty})
            ' With the deleted box ticked, the filter lists only the deleted company.
            Assert.Equal({"Alt AG"}, grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("colFirma").Value)))
        End Using
    End Sub

    <Fact>
    Public Sub FirmaSelectAnsprechpartner_TicksGivenAndReturnsChosen()
        Dim ds = TestDatabase.Create()
        AddCompany(ds)
        ' "2;" preselects the contact with ID 2; the inactive contact is not listed at all.
        Using frm As New FFirmaSelectAnsprechpartner(ds, 1, "2;")
            Dim grid = Find(Of DataGridView)(frm, "dgAnsprechpartner")
            Assert.Equal({"Max Muster", "Eva Stein"}, grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("colAnsprechpartner").Value)))
            ' An unset check cell holds Nothing, which If(..., False) reads as unticked.
            Assert.Equal({False, True}, grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CBool(If(r.Cells("colCHK").Value, False))))
            grid.Rows(0).Cells("colCHK").Value = True
            ' cmdSave is enabled by hand because the tick is set in code, not clicked by a user.
            Find(Of Button)(frm, "cmdSave").Enabled = True
            Find(Of Button)(frm, "cmdSave").PerformClick()
            ' The IDs of the ticked rows are joined in grid order, each followed by ';': ticking
            ' ID 1 next to ID 2 gives "1;2;".
            Assert.Equal("1;2;", frm.p_AnsprechpartnerIDs)
        End Using
    End Sub

    <Fact>
    Public Sub Persauswahl_AddsExternalPersonWhoIsListedThen()
        Dim ds = TestDatabase.Create()
        ' PersType 10 matches the 10 passed to the form, so this person makes up the one row of
        ' the list.
        ds.ExcecuteNonQuery("INSERT INTO T_FMS_Person (PNR, FNAM, VNAM, IDENT, PersType) VALUES ('0001001', 'Huber', 'Anna', 'Huber Anna', 10)")
        Using frm As New FPersauswahl(ds, "", 10, FPersauswahl.ExternalActions.SelectAddRemove)
            Dim grid = Find(Of DataGridView)(frm, "dgAllePersonen")
            Assert.Equal(1, grid.Rows.Count)
            Dim texts = Answer(DialogResult.OK, Sub() Find(Of Button)(frm, "cmdAddExternePerson").PerformClick(),
                                  dialog:=Sub(dlg)
                                              Find(Of TextBox)(dlg, "txtFNAMEN").Text = "Extern"
                                              Find(Of TextBox)(dlg, "txtVNAMEN").Text = "Eva"
                                              Find(Of ComboBox)(dlg, "cmbDSTNRKNewEx").Text = "EXT"
                                              Find(Of ComboBox)(dlg, "cmbORGBEZNewExt").Text = "Reinigung GmbH"
                                              Find(Of Button)(dlg, "cmdOKEN").PerformClick()
                                          End Sub)
            Assert.Empty(texts)
            ' The new external person appears in the list straight away, next to the seeded one.
            Assert.Equal(2, grid.Rows.Count)
        End Using
        Dim person = ds.RunQuery("SELECT IDENT, ORGBEZ FROM T_FMS_Person WHERE FNAM = 'Extern'").Rows(0)
        ' IDENT is family name, a space, then first name: "Extern" and "Eva" give "Extern Eva";
        ' values are trimmed before comparing.
        Assert.Equal({"Extern Eva", "Reinigung GmbH"}, person.ItemArray.Select(Function(v) v.ToString().Trim()))
    End Sub

    <Fact>
    Public Sub IPAFindPers_FindsPersonsByNameAndDepartment()
        Dim ds = TestDatabase.Create()
        ds.ExcecuteNonQuery("INSERT INTO T_FMS_Person (PNR, FNAM, VNAM, ORGBEZ, IDENT) VALUES ('0001001', 'Huber', 'Anna', 'Facility', 'Huber Anna'), ('0001002', 'Berger', 'Paul', 'Technik', 'Berger Paul'), ('0001003', 'Hubmann', 'Eva', 'Technik', 'Hubmann Eva')")
        Using frm As New Forms.FIPAFindPers(ds)
            Dim grid = Find(Of DataGridView)(frm, "dgPers")
            ' Lower-case "hub" finds Huber and Hubmann, so the name search ignores case and also
            ' matches names that are longer.
            Find(Of TextBox)(frm, "txtFNAM").Text = "hub"
            Find(Of Button)(frm, "cmdSearch").PerformClick()
            Assert.Equal(2, grid.Rows.Count)
            ' "hub" stays in the name box, and the extra criterion Technik narrows the result to
            ' Hubmann (0001003); Berger is in Technik but does not match "hub".
            Find(Of ComboBox)(frm, "cmbZusatz").SelectedIndex = 2
            Find(Of TextBox)(frm, "txtZusatz").Text = "Technik"
            Find(Of Button)(frm, "cmdSearch").PerformClick()
            Assert.Equal("0001003", CType(grid.Rows(0).DataBoundItem, DataRowView)("PNR"))
            Assert.Equal(1, grid.Rows.Count)
        End Using
    End Sub

#End Region

#Region "Auswahl"

    <Fact>
    Public Sub ListSelection_OkOnlyWithMinimumTicked()
        Dim table As New DataTable()
        table.Columns.Add("Name")
        table.Rows.Add("A") : table.Rows.Add("B")
        ' The second argument, 1, is the minimum number of ticked rows; OK stays disabled until
        ' that many are ticked.
        Using frm As New Report.ListSelection(table, 1, "Selected", False, "Bitte wählen...")
            Dim ok = Find(Of Button)(frm, "OK_Button")
            Assert.False(ok.Enabled)
            Dim grid = Find(Of DataGridView)(frm, "dgvSelection")
            grid.Rows(1).Cells("colSelection").Value = True
            ' The tick is committed to the DataTable row before OK's state and the selected rows
            ' are checked.
            CType(grid.Rows(1).DataBoundItem, DataRowView).EndEdit()
            Assert.True(ok.Enabled)
            ' GetSelectedRows returns only the ticked row, B.
            Assert.Equal("B", frm.GetSelectedRows().Single()("Name"))
        End Using
    End Sub

#End Region

End Class
