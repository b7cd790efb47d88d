' Runs a modal Windows Forms dialog where the user picks persons from a filterable grid of all
' persons and moves them into a second grid of assigned persons, up to a maximum count.
' Construction goes through Initialization, which turns the semicolon-separated preselected PNRs
' into a quoted SQL IN list, fills the combo boxes, builds the grid columns, loads both grids and
' then restores the user's saved filter settings from wpf_Listenansicht. The filter controls
' reload the candidate list through LoadDaten, which also drops rows the current security policies
' forbid reading. Double-click, the add column, the assign button and drag and drop all end in
' Zuweisen, and cmdSave_Click turns the assigned rows into the PNRs and Names results. Paired Save
' and Remove buttons write or reset each filter setting per user with the same
' look-up-then-insert-or-update pattern.
Imports System.ComponentModel
Imports System.Data.Common
Imports TORTERIO.ADGV
Imports TORTERIO.XMLStructure
Imports Secure.Interface

''' <summary>
''' The working state lives in two DataTables: dgAllePersonen's source holds the candidates and
''' dgZugewiesene's source holds the current selection, which cmdSave_Click serializes.
''' </summary>
Public Class FPersauswahl
    Implements Persons.IPersonSelector

    ''' <summary>
    ''' Used both to split the incoming SelPNR string and to terminate every entry of PNRs and
    ''' Names, so each output entry, the last one included, ends with this separator.
    ''' </summary>
    Const SepPNR As String = ";"

    ''' <summary>
    ''' Data source used for every query in this dialog and handed on to the helper dialogs it
    ''' opens.
    ''' </summary>
    Private m_ds As TORTERIODataSource
    Private m_dt As DataTable
    ''' <summary>
    ''' Holds the preselected PNRs as a quoted, comma-separated SQL list such as '100','200', or an
    ''' empty string when nothing was preselected.
    ''' </summary>
    Private m_SelPNR As String = ""
    ''' <summary>
    ''' Upper limit on assigned rows, enforced in Zuweisen and shown in the group box caption by
    ''' UpdateCounter.
    ''' </summary>
    Private m_MaxNames As Integer = 1

    Private m_PNRs As String = ""
    ''' <summary>
    ''' Result value, filled by cmdSave_Click with each assigned PNR followed by SepPNR; the
    ''' preselection comes in through the constructor, not through this property.
    ''' </summary>
    Public Property PNRs As String Implements Persons.IPersonSelector.PNRs
        Get
            Return m_PNRs
        End Get
        Set(value As String)
            m_PNRs = value
        End Set
    End Property

    Private m_Names As String = ""
    ''' <summary>
    ''' Result value parallel to PNRs and in the same row order, each ident trimmed of trailing
    ''' spaces and followed by SepPNR.
    ''' </summary>
    Public Property Names As String Implements Persons.IPersonSelector.Names
        Get
            Return m_Names
        End Get
        Set(value As String)
            m_Names = value
        End Set
    End Property

    Private m_ShowVirtuellePersonen As Boolean = True
    ''' <summary>
    ''' The setter reloads the person type combo and the candidate list at once, because both
    ''' LoadPerstypen and LoadDaten read this property when they query.
    ''' </summary>
    Public Property ShowVirtuellePersonen As Boolean Implements Persons.IPersonSelector.ShowVirtuellePersonen
        Get
            Return m_ShowVirtuellePersonen
        End Get
        Set(value As Boolean)
            m_ShowVirtuellePersonen = value
            LoadPerstypen()
            LoadDaten()
        End Set
    End Property
    ''' <summary>
    ''' Stays Nothing when no security provider is available and is then passed as Nothing to
    ''' GetPersonen.
    ''' </summary>
    Private m_MandantId As Integer?


    Private Shared m_TableNamePers As String = "T_FMS_PERSON"

    ''' <summary>
    ''' Shared across all instances, so changing it affects every dialog; the name is concatenated
    ''' straight into the SQL text of LoadDatenZugewiesene and passed to the helper queries.
    ''' </summary>
    Public Shared Property TableNamePers As String
        Get
            Return m_TableNamePers
        End Get
        Set(value As String)
            m_TableNamePers = value
        End Set
    End Property

    Private Shared m_TableNameTyp As String = "T_FMS_PERSON_TYP"

    ''' <summary>
    ''' Shared like TableNamePers; joined in LoadDatenZugewiesene and passed to the person type and
    ''' person queries.
    ''' </summary>
    Public Shared Property TableNameTyp As String
        Get
            Return m_TableNameTyp
        End Get
        Set(value As String)
            m_TableNameTyp = value
        End Set
    End Property

    ''' <summary>
    ''' Decides in LoadBerechtigung whether the button for adding an external person is enabled.
    ''' </summary>
    Private m_ExternalActions As ExternalActions
    ''' <summary>
    ''' Read once per instance with a default of False; when set, and the next setting is not,
    ''' LoadStruktur appends an external PNR column.
    ''' </summary>
    Private m_ExtPNRBoo As Boolean = PropertyService.Get(Of Boolean)("RKVView.Personaldatenverwaltung.ShotExternPNR", False)
    ''' <summary>
    ''' Takes precedence over m_ExtPNRBoo in LoadStruktur and also switches on the PNR fallback in
    ''' dgAllePersonen_CellFormatting.
    ''' </summary>
    Private m_ShowExternPNRasCurrentPNR As Boolean = PropertyService.Get(Of Boolean)("RKVView.Personaldatenverwaltung.ShowExternPNRAsCurrentPNR", False)

    ''' <summary>
    ''' Only SelectAdd and SelectAddRemove enable cmdAddExternePerson; Select leaves it disabled.
    ''' </summary>
    Enum ExternalActions
        [Select] = 0
        SelectAdd = 1
        SelectAddRemove = 2
    End Enum

    ''' <summary>
    ''' Security area names passed to the provider, once for the general policies in Initialization
    ''' and again per row in LoadDaten.
    ''' </summary>
    Private m_ProvidedNameFirma As String = "Firmenverwaltung"
    Private m_ProvidedNamePerson As String = "Personaldatenverwaltung"
    ''' <summary>
    ''' Both policies stay Nothing when no security provider is available.
    ''' </summary>
    Private m_secFirmenRechte As Secure.Interface.ISecurityPolicy
    Private m_secPersonenRechte As Secure.Interface.ISecurityPolicy
    Private m_secProvider As ISecurityProvider
    ''' <summary>
    ''' Prefers the provider passed to the constructor and otherwise asks the plug-in manager on
    ''' every read, so it can return Nothing; every LoadLastSelected method and Initialization check
    ''' for that.
    ''' </summary>
    Private ReadOnly Property SecurityProvider As ISecurityProvider
        Get
            If m_secProvider Is Nothing Then
                If PlugInLib.PlugInManager.Instance Is Nothing Then
                    Return Nothing
                Else
                    Return PlugInLib.PlugInManager.Instance.SecurityProvider
                End If
            Else
                Return m_secProvider
            End If
        End Get
    End Property

    ''' <summary>
    ''' m_secProvider has to be assigned before Initialization runs, because Initialization reads
    ''' SecurityProvider to fetch the policies and the client id.
    ''' </summary>
    Public Sub New(ds As TORTERIODataSource, SelPNR As String, maxNames As Integer,
                   ExternalActions As ExternalActions, secProvider As ISecurityProvider)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_secProvider = secProvider
        Initialization(ds, SelPNR, maxNames, ExternalActions)
    End Sub

    ''' <summary>
    ''' Without an explicit provider, SecurityProvider falls back to the plug-in manager's provider.
    ''' </summary>
    Public Sub New(ds As TORTERIODataSource, SelPNR As String, maxNames As Integer,
                   ExternalActions As ExternalActions)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Initialization(ds, SelPNR, maxNames, ExternalActions)
    End Sub

    ''' <summary>
    ''' Order matters: the combos and grids are filled and their change handlers attached in
    ''' LoadDatenIPA before the saved selections are restored, so every restored value lands in a
    ''' populated control and reloads the candidate list.
    ''' </summary>
    Private Sub Initialization(ds As TORTERIODataSource, SelPNR As String, maxNames As Integer,
                               ExternalActions As ExternalActions)
        m_ds = ds

        ' The user's client id narrows the person query in LoadDaten, and the two policies decide
        ' whether it filters rows per record.
        If SecurityProvider IsNot Nothing Then
            m_secFirmenRechte = SecurityProvider.GetInheritedSecPolicy(m_ProvidedNameFirma)
            m_secPersonenRechte = SecurityProvider.GetInheritedSecPolicy(m_ProvidedNamePerson)
            m_MandantId = SecurityProvider.CurrentUser.MandantId
        End If


        Dim s As String = ""
        If SelPNR <> String.Empty Then
            ' A trailing separator is ensured so the last entry goes through the same quoting
            ' pattern as the rest.
            If Not SelPNR.EndsWith(SepPNR) Then SelPNR &= SepPNR

            ' Single quotes inside a PNR are doubled first, so they stay literal after every
            ' separator has become a quote-comma-quote sequence.
            s = SelPNR.Replace("'", "''").Replace(SepPNR, "','")
            If s <> String.Empty Then
                ' Trace for input "100;200": after the appended separator and the replacements s
                ' is 100','200',' ; cutting the last two characters leaves 100','200' and the
                ' leading quote gives '100','200'.
                s = "'" & s.Substring(0, s.Length - 2)
            End If
        End If

        m_SelPNR = s
        m_MaxNames = maxNames
        m_ExternalActions = ExternalActions

        ' The enabled state of the external person button depends only on m_ExternalActions, which
        ' was assigned just above.
        LoadBerechtigung()
        LoadDatenIPA()

        ' Each restore reads one per-user row from wpf_Listenansicht and does nothing without a
        ' security provider.
        LoadLastSelectedPerstype()
        LoadLastSelectedTableFilter()
        LoadLastSelectedSearch()
        LoadLastSelectedAbteilung()
        LoadLastSelectedCheckedAlle()

    End Sub


    ''' <summary>
    ''' Restores the saved person type id; setting SelectedValue raises
    ''' cmbPerstype_SelectedIndexChanged, which reloads the list, whenever the selection changes.
    ''' </summary>
    Private Sub LoadLastSelectedPerstype()
        If SecurityProvider IsNot Nothing Then
            Dim userid As Integer = SecurityProvider.CurrentUser.ID
            Dim sqlQuerry As String = "Select Value From wpf_Listenansicht Where Bereich = 'Personalauswahl' AND Subbereich = 'Perstype' AND UserID = @userid AND [Key] = 'PerstypeID'"
            Dim currentPerstypID As Integer = m_ds.GetValue(sqlQuerry, m_ds.GetNewParameter("userid", userid))
            cmbPerstype.SelectedValue = currentPerstypID
        End If
    End Sub

    ''' <summary>
    ''' Restores the grid filter string saved by SaveFilter; the grid filter is applied only when a
    ''' stored value is found.
    ''' </summary>
    Private Sub LoadLastSelectedTableFilter()
        If SecurityProvider IsNot Nothing Then
            Dim userid As Integer = SecurityProvider.CurrentUser.ID
            Dim sqlQuerry As String = "Select Value From wpf_Listenansicht Where Bereich = 'Personalauswahl' AND Subbereich = 'Tablefilter' AND UserID = @userid AND [Key] = 'Filter'"
            Dim currentFilter As String = m_ds.GetValue(sqlQuerry, m_ds.GetNewParameter("userid", userid))
            If currentFilter IsNot Nothing Then
                dgAllePersonen.LoadFilter(currentFilter, Nothing)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Restores the search text saved by SaveSearch into the filter box above the grid.
    ''' </summary>
    Private Sub LoadLastSelectedSearch()
        If SecurityProvider IsNot Nothing Then
            Dim userid As Integer = SecurityProvider.CurrentUser.ID
            Dim sqlQuerry As String = "Select Value From wpf_Listenansicht Where Bereich = 'Personalauswahl' AND Subbereich = 'SearchInTable' AND UserID = @userid AND [Key] = 'Search'"
            Dim currentSearchFilter As String = m_ds.GetValue(sqlQuerry, m_ds.GetNewParameter("userid", userid))
            If currentSearchFilter IsNot Nothing Then
                DataGridFilterBox1.SetFiltertext = currentSearchFilter
            End If

        End If
    End Sub

    ''' <summary>
    ''' Restores the department saved by SaveAbteilung, which may be the "Bitte wählen..."
    ''' placeholder row written by RemoveAbteilung.
    ''' </summary>
    Private Sub LoadLastSelectedAbteilung()
        If SecurityProvider IsNot Nothing Then
            Dim userid As Integer = SecurityProvider.CurrentUser.ID
            Dim sqlQuerry As String = "Select Value From wpf_Listenansicht Where Bereich = 'Personalauswahl' AND Subbereich = 'Abteilung' AND UserID = @userid AND [Key] = 'Abteilung'"
            Dim abteilung As String = m_ds.GetValue(sqlQuerry, m_ds.GetNewParameter("userid", userid))
            If abteilung IsNot Nothing Then
                cmbAbteilung.SelectedValue = abteilung
            End If

        End If
    End Sub

    ''' <summary>
    ''' Any non-zero stored value checks the box; changing Checked runs chkShowAlle_CheckedChanged,
    ''' which toggles the date columns and reloads the list.
    ''' </summary>
    Private Sub LoadLastSelectedCheckedAlle()
        If SecurityProvider IsNot Nothing Then
            Dim userid As Integer = SecurityProvider.CurrentUser.ID
            Dim sqlQuerry As String = "Select Value From wpf_Listenansicht Where Bereich = 'Personalauswahl' AND Subbereich = 'ShowAllePersonen' AND UserID = @userid AND [Key] = 'ShowAlle'"
            Dim showAlle As Integer = m_ds.GetValue(sqlQuerry, m_ds.GetNewParameter("userid", userid))
            chkShowAlle.Checked = (showAlle <> 0)
        End If
    End Sub

    ''' <summary>
    ''' Automatic column generation is turned off because LoadStruktur adds every column explicitly
    ''' with its own name, title and binding.
    ''' </summary>
    Private Sub LoadDatenIPA()
        '
        '  DGridView-Eigenschaften setzen
        '
        dgAllePersonen.AutoGenerateColumns = False
        dgZugewiesene.AutoGenerateColumns = False

        LoadDSNTRZK()
        LoadPerstypen()
        '
        '  Events aktivieren
        '
        AddHandler chkShowAlle.CheckedChanged, AddressOf chkShowAlle_CheckedChanged
        ' The handlers are attached only after both combos have their data sources, so filling
        ' them does not start LoadDaten before the columns exist.
        AddHandler cmbAbteilung.SelectedIndexChanged, AddressOf cmbAbteilung_SelectedIndexChanged
        AddHandler cmbPerstype.SelectedIndexChanged, AddressOf cmbPerstype_SelectedIndexChanged
        '
        '  Spaltenstruktur laden
        '
        LoadStruktur()
        ' The candidate list and the assigned list are loaded after the structure so the bound
        ' columns already exist.
        LoadDaten()

        LoadDatenZugewiesene()
    End Sub

    Private Sub UpdateCounter()
        ' Late-bound through the grid's DataSource, which must be a DataTable; with 2 assigned
        ' rows and a maximum of 5 the caption reads "Zugewiesene Personen (2 von max. 5)".
        GroupBox1.Text = "Zugewiesene Personen (" & dgZugewiesene.DataSource.Rows.Count & " von max. " & m_MaxNames & ")"
    End Sub

    Private Sub LoadDSNTRZK()
        Try
            '
            '  Abteilungen laden
            '
            Dim dt As DataTable = FMCommon.GetDistinctWerteAusEinerSpalte(m_ds, "dstnrzk", TableNamePers, "")
            Call FMCommon.InsertLeerzeileToDatatable(dt, "distinctwert", "distinctwert", "Bitte wählen...")
            '
            '  Cmb-Listen füllen
            '
            cmbAbteilung.ValueMember = "distinctwert"
            cmbAbteilung.DisplayMember = "distinctwert"
            cmbAbteilung.DataSource = dt
            ' The same placeholder text is written back by RemoveAbteilung to reset the filter.
            cmbAbteilung.SelectedValue = "Bitte wählen..."
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    Private Sub LoadPerstypen()
        Try
            '
            '  Festsetzen der FirmenType (mit DbNull default-Wert)
            '
            Dim dt As DataTable = FMPerson.GetMitarbeitertypen(m_ds, True, ShowVirtuellePersonen, TableNameTyp)

            Call FMCommon.InsertLeerzeileToDatatable(dt, "id", "Bezeichnung", "Alle Personaltypen")
            '
            '  Cmb-Listen füllen
            '
            cmbPerstype.ValueMember = "id"
            cmbPerstype.DisplayMember = "bezeichnung"
            ' Once the handlers are attached, reassigning the data source can raise
            ' SelectedIndexChanged and with it a reload of the list.
            cmbPerstype.DataSource = dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    Private Sub LoadBerechtigung()
        Try
            ' Enabled for SelectAdd and SelectAddRemove, disabled for Select.
            cmdAddExternePerson.Enabled = (m_ExternalActions = ExternalActions.SelectAdd Or m_ExternalActions = ExternalActions.SelectAddRemove)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler beim Laden der Berechtigung " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one of three column layouts for the candidate grid plus the fixed layout of the
    ''' assigned grid; the names colAusDat, colPensDat, colExtPNR, colPNR, colAdd and colDelete are
    ''' looked up by other handlers, so renaming one breaks them.
    ''' </summary>
    Private Sub LoadStruktur()
        Try
            '
            '  Colums erzeugen
            '
            If m_ShowExternPNRasCurrentPNR Then
                ' In this layout the external number comes first under the title "PNR aktuell" and
                ' the internal PNR moves to the end, so CellFormatting can show the PNR wherever
                ' the external number is blank.
                Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colExtPNR", "PNR aktuell", "ExtPNR", 100, 80, DataGridViewAutoSizeColumnsMode.None, True, True)
                Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colIdent", "Name", "ident", 300, 150, DataGridViewAutoSizeColumnsMode.Fill, True, True)
                Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colDSTNRZK", "Abteilung", "dstnrzk", 100, 150, , True, True)
                Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colPerstype", "Personentyp", "Perstypbezeichnung", 200, 200, , True, True)
                Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colAusDat", "Austritts- datum", "ausdat", 100, 80, DataGridViewAutoSizeColumnsMode.None, True, False)
                Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colPensDat", "Pensions- datum", "pensdat", 100, 80, DataGridViewAutoSizeColumnsMode.None, True, False)
                Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colLiegenschaft", "Liegenschaftszuweisung", "wirtschaftskoerper", 100, 200, , True, True)
                Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colPNR", "PNR", "pnr", 100, 65, DataGridViewAutoSizeColumnsMode.None, True, False)
            Else
                If m_ExtPNRBoo = True Then
                    ' Same layout as the default branch, except that the external PNR is appended
                    ' as the last column under its own title.
                    Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colPNR", "PNR", "pnr", 100, 65, , True, True)
                    Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colIdent", "Name", "ident", 300, 150, , True, True)
                    Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colDSTNRZK", "Abteilung", "dstnrzk", 100, 150, , True, True)
                    Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colPerstype", "Personentyp", "Perstypbezeichnung", 200, 200, , True, True)
                    Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colAusDat", "Austritts- datum", "ausdat", 100, 80, , True, False)
                    Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colPensDat", "Pensions- datum", "pensdat", 100, 80, , True, False)
                    Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colLiegenschaft", "Liegenschaftszuweisung", "wirtschaftskoerper", 100, 200, , True, True)
                    Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colExtPNR", "Externe PNR", "ExtPNR", 100, 80, , True, True)
                Else
                    ' Default layout without any external PNR column; the name column takes the
                    ' remaining width.
                    Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colPNR", "PNR", "pnr", 100, 65, , True, True)
                    Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colIdent", "Name", "ident", 100, 150, DataGridViewAutoSizeColumnsMode.Fill, True, True)
                    Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colDSTNRZK", "Abteilung", "dstnrzk", 100, 200, , True, True)
                    Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colPerstype", "Personentyp", "Perstypbezeichnung", 200, 200, , True, True)
                    Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colAusDat", "Austritts- datum", "ausdat", 100, 80, , True, False)
                    Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colPensDat", "Pensions- datum", "pensdat", 100, 80, , True, False)
                    Call FMCommon.AddTextboxColumnToDG(dgAllePersonen, "colLiegenschaft", "Liegenschaftszuweisung", "wirtschaftskoerper", 100, 200, , True, True)
                End If
            End If
            ' Clicking a cell in this image column assigns the selected rows, see
            ' dgAllePersonen_CellClick; MouseDown leaves single clicks on it alone for that
            ' reason.
            FMCommon.AddImageColumnToDG(dgAllePersonen, "colAdd", My.Resources.add, 25)
            ' Sorting by the name column uses the sortIdent field; the key is written in lower
            ' case.
            dgAllePersonen.SortDescription.Add("colident".ToLower, "sortIdent")

            ' The assigned grid binds to the columns that LoadDatenZugewiesene selects, including
            ' the computed inaktiv flag shown as a checkbox.
            Call FMCommon.AddTextboxColumnToDG(dgZugewiesene, "colZPNR", "PNR", "pnr", 100, 70, DataGridViewAutoSizeColumnsMode.None, True, True)
            Call FMCommon.AddTextboxColumnToDG(dgZugewiesene, "colZIdent", "Name", "ident", 100, 150, , True, True)
            Call FMCommon.AddTextboxColumnToDG(dgZugewiesene, "colZDSTNRZK", "Abteilung", "dstnrzk", 100, 100, DataGridViewAutoSizeColumnsMode.Fill, True, True)
            Call FMCommon.AddTextboxColumnToDG(dgZugewiesene, "colZPerstype", "Personentyp", "Perstypbezeichnung", 100, 100, , True, True)
            Call FMCommon.AddCheckboxColumnToDG(dgZugewiesene, "colInaktive", "Inaktiv", "inaktiv", 50, , True, True)

            ' The delete column is handled by dgZugewiesene_CellContentClick, which looks for a
            ' column named colDelete.
            Call FMCommon.AddDeleteColumnToDG(Me.dgZugewiesene)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler beim Laden der Struktur " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the candidate list from the current state of the checkbox, the department and person
    ''' type combos, the virtual persons flag and the client id, then filters it by security.
    ''' </summary>
    Private Sub LoadDaten()
        Try
            '
            '  Daten laden  !!!
            '
            Dim dt As DataTable = FMPerson.GetPersonen(m_ds, chkShowAlle.Checked, cmbAbteilung.SelectedValue, cmbPerstype.SelectedValue, ShowVirtuellePersonen, m_MandantId, TableNamePers, TableNameTyp)
            ' Per-row checks run only when either policy has a group level above 100; with a
            ' Nothing policy the ?. comparison is not True, so that side does not trigger the
            ' loop.
            If (m_secFirmenRechte?.GroupLevel > 100) OrElse (m_secPersonenRechte?.GroupLevel > 100) Then
                For Each dr As Data.DataRow In dt.Rows
                    ' Company and property rows are checked against company rights per liegid,
                    ' client advisor rows against person rights per dort; every other person type
                    ' is kept as is.
                    Select Case CInt(dr("perstype"))
                        Case FMPerson.PersonType.Firma, FMPerson.PersonType.Liegenschaft
                            If m_secFirmenRechte.GroupLevel > 100 Then
                                Dim rechteFirma = SecurityProvider.GetInheritedSecPolicyProjectDependend(m_ProvidedNameFirma, dr("liegid").ToString)
                                ' Rows with liegid "-2" are kept even when read access is denied.
                                If rechteFirma.AllowRead = False AndAlso dr("liegid").ToString <> "-2" Then
                                    dr.Delete()
                                End If
                            End If
                        Case FMPerson.PersonType.Kundenberater
                            If m_secPersonenRechte.GroupLevel > 100 Then
                                ' A dort made only of spaces counts as empty, and such rows are
                                ' kept without a rights check.
                                If IsDBNull(dr("dort")) = False AndAlso dr("dort").ToString.Replace(" ", "") <> String.Empty Then
                                    Dim rechtePerson = SecurityProvider.GetInheritedSecPolicyProjectDependend(m_ProvidedNamePerson, dr("dort").ToString)
                                    If rechtePerson.AllowRead = False Then
                                        dr.Delete()
                                    End If
                                End If
                            End If
                    End Select
                Next
                ' Delete only marks the rows; AcceptChanges removes them for good so the grid
                ' never binds to them.
                dt.AcceptChanges()
            End If
            dgAllePersonen.DataSource = dt
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler beim Laden der Personendaten " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the preselected persons into the assigned grid together with the person type name and
    ''' an inaktiv flag.
    ''' </summary>
    Private Sub LoadDatenZugewiesene()
        Try
            '
            '  Daten laden  !!!
            '
            Dim strsql As String = "select pers.*,perstyp.Bezeichnung as Perstypbezeichnung" & vbCrLf
            ' inaktiv becomes 1 when the exit date column has content, otherwise 1 when the
            ' pension date column has content, and 0 when both are empty.
            strsql &= ",case " & vbCrLf
            strsql &= vbTab & "when len(ausdat) > 0  then 1" & vbCrLf
            strsql &= vbTab & "else " & vbCrLf
            strsql &= vbTab & "case when len(pensdt) >0 then 1  else 0 end" & vbCrLf
            strsql &= vbTab & "end as inaktiv" & vbCrLf

            strsql &= "from " & TableNamePers & " pers" & vbCrLf
            strsql &= "left join " & TableNameTyp & " perstyp on perstyp.ID = pers.PersType" & vbCrLf
            ' Without a preselection the always-false condition still returns an empty table with
            ' the full column set, so Zuweisen has a schema to import rows into.
            If m_SelPNR <> String.Empty Then
                strsql &= " where pnr in (" & m_SelPNR & ")" & vbCrLf
            Else
                strsql &= " where  1=2" & vbCrLf
            End If
            strsql &= "order by ident"
            '
            '  Datagrid füllen
            '
            Dim dt As DataTable = m_ds.RunQuery(strsql)
            ' This DataTable stays the grid's data source for the dialog's lifetime; Zuweisen, the
            ' removal paths and cmdSave_Click all work on it.
            dgZugewiesene.DataSource = dt

            UpdateCounter()
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler beim Laden der Zugewiesenen Personen " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Showing all persons also shows the exit and pension date columns and raises the first row's
    ''' height; the list is then reloaded because GetPersonen takes Checked as a parameter.
    ''' </summary>
    Private Sub chkShowAlle_CheckedChanged(sender As Object, e As EventArgs)
        Try
            '
            '  Toggle Austritts-Datum und Pension-Datum
            '
            If chkShowAlle.Checked = True Then

                dgAllePersonen.Columns("colAusDat").Visible = True
                dgAllePersonen.Columns("colPensDat").Visible = True
                dgAllePersonen.Rows(0).Height = 40

            Else
                dgAllePersonen.Columns("colAusDat").Visible = False
                dgAllePersonen.Columns("colPensDat").Visible = False
                dgAllePersonen.Rows(0).Height = 30
            End If

            LoadDaten()
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any department change, including the restore during Initialization, reloads the candidate
    ''' list.
    ''' </summary>
    Private Sub cmbAbteilung_SelectedIndexChanged(sender As Object, e As EventArgs)
        LoadDaten()
    End Sub

    ''' <summary>
    ''' Any person type change, including a data source reset in LoadPerstypen, reloads the
    ''' candidate list.
    ''' </summary>
    Private Sub cmbPerstype_SelectedIndexChanged(sender As Object, e As EventArgs)
        LoadDaten()
    End Sub

    ''' <summary>
    ''' All Save and Remove methods share this upsert: look up the id of the row for area, sub-area,
    ''' user and key, insert when none exists, otherwise update that row by id; each is skipped
    ''' completely while no person type is selected, whatever setting it stores.
    ''' </summary>
    Private Sub SaveAuswahl()
        Try
            If cmbPerstype.SelectedValue IsNot Nothing Then

                Dim userid As Integer = SecurityProvider.CurrentUser.ID
                Dim sqlQuerry As String = "Select id From wpf_Listenansicht Where Bereich = 'Personalauswahl' AND Subbereich = 'Perstype' AND UserID = @userid AND [Key] = 'PerstypeID'"
                ' Nothing here means the user has no row for this setting yet, which selects the
                ' insert branch.
                Dim id As Integer? = m_ds.GetValue(sqlQuerry, m_ds.GetNewParameter("userid", userid))

                Dim upMan = New InsertUpateManager(m_ds, "WPF_Listenansicht")
                upMan.AddDataParameter("Bereich", "Personalauswahl")
                upMan.AddDataParameter("Subbereich", "Perstype")
                upMan.AddDataParameter("UserID", userid)
                upMan.AddDataParameter("Key", "PerstypeID")
                upMan.AddDataParameter("Spaltenname", "")
                ' The stored value is what LoadLastSelectedPerstype puts back into the combo on
                ' the next start.
                upMan.AddDataParameter("Value", cmbPerstype.SelectedValue)

                If id Is Nothing Then
                    upMan.PerformInsert()
                Else
                    upMan.AddWhereParameter("id", id)
                    upMan.PerformUpdate()
                End If


            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes -1 as the saved person type and selects -1 in the combo.
    ''' </summary>
    Private Sub RemoveAuswahl()
        Try

            If cmbPerstype.SelectedValue IsNot Nothing Then

                Dim userid As Integer = SecurityProvider.CurrentUser.ID
                Dim sqlQuerry As String = "Select id From wpf_Listenansicht Where Bereich = 'Personalauswahl' AND Subbereich = 'Perstype' AND UserID = @userid AND [Key] = 'PerstypeID'"
                Dim id As Integer? = m_ds.GetValue(sqlQuerry, m_ds.GetNewParameter("userid", userid))

                Dim upMan = New InsertUpateManager(m_ds, "WPF_Listenansicht")
                upMan.AddDataParameter("Bereich", "Personalauswahl")
                upMan.AddDataParameter("Subbereich", "Perstype")
                upMan.AddDataParameter("UserID", userid)
                upMan.AddDataParameter("Key", "PerstypeID")
                upMan.AddDataParameter("Spaltenname", "")
                upMan.AddDataParameter("Value", -1)

                If id Is Nothing Then
                    upMan.PerformInsert()
                Else
                    upMan.AddWhereParameter("id", id)
                    upMan.PerformUpdate()
                End If

            End If
            ' The combo is reset even when the stored row was not written.
            cmbPerstype.SelectedValue = -1
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the grid's current FilterString, which LoadLastSelectedTableFilter passes back to
    ''' LoadFilter.
    ''' </summary>
    Private Sub SaveFilter()
        Try
            If cmbPerstype.SelectedValue IsNot Nothing Then

                Dim userid As Integer = SecurityProvider.CurrentUser.ID
                Dim sqlQuerry As String = "Select id From wpf_Listenansicht Where Bereich = 'Personalauswahl' AND Subbereich = 'Tablefilter' AND UserID = @userid AND [Key] = 'Filter'"
                Dim id As Integer? = m_ds.GetValue(sqlQuerry, m_ds.GetNewParameter("userid", userid))

                Dim upMan = New InsertUpateManager(m_ds, "WPF_Listenansicht")
                upMan.AddDataParameter("Bereich", "Personalauswahl")
                upMan.AddDataParameter("Subbereich", "Tablefilter")
                upMan.AddDataParameter("UserID", userid)
                upMan.AddDataParameter("Key", "Filter")
                upMan.AddDataParameter("Spaltenname", "")
                upMan.AddDataParameter("Value", dgAllePersonen.FilterString)

                If id Is Nothing Then
                    upMan.PerformInsert()
                Else
                    upMan.AddWhereParameter("id", id)
                    upMan.PerformUpdate()
                End If


            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores an empty filter and clears the grid filter; the grid filter is cleared even when the
    ''' stored row was not written.
    ''' </summary>
    Private Sub RemoveFilter()
        Try

            If cmbPerstype.SelectedValue IsNot Nothing Then

                Dim userid As Integer = SecurityProvider.CurrentUser.ID
                Dim sqlQuerry As String = "Select id From wpf_Listenansicht Where Bereich = 'Personalauswahl' AND Subbereich = 'Tablefilter' AND UserID = @userid AND [Key] = 'Filter'"
                Dim id As Integer? = m_ds.GetValue(sqlQuerry, m_ds.GetNewParameter("userid", userid))

                Dim upMan = New InsertUpateManager(m_ds, "WPF_Listenansicht")
                upMan.AddDataParameter("Bereich", "Personalauswahl")
                upMan.AddDataParameter("Subbereich", "Tablefilter")
                upMan.AddDataParameter("UserID", userid)
                upMan.AddDataParameter("Key", "Filter")
                upMan.AddDataParameter("Spaltenname", "")
                upMan.AddDataParameter("Value", "")

                If id Is Nothing Then
                    upMan.PerformInsert()
                Else
                    upMan.AddWhereParameter("id", id)
                    upMan.PerformUpdate()
                End If

            End If
            dgAllePersonen.LoadFilter("", Nothing)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the current text of the filter box, read through its SetFiltertext property.
    ''' </summary>
    Private Sub SaveSearch()
        Try
            If cmbPerstype.SelectedValue IsNot Nothing Then

                Dim userid As Integer = SecurityProvider.CurrentUser.ID
                Dim sqlQuerry As String = "Select id From wpf_Listenansicht Where Bereich = 'Personalauswahl' AND Subbereich = 'SearchInTable' AND UserID = @userid AND [Key] = 'Search'"
                Dim id As Integer? = m_ds.GetValue(sqlQuerry, m_ds.GetNewParameter("userid", userid))

                Dim upMan = New InsertUpateManager(m_ds, "WPF_Listenansicht")
                upMan.AddDataParameter("Bereich", "Personalauswahl")
                upMan.AddDataParameter("Subbereich", "SearchInTable")
                upMan.AddDataParameter("UserID", userid)
                upMan.AddDataParameter("Key", "Search")
                upMan.AddDataParameter("Spaltenname", "")
                ' LoadLastSelectedSearch writes this text back through the same property.
                upMan.AddDataParameter("Value", DataGridFilterBox1.SetFiltertext)

                If id Is Nothing Then
                    upMan.PerformInsert()
                Else
                    upMan.AddWhereParameter("id", id)
                    upMan.PerformUpdate()
                End If


            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores an empty search text and empties the filter box afterwards.
    ''' </summary>
    Private Sub RemoveSearch()
        Try
            If cmbPerstype.SelectedValue IsNot Nothing Then

                Dim userid As Integer = SecurityProvider.CurrentUser.ID
                Dim sqlQuerry As String = "Select id From wpf_Listenansicht Where Bereich = 'Personalauswahl' AND Subbereich = 'SearchInTable' AND UserID = @userid AND [Key] = 'Search'"
                Dim id As Integer? = m_ds.GetValue(sqlQuerry, m_ds.GetNewParameter("userid", userid))

                Dim upMan = New InsertUpateManager(m_ds, "WPF_Listenansicht")
                upMan.AddDataParameter("Bereich", "Personalauswahl")
                upMan.AddDataParameter("Subbereich", "SearchInTable")
                upMan.AddDataParameter("UserID", userid)
                upMan.AddDataParameter("Key", "Search")
                upMan.AddDataParameter("Spaltenname", "")
                upMan.AddDataParameter("Value", "")

                If id Is Nothing Then
                    upMan.PerformInsert()
                Else
                    upMan.AddWhereParameter("id", id)
                    upMan.PerformUpdate()
                End If

            End If
            DataGridFilterBox1.SetFiltertext = ""
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the selected department text, the "Bitte wählen..." placeholder included.
    ''' </summary>
    Private Sub SaveAbteilung()
        Try
            If cmbPerstype.SelectedValue IsNot Nothing Then

                Dim userid As Integer = SecurityProvider.CurrentUser.ID
                Dim sqlQuerry As String = "Select id From wpf_Listenansicht Where Bereich = 'Personalauswahl' AND Subbereich = 'Abteilung' AND UserID = @userid AND [Key] = 'Abteilung'"
                Dim id As Integer? = m_ds.GetValue(sqlQuerry, m_ds.GetNewParameter("userid", userid))

                Dim upMan = New InsertUpateManager(m_ds, "WPF_Listenansicht")
                upMan.AddDataParameter("Bereich", "Personalauswahl")
                upMan.AddDataParameter("Subbereich", "Abteilung")
                upMan.AddDataParameter("UserID", userid)
                upMan.AddDataParameter("Key", "Abteilung")
                upMan.AddDataParameter("Spaltenname", "")
                upMan.AddDataParameter("Value", cmbAbteilung.SelectedValue)

                If id Is Nothing Then
                    upMan.PerformInsert()
                Else
                    upMan.AddWhereParameter("id", id)
                    upMan.PerformUpdate()
                End If
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the stored department to the placeholder and selects it, which reloads the list
    ''' unfiltered by department.
    ''' </summary>
    Private Sub RemoveAbteilung()
        Try

            If cmbPerstype.SelectedValue IsNot Nothing Then

                Dim userid As Integer = SecurityProvider.CurrentUser.ID
                Dim sqlQuerry As String = "Select id From wpf_Listenansicht Where Bereich = 'Personalauswahl' AND Subbereich = 'Abteilung' AND UserID = @userid AND [Key] = 'Abteilung'"
                Dim id As Integer? = m_ds.GetValue(sqlQuerry, m_ds.GetNewParameter("userid", userid))

                Dim upMan = New InsertUpateManager(m_ds, "WPF_Listenansicht")
                upMan.AddDataParameter("Bereich", "Personalauswahl")
                upMan.AddDataParameter("Subbereich", "Abteilung")
                upMan.AddDataParameter("UserID", userid)
                upMan.AddDataParameter("Key", "Abteilung")
                upMan.AddDataParameter("Spaltenname", "")
                upMan.AddDataParameter("Value", "Bitte wählen...")

                If id Is Nothing Then
                    upMan.PerformInsert()
                Else
                    upMan.AddWhereParameter("id", id)
                    upMan.PerformUpdate()
                End If
            End If
            cmbAbteilung.SelectedValue = "Bitte wählen..."
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the checkbox state, which LoadLastSelectedCheckedAlle reads back and treats any
    ''' non-zero value as checked.
    ''' </summary>
    Private Sub SavechkAlle()
        Try
            If cmbPerstype.SelectedValue IsNot Nothing Then

                Dim userid As Integer = SecurityProvider.CurrentUser.ID
                Dim sqlQuerry As String = "Select id From wpf_Listenansicht Where Bereich = 'Personalauswahl' AND Subbereich = 'ShowAllePersonen' AND UserID = @userid AND [Key] = 'ShowAlle'"
                Dim id As Integer? = m_ds.GetValue(sqlQuerry, m_ds.GetNewParameter("userid", userid))

                Dim upMan = New InsertUpateManager(m_ds, "WPF_Listenansicht")
                upMan.AddDataParameter("Bereich", "Personalauswahl")
                upMan.AddDataParameter("Subbereich", "ShowAllePersonen")
                upMan.AddDataParameter("UserID", userid)
                upMan.AddDataParameter("Key", "ShowAlle")
                upMan.AddDataParameter("Spaltenname", "")
                upMan.AddDataParameter("Value", chkShowAlle.Checked)

                If id Is Nothing Then
                    upMan.PerformInsert()
                Else
                    upMan.AddWhereParameter("id", id)
                    upMan.PerformUpdate()
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores "0" and unchecks the box, which hides the date columns and reloads the list.
    ''' </summary>
    Private Sub RemovechkAlle()
        Try
            If cmbPerstype.SelectedValue IsNot Nothing Then

                Dim userid As Integer = SecurityProvider.CurrentUser.ID
                Dim sqlQuerry As String = "Select id From wpf_Listenansicht Where Bereich = 'Personalauswahl' AND Subbereich = 'ShowAllePersonen' AND UserID = @userid AND [Key] = 'ShowAlle'"
                Dim id As Integer? = m_ds.GetValue(sqlQuerry, m_ds.GetNewParameter("userid", userid))

                Dim upMan = New InsertUpateManager(m_ds, "WPF_Listenansicht")
                upMan.AddDataParameter("Bereich", "Personalauswahl")
                upMan.AddDataParameter("Subbereich", "ShowAllePersonen")
                upMan.AddDataParameter("UserID", userid)
                upMan.AddDataParameter("Key", "ShowAlle")
                upMan.AddDataParameter("Spaltenname", "")
                upMan.AddDataParameter("Value", "0")

                If id Is Nothing Then
                    upMan.PerformInsert()
                Else
                    upMan.AddWhereParameter("id", id)
                    upMan.PerformUpdate()
                End If
            End If
            chkShowAlle.Checked = False
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes all five settings for the current user, each through its own look-up-then-upsert.
    ''' </summary>
    Private Sub btnSaveFilter_Click(sender As Object, e As EventArgs) Handles btnSaveFilter.Click
        SaveAuswahl()
        SaveFilter()
        SaveSearch()
        SaveAbteilung()
        SavechkAlle()
    End Sub

    ''' <summary>
    ''' Each reset also changes its control, so the list can be reloaded several times through the
    ''' change handlers.
    ''' </summary>
    Private Sub btnRemoveFilter_Click(sender As Object, e As EventArgs) Handles btnRemoveFilter.Click
        RemoveFilter()
        RemoveAbteilung()
        RemoveAuswahl()
        RemoveSearch()
        RemovechkAlle()
    End Sub

    ''' <summary>
    ''' Rebuilds both results from the assigned rows in table order; rows with PNR 100 and ident
    ''' "Meier  " and PNR 200 and ident "Schulz" give PNRs "100;200;" and Names "Meier;Schulz;".
    ''' </summary>
    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        Try

            ' Cleared first so repeated saves never append to an earlier result; an empty assigned
            ' list gives two empty strings and still returns OK.
            PNRs = ""
            Names = ""
            Dim dt As DataTable = dgZugewiesene.DataSource
            For Each dr As DataRow In dt.Rows
                PNRs &= dr("pnr") & SepPNR
                Names &= dr("ident").ToString.TrimEnd(" "c) & SepPNR
            Next
            ' Setting DialogResult closes the modal dialog, and ShowSelector returns OK.
            DialogResult = DialogResult.OK

        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), " " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        ' Closing a modal form this way makes ShowDialog return Cancel, and PNRs and Names keep
        ' their earlier values.
        Me.Close()
    End Sub

#Region "Abteilung"

    ''' <summary>
    ''' Offers the distinct department values in a separate picker and selects the returned string
    ''' in the department combo, which reloads the list.
    ''' </summary>
    Private Sub cmdSearchAbteilung_Click(sender As Object, e As EventArgs) Handles cmdSearchAbteilung.Click
        Try

            Dim ds As New dtSpalten
            ds.AddNeueSpalte("colAbteilung", "Abteilung", "distinctwert", 250, DataGridViewAutoSizeColumnMode.Fill)

            Dim dr As DataTable = FMCommon.GetDistinctWerteAusEinerSpalte(m_ds, "dstnrzk", TableNamePers, "")
            Dim frm As New FAuswahl(m_ds, "Auswahl Abteilung", My.Resources.Icon_RKV_View_V_32x, "Abteilungsauswahl", dr, ds, "distinctwert")
            frm.Width = 600
            frm.StartPosition = FormStartPosition.CenterParent
            Call frm.ShowDialog()

            cmbAbteilung.SelectedValue = frm.AuswahlString

        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler bei der Auswahl " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "Drag'n'Drop"

    Private MouseDownPos As Point

    ''' <summary>
    ''' Handles three cases: a double click assigns the selected rows directly, a single click on
    ''' the add column is left to CellClick, and any other click on a cell starts a drag of the
    ''' selected rows.
    ''' </summary>
    Private Sub dgAllePersonen_MouseDown(sender As Object, e As MouseEventArgs) Handles dgAllePersonen.MouseDown
        Try

            Dim HitpointDG As DataGridView.HitTestInfo = dgAllePersonen.HitTest(e.X, e.Y)
            ' Clicks on headers or empty grid space are ignored.
            If HitpointDG.RowIndex < 0 OrElse HitpointDG.ColumnIndex < 0 Then
                Return
            Else

                If dgAllePersonen.SelectedRows.Count > 0 Then

                    ' Any click count other than one, such as a double click, assigns straight
                    ' away without dragging.
                    If e.Clicks <> 1 Then
                        Call Zuweisen(dgAllePersonen.SelectedRows)
                    Else

                        If HitpointDG.ColumnIndex >= 0 AndAlso dgAllePersonen.Columns(HitpointDG.ColumnIndex).Name = "colAdd" Then
                            Exit Sub
                        Else

                            MouseDownPos = e.Location
                            ' If several rows are selected and the clicked row is one of them,
                            ' compared by pnr, the whole selection is dragged.
                            Dim doDrag As Boolean = False
                            'Wurden dennocjh Zeilen Markiert
                            If dgAllePersonen.SelectedRows.Count <> 1 Then
                                ' Reached only when the selected row count is not exactly one.
                                Dim selectedRow As DataGridViewRow = dgAllePersonen.Rows(HitpointDG.RowIndex)
                                For Each row As DataGridViewRow In dgAllePersonen.SelectedRows
                                    Dim pnrValue = row.DataBoundItem("pnr")
                                    If row.DataBoundItem("pnr") = selectedRow.DataBoundItem("pnr") Then
                                        doDrag = True
                                    End If
                                Next
                            End If

                            ' Otherwise the selection is reduced to the clicked row, so a drag
                            ' always carries the row under the mouse.
                            If doDrag = False Then
                                For Each row As DataGridViewRow In dgAllePersonen.SelectedRows
                                    row.Selected = False
                                Next
                                dgAllePersonen.Rows(HitpointDG.RowIndex).Selected = True
                                doDrag = True
                            End If
                            If Not e.Button = Windows.Forms.MouseButtons.None Then
                                ' The selected-row collection itself is the drag payload that
                                ' DataGridView1_DragDrop reads back by its type.
                                Call dgAllePersonen.DoDragDrop(dgAllePersonen.SelectedRows, DragDropEffects.All)
                            End If

                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler beim Mousedown " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts every drag over the assigned grid as a copy; the payload is taken apart only in the
    ''' DragDrop handler.
    ''' </summary>
    Private Sub DataGridView1_DragEnter(sender As Object, e As DragEventArgs) _
          Handles dgZugewiesene.DragEnter

        e.Effect = DragDropEffects.Copy
    End Sub

    Private Sub DataGridView1_DragDrop(sender As Object, e As DragEventArgs) _
            Handles dgZugewiesene.DragDrop
        Try
            '
            '  Auswertung der selektierten Zeilen
            '
            Dim srows As DataGridViewSelectedRowCollection = e.Data.GetData(GetType(DataGridViewSelectedRowCollection))

            Zuweisen(srows)
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler beim Drag & Drop " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Assigns the rows selected in the candidate grid and does nothing when none are selected.
    ''' </summary>
    Private Sub cmdZuweisen_Click(sender As Object, e As EventArgs) Handles cmdZuweisen.Click
        Try

            If dgAllePersonen.SelectedRows.Count = 0 Then
                Exit Sub
            End If
            Dim srows As DataGridViewSelectedRowCollection = dgAllePersonen.SelectedRows

            Zuweisen(srows)

        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler beim Zuweisen der Personen" & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every row selected in the assigned grid from its DataTable.
    ''' </summary>
    Private Sub cmdDelZuweisen_Click(sender As Object, e As EventArgs) Handles cmdDelZuweisen.Click
        Try

            Dim srows As DataGridViewSelectedRowCollection = dgZugewiesene.SelectedRows

            ZuweisungEntfernen(srows)

        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler beim Löschen der Zuweisung" & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' A click in the add column assigns all selected rows, not only the clicked one.
    ''' </summary>
    Private Sub dgAllePersonen_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgAllePersonen.CellClick
        Try

            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then
                Exit Sub
            Else

                If dgAllePersonen.Columns(e.ColumnIndex).Name = "colAdd" Then
                    Call Zuweisen(dgAllePersonen.SelectedRows)
                End If

            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler beim Hinzufügen der Zuweisung " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Despite its name this runs on CellClick; a click in the delete column removes the underlying
    ''' DataRow of that row and refreshes the counter.
    ''' </summary>
    Private Sub dgZugewiesene_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgZugewiesene.CellClick
        Try

            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then
                Exit Sub
            Else

                If dgZugewiesene.Columns(e.ColumnIndex).Name = "colDelete" Then

                    Dim row As DataGridViewRow = dgZugewiesene.Rows(e.RowIndex)
                    Dim dt As DataTable = dgZugewiesene.DataSource
                    Dim dr As DataRow = dt.NewRow
                    dr = DirectCast(row.DataBoundItem, DataRowView).Row

                    dt.Rows.Remove(dr)
                    dt.AcceptChanges()
                    dgZugewiesene.DataSource = dt
                    UpdateCounter()
                End If

            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler beim Entfernen der Zuweisung " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the PNRs already assigned and then picks a case: while room is left, the selection
    ''' is added only if all of it fits; once the limit is reached, a single-person selector offers
    ''' replacement; otherwise only a message is shown.
    ''' </summary>
    Private Sub Zuweisen(ByVal trow As DataGridViewSelectedRowCollection)
        Try
            Dim dt As DataTable = dgZugewiesene.DataSource
            Dim liste As New List(Of String)
            For Each row As DataRow In dt.Rows
                liste.Add(row("pnr"))
            Next
            Dim count As Integer = liste.Count
            If count < m_MaxNames Then
                ' With a maximum of 3 and 2 assigned, one selected row fits (3 is not over 3), but
                ' two selected rows give 4 and nothing is added.
                If count + trow.Count <= m_MaxNames Then
                    For Each item In trow
                        ' Duplicates are rejected row by row with a message, so a batch may be
                        ' added in part.
                        Call addRowToZuweisung(dt, item, liste)
                        UpdateCounter()
                    Next

                    ' AcceptChanges and reassigning the source refresh the assigned grid after the
                    ' batch.
                    dt.AcceptChanges()

                    dgZugewiesene.DataSource = dt
                Else
                    MsgBox("Es können nicht alle Selektierten Personen zugewiesen werden." & vbNewLine &
                       "Bitte wählen Sie weniger Personen aus und versuchen sie es erneut.", MsgBoxStyle.Information)
                End If
            Else
                ' With a maximum of 1, one person assigned and one selected, the user may replace
                ' the previous person.
                If m_MaxNames = 1 AndAlso trow.Count = 1 Then
                    For Each item In trow
                        If MsgBox("Hier kann nur eine Person zugewiesen sein. Soll die vorherige Person ersetzt werden?",
                                  MsgBoxStyle.YesNo, "Fehler bei der Zuweisung") = vbYes Then
                            If addRowToZuweisung(dt, item, liste) Then
                                ' ImportRow appended the new row at the end, so index 0 is still
                                ' the previous person; it is removed only when the import
                                ' succeeded.
                                dt.Rows.RemoveAt(0)
                            End If

                        End If
                    Next
                Else

                    MsgBox("Es ist die maximale Anzahl (" & m_MaxNames & ") erreicht." & vbNewLine &
                       "Keine Zuweisung mehr möglich.", MsgBoxStyle.Information)
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler beim Zuweisen " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the grid row's underlying DataRow into the assigned table with ImportRow unless its
    ''' pnr is already in the list, and returns whether a row was added.
    ''' </summary>
    Private Function addRowToZuweisung(ByVal dt As DataTable, ByVal item As Object, ByVal list As List(Of String)) As Boolean
        Dim dr As DataRow = dt.NewRow
        dr = DirectCast(item.DataBoundItem, DataRowView).Row
        If Not list.Contains(dr("pnr")) Then
            ' ImportRow adds a copy of the row, so the candidate grid keeps its row.
            dt.ImportRow(dr)
            Return True
        Else
            Dim msg As String = dr("ident") & " (PNR: " & dr("pnr") & ") ist bereits zugewiesen."
            MsgBox(msg, MsgBoxStyle.Information)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Removes the DataRow behind each selected grid row, then commits and refreshes the grid and
    ''' counter.
    ''' </summary>
    Private Sub ZuweisungEntfernen(ByVal trow As DataGridViewSelectedRowCollection)
        Try
            Dim dt As DataTable = dgZugewiesene.DataSource

            For Each item In trow
                Dim dr As DataRow = dt.NewRow
                dr = DirectCast(item.DataBoundItem, DataRowView).Row
                dt.Rows.Remove(dr)
            Next

            dt.AcceptChanges()
            dgZugewiesene.DataSource = dt
            UpdateCounter()
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler beim Entfernen der Zuweisung " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the dialog modally, owned by parent when one is given; OK comes only from
    ''' cmdSave_Click, after which PNRs and Names hold the selection.
    ''' </summary>
    Public Function ShowSelector(Optional parent As IWin32Window = Nothing) As DialogResult Implements Persons.IPersonSelector.ShowSelector
        Dim dr As DialogResult
        If parent Is Nothing Then
            dr = Me.ShowDialog()
        Else
            dr = Me.ShowDialog(parent)
        End If

        Return dr
    End Function

    ''' <summary>
    ''' Opens the dialog for adding an external person and reloads the candidate list only when it
    ''' returns OK, so the new person appears.
    ''' </summary>
    Private Sub cmdAddExternePerson_Click(sender As Object, e As EventArgs) Handles cmdAddExternePerson.Click
        Try
            Dim dlg As New FAddExternePerson(m_ds)
            dlg.StartPosition = FormStartPosition.CenterParent
            Dim result As DialogResult = dlg.ShowDialog()
            If result = Windows.Forms.DialogResult.OK Then
                LoadDaten()
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FPersauswahl), "Fehler beim Laden der Fenster " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only in the layout that shows the external number as the current PNR: where the external PNR
    ''' cell is blank and the PNR cell is not, the PNR is shown in its place, so ExtPNR empty and
    ''' pnr "4711" displays "4711"; only the display changes, not the data.
    ''' </summary>
    Private Sub dgAllePersonen_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles dgAllePersonen.CellFormatting
        If m_ShowExternPNRasCurrentPNR Then
            If e.ColumnIndex = dgAllePersonen.Columns("colExtPNR").Index AndAlso e.RowIndex >= 0 Then
                Dim cell = dgAllePersonen.Rows(e.RowIndex).Cells("colExtPNR")
                Dim cellPNR = dgAllePersonen.Rows(e.RowIndex).Cells("colPNR")
                If String.IsNullOrWhiteSpace(cell.Value?.ToString()) Then
                    If Not String.IsNullOrWhiteSpace(cellPNR.Value?.ToString()) Then
                        e.Value = cellPNR.Value
                        e.FormattingApplied = True
                    End If
                End If
            End If
        End If
    End Sub
End Class
