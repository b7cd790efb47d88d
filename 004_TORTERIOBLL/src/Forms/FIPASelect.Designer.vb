Namespace Forms
Partial Class FIPASelect
    Inherits Form

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FIPASelect))
        Me.lstNames = New TORTERIO_ListView()
        Me.colPNR = New System.Windows.Forms.ColumnHeader()
        Me.colNam = New System.Windows.Forms.ColumnHeader()
        Me.colAbt = New System.Windows.Forms.ColumnHeader()
        Me.cmbNames = New System.Windows.Forms.ComboBox()
        Me.txtNNam = New System.Windows.Forms.TextBox()
        Me.txtVNam = New System.Windows.Forms.TextBox()
        Me.cmdRefresh = New System.Windows.Forms.Button()
        Me.lblNames = New System.Windows.Forms.Label()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmdRemove = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cmbAbt = New System.Windows.Forms.ComboBox()
        Me.chkFilterAbt = New System.Windows.Forms.CheckBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.txtPNR = New System.Windows.Forms.TextBox()
        Me.tabMain = New System.Windows.Forms.TabControl()
        Me.tpIPA = New System.Windows.Forms.TabPage()
        Me.panIPA = New System.Windows.Forms.Panel()
        Me.tpExtPers = New System.Windows.Forms.TabPage()
        Me.panExtPers = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.panCommandsEx = New System.Windows.Forms.Panel()
        Me.cmdCancelExt = New System.Windows.Forms.Button()
        Me.cmdOkExt = New System.Windows.Forms.Button()
        Me.cmdEditExt = New System.Windows.Forms.Button()
        Me.cmdDeleteExt = New System.Windows.Forms.Button()
        Me.cmdRemoveListEx = New System.Windows.Forms.Button()
        Me.cmdNewExtPers = New System.Windows.Forms.Button()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.lstExtPers = New TORTERIO_ListView()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader()
        Me.cmdAddExList = New System.Windows.Forms.Button()
        Me.cmbNamesExt = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtVNAMExtFilter = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cmbAbtExFilter = New System.Windows.Forms.ComboBox()
        Me.cmdRefreshExFilter = New System.Windows.Forms.Button()
        Me.chkFilterEx = New System.Windows.Forms.CheckBox()
        Me.Panel7 = New System.Windows.Forms.Panel()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.tvtFNAMExFilter = New System.Windows.Forms.TextBox()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.cmbFilterExtPersTyp = New System.Windows.Forms.ComboBox()
        Me.tpNewExtPers = New System.Windows.Forms.TabPage()
        Me.panNewExtPers = New System.Windows.Forms.Panel()
        Me.tabExtNew = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.optWeib = New System.Windows.Forms.RadioButton()
        Me.optMann = New System.Windows.Forms.RadioButton()
        Me.lblNewExternal = New System.Windows.Forms.Label()
        Me.txtVNAMEN = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtFNAMEN = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.txtPNREN = New System.Windows.Forms.TextBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.datEinEN = New System.Windows.Forms.DateTimePicker()
        Me.cmbPersType = New System.Windows.Forms.ComboBox()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.FlowLayoutPanel2 = New System.Windows.Forms.FlowLayoutPanel()
        Me.cmdCancelEN = New System.Windows.Forms.Button()
        Me.cmdOKEN = New System.Windows.Forms.Button()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.datAusEN = New System.Windows.Forms.DateTimePicker()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.txtAKGRKEN = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtAKGRLEN = New System.Windows.Forms.TextBox()
        Me.txtATITKEN = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.txtATITLEN = New System.Windows.Forms.TextBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.txtAKGR2KEN = New System.Windows.Forms.TextBox()
        Me.txtBTITKEN = New System.Windows.Forms.TextBox()
        Me.txtFTITKEN = New System.Windows.Forms.TextBox()
        Me.txtAKGR2LEN = New System.Windows.Forms.TextBox()
        Me.txtBTITLEN = New System.Windows.Forms.TextBox()
        Me.txtFTITLEN = New System.Windows.Forms.TextBox()
        Me.datGebDat = New System.Windows.Forms.DateTimePicker()
        Me.cmbDSTNRKNewEx = New System.Windows.Forms.ComboBox()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.cmbORGBEZNewExt = New System.Windows.Forms.ComboBox()
        Me.tpPTyp = New System.Windows.Forms.TabPage()
        Me.panPTyp = New System.Windows.Forms.Panel()
        Me.dgMitarbeitertypen = New TORTERIO_DataGridView()
        Me.cmdPTypCancel = New System.Windows.Forms.Button()
        Me.cmdPTypSave = New System.Windows.Forms.Button()
        Me.panFlow = New System.Windows.Forms.FlowLayoutPanel()
        Me.chkIPA = New System.Windows.Forms.CheckBox()
        Me.chkExtPers = New System.Windows.Forms.CheckBox()
        Me.chkPersTypen = New System.Windows.Forms.CheckBox()
        Me.splMain = New System.Windows.Forms.SplitContainer()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.tabMain.SuspendLayout()
        Me.tpIPA.SuspendLayout()
        Me.panIPA.SuspendLayout()
        Me.tpExtPers.SuspendLayout()
        Me.panExtPers.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.panCommandsEx.SuspendLayout()
        Me.tpNewExtPers.SuspendLayout()
        Me.panNewExtPers.SuspendLayout()
        Me.tabExtNew.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.FlowLayoutPanel2.SuspendLayout()
        Me.tpPTyp.SuspendLayout()
        Me.panPTyp.SuspendLayout()
        CType(Me.dgMitarbeitertypen, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panFlow.SuspendLayout()
        CType(Me.splMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splMain.Panel1.SuspendLayout()
        Me.splMain.Panel2.SuspendLayout()
        Me.splMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'lstNames
        '
        Me.lstNames.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lstNames.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colPNR, Me.colNam, Me.colAbt})
        Me.TableLayoutPanel1.SetColumnSpan(Me.lstNames, 3)
        Me.lstNames.FullRowSelect = True
        Me.lstNames.HideSelection = False
        Me.lstNames.Location = New System.Drawing.Point(3, 191)
        Me.lstNames.Name = "lstNames"
        Me.TableLayoutPanel1.SetRowSpan(Me.lstNames, 7)
        Me.lstNames.Size = New System.Drawing.Size(551, 167)
        Me.lstNames.TabIndex = 7
        Me.lstNames.UseCompatibleStateImageBehavior = False
        Me.lstNames.View = System.Windows.Forms.View.Details
        '
        'colPNR
        '
        Me.colPNR.Text = "Personalnr."
        Me.colPNR.Width = 84
        '
        'colNam
        '
        Me.colNam.Text = "Name"
        Me.colNam.Width = 207
        '
        'colAbt
        '
        Me.colAbt.Text = "Abteilung"
        Me.colAbt.Width = 109
        '
        'cmbNames
        '
        Me.cmbNames.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.SetColumnSpan(Me.cmbNames, 2)
        Me.cmbNames.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbNames.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbNames.FormattingEnabled = True
        Me.cmbNames.Location = New System.Drawing.Point(2, 154)
        Me.cmbNames.Margin = New System.Windows.Forms.Padding(2)
        Me.cmbNames.Name = "cmbNames"
        Me.cmbNames.Size = New System.Drawing.Size(462, 23)
        Me.cmbNames.TabIndex = 6
        '
        'txtNNam
        '
        Me.txtNNam.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtNNam.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtNNam.Location = New System.Drawing.Point(235, 73)
        Me.txtNNam.Margin = New System.Windows.Forms.Padding(2)
        Me.txtNNam.Name = "txtNNam"
        Me.txtNNam.Size = New System.Drawing.Size(229, 21)
        Me.txtNNam.TabIndex = 3
        Me.txtNNam.Text = "*"
        '
        'txtVNam
        '
        Me.txtVNam.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtVNam.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtVNam.Location = New System.Drawing.Point(235, 49)
        Me.txtVNam.Margin = New System.Windows.Forms.Padding(2)
        Me.txtVNam.Name = "txtVNam"
        Me.txtVNam.Size = New System.Drawing.Size(229, 21)
        Me.txtVNam.TabIndex = 2
        Me.txtVNam.Text = "*"
        '
        'cmdRefresh
        '
        Me.cmdRefresh.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.cmdRefresh.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRefresh.Location = New System.Drawing.Point(467, 96)
        Me.cmdRefresh.Margin = New System.Windows.Forms.Padding(1)
        Me.cmdRefresh.Name = "cmdRefresh"
        Me.cmdRefresh.Size = New System.Drawing.Size(89, 22)
        Me.cmdRefresh.TabIndex = 5
        Me.cmdRefresh.Text = "Aktualisieren"
        Me.cmdRefresh.UseVisualStyleBackColor = True
        '
        'lblNames
        '
        Me.lblNames.AutoSize = True
        Me.lblNames.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNames.Location = New System.Drawing.Point(3, 132)
        Me.lblNames.Margin = New System.Windows.Forms.Padding(3)
        Me.lblNames.Name = "lblNames"
        Me.lblNames.Size = New System.Drawing.Size(48, 15)
        Me.lblNames.TabIndex = 6
        Me.lblNames.Text = "Namen"
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.Location = New System.Drawing.Point(388, 362)
        Me.cmdOK.Margin = New System.Windows.Forms.Padding(1)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(77, 23)
        Me.cmdOK.TabIndex = 7
        Me.cmdOK.Text = "&Speichern"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.Location = New System.Drawing.Point(467, 362)
        Me.cmdCancel.Margin = New System.Windows.Forms.Padding(1)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(89, 23)
        Me.cmdCancel.TabIndex = 9
        Me.cmdCancel.Text = "&Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdAdd
        '
        Me.cmdAdd.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.cmdAdd.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAdd.Location = New System.Drawing.Point(467, 153)
        Me.cmdAdd.Margin = New System.Windows.Forms.Padding(1)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.Size = New System.Drawing.Size(89, 24)
        Me.cmdAdd.TabIndex = 6
        Me.cmdAdd.Text = "Hinzufügen"
        Me.cmdAdd.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(3, 50)
        Me.Label2.Margin = New System.Windows.Forms.Padding(3)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 15)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "Vorname"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(3, 74)
        Me.Label3.Margin = New System.Windows.Forms.Padding(3)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(68, 15)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "Nachname"
        '
        'cmdRemove
        '
        Me.cmdRemove.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdRemove.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRemove.Location = New System.Drawing.Point(1, 362)
        Me.cmdRemove.Margin = New System.Windows.Forms.Padding(1)
        Me.cmdRemove.Name = "cmdRemove"
        Me.cmdRemove.Size = New System.Drawing.Size(140, 23)
        Me.cmdRemove.TabIndex = 8
        Me.cmdRemove.Text = "Aus Liste entfernen"
        Me.cmdRemove.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BackColor = TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.TableLayoutPanel1.SetColumnSpan(Me.Panel1, 3)
        Me.Panel1.Location = New System.Drawing.Point(3, 181)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(551, 3)
        Me.Panel1.TabIndex = 51
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel2.BackColor = TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.TableLayoutPanel1.SetColumnSpan(Me.Panel2, 3)
        Me.Panel2.Location = New System.Drawing.Point(3, 122)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(551, 3)
        Me.Panel2.TabIndex = 52
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Arial", 11.25!, (System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic))
        Me.Label1.Location = New System.Drawing.Point(3, 3)
        Me.Label1.Margin = New System.Windows.Forms.Padding(3)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(44, 17)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Filter"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.White
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 91.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.Label4, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Label1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdRemove, 0, 16)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel1, 0, 8)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdOK, 1, 16)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdCancel, 2, 16)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel2, 0, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.lstNames, 0, 9)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdAdd, 2, 7)
        Me.TableLayoutPanel1.Controls.Add(Me.cmbNames, 0, 7)
        Me.TableLayoutPanel1.Controls.Add(Me.lblNames, 0, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.txtVNam, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.Label2, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.cmbAbt, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdRefresh, 2, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.chkFilterAbt, 2, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Label3, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.txtNNam, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.Label17, 0, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.txtPNR, 1, 4)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 17
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(557, 386)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(3, 26)
        Me.Label4.Margin = New System.Windows.Forms.Padding(3)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(58, 15)
        Me.Label4.TabIndex = 55
        Me.Label4.Text = "Abteilung"
        '
        'cmbAbt
        '
        Me.cmbAbt.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbAbt.FormattingEnabled = True
        Me.cmbAbt.Location = New System.Drawing.Point(235, 25)
        Me.cmbAbt.Margin = New System.Windows.Forms.Padding(2)
        Me.cmbAbt.Name = "cmbAbt"
        Me.cmbAbt.Size = New System.Drawing.Size(229, 21)
        Me.cmbAbt.TabIndex = 0
        '
        'chkFilterAbt
        '
        Me.chkFilterAbt.AutoSize = True
        Me.chkFilterAbt.Location = New System.Drawing.Point(469, 26)
        Me.chkFilterAbt.Name = "chkFilterAbt"
        Me.chkFilterAbt.Size = New System.Drawing.Size(63, 17)
        Me.chkFilterAbt.TabIndex = 1
        Me.chkFilterAbt.Text = "Filtern ?"
        Me.chkFilterAbt.UseVisualStyleBackColor = True
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label17.Location = New System.Drawing.Point(3, 98)
        Me.Label17.Margin = New System.Windows.Forms.Padding(3)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(141, 15)
        Me.Label17.TabIndex = 12
        Me.Label17.Text = "Personalnummer (PNR)"
        '
        'txtPNR
        '
        Me.txtPNR.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPNR.Location = New System.Drawing.Point(236, 98)
        Me.txtPNR.Name = "txtPNR"
        Me.txtPNR.Size = New System.Drawing.Size(227, 20)
        Me.txtPNR.TabIndex = 4
        Me.txtPNR.Text = "*"
        '
        'tabMain
        '
        Me.tabMain.Controls.Add(Me.tpIPA)
        Me.tabMain.Controls.Add(Me.tpExtPers)
        Me.tabMain.Controls.Add(Me.tpNewExtPers)
        Me.tabMain.Controls.Add(Me.tpPTyp)
        Me.tabMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabMain.Location = New System.Drawing.Point(0, 0)
        Me.tabMain.Name = "tabMain"
        Me.tabMain.SelectedIndex = 0
        Me.tabMain.Size = New System.Drawing.Size(571, 418)
        Me.tabMain.TabIndex = 55
        '
        'tpIPA
        '
        Me.tpIPA.BackColor = System.Drawing.Color.White
        Me.tpIPA.Controls.Add(Me.panIPA)
        Me.tpIPA.Location = New System.Drawing.Point(4, 22)
        Me.tpIPA.Name = "tpIPA"
        Me.tpIPA.Padding = New System.Windows.Forms.Padding(3)
        Me.tpIPA.Size = New System.Drawing.Size(563, 392)
        Me.tpIPA.TabIndex = 0
        Me.tpIPA.Text = "IPA"
        Me.tpIPA.UseVisualStyleBackColor = True
        '
        'panIPA
        '
        Me.panIPA.Controls.Add(Me.TableLayoutPanel1)
        Me.panIPA.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panIPA.Location = New System.Drawing.Point(3, 3)
        Me.panIPA.Name = "panIPA"
        Me.panIPA.Size = New System.Drawing.Size(557, 386)
        Me.panIPA.TabIndex = 55
        '
        'tpExtPers
        '
        Me.tpExtPers.Controls.Add(Me.panExtPers)
        Me.tpExtPers.Location = New System.Drawing.Point(4, 22)
        Me.tpExtPers.Name = "tpExtPers"
        Me.tpExtPers.Padding = New System.Windows.Forms.Padding(3)
        Me.tpExtPers.Size = New System.Drawing.Size(563, 392)
        Me.tpExtPers.TabIndex = 1
        Me.tpExtPers.Text = "Externe Mitarbeiter"
        Me.tpExtPers.UseVisualStyleBackColor = True
        '
        'panExtPers
        '
        Me.panExtPers.Controls.Add(Me.TableLayoutPanel2)
        Me.panExtPers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panExtPers.Location = New System.Drawing.Point(3, 3)
        Me.panExtPers.Name = "panExtPers"
        Me.panExtPers.Size = New System.Drawing.Size(557, 386)
        Me.panExtPers.TabIndex = 8
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.BackColor = System.Drawing.Color.White
        Me.TableLayoutPanel2.ColumnCount = 3
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 36.12903!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 63.87097!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 168.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.Label5, 0, 3)
        Me.TableLayoutPanel2.Controls.Add(Me.Label6, 0, 2)
        Me.TableLayoutPanel2.Controls.Add(Me.panCommandsEx, 0, 18)
        Me.TableLayoutPanel2.Controls.Add(Me.cmdNewExtPers, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.Panel3, 0, 10)
        Me.TableLayoutPanel2.Controls.Add(Me.Panel4, 0, 7)
        Me.TableLayoutPanel2.Controls.Add(Me.lstExtPers, 0, 11)
        Me.TableLayoutPanel2.Controls.Add(Me.cmdAddExList, 2, 9)
        Me.TableLayoutPanel2.Controls.Add(Me.cmbNamesExt, 0, 9)
        Me.TableLayoutPanel2.Controls.Add(Me.Label7, 0, 8)
        Me.TableLayoutPanel2.Controls.Add(Me.txtVNAMExtFilter, 1, 4)
        Me.TableLayoutPanel2.Controls.Add(Me.Label9, 0, 4)
        Me.TableLayoutPanel2.Controls.Add(Me.cmbAbtExFilter, 1, 3)
        Me.TableLayoutPanel2.Controls.Add(Me.cmdRefreshExFilter, 2, 6)
        Me.TableLayoutPanel2.Controls.Add(Me.chkFilterEx, 2, 3)
        Me.TableLayoutPanel2.Controls.Add(Me.Panel7, 0, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.Label8, 0, 5)
        Me.TableLayoutPanel2.Controls.Add(Me.tvtFNAMExFilter, 1, 5)
        Me.TableLayoutPanel2.Controls.Add(Me.Label31, 0, 6)
        Me.TableLayoutPanel2.Controls.Add(Me.cmbFilterExtPersTyp, 1, 6)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 19
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(557, 386)
        Me.TableLayoutPanel2.TabIndex = 55
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(3, 60)
        Me.Label5.Margin = New System.Windows.Forms.Padding(3)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(58, 15)
        Me.Label5.TabIndex = 55
        Me.Label5.Text = "Abteilung"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Arial", 11.25!, (System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic))
        Me.Label6.Location = New System.Drawing.Point(3, 37)
        Me.Label6.Margin = New System.Windows.Forms.Padding(3)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(44, 17)
        Me.Label6.TabIndex = 1
        Me.Label6.Text = "Filter"
        '
        'panCommandsEx
        '
        Me.panCommandsEx.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel2.SetColumnSpan(Me.panCommandsEx, 3)
        Me.panCommandsEx.Controls.Add(Me.cmdCancelExt)
        Me.panCommandsEx.Controls.Add(Me.cmdOkExt)
        Me.panCommandsEx.Controls.Add(Me.cmdEditExt)
        Me.panCommandsEx.Controls.Add(Me.cmdDeleteExt)
        Me.panCommandsEx.Controls.Add(Me.cmdRemoveListEx)
        Me.panCommandsEx.Location = New System.Drawing.Point(0, 361)
        Me.panCommandsEx.Margin = New System.Windows.Forms.Padding(0)
        Me.panCommandsEx.Name = "panCommandsEx"
        Me.panCommandsEx.Size = New System.Drawing.Size(557, 25)
        Me.panCommandsEx.TabIndex = 2
        '
        'cmdCancelExt
        '
        Me.cmdCancelExt.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancelExt.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancelExt.Location = New System.Drawing.Point(463, 1)
        Me.cmdCancelExt.Margin = New System.Windows.Forms.Padding(1)
        Me.cmdCancelExt.Name = "cmdCancelExt"
        Me.cmdCancelExt.Size = New System.Drawing.Size(94, 23)
        Me.cmdCancelExt.TabIndex = 1
        Me.cmdCancelExt.Text = "&Abbrechen"
        Me.cmdCancelExt.UseVisualStyleBackColor = True
        '
        'cmdOkExt
        '
        Me.cmdOkExt.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOkExt.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOkExt.Location = New System.Drawing.Point(384, 1)
        Me.cmdOkExt.Margin = New System.Windows.Forms.Padding(1)
        Me.cmdOkExt.Name = "cmdOkExt"
        Me.cmdOkExt.Size = New System.Drawing.Size(77, 23)
        Me.cmdOkExt.TabIndex = 0
        Me.cmdOkExt.Text = "&Speichern"
        Me.cmdOkExt.UseVisualStyleBackColor = True
        '
        'cmdEditExt
        '
        Me.cmdEditExt.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdEditExt.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdEditExt.Location = New System.Drawing.Point(142, 1)
        Me.cmdEditExt.Margin = New System.Windows.Forms.Padding(1)
        Me.cmdEditExt.Name = "cmdEditExt"
        Me.cmdEditExt.Size = New System.Drawing.Size(99, 23)
        Me.cmdEditExt.TabIndex = 10
        Me.cmdEditExt.Text = "Bearbeiten"
        Me.cmdEditExt.UseVisualStyleBackColor = True
        '
        'cmdDeleteExt
        '
        Me.cmdDeleteExt.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdDeleteExt.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDeleteExt.Location = New System.Drawing.Point(243, 1)
        Me.cmdDeleteExt.Margin = New System.Windows.Forms.Padding(1)
        Me.cmdDeleteExt.Name = "cmdDeleteExt"
        Me.cmdDeleteExt.Size = New System.Drawing.Size(99, 23)
        Me.cmdDeleteExt.TabIndex = 10
        Me.cmdDeleteExt.Text = "Löschen"
        Me.cmdDeleteExt.UseVisualStyleBackColor = True
        Me.cmdDeleteExt.Visible = False
        '
        'cmdRemoveListEx
        '
        Me.cmdRemoveListEx.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdRemoveListEx.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRemoveListEx.Location = New System.Drawing.Point(0, 1)
        Me.cmdRemoveListEx.Margin = New System.Windows.Forms.Padding(1)
        Me.cmdRemoveListEx.Name = "cmdRemoveListEx"
        Me.cmdRemoveListEx.Size = New System.Drawing.Size(140, 23)
        Me.cmdRemoveListEx.TabIndex = 10
        Me.cmdRemoveListEx.Text = "Aus Liste entfernen"
        Me.cmdRemoveListEx.UseVisualStyleBackColor = True
        '
        'cmdNewExtPers
        '
        Me.TableLayoutPanel2.SetColumnSpan(Me.cmdNewExtPers, 2)
        Me.cmdNewExtPers.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdNewExtPers.Location = New System.Drawing.Point(1, 1)
        Me.cmdNewExtPers.Margin = New System.Windows.Forms.Padding(1)
        Me.cmdNewExtPers.Name = "cmdNewExtPers"
        Me.cmdNewExtPers.Size = New System.Drawing.Size(198, 22)
        Me.cmdNewExtPers.TabIndex = 7
        Me.cmdNewExtPers.Text = "Ext. Mitarbeiter hinzufügen..."
        Me.cmdNewExtPers.UseVisualStyleBackColor = True
        '
        'Panel3
        '
        Me.Panel3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel3.BackColor = TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.TableLayoutPanel2.SetColumnSpan(Me.Panel3, 3)
        Me.Panel3.Location = New System.Drawing.Point(3, 215)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(551, 3)
        Me.Panel3.TabIndex = 51
        '
        'Panel4
        '
        Me.Panel4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel4.BackColor = TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.TableLayoutPanel2.SetColumnSpan(Me.Panel4, 3)
        Me.Panel4.Location = New System.Drawing.Point(3, 156)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(551, 3)
        Me.Panel4.TabIndex = 52
        '
        'lstExtPers
        '
        Me.lstExtPers.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lstExtPers.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3})
        Me.TableLayoutPanel2.SetColumnSpan(Me.lstExtPers, 3)
        Me.lstExtPers.FullRowSelect = True
        Me.lstExtPers.HideSelection = False
        Me.lstExtPers.Location = New System.Drawing.Point(3, 225)
        Me.lstExtPers.Name = "lstExtPers"
        Me.TableLayoutPanel2.SetRowSpan(Me.lstExtPers, 7)
        Me.lstExtPers.Size = New System.Drawing.Size(551, 133)
        Me.lstExtPers.TabIndex = 7
        Me.lstExtPers.UseCompatibleStateImageBehavior = False
        Me.lstExtPers.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Personalnr."
        Me.ColumnHeader1.Width = 84
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Name"
        Me.ColumnHeader2.Width = 207
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Abteilung"
        Me.ColumnHeader3.Width = 109
        '
        'cmdAddExList
        '
        Me.cmdAddExList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.cmdAddExList.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAddExList.Location = New System.Drawing.Point(389, 187)
        Me.cmdAddExList.Margin = New System.Windows.Forms.Padding(1)
        Me.cmdAddExList.Name = "cmdAddExList"
        Me.cmdAddExList.Size = New System.Drawing.Size(167, 24)
        Me.cmdAddExList.TabIndex = 6
        Me.cmdAddExList.Text = "Hinzufügen"
        Me.cmdAddExList.UseVisualStyleBackColor = True
        '
        'cmbNamesExt
        '
        Me.cmbNamesExt.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel2.SetColumnSpan(Me.cmbNamesExt, 2)
        Me.cmbNamesExt.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbNamesExt.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbNamesExt.FormattingEnabled = True
        Me.cmbNamesExt.Location = New System.Drawing.Point(2, 188)
        Me.cmbNamesExt.Margin = New System.Windows.Forms.Padding(2)
        Me.cmbNamesExt.Name = "cmbNamesExt"
        Me.cmbNamesExt.Size = New System.Drawing.Size(384, 23)
        Me.cmbNamesExt.TabIndex = 5
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(3, 166)
        Me.Label7.Margin = New System.Windows.Forms.Padding(3)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(48, 15)
        Me.Label7.TabIndex = 6
        Me.Label7.Text = "Namen"
        '
        'txtVNAMExtFilter
        '
        Me.txtVNAMExtFilter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtVNAMExtFilter.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtVNAMExtFilter.Location = New System.Drawing.Point(142, 83)
        Me.txtVNAMExtFilter.Margin = New System.Windows.Forms.Padding(2)
        Me.txtVNAMExtFilter.Name = "txtVNAMExtFilter"
        Me.txtVNAMExtFilter.Size = New System.Drawing.Size(244, 21)
        Me.txtVNAMExtFilter.TabIndex = 1
        Me.txtVNAMExtFilter.Text = "*"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(3, 84)
        Me.Label9.Margin = New System.Windows.Forms.Padding(3)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(56, 15)
        Me.Label9.TabIndex = 11
        Me.Label9.Text = "Vorname"
        '
        'cmbAbtExFilter
        '
        Me.cmbAbtExFilter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbAbtExFilter.FormattingEnabled = True
        Me.cmbAbtExFilter.Location = New System.Drawing.Point(142, 59)
        Me.cmbAbtExFilter.Margin = New System.Windows.Forms.Padding(2)
        Me.cmbAbtExFilter.Name = "cmbAbtExFilter"
        Me.cmbAbtExFilter.Size = New System.Drawing.Size(244, 21)
        Me.cmbAbtExFilter.TabIndex = 0
        '
        'cmdRefreshExFilter
        '
        Me.cmdRefreshExFilter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.cmdRefreshExFilter.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRefreshExFilter.Location = New System.Drawing.Point(389, 130)
        Me.cmdRefreshExFilter.Margin = New System.Windows.Forms.Padding(1)
        Me.cmdRefreshExFilter.Name = "cmdRefreshExFilter"
        Me.cmdRefreshExFilter.Size = New System.Drawing.Size(167, 22)
        Me.cmdRefreshExFilter.TabIndex = 4
        Me.cmdRefreshExFilter.Text = "Aktualisieren"
        Me.cmdRefreshExFilter.UseVisualStyleBackColor = True
        '
        'chkFilterEx
        '
        Me.chkFilterEx.AutoSize = True
        Me.chkFilterEx.Checked = True
        Me.chkFilterEx.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkFilterEx.Location = New System.Drawing.Point(391, 60)
        Me.chkFilterEx.Name = "chkFilterEx"
        Me.chkFilterEx.Size = New System.Drawing.Size(63, 17)
        Me.chkFilterEx.TabIndex = 2
        Me.chkFilterEx.Text = "Filtern ?"
        Me.chkFilterEx.UseVisualStyleBackColor = True
        '
        'Panel7
        '
        Me.Panel7.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel7.BackColor = TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.TableLayoutPanel2.SetColumnSpan(Me.Panel7, 3)
        Me.Panel7.Location = New System.Drawing.Point(3, 27)
        Me.Panel7.Name = "Panel7"
        Me.Panel7.Size = New System.Drawing.Size(551, 3)
        Me.Panel7.TabIndex = 52
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(3, 108)
        Me.Label8.Margin = New System.Windows.Forms.Padding(3)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(68, 15)
        Me.Label8.TabIndex = 12
        Me.Label8.Text = "Nachname"
        '
        'tvtFNAMExFilter
        '
        Me.tvtFNAMExFilter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvtFNAMExFilter.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvtFNAMExFilter.Location = New System.Drawing.Point(142, 107)
        Me.tvtFNAMExFilter.Margin = New System.Windows.Forms.Padding(2)
        Me.tvtFNAMExFilter.Name = "tvtFNAMExFilter"
        Me.tvtFNAMExFilter.Size = New System.Drawing.Size(244, 21)
        Me.tvtFNAMExFilter.TabIndex = 2
        Me.tvtFNAMExFilter.Text = "*"
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label31.Location = New System.Drawing.Point(3, 132)
        Me.Label31.Margin = New System.Windows.Forms.Padding(3)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(86, 15)
        Me.Label31.TabIndex = 12
        Me.Label31.Text = "Mitarbeiter-Typ"
        '
        'cmbFilterExtPersTyp
        '
        Me.cmbFilterExtPersTyp.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbFilterExtPersTyp.FormattingEnabled = True
        Me.cmbFilterExtPersTyp.Location = New System.Drawing.Point(142, 131)
        Me.cmbFilterExtPersTyp.Margin = New System.Windows.Forms.Padding(2)
        Me.cmbFilterExtPersTyp.Name = "cmbFilterExtPersTyp"
        Me.cmbFilterExtPersTyp.Size = New System.Drawing.Size(244, 21)
        Me.cmbFilterExtPersTyp.TabIndex = 3
        '
        'tpNewExtPers
        '
        Me.tpNewExtPers.Controls.Add(Me.panNewExtPers)
        Me.tpNewExtPers.Location = New System.Drawing.Point(4, 22)
        Me.tpNewExtPers.Name = "tpNewExtPers"
        Me.tpNewExtPers.Size = New System.Drawing.Size(563, 392)
        Me.tpNewExtPers.TabIndex = 2
        Me.tpNewExtPers.Text = "Neue Externe Person"
        Me.tpNewExtPers.UseVisualStyleBackColor = True
        '
        'panNewExtPers
        '
        Me.panNewExtPers.Controls.Add(Me.tabExtNew)
        Me.panNewExtPers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panNewExtPers.Location = New System.Drawing.Point(0, 0)
        Me.panNewExtPers.Name = "panNewExtPers"
        Me.panNewExtPers.Size = New System.Drawing.Size(563, 392)
        Me.panNewExtPers.TabIndex = 0
        '
        'tabExtNew
        '
        Me.tabExtNew.ColumnCount = 5
        Me.tabExtNew.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 123.0!))
        Me.tabExtNew.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tabExtNew.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 126.0!))
        Me.tabExtNew.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 85.0!))
        Me.tabExtNew.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 70.0!))
        Me.tabExtNew.Controls.Add(Me.Panel5, 0, 1)
        Me.tabExtNew.Controls.Add(Me.FlowLayoutPanel1, 3, 8)
        Me.tabExtNew.Controls.Add(Me.lblNewExternal, 0, 0)
        Me.tabExtNew.Controls.Add(Me.txtVNAMEN, 1, 3)
        Me.tabExtNew.Controls.Add(Me.Label10, 0, 3)
        Me.tabExtNew.Controls.Add(Me.Label11, 0, 4)
        Me.tabExtNew.Controls.Add(Me.txtFNAMEN, 1, 4)
        Me.tabExtNew.Controls.Add(Me.Label16, 0, 2)
        Me.tabExtNew.Controls.Add(Me.txtPNREN, 1, 2)
        Me.tabExtNew.Controls.Add(Me.Label18, 0, 8)
        Me.tabExtNew.Controls.Add(Me.Label19, 2, 8)
        Me.tabExtNew.Controls.Add(Me.Label20, 0, 9)
        Me.tabExtNew.Controls.Add(Me.datEinEN, 1, 9)
        Me.tabExtNew.Controls.Add(Me.cmbPersType, 1, 14)
        Me.tabExtNew.Controls.Add(Me.Label27, 0, 14)
        Me.tabExtNew.Controls.Add(Me.FlowLayoutPanel2, 0, 16)
        Me.tabExtNew.Controls.Add(Me.Panel6, 0, 15)
        Me.tabExtNew.Controls.Add(Me.Label28, 0, 10)
        Me.tabExtNew.Controls.Add(Me.datAusEN, 1, 10)
        Me.tabExtNew.Controls.Add(Me.Label29, 0, 5)
        Me.tabExtNew.Controls.Add(Me.txtAKGRKEN, 3, 6)
        Me.tabExtNew.Controls.Add(Me.Label12, 2, 6)
        Me.tabExtNew.Controls.Add(Me.Label13, 0, 6)
        Me.tabExtNew.Controls.Add(Me.txtAKGRLEN, 1, 6)
        Me.tabExtNew.Controls.Add(Me.txtATITKEN, 3, 7)
        Me.tabExtNew.Controls.Add(Me.Label14, 2, 7)
        Me.tabExtNew.Controls.Add(Me.Label15, 0, 7)
        Me.tabExtNew.Controls.Add(Me.txtATITLEN, 1, 7)
        Me.tabExtNew.Controls.Add(Me.Label21, 2, 11)
        Me.tabExtNew.Controls.Add(Me.Label23, 2, 12)
        Me.tabExtNew.Controls.Add(Me.Label25, 2, 13)
        Me.tabExtNew.Controls.Add(Me.Label22, 0, 11)
        Me.tabExtNew.Controls.Add(Me.Label24, 0, 12)
        Me.tabExtNew.Controls.Add(Me.Label26, 0, 13)
        Me.tabExtNew.Controls.Add(Me.txtAKGR2KEN, 3, 11)
        Me.tabExtNew.Controls.Add(Me.txtBTITKEN, 3, 12)
        Me.tabExtNew.Controls.Add(Me.txtFTITKEN, 3, 13)
        Me.tabExtNew.Controls.Add(Me.txtAKGR2LEN, 1, 11)
        Me.tabExtNew.Controls.Add(Me.txtBTITLEN, 1, 12)
        Me.tabExtNew.Controls.Add(Me.txtFTITLEN, 1, 13)
        Me.tabExtNew.Controls.Add(Me.datGebDat, 1, 8)
        Me.tabExtNew.Controls.Add(Me.cmbDSTNRKNewEx, 3, 5)
        Me.tabExtNew.Controls.Add(Me.Label30, 2, 5)
        Me.tabExtNew.Controls.Add(Me.cmbORGBEZNewExt, 1, 5)
        Me.tabExtNew.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabExtNew.Location = New System.Drawing.Point(0, 0)
        Me.tabExtNew.Name = "tabExtNew"
        Me.tabExtNew.RowCount = 18
        Me.tabExtNew.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabExtNew.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.tabExtNew.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabExtNew.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabExtNew.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabExtNew.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabExtNew.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabExtNew.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabExtNew.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabExtNew.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabExtNew.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabExtNew.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabExtNew.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabExtNew.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabExtNew.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabExtNew.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 15.0!))
        Me.tabExtNew.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 33.0!))
        Me.tabExtNew.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabExtNew.Size = New System.Drawing.Size(563, 392)
        Me.tabExtNew.TabIndex = 0
        '
        'Panel5
        '
        Me.Panel5.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel5.BackColor = TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.tabExtNew.SetColumnSpan(Me.Panel5, 5)
        Me.Panel5.Location = New System.Drawing.Point(3, 27)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(557, 3)
        Me.Panel5.TabIndex = 21
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tabExtNew.SetColumnSpan(Me.FlowLayoutPanel1, 2)
        Me.FlowLayoutPanel1.Controls.Add(Me.optWeib)
        Me.FlowLayoutPanel1.Controls.Add(Me.optMann)
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(408, 178)
        Me.FlowLayoutPanel1.Margin = New System.Windows.Forms.Padding(0)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(155, 24)
        Me.FlowLayoutPanel1.TabIndex = 10
        '
        'optWeib
        '
        Me.optWeib.AutoSize = True
        Me.optWeib.Checked = True
        Me.optWeib.Location = New System.Drawing.Point(3, 3)
        Me.optWeib.Name = "optWeib"
        Me.optWeib.Size = New System.Drawing.Size(66, 17)
        Me.optWeib.TabIndex = 0
        Me.optWeib.TabStop = True
        Me.optWeib.Text = "Weiblich"
        Me.optWeib.UseVisualStyleBackColor = True
        '
        'optMann
        '
        Me.optMann.AutoSize = True
        Me.optMann.Location = New System.Drawing.Point(75, 3)
        Me.optMann.Name = "optMann"
        Me.optMann.Size = New System.Drawing.Size(68, 17)
        Me.optMann.TabIndex = 1
        Me.optMann.Text = "Männlich"
        Me.optMann.UseVisualStyleBackColor = True
        '
        'lblNewExternal
        '
        Me.lblNewExternal.AutoSize = True
        Me.tabExtNew.SetColumnSpan(Me.lblNewExternal, 3)
        Me.lblNewExternal.Font = New System.Drawing.Font("Arial", 11.25!, (System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic))
        Me.lblNewExternal.Location = New System.Drawing.Point(3, 3)
        Me.lblNewExternal.Margin = New System.Windows.Forms.Padding(3)
        Me.lblNewExternal.Name = "lblNewExternal"
        Me.lblNewExternal.Size = New System.Drawing.Size(210, 17)
        Me.lblNewExternal.TabIndex = 20
        Me.lblNewExternal.Text = "Externen Mitarbeiter anlegen"
        '
        'txtVNAMEN
        '
        Me.txtVNAMEN.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtVNAMEN.BackColor = System.Drawing.Color.Khaki
        Me.tabExtNew.SetColumnSpan(Me.txtVNAMEN, 2)
        Me.txtVNAMEN.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtVNAMEN.Location = New System.Drawing.Point(125, 60)
        Me.txtVNAMEN.Margin = New System.Windows.Forms.Padding(2)
        Me.txtVNAMEN.MaxLength = 20
        Me.txtVNAMEN.Name = "txtVNAMEN"
        Me.txtVNAMEN.Size = New System.Drawing.Size(281, 21)
        Me.txtVNAMEN.TabIndex = 1
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(3, 61)
        Me.Label10.Margin = New System.Windows.Forms.Padding(3)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(56, 15)
        Me.Label10.TabIndex = 23
        Me.Label10.Text = "Vorname"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(3, 85)
        Me.Label11.Margin = New System.Windows.Forms.Padding(3)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(87, 15)
        Me.Label11.TabIndex = 24
        Me.Label11.Text = "Familienname"
        '
        'txtFNAMEN
        '
        Me.txtFNAMEN.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFNAMEN.BackColor = System.Drawing.Color.Khaki
        Me.tabExtNew.SetColumnSpan(Me.txtFNAMEN, 2)
        Me.txtFNAMEN.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFNAMEN.Location = New System.Drawing.Point(125, 84)
        Me.txtFNAMEN.Margin = New System.Windows.Forms.Padding(2)
        Me.txtFNAMEN.MaxLength = 30
        Me.txtFNAMEN.Name = "txtFNAMEN"
        Me.txtFNAMEN.Size = New System.Drawing.Size(281, 21)
        Me.txtFNAMEN.TabIndex = 2
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.Location = New System.Drawing.Point(3, 37)
        Me.Label16.Margin = New System.Windows.Forms.Padding(3)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(33, 15)
        Me.Label16.TabIndex = 22
        Me.Label16.Text = "PNR"
        '
        'txtPNREN
        '
        Me.txtPNREN.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPNREN.BackColor = TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.InfoColor
        Me.txtPNREN.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPNREN.Location = New System.Drawing.Point(125, 36)
        Me.txtPNREN.Margin = New System.Windows.Forms.Padding(2)
        Me.txtPNREN.Name = "txtPNREN"
        Me.txtPNREN.ReadOnly = True
        Me.txtPNREN.Size = New System.Drawing.Size(155, 21)
        Me.txtPNREN.TabIndex = 0
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label18.Location = New System.Drawing.Point(3, 181)
        Me.Label18.Margin = New System.Windows.Forms.Padding(3)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(73, 15)
        Me.Label18.TabIndex = 28
        Me.Label18.Text = "Geb. Datum"
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label19.Location = New System.Drawing.Point(285, 181)
        Me.Label19.Margin = New System.Windows.Forms.Padding(3)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(69, 15)
        Me.Label19.TabIndex = 39
        Me.Label19.Text = "Geschlecht"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label20.Location = New System.Drawing.Point(3, 205)
        Me.Label20.Margin = New System.Windows.Forms.Padding(3)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(81, 15)
        Me.Label20.TabIndex = 29
        Me.Label20.Text = "Datum Eintritt"
        '
        'datEinEN
        '
        Me.datEinEN.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabExtNew.SetColumnSpan(Me.datEinEN, 2)
        Me.datEinEN.CustomFormat = "dddd,   dd MMMM yyyy"
        Me.datEinEN.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.datEinEN.Location = New System.Drawing.Point(126, 205)
        Me.datEinEN.Name = "datEinEN"
        Me.datEinEN.Size = New System.Drawing.Size(279, 20)
        Me.datEinEN.TabIndex = 10
        '
        'cmbPersType
        '
        Me.cmbPersType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbPersType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPersType.FormattingEnabled = True
        Me.cmbPersType.Items.AddRange(New Object() {"Externer Mitarbeiter"})
        Me.cmbPersType.Location = New System.Drawing.Point(125, 324)
        Me.cmbPersType.Margin = New System.Windows.Forms.Padding(2)
        Me.cmbPersType.Name = "cmbPersType"
        Me.cmbPersType.Size = New System.Drawing.Size(155, 21)
        Me.cmbPersType.TabIndex = 18
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label27.Location = New System.Drawing.Point(3, 325)
        Me.Label27.Margin = New System.Windows.Forms.Padding(3)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(79, 15)
        Me.Label27.TabIndex = 34
        Me.Label27.Text = "Mitarbeitertyp"
        '
        'FlowLayoutPanel2
        '
        Me.FlowLayoutPanel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tabExtNew.SetColumnSpan(Me.FlowLayoutPanel2, 5)
        Me.FlowLayoutPanel2.Controls.Add(Me.cmdCancelEN)
        Me.FlowLayoutPanel2.Controls.Add(Me.cmdOKEN)
        Me.FlowLayoutPanel2.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.FlowLayoutPanel2.Location = New System.Drawing.Point(0, 361)
        Me.FlowLayoutPanel2.Margin = New System.Windows.Forms.Padding(0)
        Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
        Me.FlowLayoutPanel2.Size = New System.Drawing.Size(563, 33)
        Me.FlowLayoutPanel2.TabIndex = 19
        '
        'cmdCancelEN
        '
        Me.cmdCancelEN.Location = New System.Drawing.Point(485, 3)
        Me.cmdCancelEN.Name = "cmdCancelEN"
        Me.cmdCancelEN.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancelEN.TabIndex = 1
        Me.cmdCancelEN.Text = "&Abbrechen"
        Me.cmdCancelEN.UseVisualStyleBackColor = True
        '
        'cmdOKEN
        '
        Me.cmdOKEN.Location = New System.Drawing.Point(403, 3)
        Me.cmdOKEN.Name = "cmdOKEN"
        Me.cmdOKEN.Size = New System.Drawing.Size(76, 23)
        Me.cmdOKEN.TabIndex = 0
        Me.cmdOKEN.Text = "&OK"
        Me.cmdOKEN.UseVisualStyleBackColor = True
        '
        'Panel6
        '
        Me.Panel6.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel6.BackColor = TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.tabExtNew.SetColumnSpan(Me.Panel6, 5)
        Me.Panel6.Location = New System.Drawing.Point(3, 349)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(557, 3)
        Me.Panel6.TabIndex = 35
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label28.Location = New System.Drawing.Point(3, 229)
        Me.Label28.Margin = New System.Windows.Forms.Padding(3)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(83, 15)
        Me.Label28.TabIndex = 31
        Me.Label28.Text = "Datum Austritt"
        '
        'datAusEN
        '
        Me.datAusEN.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.datAusEN.Checked = False
        Me.tabExtNew.SetColumnSpan(Me.datAusEN, 2)
        Me.datAusEN.CustomFormat = "dddd,   dd MMMM yyyy"
        Me.datAusEN.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.datAusEN.Location = New System.Drawing.Point(126, 229)
        Me.datAusEN.Name = "datAusEN"
        Me.datAusEN.ShowCheckBox = True
        Me.datAusEN.Size = New System.Drawing.Size(279, 20)
        Me.datAusEN.TabIndex = 11
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label29.Location = New System.Drawing.Point(3, 109)
        Me.Label29.Margin = New System.Windows.Forms.Padding(3)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(100, 15)
        Me.Label29.TabIndex = 25
        Me.Label29.Text = "Dienststelle lang"
        '
        'txtAKGRKEN
        '
        Me.txtAKGRKEN.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAKGRKEN.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtAKGRKEN.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.tabExtNew.SetColumnSpan(Me.txtAKGRKEN, 2)
        Me.txtAKGRKEN.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtAKGRKEN.Location = New System.Drawing.Point(410, 132)
        Me.txtAKGRKEN.Margin = New System.Windows.Forms.Padding(2)
        Me.txtAKGRKEN.MaxLength = 20
        Me.txtAKGRKEN.Name = "txtAKGRKEN"
        Me.txtAKGRKEN.Size = New System.Drawing.Size(151, 21)
        Me.txtAKGRKEN.TabIndex = 6
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(285, 133)
        Me.Label12.Margin = New System.Windows.Forms.Padding(3)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(110, 15)
        Me.Label12.TabIndex = 37
        Me.Label12.Text = "Akadem. Grad kurz"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.Location = New System.Drawing.Point(3, 133)
        Me.Label13.Margin = New System.Windows.Forms.Padding(3)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(112, 15)
        Me.Label13.TabIndex = 26
        Me.Label13.Text = "Akadem. Grad lang"
        '
        'txtAKGRLEN
        '
        Me.txtAKGRLEN.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAKGRLEN.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.txtAKGRLEN.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtAKGRLEN.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtAKGRLEN.Location = New System.Drawing.Point(125, 132)
        Me.txtAKGRLEN.Margin = New System.Windows.Forms.Padding(2)
        Me.txtAKGRLEN.MaxLength = 60
        Me.txtAKGRLEN.Name = "txtAKGRLEN"
        Me.txtAKGRLEN.Size = New System.Drawing.Size(155, 21)
        Me.txtAKGRLEN.TabIndex = 5
        '
        'txtATITKEN
        '
        Me.txtATITKEN.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtATITKEN.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtATITKEN.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.tabExtNew.SetColumnSpan(Me.txtATITKEN, 2)
        Me.txtATITKEN.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtATITKEN.Location = New System.Drawing.Point(410, 156)
        Me.txtATITKEN.Margin = New System.Windows.Forms.Padding(2)
        Me.txtATITKEN.MaxLength = 10
        Me.txtATITKEN.Name = "txtATITKEN"
        Me.txtATITKEN.Size = New System.Drawing.Size(151, 21)
        Me.txtATITKEN.TabIndex = 8
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.Location = New System.Drawing.Point(285, 157)
        Me.Label14.Margin = New System.Windows.Forms.Padding(3)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(79, 15)
        Me.Label14.TabIndex = 38
        Me.Label14.Text = "Amtstitel kurz"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.Location = New System.Drawing.Point(3, 157)
        Me.Label15.Margin = New System.Windows.Forms.Padding(3)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(81, 15)
        Me.Label15.TabIndex = 27
        Me.Label15.Text = "Amtstitel lang"
        '
        'txtATITLEN
        '
        Me.txtATITLEN.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtATITLEN.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtATITLEN.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtATITLEN.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtATITLEN.Location = New System.Drawing.Point(125, 156)
        Me.txtATITLEN.Margin = New System.Windows.Forms.Padding(2)
        Me.txtATITLEN.MaxLength = 60
        Me.txtATITLEN.Name = "txtATITLEN"
        Me.txtATITLEN.Size = New System.Drawing.Size(155, 21)
        Me.txtATITLEN.TabIndex = 7
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label21.Location = New System.Drawing.Point(285, 253)
        Me.Label21.Margin = New System.Windows.Forms.Padding(3)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(117, 15)
        Me.Label21.TabIndex = 40
        Me.Label21.Text = "Akadem. Grad2 kurz"
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label23.Location = New System.Drawing.Point(285, 277)
        Me.Label23.Margin = New System.Windows.Forms.Padding(3)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(87, 15)
        Me.Label23.TabIndex = 41
        Me.Label23.Text = "Berufstitel kurz"
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label25.Location = New System.Drawing.Point(285, 301)
        Me.Label25.Margin = New System.Windows.Forms.Padding(3)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(105, 15)
        Me.Label25.TabIndex = 42
        Me.Label25.Text = "Funktionstitel kurz"
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label22.Location = New System.Drawing.Point(3, 253)
        Me.Label22.Margin = New System.Windows.Forms.Padding(3)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(95, 18)
        Me.Label22.TabIndex = 30
        Me.Label22.Text = "Akadem. Grad2 lang"
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label24.Location = New System.Drawing.Point(3, 277)
        Me.Label24.Margin = New System.Windows.Forms.Padding(3)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(89, 15)
        Me.Label24.TabIndex = 32
        Me.Label24.Text = "Berufstitel lang"
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label26.Location = New System.Drawing.Point(3, 301)
        Me.Label26.Margin = New System.Windows.Forms.Padding(3)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(107, 15)
        Me.Label26.TabIndex = 33
        Me.Label26.Text = "Funktionstitel lang"
        '
        'txtAKGR2KEN
        '
        Me.txtAKGR2KEN.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAKGR2KEN.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtAKGR2KEN.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.tabExtNew.SetColumnSpan(Me.txtAKGR2KEN, 2)
        Me.txtAKGR2KEN.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtAKGR2KEN.Location = New System.Drawing.Point(410, 252)
        Me.txtAKGR2KEN.Margin = New System.Windows.Forms.Padding(2)
        Me.txtAKGR2KEN.MaxLength = 20
        Me.txtAKGR2KEN.Name = "txtAKGR2KEN"
        Me.txtAKGR2KEN.Size = New System.Drawing.Size(151, 21)
        Me.txtAKGR2KEN.TabIndex = 13
        '
        'txtBTITKEN
        '
        Me.txtBTITKEN.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBTITKEN.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtBTITKEN.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.tabExtNew.SetColumnSpan(Me.txtBTITKEN, 2)
        Me.txtBTITKEN.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBTITKEN.Location = New System.Drawing.Point(410, 276)
        Me.txtBTITKEN.Margin = New System.Windows.Forms.Padding(2)
        Me.txtBTITKEN.MaxLength = 10
        Me.txtBTITKEN.Name = "txtBTITKEN"
        Me.txtBTITKEN.Size = New System.Drawing.Size(151, 21)
        Me.txtBTITKEN.TabIndex = 15
        '
        'txtFTITKEN
        '
        Me.txtFTITKEN.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFTITKEN.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtFTITKEN.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.tabExtNew.SetColumnSpan(Me.txtFTITKEN, 2)
        Me.txtFTITKEN.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFTITKEN.Location = New System.Drawing.Point(410, 300)
        Me.txtFTITKEN.Margin = New System.Windows.Forms.Padding(2)
        Me.txtFTITKEN.MaxLength = 10
        Me.txtFTITKEN.Name = "txtFTITKEN"
        Me.txtFTITKEN.Size = New System.Drawing.Size(151, 21)
        Me.txtFTITKEN.TabIndex = 17
        '
        'txtAKGR2LEN
        '
        Me.txtAKGR2LEN.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAKGR2LEN.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtAKGR2LEN.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtAKGR2LEN.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtAKGR2LEN.Location = New System.Drawing.Point(125, 252)
        Me.txtAKGR2LEN.Margin = New System.Windows.Forms.Padding(2)
        Me.txtAKGR2LEN.MaxLength = 60
        Me.txtAKGR2LEN.Name = "txtAKGR2LEN"
        Me.txtAKGR2LEN.Size = New System.Drawing.Size(155, 21)
        Me.txtAKGR2LEN.TabIndex = 12
        '
        'txtBTITLEN
        '
        Me.txtBTITLEN.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBTITLEN.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtBTITLEN.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtBTITLEN.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBTITLEN.Location = New System.Drawing.Point(125, 276)
        Me.txtBTITLEN.Margin = New System.Windows.Forms.Padding(2)
        Me.txtBTITLEN.MaxLength = 60
        Me.txtBTITLEN.Name = "txtBTITLEN"
        Me.txtBTITLEN.Size = New System.Drawing.Size(155, 21)
        Me.txtBTITLEN.TabIndex = 14
        '
        'txtFTITLEN
        '
        Me.txtFTITLEN.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFTITLEN.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtFTITLEN.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtFTITLEN.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFTITLEN.Location = New System.Drawing.Point(125, 300)
        Me.txtFTITLEN.Margin = New System.Windows.Forms.Padding(2)
        Me.txtFTITLEN.MaxLength = 60
        Me.txtFTITLEN.Name = "txtFTITLEN"
        Me.txtFTITLEN.Size = New System.Drawing.Size(155, 21)
        Me.txtFTITLEN.TabIndex = 16
        '
        'datGebDat
        '
        Me.datGebDat.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.datGebDat.CustomFormat = "dd.MMMM.yyyy"
        Me.datGebDat.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.datGebDat.Location = New System.Drawing.Point(126, 181)
        Me.datGebDat.Name = "datGebDat"
        Me.datGebDat.Size = New System.Drawing.Size(153, 20)
        Me.datGebDat.TabIndex = 9
        '
        'cmbDSTNRKNewEx
        '
        Me.cmbDSTNRKNewEx.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbDSTNRKNewEx.BackColor = System.Drawing.Color.Khaki
        Me.tabExtNew.SetColumnSpan(Me.cmbDSTNRKNewEx, 2)
        Me.cmbDSTNRKNewEx.FormattingEnabled = True
        Me.cmbDSTNRKNewEx.Location = New System.Drawing.Point(410, 108)
        Me.cmbDSTNRKNewEx.Margin = New System.Windows.Forms.Padding(2)
        Me.cmbDSTNRKNewEx.MaxLength = 10
        Me.cmbDSTNRKNewEx.Name = "cmbDSTNRKNewEx"
        Me.cmbDSTNRKNewEx.Size = New System.Drawing.Size(151, 21)
        Me.cmbDSTNRKNewEx.TabIndex = 4
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label30.Location = New System.Drawing.Point(285, 109)
        Me.Label30.Margin = New System.Windows.Forms.Padding(3)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(73, 15)
        Me.Label30.TabIndex = 36
        Me.Label30.Text = "Dienststelle"
        '
        'cmbORGBEZNewExt
        '
        Me.cmbORGBEZNewExt.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbORGBEZNewExt.BackColor = System.Drawing.Color.Khaki
        Me.cmbORGBEZNewExt.FormattingEnabled = True
        Me.cmbORGBEZNewExt.Location = New System.Drawing.Point(125, 108)
        Me.cmbORGBEZNewExt.Margin = New System.Windows.Forms.Padding(2)
        Me.cmbORGBEZNewExt.MaxLength = 120
        Me.cmbORGBEZNewExt.Name = "cmbORGBEZNewExt"
        Me.cmbORGBEZNewExt.Size = New System.Drawing.Size(155, 21)
        Me.cmbORGBEZNewExt.TabIndex = 3
        '
        'tpPTyp
        '
        Me.tpPTyp.Controls.Add(Me.panPTyp)
        Me.tpPTyp.Location = New System.Drawing.Point(4, 22)
        Me.tpPTyp.Name = "tpPTyp"
        Me.tpPTyp.Padding = New System.Windows.Forms.Padding(3)
        Me.tpPTyp.Size = New System.Drawing.Size(563, 392)
        Me.tpPTyp.TabIndex = 3
        Me.tpPTyp.Text = "PersonTyp"
        Me.tpPTyp.UseVisualStyleBackColor = True
        '
        'panPTyp
        '
        Me.panPTyp.Controls.Add(Me.dgMitarbeitertypen)
        Me.panPTyp.Controls.Add(Me.cmdPTypCancel)
        Me.panPTyp.Controls.Add(Me.cmdPTypSave)
        Me.panPTyp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panPTyp.Location = New System.Drawing.Point(3, 3)
        Me.panPTyp.Name = "panPTyp"
        Me.panPTyp.Size = New System.Drawing.Size(557, 386)
        Me.panPTyp.TabIndex = 3
        '
        'dgMitarbeitertypen
        '
        Me.dgMitarbeitertypen.AllowUserToDeleteRows = False
        Me.dgMitarbeitertypen.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Cornsilk
        Me.dgMitarbeitertypen.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgMitarbeitertypen.BackgroundColor = System.Drawing.Color.White
        Me.dgMitarbeitertypen.BorderStyle = System.Windows.Forms.BorderStyle.None
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(CType(CType(252, Byte), Integer), CType(CType(185, Byte), Integer), CType(CType(151, Byte), Integer))
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(252, Byte), Integer), CType(CType(185, Byte), Integer), CType(CType(151, Byte), Integer))
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgMitarbeitertypen.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.Khaki
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgMitarbeitertypen.EnableHeadersVisualStyles = False
        Me.dgMitarbeitertypen.Location = New System.Drawing.Point(3, 0)
        Me.dgMitarbeitertypen.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.dgMitarbeitertypen.MultiSelect = False
        Me.dgMitarbeitertypen.Name = "dgMitarbeitertypen"
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgMitarbeitertypen.RowHeadersWidth = 25
        Me.dgMitarbeitertypen.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.dgMitarbeitertypen.ShowEditingIcon = False
        Me.dgMitarbeitertypen.Size = New System.Drawing.Size(551, 357)
        Me.dgMitarbeitertypen.TabIndex = 6
        '
        'cmdPTypCancel
        '
        Me.cmdPTypCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdPTypCancel.Enabled = False
        Me.cmdPTypCancel.Location = New System.Drawing.Point(414, 360)
        Me.cmdPTypCancel.Name = "cmdPTypCancel"
        Me.cmdPTypCancel.Size = New System.Drawing.Size(140, 23)
        Me.cmdPTypCancel.TabIndex = 2
        Me.cmdPTypCancel.Text = "Änderungen verwerfen"
        Me.cmdPTypCancel.UseVisualStyleBackColor = True
        '
        'cmdPTypSave
        '
        Me.cmdPTypSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdPTypSave.Enabled = False
        Me.cmdPTypSave.Image = CType(resources.GetObject("cmdPTypSave.Image"), System.Drawing.Image)
        Me.cmdPTypSave.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdPTypSave.Location = New System.Drawing.Point(323, 360)
        Me.cmdPTypSave.Name = "cmdPTypSave"
        Me.cmdPTypSave.Size = New System.Drawing.Size(85, 23)
        Me.cmdPTypSave.TabIndex = 1
        Me.cmdPTypSave.Text = "Speichern"
        Me.cmdPTypSave.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdPTypSave.UseVisualStyleBackColor = True
        '
        'panFlow
        '
        Me.panFlow.Controls.Add(Me.chkIPA)
        Me.panFlow.Controls.Add(Me.chkExtPers)
        Me.panFlow.Controls.Add(Me.chkPersTypen)
        Me.panFlow.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panFlow.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.panFlow.Location = New System.Drawing.Point(0, 0)
        Me.panFlow.Name = "panFlow"
        Me.panFlow.Size = New System.Drawing.Size(571, 36)
        Me.panFlow.TabIndex = 56
        '
        'chkIPA
        '
        Me.chkIPA.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkIPA.Checked = True
        Me.chkIPA.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkIPA.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold)
        Me.chkIPA.Location = New System.Drawing.Point(498, 3)
        Me.chkIPA.Name = "chkIPA"
        Me.chkIPA.Size = New System.Drawing.Size(70, 26)
        Me.chkIPA.TabIndex = 0
        Me.chkIPA.Text = "IPA"
        Me.chkIPA.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.chkIPA.UseVisualStyleBackColor = True
        '
        'chkExtPers
        '
        Me.chkExtPers.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkExtPers.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkExtPers.Location = New System.Drawing.Point(369, 3)
        Me.chkExtPers.Name = "chkExtPers"
        Me.chkExtPers.Size = New System.Drawing.Size(123, 26)
        Me.chkExtPers.TabIndex = 1
        Me.chkExtPers.Text = "Ext. Mitarbeiter"
        Me.chkExtPers.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.chkExtPers.UseVisualStyleBackColor = True
        '
        'chkPersTypen
        '
        Me.chkPersTypen.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkPersTypen.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkPersTypen.Location = New System.Drawing.Point(240, 3)
        Me.chkPersTypen.Name = "chkPersTypen"
        Me.chkPersTypen.Size = New System.Drawing.Size(123, 26)
        Me.chkPersTypen.TabIndex = 1
        Me.chkPersTypen.Text = "Mitarbeitertypen"
        Me.chkPersTypen.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.chkPersTypen.UseVisualStyleBackColor = True
        '
        'splMain
        '
        Me.splMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splMain.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.splMain.IsSplitterFixed = True
        Me.splMain.Location = New System.Drawing.Point(0, 0)
        Me.splMain.Name = "splMain"
        Me.splMain.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splMain.Panel1
        '
        Me.splMain.Panel1.Controls.Add(Me.panFlow)
        '
        'splMain.Panel2
        '
        Me.splMain.Panel2.Controls.Add(Me.tabMain)
        Me.splMain.Size = New System.Drawing.Size(571, 458)
        Me.splMain.SplitterDistance = 36
        Me.splMain.TabIndex = 57
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.DataPropertyName = "ID"
        Me.DataGridViewTextBoxColumn1.HeaderText = "ID"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.Width = 35
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.DataPropertyName = "Bezeichnung"
        Me.DataGridViewTextBoxColumn2.HeaderText = "Typ Bezeichnung"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.Width = 270
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn3.HeaderText = ""
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.ReadOnly = True
        '
        'FIPASelect
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(571, 458)
        Me.Controls.Add(Me.splMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FIPASelect"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Namen auswählen..."
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.tabMain.ResumeLayout(False)
        Me.tpIPA.ResumeLayout(False)
        Me.panIPA.ResumeLayout(False)
        Me.tpExtPers.ResumeLayout(False)
        Me.panExtPers.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        Me.panCommandsEx.ResumeLayout(False)
        Me.tpNewExtPers.ResumeLayout(False)
        Me.panNewExtPers.ResumeLayout(False)
        Me.tabExtNew.ResumeLayout(False)
        Me.tabExtNew.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        Me.FlowLayoutPanel2.ResumeLayout(False)
        Me.tpPTyp.ResumeLayout(False)
        Me.panPTyp.ResumeLayout(False)
        CType(Me.dgMitarbeitertypen, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panFlow.ResumeLayout(False)
        Me.splMain.Panel1.ResumeLayout(False)
        Me.splMain.Panel2.ResumeLayout(False)
        CType(Me.splMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splMain.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
