' Implements a Windows Forms dialog that fills in space-use or cleaning data for the rooms of one
' or more properties and saves it as new database rows. The constructor receives the data source
' and the start property, and chooses between area assignment and cleaning assignment. Load builds
' the grid columns and fills the combo boxes. The Vorschau button runs LoadDGDaten, which reads
' the rooms and copies values from a reference table or from the most frequent existing entries
' onto each room row. cmdSave_Click then resolves a version per property and inserts one row per
' grid row into t_fm_belegflaeche or t_fm_reinigung, skipping rooms that already have a row in
' that version.
Imports System.Collections
Imports TORTERIO.PlugInLib

Public Class FAutomZuweisung
    ''' <summary>
    ''' Data source passed in by the caller. Every query, version lookup and insert in this form
    ''' runs against it.
    ''' </summary>
    Private m_ds As XMLStructure.TORTERIODataSource
    ''' <summary>
    ''' Start property ID. It preselects cmbZuwLiegenschaft on load and is used as the rkv_id prefix
    ''' filter in area mode 4.
    ''' </summary>
    Private m_LiegID As String
    ''' <summary>
    ''' ID passed to FMCommon.GetRaeumeByLIEGID_OBJ_Geschoss when chkShowGeschoss is checked and
    ''' multi-selection is off.
    ''' </summary>
    Private m_RKVIDBisGeschoss As String
    Private m_NormID As String
    ''' <summary>
    ''' Fixed for the form's lifetime. True selects area assignment (ber_id 3, t_fm_belegflaeche);
    ''' False selects cleaning assignment (ber_id 5, t_fm_reinigung). It decides grid columns,
    ''' version lists, queries and save targets.
    ''' </summary>
    Private m_IsFlaechenzuweisung As Boolean = False
    ''' <summary>
    ''' Selection string returned by FAuswahl in multi-selection mode; cmdSave_Click splits it on
    ''' commas. It starts as "" so the Length check in cmdVorschau_Click and the Split in
    ''' cmdSave_Click work before any selection has been made.
    ''' </summary>
    Private m_Liegenschaftsauswahl As String = ""
    Sub New(ds As XMLStructure.TORTERIODataSource, LiegID As String, normID As String, Flaechenzuweisung As Boolean, RKVIDGeschoss As String)
        InitializeComponent()
        m_ds = ds
        m_LiegID = LiegID
        m_NormID = normID
        m_IsFlaechenzuweisung = Flaechenzuweisung
        m_RKVIDBisGeschoss = RKVIDGeschoss
        ' With auto-generation off, the grid shows only the columns added in LoadDgStruktur, even
        ' though the room tables carry more fields.
        dgDaten.AutoGenerateColumns = False
    End Sub
    Private Sub FAutomZuweisung_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            LoadDgStruktur()
            LoadLiegenschaften()
            ' In area mode the selector combo is hidden, because the norm is the only choice
            ' needed. In cleaning mode cmbAuswahl is shown and cmbNorm stays hidden until
            ' cmbAuswahl switches to value 2.
            If m_IsFlaechenzuweisung Then
                cmbNorm.SelectedValue = m_NormID
                cmbAuswahl.Visible = False
            Else
                cmbNorm.Visible = False
                cmbAuswahl.Visible = True
            End If
            LoadComboNormen()
            LoadObjekttypenReftabelle()
            LoadComboZuLiegenschaft()
            LoadComboZuweisung()
            LoadComboAuswahl()
            LoadObjekttypen()
            ' Selecting the start property fires cmbZuwLiegenschaft_SelectedIndexChanged, which
            ' fills the version combo and preselects the object type. It must therefore run after
            ' LoadComboVersion's dependencies (the property and object-type combos) are bound.
            cmbZuwLiegenschaft.SelectedValue = m_LiegID
            ' The property multi-selection button stays disabled until chkMehrfach is checked.
            cmdLiegauswahl.Enabled = False
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler beim Laden der Daten. " & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the source-mode combo. The IDs are 1, 2, 4, 3 in display order, so the
    ''' explicit-property entry shows last. Handlers compare SelectedValue, not the index. The
    ''' untyped columns store the IDs as strings, and comparisons such as SelectedValue = 1 rely on
    ''' VB's implicit conversion.
    ''' </summary>
    Private Sub LoadComboZuweisung()
        Try
            Dim dt As New DataTable
            dt.Columns.Add("ID")
            dt.Columns.Add("Bez")
            Dim newrow As DataRow = dt.NewRow
            newrow("id") = 1
            newrow("bez") = "Referenzdaten"
            dt.Rows.Add(newrow)

            newrow = dt.NewRow
            newrow("id") = 2
            newrow("bez") = "Daten der aktuellen Liegenschaft"
            dt.Rows.Add(newrow)

            newrow = dt.NewRow
            newrow("id") = 4
            newrow("bez") = "Daten der aktuellen Liegenschaft + Version"
            dt.Rows.Add(newrow)

            newrow = dt.NewRow
            newrow("id") = 3
            newrow("bez") = "Explizite Liegenschaft"
            dt.Rows.Add(newrow)

            cmbZuweisung.DisplayMember = "Bez"
            cmbZuweisung.ValueMember = "id"
            cmbZuweisung.DataSource = dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler beim Befüllen der Combo " & ex.Message, ex)
        End Try
    End Sub


    Private Sub LoadObjekttypen()
        Try
            cmbObjekttyp.DisplayMember = "objekttyp"
            ' Object types from the current data set. LoadObjekt sets this combo's Text, and modes
            ' 2 and 4 filter by cmbObjekttyp.Text.
            cmbObjekttyp.DataSource = FMLiegenschaftsLayer.GetObjekttypenDistinct(m_ds)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler beim Laden der Zuweisung " & ex.Message, ex)
        End Try
    End Sub
    Private Sub LoadLiegenschaften()
        Try
            cmbLiegenschaft.DisplayMember = "wirtschaftskoerper"
            cmbLiegenschaft.ValueMember = "liegid"
            ' Source for explicit-property mode 3. The "Bitte wählen" row is inserted first so
            ' nothing is selected by default.
            Dim dt As DataTable = FMLiegenschaftsLayer.GetAlleLiegenschaften(m_ds, "Wirtschaftskoerper")
            FMCommon.InsertLeerzeileToDatatable(dt, "liegid", "wirtschaftskoerper", "Bitte wählen")
            cmbLiegenschaft.DataSource = dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler beim Laden der Zuweisung " & ex.Message, ex)
        End Try
    End Sub
    Private Sub LoadComboZuLiegenschaft()
        Try
            cmbZuwLiegenschaft.ValueMember = "liegid"
            cmbZuwLiegenschaft.DisplayMember = "wirtschaftskoerper"
            ' Target property list. Unlike cmbLiegenschaft it gets no placeholder row, so binding
            ' it selects the first property straight away.
            cmbZuwLiegenschaft.DataSource = FMLiegenschaftsLayer.GetAlleLiegenschaften(m_ds, "Wirtschaftskoerper")
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler beim Befüllen " & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the version combo for the target property. Area mode without multi-selection lists
    ''' ber_id 3 versions. Area mode with multi-selection offers only the -509 entry, which
    ''' cmdSave_Click resolves per property. Cleaning mode lists ber_id 5 versions. A "-1" row for a
    ''' new version is always put at index 0. Example: LoadComboVersion(-1) leaves that first row
    ''' selected, while LoadComboVersion(17) selects version 17 if it is in the list.
    ''' </summary>
    Private Sub LoadComboVersion(VersID As Integer)
        Try
            Dim datatab As New DataTable
            If m_IsFlaechenzuweisung Then
                If chkMehrfach.Checked = False Then

                    datatab = FMVersionLayer.GetVersionsByBerIdAndRKVId(m_ds, 3, cmbZuwLiegenschaft.SelectedValue, False)
                Else
                    datatab.Columns.Add("id")
                    datatab.Columns.Add("versionstext")
                    Dim drz As DataRow = datatab.NewRow
                    ' This sentinel row stands in for a version choice in multi-selection area
                    ' mode, because each selected property has its own existing version.
                    ' cmdSave_Click maps it to that property's existing version, or creates one.
                    drz("id") = "-509"
                    drz("versionstext") = "Bestandsversion aktualisieren"
                    datatab.Rows.Add(drz)
                End If
            Else
                datatab = FMVersionLayer.GetVersionsByBerIdAndRKVId(m_ds, 5, cmbZuwLiegenschaft.SelectedValue, False)
            End If
            Dim dr As DataRow = datatab.NewRow
            dr("id") = "-1"
            dr("versionstext") = "neue Version anlegen"
            datatab.Rows.InsertAt(dr, 0)

            cmbVersion.ValueMember = "ID"
            cmbVersion.DisplayMember = "versionstext"
            cmbVersion.DataSource = datatab
            ' -1 returns early so the "neue Version anlegen" row bound at index 0 stays selected.
            If VersID = -1 Then Return
            cmbVersion.SelectedValue = VersID
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler beim Befüllen der Combo Version " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Object types from the reference table, used only by source mode 1. The placeholder row uses
    ''' objekttyp as its value, so an unselected combo yields the placeholder's value in the
    ''' reference queries.
    ''' </summary>
    Private Sub LoadObjekttypenReftabelle()
        Try
            cmbObjekttypRefTabelle.ValueMember = "objekttyp"
            Dim dt As DataTable = FMLiegenschaftsLayer.GetObjekttypenReftabelle(m_ds)
            FMCommon.InsertLeerzeileToDatatable(dt, "objekttyp", "objekttyp", "Bitte wählen")
            cmbObjekttypRefTabelle.DataSource = dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler beim Laden der Zuweisung " & ex.Message, ex)
        End Try
    End Sub
    Private Sub LoadComboNormen()
        Try
            ' FLNORM_ID is the value passed into the t_flnutz and reference queries. Binding a
            ' data source and setting index 0 raises cmbNorm_SelectedIndexChanged, which rebuilds
            ' the grid columns for the chosen norm.
            cmbNorm.ValueMember = "FLNORM_ID"
            cmbNorm.DisplayMember = "FLNORM_TEXT"
            cmbNorm.DataSource = FMFlaechenLayer.GetNormen(m_ds)
            cmbNorm.SelectedIndex = 0
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler beim Laden der Normen " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cleaning-mode selector. Value 1 makes reference lookups match on room use (nutzung). Value 2
    ''' shows the norm combo, and the reference lookup then matches only on object type.
    ''' </summary>
    Private Sub LoadComboAuswahl()
        Try
            Dim dt As New DataTable
            dt.Columns.Add("ID")
            dt.Columns.Add("Auswahl")
            Dim newrow As DataRow = dt.NewRow
            newrow("id") = 1
            newrow("auswahl") = "Raumnutzung"
            dt.Rows.Add(newrow)

            newrow = dt.NewRow
            newrow("id") = 2
            newrow("auswahl") = "Flächenzuweisung"
            dt.Rows.Add(newrow)

            cmbAuswahl.DisplayMember = "auswahl"
            cmbAuswahl.ValueMember = "id"
            cmbAuswahl.DataSource = dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler beim Befüllen der Combo " & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Switching the source mode clears the grid, so an old preview cannot be saved under a new
    ''' mode. It also shows only the selector the mode needs. Value 4 matches no branch, so the
    ''' selectors keep the visibility from the previous choice.
    ''' </summary>
    Private Sub cmbZuweisung_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbZuweisung.SelectedIndexChanged
        Try
            dgDaten.DataSource = Nothing
            If cmbZuweisung.SelectedValue = 1 Then
                cmbObjekttypRefTabelle.Visible = True
                cmbObjekttyp.Visible = False
                cmbLiegenschaft.Visible = False
                ' The image column exists only in area mode. Guarding by m_IsFlaechenzuweisung
                ' avoids looking up a column that LoadDgStruktur did not create.
                If m_IsFlaechenzuweisung Then dgDaten.Columns.Item("colImg").Visible = True
            ElseIf cmbZuweisung.SelectedValue = 2 Then
                cmbObjekttypRefTabelle.Visible = False
                cmbObjekttyp.Visible = True
                cmbLiegenschaft.Visible = False
                If m_IsFlaechenzuweisung Then dgDaten.Columns.Item("colImg").Visible = False
                ' Mode 2 filters by cmbObjekttyp.Text, so the object type of the target property
                ' is filled in immediately.
                LoadObjekt()

            ElseIf cmbZuweisung.SelectedValue = 3 Then
                cmbObjekttypRefTabelle.Visible = False
                cmbObjekttyp.Visible = False
                cmbLiegenschaft.Visible = True
                If m_IsFlaechenzuweisung Then dgDaten.Columns.Item("colImg").Visible = False
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler " & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shared handler for the three source selectors. It has no body, so changing them does not
    ''' refresh the preview; the Vorschau button must be used.
    ''' </summary>
    Private Sub cmb3Combos_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbObjekttyp.SelectedIndexChanged, cmbLiegenschaft.SelectedIndexChanged,
            cmbObjekttypRefTabelle.SelectedIndexChanged
    End Sub
    Private Sub cmbZuwLiegenschaft_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbZuwLiegenschaft.SelectedIndexChanged
        ' A "-1" value skips the reload of versions and object type.
        If cmbZuwLiegenschaft.SelectedValue = "-1" Then Return
        ' The version list depends on the target property, so it is rebuilt with the new-version
        ' row selected.
        LoadComboVersion(-1)
        LoadObjekt()
    End Sub
    ''' <summary>
    ''' Sets cmbObjekttyp to the object type of the target property's first data row. If the
    ''' property returns no rows, Rows(0) throws and the error is logged, leaving the previous text
    ''' in place.
    ''' </summary>
    Private Sub LoadObjekt()
        Try
            Dim dt As DataTable
            dt = FMLiegenschaftsLayer.GetLiegDatenByLIEGID(m_ds, cmbZuwLiegenschaft.SelectedValue)
            cmbObjekttyp.Text = dt.Rows(0)("objekttyp").ToString
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler beim Laden der Objekte " & vbNewLine & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Adds the grid columns for the current mode. Geschoss, door number, room use and area are
    ''' always present. Area mode adds the norm-dependent space-use combo, category, RKV-ID and
    ''' image column. Cleaning mode adds RKV-ID and the seven cleaning fields. It only appends
    ''' columns, so cmbNorm_SelectedIndexChanged clears them first.
    ''' </summary>
    Private Sub LoadDgStruktur()
        Try
            'Geschoss
            FMCommon.AddTextboxColumnToDG(dgDaten, "colgeschossname", "Geschoss", "geschossname", 10, 70, DataGridViewAutoSizeColumnsMode.None, True, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
            FMCommon.AddTextboxColumnToDG(dgDaten, "coltsnr", "Tuersnr.", "tuersnr", 10, 70, DataGridViewAutoSizeColumnsMode.None, True, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)

            'Raumnutzung = Ausgangsdaten
            FMCommon.AddTextboxColumnToDG(dgDaten, "colRaumnutzung", "Raumnutzung", "nutzung", 10, 150, DataGridViewAutoSizeColumnsMode.None, True, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
            FMCommon.AddTextboxColumnToDG(dgDaten, "colFlaeche", "Fläche [m²]", "flaeche", 10, 80, DataGridViewAutoSizeColumnsMode.None, True, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
            If m_IsFlaechenzuweisung Then
                ' During Load this runs before cmbNorm is bound, so SelectedValue is Nothing and
                ' the combo column is left out. It is added when binding the norms triggers
                ' cmbNorm_SelectedIndexChanged.
                If Not cmbNorm.SelectedValue Is Nothing Then
                    ' flnutz_id is converted to nvarchar so the combo's values are text, like the
                    ' belegid values LoadDGDaten writes as strings. A cell value must match an
                    ' item in the combo list to display.
                    Dim sql As String = "select flnutz_text, convert(nvarchar,flnutz_id)  as flnutz_id from t_flnutz where flnorm_id=" & cmbNorm.SelectedValue
                    Dim dt = m_ds.RunQuery(sql)
                    FMCommon.AddCmbBoxColumnToDG(dgDaten, "colcmb", "FLNutzung", "belegid", 180, dt,
                        "Flnutz_text", "flnutz_id", DataGridViewAutoSizeColumnsMode.None, False, True, "", DataGridViewContentAlignment.NotSet)
                End If
                FMCommon.AddTextboxColumnToDG(dgDaten, "colFLNutzungKat", "Flächennutzung Kategorie", "flnutz_kat", 10, 100, DataGridViewAutoSizeColumnsMode.None, True, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
                FMCommon.AddTextboxColumnToDG(dgDaten, "colrkvid", "RKV-ID", "rkv_id", 10, 130, DataGridViewAutoSizeColumnsMode.None, True, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
                FMCommon.AddImageColumnToDG(dgDaten, "colImg", My.Resources.Zuweisen, 25, Nothing)
            Else
                'Spalten der Raumreinigung einfügen
                FMCommon.AddTextboxColumnToDG(dgDaten, "colrkvid", "RKV-ID", "rkv_id", 10, 130, DataGridViewAutoSizeColumnsMode.None, True, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)

                FMCommon.AddTextboxColumnToDG(dgDaten, "colRaumReinInt", "Raumreinigungs- intervall", "raum_rein_int", 10, 100, DataGridViewAutoSizeColumnsMode.None, True, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
                FMCommon.AddTextboxColumnToDG(dgDaten, "colRaumReinIntEinheit", "Raumreinigungs- intervalleinheit", "raum_rein_int_einheit", 10, 120, DataGridViewAutoSizeColumnsMode.None, True, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
                FMCommon.AddTextboxColumnToDG(dgDaten, "colRaumReinAufschlag", "Zuschlag", "raum_rein_aufschlag", 10, 100, DataGridViewAutoSizeColumnsMode.None, True, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
                FMCommon.AddTextboxColumnToDG(dgDaten, "colRaumReinIntN", "Nebenreinigungs intervall.", "raum_rein_intn", 10, 120, DataGridViewAutoSizeColumnsMode.None, True, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
                FMCommon.AddTextboxColumnToDG(dgDaten, "colRaumReinIntEinheitN", "Nebenreinigungs intervalleinheit", "raum_rein_intn_einheit", 10, 120, DataGridViewAutoSizeColumnsMode.None, True, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
                FMCommon.AddTextboxColumnToDG(dgDaten, "colRaumReinIntNDauer", "Nebenreinigungsdauer", "raum_rein_intn_dauer", 10, 140, DataGridViewAutoSizeColumnsMode.None, True, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
                FMCommon.AddTextboxColumnToDG(dgDaten, "colRaumReinIntEinheitNDauer", "Nebenreinigungsdauer Einheit", "raum_rein_intn_einheit_dauer", 10, 140, DataGridViewAutoSizeColumnsMode.None, True, True, "", DataGridViewContentAlignment.MiddleLeft, Nothing)
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler beim Laden der Struktur " & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Makes a value usable inside a single-quoted SQL literal by converting it to a string and
    ''' doubling each apostrophe. Example: Lager'A becomes Lager''A.
    ''' </summary>
    Private Shared Function SqlText(value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function
    ''' <summary>
    ''' Builds the preview table. First it loads the rooms, then copies assignment values onto each
    ''' room row according to mode and source. With chkFilter checked, it collects rows whose
    ''' Flächennutzung is non-empty and removes them at the end. Rooms that got no value, or whose
    ''' lookup found nothing, therefore remain. The resulting DataTable becomes the grid source that
    ''' cmdSave_Click reads.
    ''' </summary>
    Private Sub LoadDGDaten()
        Try
            Dim liegID As String = cmbZuwLiegenschaft.SelectedValue
            Dim RaumList As New ArrayList
            Dim Data As DataTable

            ' Room source precedence: the multi-selection string wins, then the floor-level ID
            ' when chkShowGeschoss is checked, otherwise the single target property.
            If chkMehrfach.Checked Then
                Data = FMCommon.GetRaeumeByLIEGIDs(m_ds, m_Liegenschaftsauswahl)
            Else
                If chkShowGeschoss.Checked Then
                    Data = FMCommon.GetRaeumeByLIEGID_OBJ_Geschoss(m_ds, m_RKVIDBisGeschoss)
                Else
                    Data = FMCommon.GetRaeumeByLIEGID(m_ds, liegID)
                End If
            End If
            '"Referenzdaten"
            If m_IsFlaechenzuweisung Then
                ' Area mode 1 runs one reference query per room, matching object type, room use
                ' and norm. Ordering by anzahl desc makes Rows(0) the most frequent space use for
                ' that room use.
                If cmbZuweisung.SelectedValue = 1 Then

                    For Each dr As DataRow In Data.Rows
                        Dim sql As String = "Select distinct anzahl, ref.beleg_id, norm.FLNUTZ_TEXT, norm.flnutz_kat from T_FM_FLMAN_REFDATA ref" & vbNewLine
                        sql &= "left join T_FLnutz norm on ref.BELEG_ID = norm.FLNUTZ_ID " & vbNewLine
                        sql &= " where objekttyp='" & SqlText(cmbObjekttypRefTabelle.SelectedValue) & "' and nutzung='" & SqlText(dr("nutzung")) & "'"
                        sql &= "and norm.flnorm_id=" & cmbNorm.SelectedValue & " order by anzahl desc"
                        Dim dtRef As DataTable = m_ds.RunQuery(sql)
                        ' Rooms without a reference hit skip the filter step below as well, so
                        ' they are never collected for removal.
                        If dtRef.Rows.Count = 0 Then Continue For

                        ' Rooms with empty room use keep their blank fields even when the
                        ' reference table has a row for an empty nutzung.
                        If dr("nutzung") <> String.Empty Then
                            dr("flaechennutzung") = dtRef.Rows(0)("FLNUTZ_TEXT").ToString
                            dr("belegid") = dtRef.Rows(0)("beleg_id").ToString
                            dr("flnutz_kat") = dtRef.Rows(0)("flnutz_kat").ToString
                        End If
                        If chkFilter.Checked Then
                            If IsDBNull(dr("flaechennutzung")) OrElse dr("flaechennutzung") = String.Empty Then
                                Continue For
                            Else
                                RaumList.Add(dr)
                            End If
                        End If
                    Next
                Else

                    '"Daten der aktuellen Liegenschaft"
                    If cmbZuweisung.SelectedValue = 2 Then

                        ' Key is room use. The value packs beleg_id, space-use text and category
                        ' as "id-text-kat", which is split again below. Example: 12 with
                        ' "Büro-NF1" from GetFlaechennutzungByBelegId gives "12-Büro-NF1", split
                        ' into 12, Büro, NF1.
                        Dim dict As New Dictionary(Of String, String)

                        Dim SQLSelectBelegflaeche As String = ""

                        SQLSelectBelegflaeche &= "select count(BELEG_ID) as Anzahl,lieg.Objekttyp,NUTZUNG,BELEG_ID  " & vbNewLine

                        SQLSelectBelegflaeche &= " from T_FM_BELEGFLAECHE as belf" & vbNewLine
                        SQLSelectBelegflaeche &= "	inner join T_FM_VERSION as v on belf.VERS_ID = v.id" & vbNewLine
                        SQLSelectBelegflaeche &= "	inner join T_LIEGENSCHAFT as lieg on left(belf.RKV_ID,6)=lieg.LIEGID" & vbNewLine
                        SQLSelectBelegflaeche &= "	inner join QRR_RAUM as qrr on belf.RKV_ID=qrr.RKV_ID" & vbNewLine
                        ' Mode 2 learns from all current stock versions (Bestand <> 0) of area
                        ' assignments whose property has the chosen object type. The mapping
                        ' therefore comes from every property of that type, not just the target.
                        SQLSelectBelegflaeche &= "	where belf.ber_id=3 and v.Bestand <> 0 " & vbNewLine
                        SQLSelectBelegflaeche &= "	and Objekttyp='" & SqlText(cmbObjekttyp.Text) & "'" & vbNewLine
                        SQLSelectBelegflaeche &= "	group by BELEG_ID,nutzung,lieg.Objekttyp" & vbNewLine
                        ' Within each room use the rows come in descending count. The first row
                        ' per nutzung therefore carries the most frequent beleg_id, and
                        ' ContainsKey below keeps only that first one.
                        SQLSelectBelegflaeche &= "order by lieg.Objekttyp,nutzung,Anzahl desc" & vbNewLine

                        Dim dtBelegflaeche As DataTable = m_ds.RunQuery(SQLSelectBelegflaeche)

                        'Dictionary aufbauen
                        For Each dr As DataRow In dtBelegflaeche.Rows
                            ' First occurrence wins, which gives the most frequent beleg_id per
                            ' room use because of the ordering. Later rows for the same nutzung
                            ' are ignored, so duplicates cannot make Add throw.
                            If Not dict.ContainsKey(dr("nutzung")) Then dict.Add(dr("nutzung"), dr("beleg_id") & "-" & GetFlaechennutzungByBelegId(dr("beleg_id"), cmbNorm.SelectedValue))
                        Next

                        For Each dr As DataRow In Data.Rows
                            ' Rooms whose use never occurs in the source data are left unchanged
                            ' and are not considered by the filter.
                            If Not dict.ContainsKey(dr("nutzung")) Then Continue For
                            Dim vals() As String = dict(dr("nutzung")).ToString.Split("-")
                            dr("flaechennutzung") = vals(1)
                            dr("belegid") = vals(0)
                            dr("flnutz_kat") = vals(2)
                            If chkFilter.Checked Then
                                If IsDBNull(vals(1)) OrElse vals(1) = String.Empty Then
                                    Continue For
                                Else
                                    RaumList.Add(dr)
                                End If
                            End If
                        Next

                    ElseIf cmbZuweisung.SelectedValue = 3 Then
                        ' Mode 3 repeats the mode 2 mapping but takes its source rows only from
                        ' the property chosen in cmbLiegenschaft.
                        Dim dict As New Dictionary(Of String, String)

                        Dim sqlSelectBelegflaeche As String = ""
                        sqlSelectBelegflaeche &= "select count(BELEG_ID) as Anzahl,lieg.Objekttyp,NUTZUNG,BELEG_ID  " & vbNewLine


                        sqlSelectBelegflaeche &= " from T_FM_BELEGFLAECHE as belf" & vbNewLine
                        sqlSelectBelegflaeche &= "	inner join T_FM_VERSION as v on belf.VERS_ID = v.id" & vbNewLine
                        sqlSelectBelegflaeche &= "	inner join T_LIEGENSCHAFT as lieg on left(belf.RKV_ID,6)=lieg.LIEGID" & vbNewLine
                        sqlSelectBelegflaeche &= "	inner join QRR_RAUM as qrr on belf.RKV_ID=qrr.RKV_ID" & vbNewLine
                        sqlSelectBelegflaeche &= "	where belf.ber_id=3" & vbNewLine
                        ' The new-version entry (-1) means no particular version is chosen, so the
                        ' current stock versions are used. Any other value restricts the source to
                        ' that version ID.
                        If cmbVersion.SelectedValue = -1 Then
                            sqlSelectBelegflaeche &= "and v.Bestand <> 0 " & vbNewLine
                        Else
                            sqlSelectBelegflaeche &= "and v.id = " & cmbVersion.SelectedValue & vbNewLine
                        End If

                        sqlSelectBelegflaeche &= "	and lieg.liegid='" & SqlText(cmbLiegenschaft.SelectedValue) & "'" & vbNewLine
                        sqlSelectBelegflaeche &= "	group by BELEG_ID,nutzung,lieg.Objekttyp" & vbNewLine
                        sqlSelectBelegflaeche &= "order by lieg.Objekttyp,nutzung,Anzahl desc" & vbNewLine
                        Dim dtBelegflaeche As DataTable = m_ds.RunQuery(sqlSelectBelegflaeche)

                        'Dictionary aufbauen
                        For Each dr As DataRow In dtBelegflaeche.Rows
                            If Not dict.ContainsKey(dr("nutzung")) Then dict.Add(dr("nutzung"), dr("beleg_id") & "-" & GetFlaechennutzungByBelegId(dr("beleg_id"), cmbNorm.SelectedValue))
                        Next
                        For Each dr As DataRow In Data.Rows
                            If Not dict.ContainsKey(dr("nutzung")) Then Continue For
                            Dim vals() As String = dict(dr("nutzung")).ToString.Split("-")
                            dr("flaechennutzung") = vals(1)
                            dr("belegid") = vals(0)
                            dr("flnutz_kat") = vals(2)
                            If chkFilter.Checked Then
                                If IsDBNull(vals(1)) OrElse vals(1) = String.Empty Then
                                    Continue For
                                Else
                                    RaumList.Add(dr)
                                End If
                            End If
                        Next
                    ElseIf cmbZuweisung.SelectedValue = 4 Then
                        ' Mode 4 takes its source rows from the version selected in cmbVersion,
                        ' filtered by object type and by rkv_id starting with the start property
                        ' ID.
                        Dim dict As New Dictionary(Of String, String)

                        Dim sqlSelectBelegflaeche As String = ""
                        sqlSelectBelegflaeche &= "select count(BELEG_ID) as Anzahl,lieg.Objekttyp,NUTZUNG,BELEG_ID  " & vbNewLine

                        sqlSelectBelegflaeche &= " from T_FM_BELEGFLAECHE as belf" & vbNewLine
                        sqlSelectBelegflaeche &= "	inner join T_FM_VERSION as v on belf.VERS_ID = v.id" & vbNewLine
                        sqlSelectBelegflaeche &= "	inner join T_LIEGENSCHAFT as lieg on left(belf.RKV_ID,6)=lieg.LIEGID" & vbNewLine
                        sqlSelectBelegflaeche &= "	inner join QRR_RAUM as qrr on belf.RKV_ID=qrr.RKV_ID" & vbNewLine
                        sqlSelectBelegflaeche &= "	where belf.ber_id=3"
                        sqlSelectBelegflaeche &= "	and Objekttyp='" & SqlText(cmbObjekttyp.Text) & "' and v.id=" & cmbVersion.SelectedValue & vbNewLine

                        ' LIKE with a trailing % matches every rkv_id whose first six characters
                        ' begin with m_LiegID.
                        sqlSelectBelegflaeche &= "and left(qrr.rkv_id,6) like '" & SqlText(m_LiegID) & "%'" & vbNewLine

                        sqlSelectBelegflaeche &= "	group by BELEG_ID,nutzung,lieg.Objekttyp" & vbNewLine
                        sqlSelectBelegflaeche &= "order by lieg.Objekttyp,nutzung,Anzahl desc" & vbNewLine
                        Dim dtBelegflaeche As DataTable = m_ds.RunQuery(sqlSelectBelegflaeche)

                        'Dictionary aufbauen
                        For Each dr As DataRow In dtBelegflaeche.Rows
                            If Not dict.ContainsKey(dr("nutzung")) Then dict.Add(dr("nutzung"), dr("beleg_id") & "-" & GetFlaechennutzungByBelegId(dr("beleg_id"), cmbNorm.SelectedValue))
                        Next
                        For Each dr As DataRow In Data.Rows
                            If Not dict.ContainsKey(dr("nutzung")) Then Continue For
                            Dim vals() As String = dict(dr("nutzung")).ToString.Split("-")
                            dr("flaechennutzung") = vals(1)
                            dr("belegid") = vals(0)
                            dr("flnutz_kat") = vals(2)
                            If chkFilter.Checked Then
                                If IsDBNull(vals(1)) OrElse vals(1) = String.Empty Then
                                    Continue For
                                Else
                                    RaumList.Add(dr)
                                End If
                            End If
                        Next

                    End If
                End If
            Else
                ' Cleaning mode 1 copies the top reference row per room from T_FM_REINMAN_REFDATA.
                ' When cmbAuswahl is 1, the match also requires room use. Otherwise only object
                ' type is matched, and every room receives the same top row.
                If cmbZuweisung.SelectedValue = 1 Then

                    For Each dr As DataRow In Data.Rows
                        Dim sql As String = "select distinct * from T_FM_REINMAN_REFDATA ref" & vbNewLine

                        sql &= " where objekttyp='" & SqlText(cmbObjekttypRefTabelle.SelectedValue) & "'" & vbNewLine
                        If cmbAuswahl.SelectedValue = 1 Then
                            sql &= " and nutzung='" & SqlText(dr("nutzung")) & "'"
                        End If
                        sql &= "  order by anzahl desc"

                        Dim dtRef As DataTable = m_ds.RunQuery(sql)
                        If dtRef.Rows.Count = 0 Then Continue For
                        Dim drRef As DataRow = dtRef.Rows(0)
                        dr("raum_rein_int") = drRef("raum_rein_int")
                        dr("raum_rein_int_einheit") = drRef("raum_rein_int_einheit")
                        dr("raum_rein_aufschlag") = drRef("raum_rein_aufschlag")
                        dr("raum_rein_intN") = drRef("raum_rein_intN")
                        dr("raum_rein_intn_einheit") = drRef("raum_rein_intn_einheit")
                        dr("raum_rein_intN_Dauer") = drRef("raum_rein_intn_Dauer")
                        dr("raum_rein_intn_Dauereinheit") = drRef("raum_rein_intn_dauereinheit")

                        ' The reference row names its cleaning category by text. The matching
                        ' reinkat_id is looked up, or the category is created when absent.
                        Dim sql2 As String = "select * from t_reinkat where reinkat_bez='" & SqlText(drRef("reinkat_bez")) & "'"
                        Dim dt2 As DataTable = m_ds.RunQuery(sql2)
                        If dt2.Rows.Count = 0 Then
                            ' The new ID is max + 1, and the ID is then read back as the new
                            ' maximum. Example: a max of 7 inserts category 8, and the room gets
                            ' reinkat_id 8.
                            Dim maxId As Integer = FMCommon.GetMaxAutoIDFromTable(m_ds, "t_reinkat", "reinkat_id")
                            Dim sql3 As String = "insert into t_reinkat(reinkat_id, reinkat_bez) values(" & maxId + 1 & ",'" & SqlText(drRef("reinkat_bez")) & "')"
                            Dim dt3 As DataTable = m_ds.RunQuery(sql3)
                            dr("reinkat_id") = FMCommon.GetMaxAutoIDFromTable(m_ds, "t_reinkat", "reinkat_id")
                        Else
                            dr("reinkat_id") = dt2.Rows(0)("reinkat_id")
                        End If


                        If chkFilter.Checked Then
                            If IsDBNull(dr("flaechennutzung")) OrElse dr("flaechennutzung") = String.Empty Then
                                Continue For
                            Else

                                RaumList.Add(dr)
                            End If
                        End If
                    Next
                ElseIf cmbZuweisung.SelectedValue = 2 Then
                    'Daten der aktuellen Liegenschaft
                    'die mehrfach vorhandenen auslesen und ein Dictionary aufbauen key ist die Raumnutzung und der Value der Rest

                    Dim sqlSelectReinigung As String = ""
                    ' Groups cleaning rows by room use together with all cleaning fields and
                    ' category. Ordering by count desc per nutzung lets the first row per room use
                    ' carry the most common combination of values.
                    sqlSelectReinigung &= "select count(*) as Anzahl,NUTZUNG,BELEG_ID,lieg.Objekttyp," & vbNewLine
                    sqlSelectReinigung &= "RAUM_REIN_INT,RAUM_REIN_INT_EINHEIT,RAUM_REIN_AUFSCHLAG," & vbNewLine
                    sqlSelectReinigung &= "RAUM_REIN_INTN,RAUM_REIN_INTN_EINHEIT,RAUM_REIN_INTN_DAUER,RAUM_REIN_INTN_DAUEREINHEIT,kat.ReinKat_ID,REINKAT_BEZ  from" & vbNewLine
                    sqlSelectReinigung &= " T_FM_REINIGUNG as rein" & vbNewLine
                    sqlSelectReinigung &= "inner join T_FM_VERSION as v on rein.VERS_ID = v.ID" & vbNewLine
                    sqlSelectReinigung &= "inner join T_LIEGENSCHAFT as lieg on left(rein.RKV_ID,6)=lieg.LIEGID" & vbNewLine
                    sqlSelectReinigung &= "inner join QRR_RAUM as qrr on rein.RKV_ID=qrr.RKV_ID" & vbNewLine

                    ' The left join to area assignments is followed by an inner join on their
                    ' version. Only cleaning rows with an area assignment whose version has
                    ' Bestand <> 0 remain.
                    sqlSelectReinigung &= "left join T_FM_BELEGFLAECHE as belf on rein.RKV_ID = belf.RKV_ID and 3=belf.BER_ID " & vbNewLine

                    sqlSelectReinigung &= "inner join T_FM_VERSION as vbel on belf.VERS_ID = vbel.ID" & vbNewLine
                    sqlSelectReinigung &= "left join T_REINKAT kat on kat.REINKAT_ID = rein.REINKAT_ID" & vbNewLine


                    sqlSelectReinigung &= "where v.Bestand <> 0 and vbel.Bestand <> 0" & vbNewLine
                    sqlSelectReinigung &= "and lieg.Objekttyp='" & SqlText(cmbObjekttyp.Text) & "'" & vbNewLine
                    sqlSelectReinigung &= "group by NUTZUNG,BELEG_ID,lieg.Objekttyp," & vbNewLine
                    sqlSelectReinigung &= "RAUM_REIN_INT,RAUM_REIN_INT_EINHEIT,RAUM_REIN_AUFSCHLAG," & vbNewLine
                    sqlSelectReinigung &= "RAUM_REIN_INTN,RAUM_REIN_INTN_EINHEIT,RAUM_REIN_INTN_DAUER,RAUM_REIN_INTN_DAUEREINHEIT,kat.ReinKat_ID,REINKAT_BEZ" & vbNewLine
                    sqlSelectReinigung &= "order by lieg.Objekttyp,nutzung,Anzahl desc" & vbNewLine
                    'weil irgendwann mal doppelte reingekommen sind überprüfen ob die Raumnutzung schon im dictionary ist

                    Dim dict As New Dictionary(Of String, DataRow)
                    Dim dtReinigung As DataTable = m_ds.RunQuery(sqlSelectReinigung)
                    For Each dr As DataRow In dtReinigung.Rows
                        ' The first row per room use is kept, which is the most frequent
                        ' combination. Later duplicates for the same nutzung are skipped, so Add
                        ' cannot fail on a repeated key.
                        If Not dict.ContainsKey(dr("nutzung")) Then dict.Add(dr("nutzung"), dr)
                    Next

                    ' With an empty source result, no room row is touched.
                    If dtReinigung.Rows.Count <> 0 Then
                        For Each dr As DataRow In Data.Rows
                            If Not dict.ContainsKey(dr("nutzung")) Then Continue For

                            Dim drRein As DataRow = dict(dr("nutzung"))

                            dr("raum_rein_int") = drRein("raum_rein_int")
                            dr("raum_rein_int_einheit") = drRein("raum_rein_int_einheit")
                            dr("raum_rein_aufschlag") = drRein("raum_rein_aufschlag")
                            dr("raum_rein_intN") = drRein("raum_rein_intN")
                            dr("raum_rein_intn_einheit") = drRein("raum_rein_intn_einheit")
                            dr("raum_rein_intN_Dauer") = drRein("raum_rein_intn_Dauer")
                            dr("raum_rein_intn_Dauereinheit") = drRein("raum_rein_intn_dauereinheit")
                            dr("reinkat_id") = drRein("reinkat_id")

                            If chkFilter.Checked Then
                                If IsDBNull(dr("flaechennutzung")) OrElse dr("flaechennutzung") = String.Empty Then
                                    Continue For
                                Else

                                    RaumList.Add(dr)
                                End If
                            End If
                        Next
                    End If

                ElseIf cmbZuweisung.SelectedValue = 3 Then

                    ' Same mapping as cleaning mode 2, but the source is limited to the property
                    ' chosen in cmbLiegenschaft instead of an object type.
                    Dim sqlSelectReinigung As String = ""
                    sqlSelectReinigung &= "select count(*) as Anzahl,NUTZUNG,BELEG_ID,lieg.Objekttyp," & vbNewLine
                    sqlSelectReinigung &= "RAUM_REIN_INT,RAUM_REIN_INT_EINHEIT,RAUM_REIN_AUFSCHLAG," & vbNewLine
                    sqlSelectReinigung &= "RAUM_REIN_INTN,RAUM_REIN_INTN_EINHEIT,RAUM_REIN_INTN_DAUER,RAUM_REIN_INTN_DAUEREINHEIT,kat.ReinKat_ID,REINKAT_BEZ  from" & vbNewLine
                    sqlSelectReinigung &= " T_FM_REINIGUNG as rein" & vbNewLine
                    sqlSelectReinigung &= "inner join T_FM_VERSION as v on rein.VERS_ID = v.ID" & vbNewLine
                    sqlSelectReinigung &= "inner join T_LIEGENSCHAFT as lieg on left(rein.RKV_ID,6)=lieg.LIEGID" & vbNewLine
                    sqlSelectReinigung &= "inner join QRR_RAUM as qrr on rein.RKV_ID=qrr.RKV_ID" & vbNewLine

                    sqlSelectReinigung &= "left join T_FM_BELEGFLAECHE as belf on rein.RKV_ID = belf.RKV_ID and 3=belf.BER_ID " & vbNewLine

                    sqlSelectReinigung &= "inner join T_FM_VERSION as vbel on belf.VERS_ID = vbel.ID" & vbNewLine
                    sqlSelectReinigung &= "left join T_REINKAT kat on kat.REINKAT_ID = rein.REINKAT_ID" & vbNewLine


                    sqlSelectReinigung &= "where v.Bestand <> 0 and vbel.Bestand <> 0" & vbNewLine
                    sqlSelectReinigung &= "and lieg.liegid='" & SqlText(cmbLiegenschaft.SelectedValue) & "'" & vbNewLine
                    sqlSelectReinigung &= "group by NUTZUNG,BELEG_ID,lieg.Objekttyp," & vbNewLine
                    sqlSelectReinigung &= "RAUM_REIN_INT,RAUM_REIN_INT_EINHEIT,RAUM_REIN_AUFSCHLAG," & vbNewLine
                    sqlSelectReinigung &= "RAUM_REIN_INTN,RAUM_REIN_INTN_EINHEIT,RAUM_REIN_INTN_DAUER,RAUM_REIN_INTN_DAUEREINHEIT,kat.ReinKat_ID,REINKAT_BEZ" & vbNewLine
                    sqlSelectReinigung &= "order by lieg.Objekttyp,nutzung,Anzahl desc" & vbNewLine
                    'weil irgendwann mal doppelte reingekommen sind überprüfen ob die Raumnutzung schon im dictionary ist

                    Dim dict As New Dictionary(Of String, DataRow)
                    Dim dtReinigung As DataTable = m_ds.RunQuery(sqlSelectReinigung)
                    For Each dr As DataRow In dtReinigung.Rows
                        If Not dict.ContainsKey(dr("nutzung")) Then dict.Add(dr("nutzung"), dr)
                    Next

                    If dtReinigung.Rows.Count <> 0 Then
                        For Each dr As DataRow In Data.Rows
                            If Not dict.ContainsKey(dr("nutzung")) Then Continue For

                            Dim drRein As DataRow = dict(dr("nutzung"))

                            dr("raum_rein_int") = drRein("raum_rein_int")
                            dr("raum_rein_int_einheit") = drRein("raum_rein_int_einheit")
                            dr("raum_rein_aufschlag") = drRein("raum_rein_aufschlag")
                            dr("raum_rein_intN") = drRein("raum_rein_intN")
                            dr("raum_rein_intn_einheit") = drRein("raum_rein_intn_einheit")
                            dr("raum_rein_intN_Dauer") = drRein("raum_rein_intn_Dauer")
                            dr("raum_rein_intn_Dauereinheit") = drRein("raum_rein_intn_dauereinheit")
                            dr("reinkat_id") = drRein("reinkat_id")

                            If chkFilter.Checked Then
                                If IsDBNull(dr("flaechennutzung")) OrElse dr("flaechennutzung") = String.Empty Then
                                    Continue For
                                Else

                                    RaumList.Add(dr)
                                End If
                            End If
                        Next
                    End If
                End If
            End If
            ' Rows are removed only after all loops, because removing from Data.Rows inside a For
            ' Each over it would break the enumeration.
            For Each dr As DataRow In RaumList
                Data.Rows.Remove(dr)
            Next
            ' Commits the filled-in values so the bound table holds them as current, unmodified
            ' data.
            Data.AcceptChanges()
            dgDaten.DataSource = Data
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler beim Laden der Daten " & ex.Message, ex)
        End Try
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Writes the previewed assignments. For each target property it resolves a version ID, then
    ''' inserts one row per grid row whose rkv_id starts with that property ID. Rows that already
    ''' exist for the same rkv_id, ber_id and version are skipped rather than updated. A failure
    ''' stops the loop, and inserts made before it remain.
    ''' </summary>
    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        Try
            If Not chkMehrfach.Checked Then
                ' In single mode the target property alone becomes the list, so the loop below
                ' runs once.
                m_Liegenschaftsauswahl = cmbZuwLiegenschaft.SelectedValue
            End If
            Dim vals() As String = m_Liegenschaftsauswahl.ToString().Split(",")
            For Each dsVals As String In vals
                ' Entries may be quoted. Example: "'100001','100002'" splits into '100001' and
                ' '100002', which become 100001 and 100002.
                Dim liegid As String = dsVals.ToString().Replace("'", "")

                Dim bNewVersion As Boolean = False
                'Get Version
                Dim versid As Integer
                ' "-1" creates a fresh version for each property. bNewVersion lets the existence
                ' check below be skipped, since a new version holds no rows yet.
                If cmbVersion.SelectedValue = "-1" Then
                    'da ist eine neue Version - Lege diese Version gleich nach der Liegenschaft an.
                    If m_IsFlaechenzuweisung Then
                        versid = FMVersionLayer.NewVersionMitInsertUpdateManager(m_ds, 3, "Version", "Version von der autom. Zuweisung", liegid, PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                    Else
                        versid = FMVersionLayer.NewVersionMitInsertUpdateManager(m_ds, 5, "Version", "Version von der autom. Zuweisung", liegid, PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                    End If
                    bNewVersion = True
                ElseIf cmbVersion.SelectedValue = "-509" Then
                    If m_IsFlaechenzuweisung Then
                        Dim dt As DataTable = FMVersionLayer.ExitsBestandversionByRKVID(m_ds, 3, liegid)
                        If dt.Rows.Count > 0 Then
                            versid = dt.Rows(0)("id")
                        Else
                            versid = FMVersionLayer.NewVersionMitInsertUpdateManager(m_ds, 3, "Version", "Version von der autom. Zuweisung", liegid, PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                        End If
                    Else
                        Dim dt As DataTable = FMVersionLayer.ExitsBestandversionByRKVID(m_ds, 5, liegid)
                        If dt.Rows.Count > 0 Then
                            versid = dt.Rows(0)("id")
                        Else
                            versid = FMVersionLayer.NewVersionMitInsertUpdateManager(m_ds, 5, "Version", "Version von der autom. Zuweisung", liegid, PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                        End If

                    End If
                Else
                    versid = cmbVersion.SelectedValue
                End If
                ' Reads back the DataTable bound by LoadDGDaten, so Vorschau must run before
                ' saving. Rows are matched to the current property by the first six characters of
                ' rkv_id. An rkv_id shorter than six characters throws and ends the save.
                For Each dr As DataRow In dgDaten.DataSource.Rows
                    If dr("rkv_id").ToString.Substring(0, 6) = liegid Then
                        If m_IsFlaechenzuweisung Then
                            ' Only rooms that received a beleg ID in the preview are written.
                            ' Rooms left blank produce no area row.
                            If Not IsDBNull(dr("belegid")) AndAlso dr("belegid") <> String.Empty Then
                                Dim bInsert As Boolean = True
                                If Not bNewVersion Then
                                    Dim sql As String = "select * from t_fm_belegflaeche where rkv_id='" & SqlText(dr("rkv_id")) & "' and ber_id=3 and vers_id=" & versid
                                    Dim dt As DataTable = m_ds.RunQuery(sql)
                                    If dt.Rows.Count > 0 Then bInsert = False
                                End If
                                If bInsert Then
                                    Dim iup As New InsertUpateManager(m_ds, "t_fm_belegflaeche")

                                    iup.AddDataParameter("rkv_id", dr("rkv_id"))
                                    ' Fixed gewerk_id and ber_id values go into every area row.
                                    ' The same ber_id is used in the duplicate check above.
                                    iup.AddDataParameter("gewerk_id", 49)
                                    iup.AddDataParameter("ber_id", 3)
                                    iup.AddDataParameter("vers_id", versid)
                                    iup.AddDataParameter("beleg_id", dr("belegid"))

                                    iup.AddDataParameter("cruid", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                                    iup.AddDataParameter("crdat", Now)
                                    iup.AddDataParameter("chuid", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                                    iup.AddDataParameter("chdat", Now)
                                    iup.PerformInsert()
                                End If
                            End If
                        Else


                            ' In cleaning mode every matching grid row is inserted, whether or not
                            ' values were filled in, unless a row for that room already exists in
                            ' the version.
                            Dim bInsert As Boolean = True
                            If Not bNewVersion Then
                                Dim sql As String = "select * from t_fm_reinigung where rkv_id='" & SqlText(dr("rkv_id")) & "' and ber_id=5 and vers_id=" & versid
                                Dim dt As DataTable = m_ds.RunQuery(sql)
                                If dt.Rows.Count > 0 Then bInsert = False
                            End If
                            If bInsert Then
                                Dim iup As New InsertUpateManager(m_ds, "t_fm_reinigung")

                                iup.AddDataParameter("rkv_id", dr("rkv_id"))
                                iup.AddDataParameter("gewerk_id", 49)

                                iup.AddDataParameter("reinkat_id", dr("reinkat_id"))
                                iup.AddDataParameter("vers_id", versid)

                                iup.AddDataParameter("raum_rein_int", dr("raum_rein_int"))
                                iup.AddDataParameter("raum_rein_int_einheit", dr("raum_rein_int_einheit"))

                                iup.AddDataParameter("raum_rein_intn", dr("raum_rein_intn"))
                                iup.AddDataParameter("raum_rein_intn_einheit", dr("raum_rein_intn_einheit"))

                                iup.AddDataParameter("raum_rein_intn_dauer", dr("raum_rein_intn_dauer"))
                                iup.AddDataParameter("raum_rein_intn_dauereinheit", dr("raum_rein_intn_dauereinheit"))

                                iup.AddDataParameter("raum_rein_aufschlag", dr("raum_rein_aufschlag"))

                                iup.AddDataParameter("cruid", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                                iup.AddDataParameter("crdat", Now)
                                iup.AddDataParameter("chuid", PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
                                iup.AddDataParameter("chdat", Now)
                                iup.PerformInsert()
                            End If
                        End If
                    End If
                Next
                ' After a new version in single mode, the version combo is reloaded and the new
                ' version selected. A second save then targets it instead of creating yet another
                ' version.
                If bNewVersion And Not chkMehrfach.Checked Then
                    LoadComboVersion(versid)
                End If
            Next
            MsgBox("Zuweisungen durchgeführt", MsgBoxStyle.Information)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler beim Zuweisen " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggling the filter recomputes the preview immediately. This re-reads the rooms, so manual
    ''' edits in the grid are lost.
    ''' </summary>
    Private Sub chkFilter_CheckedChanged(sender As Object, e As EventArgs) Handles chkFilter.CheckedChanged
        LoadDGDaten()
    End Sub
    ''' <summary>
    ''' The image column exists only in area mode. A click on it asks for confirmation before the
    ''' reference-table statement is built.
    ''' </summary>
    Private Sub dgDaten_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgDaten.CellContentClick
        Try
            If e.RowIndex >= 0 And e.ColumnIndex >= 0 Then
                If dgDaten.Columns(e.ColumnIndex).Name = "colImg" Then
                    If MsgBox("Wollen Sie die Flächennutzung in die Referenzdatenbank eintragen?", vbYesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                        Dim sql As String = "insert into T_FM_FLMAN_REFDATA (anzahl,objekttyp,nutzung,beleg_id) values(1,'" & cmbObjekttypRefTabelle.SelectedValue & "')"
                    End If
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler " & ex.Message, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns "text-kat" for a space-use ID within a norm, which LoadDGDaten appends after
    ''' beleg_id and splits on hyphens. An ID of -1 gives "". A missing row throws on Rows(0); the
    ''' error is logged and "" is returned.
    ''' </summary>
    Private Function GetFlaechennutzungByBelegId(flnutz_id As Integer, NormID As Integer) As String
        Try
            If flnutz_id <> -1 Then
                Dim sql = "select * from t_flnutz where flnutz_id=" & flnutz_id & " and flnorm_id=" & NormID
                Dim dt = m_ds.RunQuery(sql)
                Return dt.Rows(0)("flnutz_text").ToString & "-" & dt.Rows(0)("flnutz_kat")
            End If
            Return ""
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler beim Auslesen " & ex.Message, ex)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' The FLNutzung combo column's item list depends on the norm, so all columns are rebuilt. The
    ''' data source is cleared because the old preview may hold IDs from another norm.
    ''' </summary>
    Private Sub cmbNorm_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbNorm.SelectedIndexChanged
        dgDaten.Columns.Clear()
        LoadDgStruktur()
        dgDaten.DataSource = Nothing
    End Sub

    ''' <summary>
    ''' With a handler attached, the grid does not show its default error dialog for cell values it
    ''' cannot display, such as a belegid missing from the combo list. This empty handler lets such
    ''' cells stay silent.
    ''' </summary>
    Private Sub dgDaten_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgDaten.DataError

    End Sub

    Private Sub cmbAuswahl_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAuswahl.SelectedIndexChanged
        Try
            ' The selector applies only to cleaning mode. In area mode the norm combo stays
            ' visible and unaffected.
            If m_IsFlaechenzuweisung Then Return
            If cmbAuswahl.SelectedValue = 1 Then
                cmbNorm.Visible = False
                Label5.Text = "Auswahl"
            ElseIf cmbAuswahl.SelectedValue = 2 Then
                Label5.Text = "Auswahl / Norm"
                cmbNorm.Visible = True
                ' Switching to value 2 selects the first norm. That raises
                ' cmbNorm_SelectedIndexChanged, which rebuilds the grid columns.
                cmbNorm.SelectedIndex = 0
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler: " & ex.Message, ex)
        End Try
    End Sub

    Private Sub cmdVorschau_Click(sender As Object, e As EventArgs) Handles cmdVorschau.Click
        Try
            ' In multi-selection mode the preview runs only after properties have been chosen; an
            ' empty selection does nothing.
            If chkMehrfach.Checked = True AndAlso m_Liegenschaftsauswahl.ToString.Length > 0 Then
                LoadDGDaten()
            ElseIf chkMehrfach.Checked = False Then
                LoadDGDaten()
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler bei der Vorschau " & vbNewLine & ex.Message, ex)
        End Try
    End Sub
    Private Sub chkMehrfach_CheckedChanged(sender As Object, e As EventArgs) Handles chkMehrfach.CheckedChanged
        Try
            If chkMehrfach.Checked = True Then
                cmdLiegauswahl.Enabled = True
            Else
                cmdLiegauswahl.Enabled = False
            End If
            ' The version choices differ between single and multi-selection in area mode, so the
            ' list is rebuilt each time the checkbox changes.
            LoadComboVersion(-1)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler  " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    Private Sub cmdLiegauswahl_Click(sender As Object, e As EventArgs) Handles cmdLiegauswahl.Click
        Try

            ' The previous selection is cleared before the dialog opens. Whatever FAuswahl returns
            ' in AuswahlString replaces it, including an empty result.
            m_Liegenschaftsauswahl = ""
            Dim dt As New dtSpalten
            ' Column layout for the selection dialog: property ID and name, with the name column
            ' filling the remaining width.
            dt.AddNeueSpalte("colLiegID", "LiegID", "Liegid", 80, DataGridViewAutoSizeColumnMode.None)
            dt.AddNeueSpalte("colWirtschaftskoerper", "Wirschaftskörper", "wirtschaftskoerper", 180, DataGridViewAutoSizeColumnMode.Fill)

            Dim t As DataTable = FMLiegenschaftsLayer.GetAlleLiegenschaften(m_ds, "wirtschaftskoerper")
            Dim fa As New FAuswahl(m_ds, "Auswahl Liegenschaft", System.Drawing.Icon.FromHandle(My.Resources.Zuweisen.GetHicon), "Liegenschaftsauswahl", t, dt, "liegid")
            fa.Mehrfachauswahl = True
            fa.StartPosition = FormStartPosition.CenterParent
            fa.ShowDialog()
            m_Liegenschaftsauswahl = fa.AuswahlString

        Catch ex As Exception
            LogHandler.ShowError(GetType(FAutomZuweisung), "Fehler bei der Auswahl " & ex.Message, ex)
        End Try
    End Sub
End Class
