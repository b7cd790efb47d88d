' Implements a person-selection dialog that switches between a panel of internal persons, a panel
' of external persons, a panel for entering a new external person and a panel of person types.
' Both constructors store the selected PNRs, the name limit, the data source and the content,
' start-state and action modes, then call FillAllNames and InitializeControlState in that order;
' the Load handler then fills the combos and type lists. Navigation check boxes act as a group:
' exactly one stays checked, and m_EnableEvents suppresses their handlers while the code changes
' them itself. Table names are shared by all instances.
Imports TORTERIO.XMLStructure
Imports System.Data.Common
Imports TORTERIO.BLL.Persons

Namespace Forms

Partial Public Class FIPASelect
    Inherits System.Windows.Forms.Form
    Implements IPersonSelector

    Private m_MaxNames As Integer = 0
    Private m_EnableEvents As Boolean = True
    ''' <summary>
    ''' Shared fields, so assigning TableName or TypTableName changes the tables used by every
    ''' instance, not just this form.
    ''' </summary>
    Private Shared m_TableName As String = FPersauswahl.TableNamePers
    Private Shared m_TypTableName As String = FPersauswahl.TableNameTyp

    Public Sub New(ByVal PNRs As String, ByVal MaxNames As Integer, ByVal dataSource As TORTERIODataSource)
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem Aufruf InitializeComponent() hinzu.
        m_PNRs = PNRs
        m_dataSource = dataSource
        m_MaxNames = MaxNames
        ' This overload fixes the dialog to internal persons with plain selection and, unlike the
        ' other constructor, stores PNRs without appending a trailing ";".
        m_FormContent = FormContent.IPA
        m_FormInitialState = FormInitialState.IPA
        m_ExternalActions = ExternalActions.Select

        FillAllNames()

        InitializeControlState()
    End Sub

    Public Sub New(ByVal PNRs As String, ByVal MaxNames As Integer, ByVal datasource As TORTERIODataSource, ByVal FormContent As FormContent, ByVal InitialState As FormInitialState, ByVal ExternalActions As ExternalActions)
        InitializeComponent()
        ' Appends a trailing separator so that, for example, "12;34" is stored as "12;34;"; an
        ' empty string stays empty.
        If PNRs <> String.Empty AndAlso Not PNRs.EndsWith(";") Then PNRs &= ";"
        m_PNRs = PNRs
        m_dataSource = datasource
        m_MaxNames = MaxNames
        m_FormContent = FormContent
        m_FormInitialState = InitialState
        m_ExternalActions = ExternalActions

        FillAllNames()

        InitializeControlState()
    End Sub

    Private m_ExternalAddCombosFilled As Boolean = False

    Private Sub FIPASelect_Load(sender As Object, e As EventArgs) Handles Me.Load
        FillExtAbtCombo()
        FillIPAAbtCombo()

        LoadStrukturTypen()
        FillExtTypeList()
        FillExtPersTypeCombo()

    End Sub

    Private Sub InitializeControlState()
        Me.SuspendLayout()
        ' Events stay off while the start state is applied, so the Checked assignments in
        ' SetFormInitialState do not reach NavCheckChanged.
        m_EnableEvents = False

        tabMain.Visible = False
        SetFormContentState()
        SetFormInitialState()

        '  Steuerelemente initialisieren
        cmdNewExtPers.Enabled = (m_ExternalActions = ExternalActions.SelectAdd) Or (m_ExternalActions = ExternalActions.SelectAddRemove)
        cmdDeleteExt.Enabled = (m_ExternalActions = ExternalActions.SelectAddRemove)
        cmdEditExt.Enabled = (m_ExternalActions = ExternalActions.SelectAddRemove)
        chkPersTypen.Enabled = (m_ExternalActions = ExternalActions.SelectAddRemove)

        m_EnableEvents = True
        Me.ResumeLayout()
    End Sub

    Private Sub SetFormContentState()
        Select Case m_FormContent
            Case FormContent.IPA
                chkExtPers.Enabled = False
                chkIPA.Enabled = True
                ' Internal-only content forces the start state to the internal panel, whatever was
                ' requested.
                m_FormInitialState = FormInitialState.IPA
            Case FormContent.IPA_External
                chkExtPers.Enabled = True
                chkIPA.Enabled = True
            Case FormContent.External
                chkIPA.Enabled = True
                chkPersTypen.Enabled = True
                ' With external content, a requested internal start is redirected to the external
                ' list.
                If m_FormInitialState = FormInitialState.IPA Then m_FormInitialState = FormInitialState.External
        End Select

        chkPersTypen.Enabled = False
        ' FormContent is tested as a bit flag here: any value containing ExternalTypeAdd enables
        ' the type check box.
        If (m_FormContent And FormContent.ExternalTypeAdd) <> 0 Then chkPersTypen.Enabled = True
    End Sub

    Private Sub SetFormInitialState()
        Select Case m_FormInitialState
            Case FormInitialState.IPA
                ShowPanel(panIPA)
            Case FormInitialState.External
                ShowPanel(panExtPers)
            Case FormInitialState.ExternalAdd
                ' Calls the click handler directly with no sender or arguments, then sets the
                ' external check box by hand because events are disabled at this point.
                cmdNewExtPers_Click(Nothing, Nothing)
                chkExtPers.Checked = True
                chkIPA.Checked = False
        End Select
    End Sub

    Private Sub chkIPA_CheckedChanged(sender As Object, e As EventArgs) Handles chkIPA.CheckedChanged
        NavCheckChanged(chkIPA, panIPA)
    End Sub

    Private Sub chkExtPers_CheckedChanged(sender As Object, e As EventArgs) Handles chkExtPers.CheckedChanged
        NavCheckChanged(chkExtPers, panExtPers)
    End Sub
    Private Sub chkPersTypen_CheckedChanged(sender As Object, e As EventArgs) Handles chkPersTypen.CheckedChanged
        NavCheckChanged(chkPersTypen, panPTyp)
    End Sub

    Private Sub NavCheckChanged(sender As CheckBox, Panel2Show As Panel)
        ' The guard also stops recursion: SetCheckState below raises CheckedChanged on the other
        ' boxes, which would otherwise re-enter here.
        If m_EnableEvents Then
            m_EnableEvents = False

            If sender.Checked Then
                SetCheckState(False)
                sender.Checked = True
                ShowPanel(Panel2Show)
            Else
                ' Unchecking the active box is undone, so one navigation box always stays checked,
                ' as with radio buttons.
                sender.Checked = True
            End If

            m_EnableEvents = True
        End If
    End Sub

    Private Sub SetCheckState(State As Boolean)
        chkIPA.Checked = State
        chkExtPers.Checked = State
        chkPersTypen.Checked = State
    End Sub

    Private Sub ShowPanel(Panel2Show As Panel)
        panIPA.Visible = False
        panExtPers.Visible = False
        panNewExtPers.Visible = False
        panPTyp.Visible = False
        Try
            ' Each panel is moved into the right split area the first time it is shown; after that
            ' it is only made visible again.
            If Not splMain.Panel2.Controls.Contains(Panel2Show) Then splMain.Panel2.Controls.Add(Panel2Show)
            Panel2Show.Visible = True
            Panel2Show.Dock = DockStyle.Fill
        Catch ex As Exception

        End Try
    End Sub

