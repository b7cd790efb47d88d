' Dialog that collects the metadata for one document: category, subcategory, names, file
' reference, dates, reminder mail recipients, a person, a company and two keyword lists. The
' caller reads the result back as a Document through the Document property. The constructors load
' categories and companies, and picking a category reloads the subcategory combo through
' FillWords. OK runs ValidateChildren with m_Validatin raised so that the Validating handlers
' check their fields. Assigning Document switches the dialog into edit mode, and the shared
' last-choice fields carry the category and subcategory over to the next instance. An optional AI
' analysis fills category, subcategory, description and keywords from the chosen file.
Option Explicit On
Imports TORTERIO.BLL.DRARALIO
Imports TORTERIO.XMLStructure
Imports System.Data.SqlClient
Imports System.IO
Imports TORTERIO

Namespace Documents
Public Class FDocAdd


    ''' <summary>
    ''' Source for every query in the dialog, so it must be set before FillCategories and LoadFirmen
    ''' run.
    ''' </summary>
    Private m_ds As TORTERIODataSource
    Private m_SecureUser As Secure.Interface.IUser
    ''' <summary>
    ''' Shared across all instances: OK stores the category chosen there and FillCategories
    ''' preselects it in the next dialog. Values of zero or less, including the initial -1, mean
    ''' nothing is preselected.
    ''' </summary>
    Private Shared m_LastCategory As Integer = -1
    ''' <summary>
    ''' Shared subcategory counterpart of m_LastCategory, written on OK and applied by FillWords
    ''' when it is greater than zero.
    ''' </summary>
    Private Shared m_LastWord As Integer = -1
    ''' <summary>
    ''' Raised only while OK_Button_Click runs ValidateChildren, so the combo and name/file checks
    ''' stay silent on ordinary focus changes.
    ''' </summary>
    Private m_Validatin As Boolean = False
    ''' <summary>
    ''' Set by the Document setter; while true, Textboxes_Validating skips the file and name checks.
    ''' </summary>
    Private m_IsEditMode As Boolean = False
    ''' <summary>
    ''' Id and key are carried from the Document setter into the getter; they stay -1 and empty for
    ''' a new document.
    ''' </summary>
    Private m_DocId As Integer = -1
    Private m_DocKey As String = ""
    ''' <summary>
    ''' Semicolon list of allowed category IDs such as "3;7;". It is left Nothing by the first
    ''' constructor, and VB string comparison treats Nothing like an empty string, so the default
    ''' filter applies.
    ''' </summary>
    Private m_FilterCategories As String
    ''' <summary>
    ''' List of "CategoryID,WID;" pairs that FillWords keeps, for example "5,12;5,14;".
    ''' </summary>
    Private m_FilterWords As String
    Private m_DokLaufzeit As Dokumentenlaufzeit
    ''' <summary>
    ''' Handed to the existing-document dialog opened from lnklblAddExsistingDoc.
    ''' </summary>
    Private m_ListOfDoks As List(Of Integer)
    Private m_rkvid As String = ""

    ''' <summary>
    ''' Die von Benutzer Angaben zusammen mit den Files
    ''' </summary>
    Public Property Document() As Document
        Get
            ' Builds a new Document from the current control state on every access, so repeated
            ' reads cost repeated work and never share an instance.
            Dim _
                doc As Document =
                        New Document With _
                            {.Id = m_DocId, _
                             .Key = m_DocKey, _
                             .Category = CInt(cmbKategories.SelectedValue), _
                             .Word = CInt(cmbWords.SelectedValue), _
                             .Name = txtBezeichnung.Text, _
                             .Aktenzeichnung = txtAZ.Text, _
                             .Bezeichnung = txtName.Text, _
                             .Kurzinfo = txtTooltip.Text}
            ' A picker always holds some date, so the paired text box decides presence: an empty
            ' text box leaves the date unset and the picker value is ignored.
            If txtDatVertrag.Text <> String.Empty Then
                doc.DatumVertrag = New Date?(datVertrag.Value)
            End If
            If txtDatBeginn.Text <> String.Empty Then
                doc.DatumBegin = New Date?(datBeginn.Value)
            End If
            If txtDatEnde.Text <> String.Empty Then
                doc.DatumEnde = New Date?(datEnde.Value)
            End If
            If txtDatErinnerung.Text <> String.Empty Then
                doc.DatumErinnerung = New Date?(datErinnerung.Value)
            End If
            If txtLZVon.Text <> String.Empty Then
                doc.LaufzeitVon = New Date?(datLZVon.Value)
            End If
            If txtLZBis.Text <> String.Empty Then
                doc.LaufzeitBis = New Date?(datLZBis.Value)
            End If
            doc.EMail1 = txtMail1.Text()
            doc.EMail2 = txtMail2.Text()
            doc.EMail3 = txtMail3.Text()
            ' The Tag holds the raw person number set by the selector or the setter, while the
            ' Text only shows its resolved identifier.
            doc.Person1 = CStr(txtPerson1.Tag)
            doc.Firma = CInt(cmbFirma.SelectedValue)
            doc.Schlagwoerter = txtSchlagwoerter.Text
            doc.Schlagwoerter2 = txtSchlagwoerter2.Text
            ' The full path lives in the Tag. The Text carries only the name without extension, so
            ' the path must come from the Tag.
            doc.SourceFile = CStr(txtFile.Tag)
            Return doc
        End Get
        Set(ByVal value As Document)
            ' Properties setzen
            lblCaption.Text = "Dokument bearbeiten"
            ' Selecting the category raises SelectedValueChanged, which fills the subcategory
            ' combo, so the word can be selected right after.
            cmbKategories.SelectedValue = value.Category
            cmbWords.SelectedValue = value.Word
            Application.DoEvents()
            ' In edit mode the category is locked; only the subcategory can still change.
            cmbKategories.Enabled = False

            ' Shows the stored file name with extension, and the Tag is not set here. The getter's
            ' SourceFile therefore comes from whatever the Tag already holds.
            txtFile.Text = Path.GetFileName(value.DestFile)
            txtName.Text = value.Bezeichnung
            txtAZ.Text = value.Aktenzeichnung
            txtBezeichnung.Text = value.Name
            txtTooltip.Text = value.Kurzinfo

            ' Pickers are updated only for dates that exist. Each change reaches the paired text
            ' box through Dates_ValueChanged, which is what lets the getter return the date again.
            If value.DatumVertrag.HasValue Then datVertrag.Value = value.DatumVertrag.Value
            If value.DatumBegin.HasValue Then datBeginn.Value = value.DatumBegin.Value
            If value.DatumEnde.HasValue Then datEnde.Value = value.DatumEnde.Value
            If value.DatumErinnerung.HasValue Then datErinnerung.Value = value.DatumErinnerung.Value
            If value.LaufzeitVon.HasValue Then datLZVon.Value = value.LaufzeitVon.Value
            If value.LaufzeitBis.HasValue Then datLZBis.Value = value.LaufzeitBis.Value


            txtMail1.Text = value.EMail1
            txtMail2.Text = value.EMail2
            txtMail3.Text = value.EMail3
            txtPerson1.Tag = value.Person1
            ' The Text shows the identifier looked up for the stored person number, and the Tag
            ' keeps the number itself for the getter.
            txtPerson1.Text = FMCommon.GetIdentFromPNR(m_ds, value.Person1)
            cmbFirma.SelectedValue = value.Firma
            txtSchlagwoerter.Text = value.Schlagwoerter
            txtSchlagwoerter2.Text = value.Schlagwoerter2

            ' The source cannot be replaced while editing, whether from a file or from the camera.
            cmdFileBrowse.Enabled = False
            cmdCam.Enabled = False

            ' These three fields are set last; from here on the dialog validates as an edit and
            ' the getter returns the original Id and Key.
            m_IsEditMode = True
            m_DocId = value.Id
            m_DocKey = value.Key
        End Set
    End Property

    ''' <summary>
    ''' CInt turns a missing selection (Nothing) into 0. OK stores this value in m_LastCategory.
    ''' </summary>
    Public Property SelectedCategory() As Integer
        Get
            Return CInt(Me.cmbKategories.SelectedValue)
        End Get
        Set(ByVal value As Integer)
            cmbKategories.SelectedValue = value
        End Set
    End Property

    Public Property SelectedWord() As Integer
        Get
            Return CInt(Me.cmbWords.SelectedValue)
        End Get
        Set(ByVal value As Integer)
            cmbWords.SelectedValue = value
        End Set
    End Property

    ''' <summary>
    ''' The setter keeps the full path in the Tag, which the validation and the Document getter use.
    ''' The getter returns only the displayed name, so for a path ending in "b.pdf" it yields "b".
    ''' </summary>
    Public Property DocumentFileName() As String
        Get
            Return Me.txtFile.Text
        End Get
        Set(ByVal value As String)
            txtFile.Tag = value
            txtFile.Text = System.IO.Path.GetFileNameWithoutExtension(value)
        End Set
    End Property

    ''' <summary>
    ''' Maps to txtBezeichnung, which the Document getter writes to Document.Name. DocumentName
    ''' below maps to txtName, which becomes Document.Bezeichnung.
    ''' </summary>
    Public Property DocumentDescription As String
        Get
            Return txtBezeichnung.Text
        End Get
        Set(ByVal value As String)
            txtBezeichnung.Text = value
        End Set
    End Property

    Public Property DocumentName As String
        Get
            Return txtName.Text
        End Get
        Set(ByVal value As String)
            txtName.Text = value
        End Set
    End Property

    Public Property ZusaetzlicheDokumente As List(Of Integer)
        Get
            Return m_ListOfDoks
        End Get
        Set(ByVal value As List(Of Integer))
            m_ListOfDoks = value
        End Set
    End Property

    ''' <summary>
    ''' Used when adding without filters: the link to existing documents stays visible and the
    ''' default category filter applies. Pre-filling txtMail1 raises txtMail1_TextChanged, which
    ''' enables the reminder date.
    ''' </summary>
    Public Sub New(ByVal ds As TORTERIODataSource, ByVal securityUser As Secure.Interface.IUser, Optional RKV_ID As String = "")
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        m_ds = ds
        m_SecureUser = securityUser
        m_rkvid = RKV_ID
        ' Add any initialization after the InitializeComponent() call.
        If Not m_SecureUser Is Nothing Then txtMail1.Text = If(m_SecureUser.EMail, "")
        ' Both loaders read m_ds, so they must run after it is assigned above.
        FillCategories()
        LoadFirmen()
    End Sub

    ''' <summary>
    ''' Filtered variant that hides the link to existing documents. The filters must be stored
    ''' before FillCategories runs, because it reads m_FilterCategories at once, and FillWords later
    ''' reads m_FilterWords.
    ''' </summary>
    Public Sub New(ByVal ds As TORTERIODataSource, ByVal securityUser As Secure.Interface.IUser,
                   ByVal filterCategories As String, ByVal filterWords As String, Optional RKV_ID As String = "")
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        lnklblAddExsistingDoc.Visible = False

        m_FilterCategories = filterCategories
        m_FilterWords = filterWords
        m_ds = ds
        m_SecureUser = securityUser
        m_rkvid = RKV_ID
        ' Add any initialization after the InitializeComponent() call.
        If Not m_SecureUser Is Nothing Then txtMail1.Text = If(m_SecureUser.EMail, "")
        FillCategories()
        LoadFirmen()
    End Sub

    Private Sub FDocAdd_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The AI button appears only when a language model is configured and the current security
        ' provider allows document AI. CType throws if the provider is not a SecurityProviderBase.
        _cmdAIAnalyze.Visible = _
            LLMExtensions.IsLLLMConfigured(m_ds) AndAlso
            LLMExtensions.IsDokumentAIAllowed(
               CType(PlugInLib.PlugInManager.Instance.SecurityProvider, Secure.Interface.SecurityProviderBase))
    End Sub

    ''' <summary>
    ''' Loads every category, trims it with a filter and binds it to the combo. Exceptions are
    ''' swallowed, which leaves the combo as it was.
    ''' </summary>
    Private Sub FillCategories()
        Try
            Dim dt As DataTable = m_ds.RunQuery("SELECT * FROM T_DOC_CAT ORDER BY CATEGORY ")
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                If m_FilterCategories <> String.Empty Then
                    ' Once AcceptChanges has run, every row is Unchanged, so Delete only marks
                    ' rows inside the For Each. The collection is not altered during enumeration,
                    ' and the AcceptChanges after the loop removes the marked rows.
                    dt.AcceptChanges()
                    ' "3;7;" becomes {"3","7"}. Array Contains compares whole strings, so a row
                    ' with ID 37 is deleted.
                    Dim ListOfCatIDs As String() = m_FilterCategories.TrimEnd(";"c).Split(";"c)

                    For Each row As DataRow In dt.Rows
                        If Not ListOfCatIDs.Contains(CStr(row("CATEGORYID"))) Then row.Delete()
                    Next
                    dt.AcceptChanges()
                Else
                    'ACHTUNG HEIZUNG
                    For Each ro As DataRow In dt.Rows
                        ' Without an explicit filter, only IDs below 100 plus ID 1370 remain; a
                        ' row with 150 is deleted, one with 42 is kept.
                        If ro("CATEGORYID") >= 100 AndAlso ro("CATEGORYID") <> 1370 Then ro.Delete()
                    Next
                    dt.AcceptChanges()

                End If
                ' DisplayMember and ValueMember are set before DataSource, so SelectedValue is the
                ' integer ID as soon as binding happens.
                cmbKategories.DisplayMember = "CATEGORY"
                cmbKategories.ValueMember = "CATEGORYID"
                cmbKategories.DataSource = dt
                If m_LastCategory > 0 Then cmbKategories.SelectedValue = m_LastCategory
            Else
                ' If the query yields no rows, the combo stays empty and disabled, and the
                ' category check on OK then fails.
                cmbKategories.Enabled = False
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Loads the subcategories of one category, optionally narrows them with m_FilterWords, and
    ''' binds them to cmbWords. Errors are swallowed.
    ''' </summary>
    Private Sub FillWords(ByVal CatId As Integer)
        Try
            Dim dt As DataTable = _
                m_ds.RunQuery("SELECT * FROM T_DOC_WORDTOCAT WHERE CategoryID=" & CStr(CatId) & " ORDER BY WORD")
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then

                If m_FilterWords <> String.Empty Then
                    dt.AcceptChanges()

                    For Each row As DataRow In dt.Rows
                        ' The key is built per row as "category,wid;". With a filter of
                        ' "5,12;5,14;", a row with category 5 and WID 14 produces "5,14;", which
                        ' is found, so the row stays.
                        If Not m_FilterWords.Contains(CStr(row("CATEGORYID") & "," & row("WID") & ";")) Then row.Delete()
                    Next
                    dt.AcceptChanges()
                End If

                cmbWords.DisplayMember = "Word"
                cmbWords.ValueMember = "WID"
                cmbWords.DataSource = dt
                cmbWords.Enabled = True
                ' Restores the subcategory from the last OK. If that ID is not in the list, the
                ' selection does not move to it.
                If m_LastWord > 0 Then cmbWords.SelectedValue = m_LastWord
            Else
                ' A category without subcategories leaves cmbWords empty and disabled, so
                ' validation on OK fails until another category is chosen.
                cmbWords.DataSource = Nothing
                cmbWords.Enabled = False
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub cmbKategories_SelectedValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbKategories.SelectedValueChanged
        ' Only a real integer ID triggers the reload; any other value, such as Nothing, clears and
        ' disables the subcategories.
        If TypeOf cmbKategories.SelectedValue Is Integer Then
            FillWords(CInt(cmbKategories.SelectedValue))
        Else
            cmbWords.DataSource = Nothing
            cmbWords.Enabled = False
        End If
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        m_Validatin = True
        ' ValidateChildren raises Validating on every child, and the flag lets those handlers
        ' report errors.
        If ValidateChildren() Then
            ' The choice is remembered only on success, for the next dialog instance.
            m_LastCategory = SelectedCategory
            m_LastWord = SelectedWord
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            MsgBox("Ein oder mehrere Eingaben wurden leider nicht korrekt ausgefüllt. Bitte vervollständigen Sie diese Eingaben!", MsgBoxStyle.Exclamation, "")
        End If
        ' Reset on both paths so that later focus changes no longer validate.
        m_Validatin = False
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Every combo, including cmbFirma, runs the same check. Only the first failing combo gets an
    ''' error icon, and the company itself is never checked.
    ''' </summary>
    Private Sub Combos_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles cmbKategories.Validating, cmbWords.Validating, cmbFirma.Validating
        If m_Validatin Then
            If Not TypeOf (cmbKategories.SelectedValue) Is Integer Then
                SetError(cmbKategories, "Bitte wählen Sie eine Kategorie aus.")
                e.Cancel = True
            ElseIf Not TypeOf (cmbWords.SelectedValue) Is Integer Then
                SetError(cmbWords, "Bitte wählen Sie eine Unterkategorie aus.")
                e.Cancel = True
            Else
                SetError(cmbKategories, String.Empty)
                SetError(cmbWords, String.Empty)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only new documents are checked: txtFile passes when the path in its Tag exists on disk, and
    ''' txtName must not be empty.
    ''' </summary>
    Private Sub Textboxes_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtName.Validating, txtFile.Validating
        If m_Validatin Then
            Dim txt As TextBox = DirectCast(sender, TextBox)
            If Not m_IsEditMode Then
                If txt.Equals(txtFile) Then
                    ' File überprüfen
                    If System.IO.File.Exists(CStr(txtFile.Tag)) Then
                        SetError(txtFile, String.Empty)
                    Else
                        SetError(txtFile, "Datei konnte nicht gefunden oder gelesen werden!")
                        e.Cancel = True
                    End If
                Else
                    'andere TextBoxen überprüfen
                    If txt.Text = String.Empty Then
                        SetError(txt, "Bitte ausfüllen.")
                        e.Cancel = True
                    Else
                        SetError(txt, String.Empty)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other handlers, this one does not depend on m_Validatin, so it also blocks
    ''' leaving the field. An empty field is accepted, and txtMail1 is not checked here.
    ''' </summary>
    Private Sub MailValidating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtMail2.Validating, txtMail3.Validating
        Try
            Dim txt As TextBox = DirectCast(sender, TextBox)
            If txt.Text = String.Empty Then
                SetError(txt, String.Empty)
            Else
                If Not txt.Text Like "?*@?*.?*" Then
                    SetError(txt, "Diese E-Mail Adresse ist nicht gültig!")
                    e.Cancel = True
                Else
                    SetError(txt, String.Empty)
                End If
            End If
        Catch ex As Exception
            ' Any error while checking keeps the focus in the field.
            e.Cancel = True
        End Try
    End Sub

    ''' <summary>
    ''' Shared by all checks: an empty message removes the icon, and every icon is placed to the
    ''' left of its control.
    ''' </summary>
    Private Sub SetError(ByVal ctrl As Control, ByVal Err As String)
        errProv.SetError(ctrl, Err)
        errProv.SetIconPadding(ctrl, 3)
        errProv.SetIconAlignment(ctrl, ErrorIconAlignment.MiddleLeft)
    End Sub

    Private Sub Dates_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles datVertrag.ValueChanged, datBeginn.ValueChanged, datEnde.ValueChanged, datErinnerung.ValueChanged, datLZVon.ValueChanged, datLZBis.ValueChanged
        Dim ctrl As Control = Nothing
        ' The sender's name decides which text box mirrors the picker; a sender that is not listed
        ' changes nothing.
        Select Case DirectCast(sender, Control).Name
            Case datVertrag.Name
                ctrl = txtDatVertrag
            Case datBeginn.Name
                ctrl = txtDatBeginn
            Case datEnde.Name
                ctrl = txtDatEnde
            Case datErinnerung.Name
                ctrl = txtDatErinnerung
            Case datLZVon.Name
                ctrl = txtLZVon
            Case datLZBis.Name
                ctrl = txtLZBis
        End Select
        If Not ctrl Is Nothing Then
            ' Writes the day, month and four-digit year with leading zeros. A filled text box is
            ' what makes the Document getter take the date.
            ctrl.Text = DirectCast(sender, DateTimePicker).Value.ToString("dd.MM.yyyy")
        End If
    End Sub

    Private Sub txtDatVertrag_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtLZBis.KeyDown, txtLZVon.KeyDown, txtDatVertrag.KeyDown, txtDatBeginn.KeyDown, txtDatEnde.KeyDown, txtDatErinnerung.KeyDown
        ' Delete or Backspace empties the whole date text box, which the getter reads as "no date"
        ' even though the picker keeps its value.
        If e.KeyCode = Keys.Delete Or e.KeyCode = Keys.Back Then
            Dim ctrl As Control = Nothing
            Select Case DirectCast(sender, Control).Name
                Case txtDatVertrag.Name
                    ctrl = txtDatVertrag
                Case txtDatBeginn.Name
                    ctrl = txtDatBeginn
                Case txtDatEnde.Name
                    ctrl = txtDatEnde
                Case txtDatErinnerung.Name
                    ctrl = txtDatErinnerung
                Case txtLZBis.Name
                    ctrl = txtLZBis
                Case txtLZVon.Name
                    ctrl = txtLZVon
            End Select
            If Not ctrl Is Nothing Then ctrl.Text = ""
        End If
    End Sub

    Private Sub txtMail1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMail1.TextChanged
        ' A reminder date can be chosen only while the first mail address is filled in.
        datErinnerung.Enabled = Not txtMail1.Text = String.Empty
        ' A warning appears when the address is removed while a reminder date is still set.
        If Not txtDatErinnerung.Text = String.Empty AndAlso txtMail1.Text = String.Empty Then
            MsgBox("Achtung Erinnerung kann möglicherweise nicht erfolgen wenn keine E-Mail Adresse hinterlegt ist.", MsgBoxStyle.Exclamation, "Erinnerung...")
        End If
    End Sub

    Private Sub cmdFileBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFileBrowse.Click
        ' Single existing file of any type; DereferenceLinks is False, so a shortcut file is
        ' returned as itself.
        Dim FileOpen As New OpenFileDialog
        With FileOpen
            .Filter = "Alle Dateien (*.*)|*.*"
            .Multiselect = False
            .CheckFileExists = True
            .CheckPathExists = True
            .DereferenceLinks = False
            If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' The full path goes to the Tag for validation and SourceFile, and the text box
                ' shows only the name.
                txtFile.Tag = .FileName
                txtFile.Text = IO.Path.GetFileNameWithoutExtension(.FileName)
                ' setzen, da sonst validierung nicht durchläuft!
                txtName.Text = IO.Path.GetFileNameWithoutExtension(.FileName)
                txtBezeichnung.Text = IO.Path.GetFileNameWithoutExtension(.FileName)
            End If
        End With
    End Sub

    Private Sub txtDatBeginn_TextChanged(sender As Object, e As EventArgs) Handles txtDatBeginn.TextChanged

    End Sub

    Private Sub cmdCam_Click(sender As Object, e As EventArgs) Handles cmdCam.Click
        Try
            Dim Camera As New Multimedia.Camera.FCamera
            If Camera.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' The photo is saved as a JPEG in the temp folder under a name with a timestamp to
                ' the second, such as Foto_yyyyMMdd_HHmmss.jpg.
                Dim dtFilePath = System.IO.Path.Combine(Utilites.Info.TempFolder, "Foto_" & Now.ToString("yyyyMMdd_HHmmss") & ".jpg")
                Camera.Camera.Photo.Save(dtFilePath)
                ' From here on, the camera image is treated exactly like a browsed file.
                txtFile.Tag = dtFilePath
                txtFile.Text = IO.Path.GetFileNameWithoutExtension(dtFilePath)
                ' setzen, da sonst validierung nicht durchläuft!
                txtName.Text = IO.Path.GetFileNameWithoutExtension(dtFilePath)
                txtBezeichnung.Text = IO.Path.GetFileNameWithoutExtension(dtFilePath)
            End If
        Catch ex As Exception
            MessageBox.Show("Es ist ein Fehler aufgetreten: " & ex.Message, "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub LoadFirmen()
        ' Only companies the current user is entitled to are offered. There is no Try here, so a
        ' failure reaches the constructor.
        Dim dt As DataTable = FMFirmen.GetAlleFirmenWoUserBerechtigt(m_ds, False, PlugInLib.PlugInManager.Instance.SecurityProvider)

        ' Adds a "Keine Auswahl" row so that no company can be chosen.
        FMCommon.InsertLeerzeileToDatatable(dt, "FirmenID", "Firma", "Keine Auswahl")

        cmbFirma.DisplayMember = "Firma"
        cmbFirma.ValueMember = "FirmenID"
        cmbFirma.DataSource = dt
    End Sub

    Private Sub cmdFirma_Click(sender As Object, e As EventArgs) Handles cmdFirma.Click
        Dim Form As New FDocFirmenAuswahl(m_ds)
        Form.StartPosition = FormStartPosition.CenterParent
        Form.ShowDialog()
        ' The selection changes only when the picker returns an ID above -1.
        If Form.pFirmenID > -1 Then cmbFirma.SelectedValue = Form.pFirmenID
    End Sub

    Private Sub cmdSchlagwoerter_Click(sender As Object, e As EventArgs) Handles cmdSchlagwoerter.Click
        ' Document is rebuilt to pass the current name and file reference to the keyword editor,
        ' along with the current keywords.
        Dim doc As Document = Me.Document
        Dim Form As New BLL.Documents.FDocAddSchlagwort(m_ds, doc.Name, doc.Aktenzeichnung, enumSchlagwort.Schlagwort, txtSchlagwoerter.Text)

        Form.StartPosition = FormStartPosition.CenterParent
        Form.ShowDialog()
        ' The text box takes whatever Schlagwort the dialog holds after it closes, whichever
        ' button closed it.
        txtSchlagwoerter.Text = Form.Schlagwort
    End Sub

    Private Sub cmdSchlagwoerter2_Click(sender As Object, e As EventArgs) Handles cmdSchlagwoerter2.Click
        Dim doc As Document = Me.Document
        ' Same flow as cmdSchlagwoerter_Click, but for the second keyword list.
        Dim Form As New BLL.Documents.FDocAddSchlagwort(m_ds, doc.Name, doc.Aktenzeichnung, enumSchlagwort.Schlagwort2, txtSchlagwoerter2.Text)

        Form.StartPosition = FormStartPosition.CenterParent
        Form.ShowDialog()
        txtSchlagwoerter2.Text = Form.Schlagwort
    End Sub

    Private Sub lnklblAddExsistingDoc_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnklblAddExsistingDoc.LinkClicked
        Try
            ' Each use of Document builds a new instance from the controls. The getter does not
            ' assign DokLaufzeit, so that value is the Document default.
            Dim frm As New BLL.Documents.FDocAddExsisting(m_ds, Document.Category, Document.Word, m_rkvid, ZusaetzlicheDokumente, Document.DokLaufzeit)
            If (frm.ShowDialog() = DialogResult.OK) Then
                ' Setting DialogResult closes this modal dialog, and Abort tells the caller that
                ' an existing document was attached instead of a new one being added.
                DialogResult = Windows.Forms.DialogResult.Abort
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FDocAdd), "Fehler beim Hinzufügen " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    Private Sub cmdEmail1_Click(sender As Object, e As EventArgs) Handles cmdEmail1.Click
        Try
            ' Opens the person selector and turns the chosen person numbers into mail addresses
            ' for the first recipient field.
            Dim persSel = _
              New BLL.Persons.PersonSelector("", 10, m_ds, Persons.PersonSelector.FormContent.IPA_External, _
                                             Persons.PersonSelector.FormInitialState.IPA, _
                                             Persons.PersonSelector.ExternalActions.SelectAddRemove, Nothing)

            If persSel.ShowSelector(Nothing) = DialogResult.OK Then

                If Not persSel.PNRs = String.Empty Then
                    ' Quotes are doubled so the list stays one SQL string literal, for example
                    ' "a'b" becomes "a''b". ResolvePNRs returns a list separated by ";".
                    Dim strSql As String = "select dbo.ResolvePNRs('" & persSel.PNRs.Replace("'", "''") & "',';') as PNRs"
                    ' If no row comes back, reading the column throws and the error is reported in
                    ' the Catch block.
                    Dim PNRsRow As DataRow = m_ds.GetFirstRow(strSql)
                    Dim ListOfPNRs As String = CStr(PNRsRow.Item("pnrs"))
                    ' The text change raises txtMail1_TextChanged, which enables or disables the
                    ' reminder date.
                    txtMail1.Text = FMCommon.GetEmailFromPNR(m_ds, ListOfPNRs, False, "")
                Else
                    ' Choosing nobody clears the address.
                    txtMail1.Text = ""
                End If

            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FDocAdd), "Fehler beim Hinzufügen der Emailadresse(1) " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    Private Sub cmdEmail2_Click(sender As Object, e As EventArgs) Handles cmdEmail2.Click
        Try
            ' Same flow as cmdEmail1_Click, for the second address; this field is also checked by
            ' MailValidating when it loses focus.
            Dim persSel = _
              New BLL.Persons.PersonSelector("", 10, m_ds, Persons.PersonSelector.FormContent.IPA_External, _
                                             Persons.PersonSelector.FormInitialState.IPA, _
                                             Persons.PersonSelector.ExternalActions.SelectAddRemove, Nothing)

            If persSel.ShowSelector(Nothing) = DialogResult.OK Then
                If Not persSel.PNRs = String.Empty Then
                    Dim strSql As String = "select dbo.ResolvePNRs('" & persSel.PNRs.Replace("'", "''") & "',';') as PNRs"
                    Dim PNRsRow As DataRow = m_ds.GetFirstRow(strSql)
                    Dim ListOfPNRs As String = CStr(PNRsRow.Item("pnrs"))
                    txtMail2.Text = FMCommon.GetEmailFromPNR(m_ds, ListOfPNRs, False, "")
                Else
                    txtMail2.Text = ""
                End If

            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FDocAdd), "Fehler beim Hinzufügen der Emailadresse(2) " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    Private Sub cmdEmail3_Click(sender As Object, e As EventArgs) Handles cmdEmail3.Click
        Try
            ' Same flow as cmdEmail1_Click, for the third address.
            Dim persSel = _
              New BLL.Persons.PersonSelector("", 10, m_ds, Persons.PersonSelector.FormContent.IPA_External, _
                                             Persons.PersonSelector.FormInitialState.IPA, _
                                             Persons.PersonSelector.ExternalActions.SelectAddRemove, Nothing)

            If persSel.ShowSelector(Nothing) = DialogResult.OK Then
                If Not persSel.PNRs = String.Empty Then
                    Dim strSql As String = "select dbo.ResolvePNRs('" & persSel.PNRs.Replace("'", "''") & "',';') as PNRs"
                    Dim PNRsRow As DataRow = m_ds.GetFirstRow(strSql)
                    Dim ListOfPNRs As String = CStr(PNRsRow.Item("pnrs"))
                    txtMail3.Text = FMCommon.GetEmailFromPNR(m_ds, ListOfPNRs, False, "")
                Else
                    txtMail3.Text = ""
                End If

            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FDocAdd), "Fehler beim Hinzufügen der Emailadresse(3) " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    Private Sub cmdPerson1_Click(sender As Object, e As EventArgs) Handles cmdPerson1.Click
        Try
            ' Unlike the mail buttons, the person numbers are stored unresolved in the Tag, and
            ' only their identifier is shown.
            Dim persSel = _
              New BLL.Persons.PersonSelector("", 10, m_ds, Persons.PersonSelector.FormContent.IPA_External, _
                                             Persons.PersonSelector.FormInitialState.IPA, _
                                             Persons.PersonSelector.ExternalActions.SelectAddRemove, Nothing)

            If persSel.ShowSelector(Nothing) = DialogResult.OK Then
                If Not persSel.PNRs = String.Empty Then
                    txtPerson1.Text = FMCommon.GetIdentFromPNR(m_ds, persSel.PNRs)
                    txtPerson1.Tag = persSel.PNRs
                Else
                    ' Only the Text is cleared; the Tag is left as it was.
                    txtPerson1.Text = ""
                End If
            End If
        Catch ex As Exception
            LogHandler.ShowError(GetType(FDocAdd), "Fehler beim Hinzufügen der Emailadresse(3) " & vbNewLine & ex.Message, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Lets the caller pre-fill the first keyword list.
    ''' </summary>
    Sub SetSchlagwort(schlagwort As String)
        txtSchlagwoerter.Text = schlagwort
    End Sub

    Private Sub cmdAIAnalyze_Click(sender As Object, e As EventArgs) Handles cmdAIAnalyze.Click
        Try
            ' The full path of the chosen file or photo is kept in the Tag.
            Dim filePath = txtFile.Tag
            Dim securityProvider As Secure.Interface.ISecurityProvider = PlugInLib.PlugInManager.Instance.SecurityProvider
            If Not File.Exists(CType(filePath, String)) OrElse filePath Is Nothing Then

                LogHandler.ShowInfo(GetType(FDocAdd), "Bitte wählen Sie Datei aus.")
                Exit Sub
            End If

            ' A missing API key stops the analysis before any file content is processed.
            Dim apiKey = LLMExtensions.GetAPIKey(m_ds)
            If apiKey Is Nothing Then
                LogHandler.ShowWarn(GetType(FDocAdd), "Das KI-Assistenzsystem ist leider noch nicht konfiguriert.", Nothing)
                Exit Sub
            End If

            ' Both keyword definition tables feed the default prompt, and the category list is
            ' added under the "$DokumentKategorie$" placeholder.
            Dim dtSchlagwort = FMDocuments.GetAlleSchlagwortdefinitionen(m_ds, "Schlagwort")
            Dim dtSchlagwort2 = FMDocuments.GetAlleSchlagwortdefinitionen(m_ds, "Schlagwort2")

            Dim searchParams = LLMExtensions.GetDefaultDocumentAnalyzePrompt(m_ds, dtSchlagwort, dtSchlagwort2)
            searchParams.Add("$DokumentKategorie$", LLMExtensions.GetDocumentCategories(m_ds))

            ' A transient Document holding only the name, the bytes and the extension, built just
            ' for the analysis.
            Dim newDoc As New Document

            newDoc.Name = Path.GetFileName(filePath)
            newDoc.Data = File.ReadAllBytes(filePath)
            newDoc.Ext = Path.GetExtension(filePath)


            Dim llmdokumentTask As Task(Of String)
            ' Extensions are compared in lower case, so ".PDF" is handled like ".pdf"; any
            ' extension not listed ends the analysis with a message.
            Select Case Path.GetExtension(filePath).ToLower()
                Case ".pdf"
                    llmdokumentTask = Task.Run(Function() LLMExtensions.CategorizeDoc(m_ds, securityProvider, newDoc, LLMConnector.AIProcessingOption.ImageOnly, "05449EA7-A315-4901-ADE2-B7A9EF15DAAE", searchParams, False))
                Case ".png", ".jpeg", ".jpg", ".xml", ".docx", ".doc", ".pptx", ".ppt", ".xlsx", ".xls", ".txt"
                    llmdokumentTask = Task.Run(Function() LLMExtensions.CategorizeDoc(m_ds, securityProvider, newDoc, LLMConnector.AIProcessingOption.ImageOnly, "05449EA7-A315-4901-ADE2-B7A9EF15DAAE", searchParams, False))
                Case Else
                    LogHandler.ShowInfo(GetType(FDocAdd), "Dieser Dateityp wird leider nicht unterstützt.")
                    Exit Sub

            End Select

            ' The UI thread blocks for up to 180000 ms, or three minutes; after that the analysis
            ' counts as failed while the task may keep running.
            If Not llmdokumentTask.Wait(180000) Then
                LogHandler.ShowError(GetType(FDocAdd), "Die Analyze ist leider fehlgeschlagen.", Nothing)
                Exit Sub
            End If

            Dim reply = llmdokumentTask.Result
            reply.Trim("["c)

            ' A reply that contains the quoted key "error" is shown to the user in full.
            If reply.Contains("""error""") Then
                LogHandler.ShowError(GetType(FDocAdd), "Die Analyze ist leider fehlgeschlagen" + vbCrLf + reply, Nothing)

                Exit Sub
            End If

            ' ClearOutput returns a pair: the cleaned output and a flag saying whether it is
            ' usable.
            Dim outputValidity = LLMConnector.GeneralUtils.ClearOutput(reply)
            If outputValidity.Item2 = False Then

                LogHandler.ShowError(GetType(FDocAdd), "Die Analyze ist leider fehlgeschlagen.", Nothing)
                Exit Sub
            End If
            Dim output = outputValidity.Item1
            If String.IsNullOrWhiteSpace(output.ToString()) Then

                LogHandler.ShowError(GetType(FDocAdd), "Die Analyze ist leider fehlgeschlagen.", Nothing)
                Exit Sub
            End If
            Dim items = LLMConnector.GeneralUtils.ProcessPromptOutput(output)

            ' kategorieid holds "category;subcategory", so "12;34" selects category "12" and then
            ' subcategory "34".
            Dim kategorieId = output(0)("kategorieid").ToString().Split(";"c)(0)


            cmbKategories.SelectedValue = kategorieId
            ' The subcategories are loaded explicitly for the new category before the subcategory
            ' value is set.
            FillWords(kategorieId)
            cmbWords.SelectedValue = output(0)("kategorieid").ToString().Split(";"c)(1)

            ' The processed output supplies the description and both keyword lists in this order.
            txtBezeichnung.Text = items.Item1
            txtSchlagwoerter.Text = items.Item2
            txtSchlagwoerter2.Text = items.Item3


        Catch ex As Exception
            LogHandler.ShowError(GetType(FDocAdd), "Die Analyze ist leider fehlgeschlagen.", ex)
        End Try
    End Sub

End Class

End Namespace
