' Edits, in a grid dialog, the rows of t_fm_lookup that share one bereich, subbereich and name
' triple, and reports through its DialogResult whether anything changed. The constructor stores
' the triple and the value column, builds the grid columns and applies the read-only rules. It
' then either fixes the combos to the passed triple and loads the rows, or wires a combo cascade
' from Bereich to Subbereich to Name whose last step loads the rows. Grid edits are written back
' by Speichern, new rows come from the two text boxes, and deletions go straight to the database
' before a reload. A shared function reads the same rows without opening the dialog.
Imports TORTERIO.XMLStructure

''' <summary>
''' Verwaltung der Lookup-Werte
''' </summary>
Public Class FLookup

    Private m_ds As TORTERIODataSource
    ''' <summary>
    ''' Rows currently bound to the grid. Every LoadDaten call replaces this table, and Speichern
    ''' scans it for modified rows.
    ''' </summary>
    Private m_dt As DataTable
    Private m_Bereich As String = ""
    Private m_Subbereich As String = ""
    Private m_Name As String = ""
    Private m_UserID As Integer
    ''' <summary>
    ''' Name of the database column that holds the value, for example value_float. It is bound to
    ''' colWert and written on insert and update, and value_float also turns on comma-to-dot
    ''' conversion.
    ''' </summary>
    Private m_SpalteWert As String = ""
    Private m_WertSpalteReadonly As Boolean = True
    Private m_ShowPersonenAnzeige As Boolean = False
    ''' <summary>
    ''' Starts as Cancel and becomes OK after any successful insert, update or delete, so on close
    ''' the caller can tell whether the lookup changed.
    ''' </summary>
    Private m_DialogResult As DialogResult = DialogResult.Cancel
    ''' <summary>
    ''' ReadOnly-Eigenschaft (Default = True)
    ''' </summary>
    ''' <returns></returns>
    Public Property WertSpalteReadonly() As Boolean
        Get
            Return m_WertSpalteReadonly
        End Get
        Set(ByVal value As Boolean)
            m_WertSpalteReadonly = value
        End Set
    End Property
    ''' <summary>
    ''' Read in the constructor to choose between a fixed triple and free selection through the
    ''' three combos.
    ''' </summary>
    Public Property AlleLookupsBearbeiten As Boolean = False
    ''' <summary>
    ''' Konstruktor für den Dialog
    ''' </summary>
    ''' <param name="ds"></param>
    ''' <param name="Bereich"></param>
    ''' <param name="Subbereich"></param>
    ''' <param name="Name"></param>
    ''' <param name="UserID"></param>
    ''' <param name="SpalteWert"></param>
    Public Sub New(ds As TORTERIODataSource, Bereich As String, Subbereich As String, Name As String, _
                   UserID As Integer, SpalteWert As String)

        ' Init
        InitializeComponent()
        m_ds = ds
        m_Bereich = Bereich
        m_Subbereich = Subbereich
        m_Name = Name
        m_UserID = UserID
        m_SpalteWert = SpalteWert
        ' Only the columns added in LoadStruktur are shown; without this, every column returned by
        ' the query would also appear in the grid.
        dgDaten.AutoGenerateColumns = False

        ' Load
        FLookup_Load()
        ' The Bereich list is bound before any handlers are attached, so this initial binding does
        ' not start the combo cascade.
        Call LoadComboBereich()
        If Not AlleLookupsBearbeiten Then
            ' DropDown style lets Text hold the passed value even when it is not among the bound
            ' items, which DropDownList would not allow. The disabled combos then only display the
            ' fixed triple.
            cmbBereich.DropDownStyle = ComboBoxStyle.DropDown
            cmbSubbereich.DropDownStyle = ComboBoxStyle.DropDown
            cmbName.DropDownStyle = ComboBoxStyle.DropDown
            cmbBereich.Text = m_Bereich
            cmbSubbereich.Text = m_Subbereich
            cmbName.Text = m_Name
            cmbBereich.Enabled = False
            cmbSubbereich.Enabled = False
            cmbName.Enabled = False

            LoadDaten()
        Else
            ' Handlers are attached before the SelectedValue assignments below, so those
            ' assignments run the chain from Bereich to the Subbereich list, then the Name list,
            ' then the data. The Subbereich combo is hooked to SelectedIndexChanged rather than
            ' SelectedValueChanged.
            AddHandler cmbBereich.SelectedValueChanged, AddressOf cmbBereich_SelectedValueChanged
            AddHandler cmbSubbereich.SelectedIndexChanged, AddressOf cmbSubbereich_SelectedValueChanged
            AddHandler cmbName.SelectedValueChanged, AddressOf cmbName_SelectedValueChanged

            cmbBereich.SelectedValue = m_Bereich
            cmbSubbereich.SelectedValue = m_Subbereich
            cmbName.SelectedValue = m_Name
        End If
    End Sub

    ''' <summary>
    ''' Prüfung und Laden der Dialogwerte
    ''' </summary>
    Private Sub FLookup_Load()

        Try
            ' prüfen, ob der Lookup Personenanzeige enthält
            Dim s As String ' Format: bereich-subbereich-name

            ' The setting is a semicolon-separated list of bereich-subbereich-name entries. For
            ' example, with "A-B-C;X-Y-Z" and the triple A, B, C, the first entry matches and
            ' person mode is switched on.
            s = PropertyService.Get(Of String)("RKVView.Core.LookupPersonenAnzeige", "")
            If s <> String.Empty Then
                Dim sLookups As String
                sLookups = PropertyService.Get(Of String)("RKVView.Core.LookupPersonenAnzeige", "")
                Dim arLookups() As String
                arLookups = sLookups.ToString.Split(";")
                For Each zws As String In arLookups
                    Dim arWerte() As String = zws.ToString.Split("-")
                    ' Entries with fewer than three dash-separated parts are skipped, and any
                    ' parts beyond the third are ignored.
                    If arWerte.Length > 2 Then
                        If arWerte(0) = m_Bereich AndAlso
                        arWerte(1) = m_Subbereich AndAlso
                        arWerte(2) = m_Name Then
                            m_ShowPersonenAnzeige = True
                        End If
                    End If
                Next
            End If

            ' LoadStruktur must run before LoadBerechtigung, which looks up the colWert column by
            ' name and would fail if that column did not exist yet.
            LoadStruktur()
            LoadBerechtigung()

            ' Save stays disabled until a cell value changes.
            cmdSave.Enabled = False

        Catch ex As Exception
            Call LogHandler.ShowError(GetType(FLookup), "Fehler beim Laden " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Struktur der DG-Liste aufbauen (Spalten etc.)
    ''' </summary>
    Private Sub LoadStruktur()

        Try

			' The fourth argument is the bound data column, so colWert binds to whatever column
			' the caller named in SpalteWert.
			FMCommon.AddTextboxColumnToDG(dgDaten, "colName", "Anzeigename", "display_name", 150, 150, DataGridViewAutoSizeColumnsMode.Fill, False, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
			FMCommon.AddTextboxColumnToDG(dgDaten, "colWert", "Wert", m_SpalteWert, 100, 150, DataGridViewAutoSizeColumnsMode.Fill, False, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
			FMCommon.AddTextboxColumnToDG(dgDaten, "colKommentar", "Kommentar", "comment", 250, 50, DataGridViewAutoSizeColumnsMode.Fill, False, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
			FMCommon.AddDeleteColumnToDG(dgDaten)

        Catch ex As Exception
            Call LogHandler.ShowError(GetType(FLookup), "Fehler beim Laden der Struktur " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Daten laden
    ''' </summary>
    Private Sub LoadDaten()

        Try
            Dim SQL As New String("")
            ' Single quotes are doubled before being embedded in the literal, so a value such as
            ' d'x becomes d''x.
            SQL = "select * from t_fm_lookup " & _
                  "where bereich='" & Replace(m_Bereich, "'", "''") & "' and subbereich='" & Replace(m_Subbereich, "'", "''") & "' and name='" & Replace(m_Name, "'", "''") & "' order by name"

            ' The previous table is replaced, so any unsaved grid edits are dropped whenever the
            ' data are reloaded.
            m_dt = m_ds.RunQuery(SQL)
            dgDaten.DataSource = m_dt

        Catch ex As Exception
            Call LogHandler.ShowError(GetType(FLookup), "Fehler beim Laden der Daten " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Berechtigungen für die Wert-Spalte und die Eingabefelder
    ''' </summary>
    Private Sub LoadBerechtigung()

        Try

            ' Applied once while the dialog is built, using the value the field holds at that
            ' moment.
            dgDaten.Columns("colWert").ReadOnly = m_WertSpalteReadonly
            ' Personen

            If m_ShowPersonenAnzeige Then
                ' In person mode the text boxes can only be filled through the person selection
                ' dialog opened by cmdIpaSelect.
                tbAnzeigename.ReadOnly = True
                tbWert.ReadOnly = True
                cmdIpaSelect.Visible = True
            Else
                cmdIpaSelect.Visible = False
            End If


        Catch ex As Exception
            Call LogHandler.ShowError(GetType(FLookup), "Fehler " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Löschen eines Eintrags über einen Klick auf die Löschen-Spalte (colDelete)
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub dgDaten_CellContentClick(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgDaten.CellContentClick

        Try

            ' A negative index means a header cell was clicked, and a header cell has no bound
            ' row.
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
                Dim rv As DataRowView = dgDaten.Rows(e.RowIndex).DataBoundItem
                If dgDaten.Columns(e.ColumnIndex).Name = "colDelete" Then
                    If MsgBox("Wollen Sie den Lookupwert wirklich löschen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        Dim SQL As New String("")
                        ' The row is removed in the database directly by its id, bypassing m_dt.
                        ' The reload that follows also discards unsaved edits in other rows.
                        SQL = "delete from t_fm_lookup where id=" & rv("id")
                        m_ds.ExcecuteNonQuery(SQL)
                        MsgBox("Löschen erfolgreich ", MsgBoxStyle.Information)
                        LoadDaten()
                        m_DialogResult = Windows.Forms.DialogResult.OK
                    End If
                End If
            End If

        Catch ex As Exception
            Call LogHandler.ShowError(GetType(FLookup), "Fehler" & ex.Message, ex)
        End Try

    End Sub

    Private Sub dgDaten_CellValueChanged(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgDaten.CellValueChanged
        ' Any cell change enables saving, which also makes cmdClose ask before closing.
        cmdSave.Enabled = True
    End Sub

    ''' <summary>
    ''' Speichern
    ''' </summary>
    Private Sub Speichern()

        Try

            ' Only rows in Modified state are written, and each one gets its own update keyed by
            ' id.
            For Each row As DataRow In m_dt.Rows

                If row.RowState = DataRowState.Modified Then
                    Dim lpm As InsertUpateManager

                    lpm = New InsertUpateManager(m_ds, "T_FM_LOOKUP")
                    lpm.AddDataParameter("Display_name", row("display_name").ToString)
                    ' value_float values are stored with a dot as the decimal separator, so an
                    ' entry of 3,5 becomes 3.5.
                    If m_SpalteWert = "value_float" Then
                        lpm.AddDataParameter(m_SpalteWert, row(m_SpalteWert).ToString.Replace(",", "."))
                    Else
                        lpm.AddDataParameter(m_SpalteWert, row(m_SpalteWert).ToString)
                    End If
                    lpm.AddDataParameter("comment", row("comment").ToString)
                    ' Only the change user and change time are set here; the creation fields are
                    ' written only by cmdAdd_Click.
                    lpm.AddDataParameter("chuid", m_UserID)
                    lpm.AddDataParameter("chdat", Now)
                    lpm.AddWhereParameter("id", row("id"))
                    lpm.PerformUpdate()

                    m_DialogResult = Windows.Forms.DialogResult.OK
                End If
            Next

            ' The message appears even when no row was modified.
            MsgBox("Speichern erfolgreich", MsgBoxStyle.Information)

            cmdSave.Enabled = False

        Catch ex As Exception
            Call LogHandler.ShowError(GetType(FLookup), "Fehler beim Speichern " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ereignis: Close des Fensters
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdClose_Click(sender As System.Object, e As System.EventArgs) Handles cmdClose.Click
        ' The dialog closes with m_DialogResult whether or not the user saves. Because Speichern
        ' catches its own errors, a failed save still closes the dialog.
        If cmdSave.Enabled Then
            If MsgBox("Daten wurden noch nicht gespeichert." & vbNewLine & "Wollen Sie die Daten vorher speichern?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Me.Speichern()
                Me.DialogResult = m_DialogResult
                Me.Close()
            Else
                Me.DialogResult = m_DialogResult
                Me.Close()
            End If

        Else

            Me.DialogResult = m_DialogResult
            Me.Close()
        End If
    End Sub


    Private Sub cmdSave_Click(sender As System.Object, e As System.EventArgs) Handles cmdSave.Click
        Call Speichern()
    End Sub

    ''' <summary>
    ''' Neuen Wert einfügen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdAdd_Click(sender As System.Object, e As System.EventArgs) Handles cmdAdd.Click

        Try
            ' Both the display name and the value must be non-empty. The comment column is not
            ' filled for new rows.
            If tbWert.Text.ToString <> String.Empty AndAlso tbAnzeigename.Text.ToString <> String.Empty Then

                Dim lpm As New InsertUpateManager(m_ds, "t_fm_lookup")

                ' The new id is the current maximum plus one, for example 42 when the highest id
                ' is 41.
                lpm.AddDataParameter("ID", FMCommon.GetMaxAutoIDFromTable(m_ds, "t_fm_lookup", "id") + 1)
                ' The new row belongs to the triple the dialog currently shows.
                lpm.AddDataParameter("bereich", m_Bereich)
                lpm.AddDataParameter("subbereich", m_Subbereich)
                lpm.AddDataParameter("name", m_Name)
                lpm.AddDataParameter("display_name", tbAnzeigename.Text.ToString)
                If m_SpalteWert = "value_float" Then
                    lpm.AddDataParameter(m_SpalteWert, tbWert.Text.ToString.Replace(",", "."))
                Else
                    lpm.AddDataParameter(m_SpalteWert, tbWert.Text.ToString)
                End If
                lpm.AddDataParameter("cruid", m_UserID)
                lpm.AddDataParameter("crdat", Now)
                lpm.AddDataParameter("chuid", m_UserID)
                lpm.AddDataParameter("chdat", Now)


                lpm.PerformInsert()

                MsgBox("Speichern erfolgreich", MsgBoxStyle.Information)
                ' Reloading shows the new row but also drops any unsaved edits in the grid.
                Call LoadDaten()
                m_DialogResult = Windows.Forms.DialogResult.OK

            Else
                MsgBox("Bitte füllen Sie den Anzeigename und einen Wert aus.", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            Call LogHandler.ShowError(GetType(FLookup), "Fehler beim Hinzufügen eines Lookupwertes " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

 
    ''' <summary>
    ''' Lesen der Lookup-Werte
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetLookupWerte(ds As TORTERIODataSource, Bereich As String, Subbereich As String, Name As String) As DataTable
        Try
            Dim SQL As New String("")
            Dim dt As DataTable

            ' Unlike LoadDaten, the rows here are ordered by value_str.
            SQL = "select * from t_fm_lookup " & _
                  "where bereich='" & Replace(Bereich, "'", "''") & "' and subbereich='" & Replace(Subbereich, "'", "''") & "' and name='" & Replace(Name, "'", "''") & "' order by  value_str"

            dt = ds.RunQuery(SQL)
            Return dt

        Catch ex As Exception
            Call LogHandler.ShowError(GetType(FLookup), "Fehler beim Auslesen " & vbNewLine & ex.Message, ex)
            ' Errors are shown to the user and Nothing is returned, so callers must check for it.
            Return Nothing
        End Try
    End Function
 
    ''' <summary>
    ''' Auswahl der Person
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cmdIpaSelect_Click(sender As System.Object, e As System.EventArgs) Handles cmdIpaSelect.Click

        Try
            ' The Tag of the value box is passed to the selection dialog as its starting
            ' selection.
            Dim f As New FPersauswahl(m_ds, tbWert.Tag, 1, FPersauswahl.ExternalActions.Select)
            f.ShowVirtuellePersonen = True
            f.StartPosition = FormStartPosition.CenterParent
            If f.ShowDialog = Windows.Forms.DialogResult.OK Then
                ' On OK the value box receives the selected person numbers and the display box the
                ' names. The Tags keep the numbers for the next call.
                tbAnzeigename.Tag = f.PNRs
                tbAnzeigename.Text = f.Names
                tbWert.Tag = f.PNRs
                tbWert.Text = f.PNRs
            End If
        Catch ex As Exception
            Call LogHandler.ShowError(GetType(FLookup), "Fehler bei der Auswahl der Personen " & vbNewLine & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Füllen der Bereichs-Combo
    ''' </summary>
    Private Sub LoadComboBereich()
        Try
            Dim dt As DataTable

            dt = FMCommon.GetDistinctWerteAusEinerSpalte(m_ds, "bereich", "t_fm_lookup", "")
            ' Display member and value member are the same column, so SelectedValue equals the
            ' shown text.
            cmbBereich.DisplayMember = "distinctwert"
            cmbBereich.ValueMember = "distinctwert"
            cmbBereich.DataSource = dt

        Catch ex As Exception
            Call LogHandler.ShowError(GetType(FLookup), "Fehler beim Befüllen der Combo (Bereich) " & vbNewLine & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Füllen der Subbereichs-Combo
    ''' </summary>
    Private Sub LoadComboSubBereich()
        Try
            Dim dt As DataTable

            ' The filter is passed as a fragment starting with "and". Convert.ToString turns an
            ' empty selection into an empty string.
            dt = FMCommon.GetDistinctWerteAusEinerSpalte(m_ds, "Subbereich", "t_fm_lookup", "and bereich='" & Replace(Convert.ToString(cmbBereich.SelectedValue), "'", "''") & "'")
            cmbSubbereich.DisplayMember = "distinctwert"
            cmbSubbereich.ValueMember = "distinctwert"
            cmbSubbereich.DataSource = dt

        Catch ex As Exception
            Call LogHandler.ShowError(GetType(FLookup), "Fehler beim Befüllen der Combo (Subbereich) " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Füllen der Namens-Combo
    ''' </summary>
    Private Sub LoadComboName()
        Try
            Dim dt As DataTable
            Dim Filter As String

            ' The name list is limited by both the selected Bereich and the selected Subbereich.
            Filter = "and bereich='" & Replace(Convert.ToString(cmbBereich.SelectedValue), "'", "''") & "' and subbereich = '" & Replace(Convert.ToString(cmbSubbereich.SelectedValue), "'", "''") & "'"
            dt = FMCommon.GetDistinctWerteAusEinerSpalte(m_ds, "name", "t_fm_lookup", Filter)
            cmbName.DisplayMember = "distinctwert"
            cmbName.ValueMember = "distinctwert"
            cmbName.DataSource = dt

        Catch ex As Exception
            Call LogHandler.ShowError(GetType(FLookup), "Fehler beim Befüllen der Combo (Name) " & vbNewLine & ex.Message, ex)
        End Try
    End Sub


    Private Sub cmbBereich_SelectedValueChanged(sender As Object, e As EventArgs)
        LoadComboSubBereich()
    End Sub

    Private Sub cmbSubbereich_SelectedValueChanged(sender As Object, e As EventArgs)
        LoadComboName()
    End Sub

    Private Sub cmbName_SelectedValueChanged(sender As Object, e As EventArgs)
        ' The selected triple replaces the one passed to the constructor, so later loads and
        ' inserts use it.
        m_Bereich = cmbBereich.SelectedValue
        m_Subbereich = cmbSubbereich.SelectedValue
        m_Name = cmbName.SelectedValue
        LoadDaten()
    End Sub
End Class