#Region "Externe Personen"
    ' Blendet die Eingabefelder für einen neuen Mitarbeiter ein
    Private Sub ShowPanelNewExt()
        Try
            m_dataSource.OpenConnection()

            Dim cmd As DbCommand = m_dataSource.Connection.CreateCommand
            Dim NewPNR As String
            ' The new PNR is taken from the same command object that the insert below uses, inside
            ' one open connection.
            NewPNR = GetNextFreeExtPNR(cmd)
            ' Creates a placeholder row at once, so the number shown in txtPNREN already exists in
            ' the table before any details are entered.
            InsertIntoIPA(m_dataSource, cmd, NewPNR, "1", " ", " ", " ", " ", " ", " ", " ", " ", " ", "M", " ", " ", " ", " ", " ", " ", " ", " ", " ", " ", " ", " ", " ", " ", " ", 0, " ", " ", " ", " ", " ", " ", " ", " ", " ", " ", " ", " ", " ", " ", " ", " ", " ", " ", 20)

            m_dataSource.CloseConnection()

            FillExtPersTypeCombo()

            panIPA.Visible = False
            panExtPers.Visible = False
            panNewExtPers.Visible = False
            panPTyp.Visible = False

            If Not splMain.Panel2.Controls.Contains(panNewExtPers) Then splMain.Panel2.Controls.Add(panNewExtPers)

            panNewExtPers.Visible = True
            panNewExtPers.Dock = DockStyle.Fill
            txtPNREN.Text = NewPNR
            ' The "NEW" tag marks the entry panel as holding a freshly inserted record rather than
            ' an existing one being edited.
            txtPNREN.Tag = "NEW"
        Catch ex As Exception
            MsgBox("Fehler beim Anlegen eines externen Mitarbeiters!" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Fehler...")
        Finally
            ' Closes the connection again here, so it is also closed when the insert or the
            ' next-number lookup throws.
            If m_dataSource IsNot Nothing Then m_dataSource.CloseConnection()
        End Try
    End Sub

#End Region

#Region "Private Members"


#End Region

#Region "Properties"
    '-4- Public Properties --------------------------------------------------------------------------------
    Public Property PNRs() As String Implements TORTERIO.BLL.Persons.IPersonSelector.PNRs
        Get
            ' Adds the separator on read too, because the first constructor can store a value
            ' without it.
            If m_PNRs <> String.Empty AndAlso Not m_PNRs.EndsWith(";") Then Return m_PNRs & ";" Else Return m_PNRs
        End Get
        Set(value As String)
            m_PNRs = value
            ' Normalizes on write, so "7" becomes "7;" and consumers can split on ";" without
            ' special-casing the last entry.
            If m_PNRs <> String.Empty AndAlso Not m_PNRs.EndsWith(";") Then m_PNRs &= ";"
        End Set
    End Property

    Public Property Names() As String Implements TORTERIO.BLL.Persons.IPersonSelector.Names
        Get
            Return m_Names
        End Get
        Set(value As String)
            m_Names = value
        End Set
    End Property

    Public Property ShowVirtuellePersonen() As Boolean Implements TORTERIO.BLL.Persons.IPersonSelector.ShowVirtuellePersonen
        Get
            Return m_ShowVirtuellePersonen
        End Get
        Set(value As Boolean)
            m_ShowVirtuellePersonen = value
        End Set
    End Property

    Public Property DataSource() As TORTERIODataSource
        Get
            Return m_dataSource
        End Get
        Set(value As TORTERIODataSource)
            m_dataSource = value
        End Set
    End Property

    Public Shared Property TableName As String
        Get
            Return m_TableName
        End Get
        Set(value As String)
            m_TableName = value
        End Set
    End Property

    Public Shared Property TypTableName As String
        Get
            Return m_TypTableName
        End Get
        Set(value As String)
            m_TypTableName = value
        End Set
    End Property
#End Region

End Class

End Namespace
