Imports TORTERIO.BLL
Imports TORTERIO.BLL.DRARALIO
Imports TORTERIO.BLL.Documents
Imports TORTERIO.BLL.Forms
Imports TORTERIO.BLL.Report
Imports TORTERIO.PlugInLib

''' <summary>
''' Menu "Dokumente": documents, reports, persons and companies. Opens the screens of this area that
''' no other screen opens, with the data source, the security provider and the arguments their
''' constructors take; a property, category or document is picked first with the code's own
''' ListSelection, a number or text is asked for with its TextEdit. The screens that these open in
''' turn (FDocAdd, FDocFirmenAuswahl, the keyword dialogs, FIPASelect, FPersauswahl with FAuswahl and
''' FAddExternePerson) are reached from there.
''' </summary>
Partial Public Class MainForm

    Private Function CreateDocumentsMenu() As ToolStripMenuItem
        Dim mnu As New ToolStripMenuItem("Dokumente")
        mnu.DropDownItems.Add("Dokumente einer Liegenschaft...", Nothing, Sub() ShowDocuments())
        mnu.DropDownItems.Add("ixFMS-Dokumente zuweisen...", Nothing, Sub() ShowIxFmsDocuments())
        mnu.DropDownItems.Add("Dokument unterschreiben...", Nothing, Sub() SignDocument())
        mnu.DropDownItems.Add(New ToolStripSeparator())
        mnu.DropDownItems.Add("Dokumentkategorien...", Nothing, Sub() ShowScreen(New FDocKategorieEdit(DataSource)))
        mnu.DropDownItems.Add("Schlagwörter...", Nothing, Sub() EditKeywords(enumSchlagwort.Schlagwort))
        mnu.DropDownItems.Add("Schlagwörter 2...", Nothing, Sub() EditKeywords(enumSchlagwort.Schlagwort2))
        mnu.DropDownItems.Add(New ToolStripSeparator())
        mnu.DropDownItems.Add("Firmen und Ansprechpartner...", Nothing, Sub() ShowCompanies())
        mnu.DropDownItems.Add("Personen suchen...", Nothing, Sub() ShowScreen(New FIPAFindPers(DataSource)))
        mnu.DropDownItems.Add(New ToolStripSeparator())
        mnu.DropDownItems.Add("Bericht öffnen oder drucken...", Nothing, Sub() ShowScreen(New FReportOpenOrPrint()))
        mnu.DropDownItems.Add("Fortschrittsanzeige...", Nothing, Sub() ShowScreen(New FProgressform(0, 100, 800, 400, "Fortschrittsanzeige / Loggingfenster")))
        Return mnu
    End Function

    ''' <summary>Lets the user tick one row of table (ListSelection); Nothing when cancelled or empty.</summary>
    Private Function PickRow(table As DataTable, infoText As String, ParamArray hidden As String()) As DataRow
        If table Is Nothing OrElse table.Rows.Count = 0 Then
            MsgBox("Keine Einträge vorhanden: " & infoText, MsgBoxStyle.Information)
            Return Nothing
        End If
        Using sel As New ListSelection(table, 1, "Selected", False, infoText, hidden.ToList())
            If sel.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
            ' A tick in the row still being edited counts too.
            For Each r As DataRow In table.Rows
                r.EndEdit()
            Next
            Return sel.GetSelectedRows().FirstOrDefault()
        End Using
    End Function

    ''' <summary>Asks for a text with TextEdit; Nothing when cancelled.</summary>
    Private Function AskText(title As String, defaultText As String) As String
        Using frm As New TextEdit(defaultText) With {.Text = title}
            If frm.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
            Return frm.EditText.Trim()
        End Using
    End Function

    Private Function PickProperty() As DataRow
        Return PickRow(DataSource.RunQuery("SELECT ID, LIEGID, Wirtschaftskoerper, Strasse, Ort FROM T_LIEGENSCHAFT ORDER BY LIEGID"),
                       "Liegenschaft wählen", "ID")
    End Function

    ''' <summary>FDoc for a property and a category/word: its documents, add, edit, move and remove.</summary>
    Private Sub ShowDocuments()
        Dim lieg = PickProperty()
        If lieg Is Nothing Then Return
        Dim word = PickRow(DataSource.RunQuery("SELECT c.CategoryID, c.Category, w.WID, w.WORD FROM T_DOC_CAT c INNER JOIN T_DOC_WORDTOCAT w ON w.CategoryID = c.CategoryID ORDER BY c.Category, w.WORD"),
                           "Kategorie und Wort wählen", "CategoryID", "WID")
        If word Is Nothing Then Return
        ShowScreen(New FDoc(DataSource, PlugInManager.Instance, CInt(word("CategoryID")), CInt(word("WID")), CStr(lieg("LIEGID")), True))
    End Sub

    ''' <summary>FDocixfms: the ixFMS documents of a property, to be filed into a category and word.</summary>
    Private Sub ShowIxFmsDocuments()
        Dim lieg = PickProperty()
        If lieg Is Nothing Then Return
        Dim objId = AskText("Objekt-Nummer", "000")
        If objId Is Nothing Then Return
        ShowScreen(New FDocixfms("ixFMS", CStr(lieg("LIEGID")), objId, CInt(lieg("ID")), True, DataSource, PlugInManager.Instance))
    End Sub

    ''' <summary>FDocSign for a document: its signing link as QR code, link and mail.</summary>
    Private Sub SignDocument()
        Dim doc = PickRow(DataSource.RunQuery("SELECT ix.ID, ix.Name, ix.Label, ext.RKV_ID FROM ixDoc ix LEFT JOIN T_DOC_EXT ext ON ext.DocID = ix.ID ORDER BY ix.Name"),
                          "Dokument wählen")
        If doc Is Nothing Then Return
        ShowScreen(New FDocSign(DataSource, CInt(doc("ID")), Signing.SignState.None))
    End Sub

    ''' <summary>FEintragAdd on the keyword definitions (T_DOC_SCHLAGWORT) of one kind.</summary>
    Private Sub EditKeywords(art As enumSchlagwort)
        Dim spalten As New dtSpalten()
        spalten.AddNeueSpalte("colSchlagwort", "Schlagwort", "Schlagwort", 300, DataGridViewAutoSizeColumnMode.Fill)
        Dim title = If(art = enumSchlagwort.Schlagwort2, "Schlagwörter 2", "Schlagwörter")
        Dim frm As New FEintragAdd(DataSource, title, title & " der Dokumente", "T_DOC_SCHLAGWORT", "Schlagwort", "AutoID", spalten) With {
            .EnumModulUnterscheidung = Enum_ModulUnterscheidung.Schlagwoerter,
            .WhereBedingungSQL = "where Typ = '" & art.ToString() & "' order by Schlagwort",
            .ZusatzFuerInsertStatements = New Dictionary(Of String, String) From {{"Typ", art.ToString()}},
            .UseZusatzSpalteFuerVorhandenAbfrage = True}
        ShowScreen(frm)
    End Sub

    ''' <summary>FCompanyList picks a company; FFirmaSelectAnsprechpartner then ticks its contacts.</summary>
    Private m_Ansprechpartner As New Dictionary(Of Integer, String)

    Private Sub ShowCompanies()
        Dim firmaId As Integer
        Using list As New FCompanyList(DataSource, PlugInManager.Instance.SecurityProvider) With {.SingleSelect = True}
            If list.ShowDialog(Me) <> DialogResult.OK OrElse list.SelectedRow Is Nothing Then Return
            firmaId = CInt(list.SelectedRow("AutoId"))
        End Using
        Dim selected As String = Nothing
        m_Ansprechpartner.TryGetValue(firmaId, selected)
        Using frm As New FFirmaSelectAnsprechpartner(DataSource, firmaId, If(selected, ""))
            frm.ShowDialog(Me)
            ' Closed without Zuweisen the list stays empty and the earlier choice is kept.
            If frm.p_AnsprechpartnerIDs = "" Then Return
            m_Ansprechpartner(firmaId) = frm.p_AnsprechpartnerIDs
            MsgBox("Gewählte Ansprechpartner: " & frm.p_AnsprechpartnerIDs, MsgBoxStyle.Information)
        End Using
    End Sub

End Class
