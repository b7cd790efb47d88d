<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FAddExternePerson
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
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
        Me.tabExtNew.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.FlowLayoutPanel2.SuspendLayout()
        Me.SuspendLayout()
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
        Me.tabExtNew.Size = New System.Drawing.Size(555, 404)
        Me.tabExtNew.TabIndex = 1
        '
        'Panel5
        '
        Me.Panel5.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel5.BackColor = Global.TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.tabExtNew.SetColumnSpan(Me.Panel5, 5)
        Me.Panel5.Location = New System.Drawing.Point(3, 27)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(549, 3)
        Me.Panel5.TabIndex = 21
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabExtNew.SetColumnSpan(Me.FlowLayoutPanel1, 2)
        Me.FlowLayoutPanel1.Controls.Add(Me.optWeib)
        Me.FlowLayoutPanel1.Controls.Add(Me.optMann)
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(400, 178)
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
        Me.lblNewExternal.Font = New System.Drawing.Font("Arial", 11.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle))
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
        Me.txtVNAMEN.Size = New System.Drawing.Size(273, 21)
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
        Me.txtFNAMEN.Size = New System.Drawing.Size(273, 21)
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
        Me.txtPNREN.BackColor = Global.TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.InfoColor
        Me.txtPNREN.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPNREN.Location = New System.Drawing.Point(125, 36)
        Me.txtPNREN.Margin = New System.Windows.Forms.Padding(2)
        Me.txtPNREN.Name = "txtPNREN"
        Me.txtPNREN.ReadOnly = True
        Me.txtPNREN.Size = New System.Drawing.Size(147, 21)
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
        Me.Label19.Location = New System.Drawing.Point(277, 181)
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
        Me.datEinEN.Size = New System.Drawing.Size(271, 20)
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
        Me.cmbPersType.Size = New System.Drawing.Size(147, 21)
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
        Me.FlowLayoutPanel2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabExtNew.SetColumnSpan(Me.FlowLayoutPanel2, 5)
        Me.FlowLayoutPanel2.Controls.Add(Me.cmdCancelEN)
        Me.FlowLayoutPanel2.Controls.Add(Me.cmdOKEN)
        Me.FlowLayoutPanel2.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.FlowLayoutPanel2.Location = New System.Drawing.Point(0, 361)
        Me.FlowLayoutPanel2.Margin = New System.Windows.Forms.Padding(0)
        Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
        Me.FlowLayoutPanel2.Size = New System.Drawing.Size(555, 33)
        Me.FlowLayoutPanel2.TabIndex = 19
        '
        'cmdCancelEN
        '
        Me.cmdCancelEN.Location = New System.Drawing.Point(477, 3)
        Me.cmdCancelEN.Name = "cmdCancelEN"
        Me.cmdCancelEN.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancelEN.TabIndex = 1
        Me.cmdCancelEN.Text = "&Abbrechen"
        Me.cmdCancelEN.UseVisualStyleBackColor = True
        '
        'cmdOKEN
        '
        Me.cmdOKEN.Image = Global.TORTERIO.BLL.My.Resources.Resources.icon_save
        Me.cmdOKEN.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdOKEN.Location = New System.Drawing.Point(386, 3)
        Me.cmdOKEN.Name = "cmdOKEN"
        Me.cmdOKEN.Size = New System.Drawing.Size(85, 23)
        Me.cmdOKEN.TabIndex = 0
        Me.cmdOKEN.Text = "&Speichern"
        Me.cmdOKEN.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdOKEN.UseVisualStyleBackColor = True
        '
        'Panel6
        '
        Me.Panel6.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel6.BackColor = Global.TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.tabExtNew.SetColumnSpan(Me.Panel6, 5)
        Me.Panel6.Location = New System.Drawing.Point(3, 349)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(549, 3)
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
        Me.datAusEN.Size = New System.Drawing.Size(271, 20)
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
        Me.txtAKGRKEN.Location = New System.Drawing.Point(402, 132)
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
        Me.Label12.Location = New System.Drawing.Point(277, 133)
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
        Me.txtAKGRLEN.Size = New System.Drawing.Size(147, 21)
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
        Me.txtATITKEN.Location = New System.Drawing.Point(402, 156)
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
        Me.Label14.Location = New System.Drawing.Point(277, 157)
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
        Me.txtATITLEN.Size = New System.Drawing.Size(147, 21)
        Me.txtATITLEN.TabIndex = 7
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label21.Location = New System.Drawing.Point(277, 253)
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
        Me.Label23.Location = New System.Drawing.Point(277, 277)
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
        Me.Label25.Location = New System.Drawing.Point(277, 301)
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
        Me.txtAKGR2KEN.Location = New System.Drawing.Point(402, 252)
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
        Me.txtBTITKEN.Location = New System.Drawing.Point(402, 276)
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
        Me.txtFTITKEN.Location = New System.Drawing.Point(402, 300)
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
        Me.txtAKGR2LEN.Size = New System.Drawing.Size(147, 21)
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
        Me.txtBTITLEN.Size = New System.Drawing.Size(147, 21)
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
        Me.txtFTITLEN.Size = New System.Drawing.Size(147, 21)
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
        Me.datGebDat.Size = New System.Drawing.Size(145, 20)
        Me.datGebDat.TabIndex = 9
        Me.datGebDat.Value = New Date(1900, 1, 1, 12, 0, 0, 0)
        '
        'cmbDSTNRKNewEx
        '
        Me.cmbDSTNRKNewEx.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbDSTNRKNewEx.BackColor = System.Drawing.Color.Khaki
        Me.tabExtNew.SetColumnSpan(Me.cmbDSTNRKNewEx, 2)
        Me.cmbDSTNRKNewEx.FormattingEnabled = True
        Me.cmbDSTNRKNewEx.Location = New System.Drawing.Point(402, 108)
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
        Me.Label30.Location = New System.Drawing.Point(277, 109)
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
        Me.cmbORGBEZNewExt.Size = New System.Drawing.Size(147, 21)
        Me.cmbORGBEZNewExt.TabIndex = 3
        '
        'FAddExternePerson
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(555, 404)
        Me.Controls.Add(Me.tabExtNew)
        Me.Name = "FAddExternePerson"
        Me.Text = "Externe Person hinzufügen"
        Me.tabExtNew.ResumeLayout(False)
        Me.tabExtNew.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        Me.FlowLayoutPanel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tabExtNew As TableLayoutPanel
    Friend WithEvents Panel5 As Panel
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents optWeib As RadioButton
    Friend WithEvents optMann As RadioButton
    Friend WithEvents lblNewExternal As Label
    Friend WithEvents txtVNAMEN As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents txtFNAMEN As TextBox
    Friend WithEvents Label16 As Label
    Friend WithEvents txtPNREN As TextBox
    Friend WithEvents Label18 As Label
    Friend WithEvents Label19 As Label
    Friend WithEvents Label20 As Label
    Friend WithEvents datEinEN As DateTimePicker
    Friend WithEvents cmbPersType As ComboBox
    Friend WithEvents Label27 As Label
    Friend WithEvents FlowLayoutPanel2 As FlowLayoutPanel
    Friend WithEvents cmdCancelEN As Button
    Friend WithEvents cmdOKEN As Button
    Friend WithEvents Panel6 As Panel
    Friend WithEvents Label28 As Label
    Friend WithEvents datAusEN As DateTimePicker
    Friend WithEvents Label29 As Label
    Friend WithEvents txtAKGRKEN As TextBox
    Friend WithEvents Label12 As Label
    Friend WithEvents Label13 As Label
    Friend WithEvents txtAKGRLEN As TextBox
    Friend WithEvents txtATITKEN As TextBox
    Friend WithEvents Label14 As Label
    Friend WithEvents Label15 As Label
    Friend WithEvents txtATITLEN As TextBox
    Friend WithEvents Label21 As Label
    Friend WithEvents Label23 As Label
    Friend WithEvents Label25 As Label
    Friend WithEvents Label22 As Label
    Friend WithEvents Label24 As Label
    Friend WithEvents Label26 As Label
    Friend WithEvents txtAKGR2KEN As TextBox
    Friend WithEvents txtBTITKEN As TextBox
    Friend WithEvents txtFTITKEN As TextBox
    Friend WithEvents txtAKGR2LEN As TextBox
    Friend WithEvents txtBTITLEN As TextBox
    Friend WithEvents txtFTITLEN As TextBox
    Friend WithEvents datGebDat As DateTimePicker
    Friend WithEvents cmbDSTNRKNewEx As ComboBox
    Friend WithEvents Label30 As Label
    Friend WithEvents cmbORGBEZNewExt As ComboBox
End Class
