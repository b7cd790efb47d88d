<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FCompanyList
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
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FCompanyList))
        Me.dgInv = New System.Windows.Forms.DataGridView()
        Me.colReport = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colGewerk = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLiegenschaft = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFirma = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colUIDNummer = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colOrt = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPLZ = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAdresse = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colHandy = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colTel = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFax = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colEmail = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAnspr1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAnspr2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colZahlun = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colBemerkung = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colKommentar = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colurl = New System.Windows.Forms.DataGridViewLinkColumn()
        Me.colAenderung = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAenderungVon = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colSpan = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAutoid = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbLiegenschaft = New System.Windows.Forms.ComboBox()
        Me.chkgeloescht = New System.Windows.Forms.CheckBox()
        Me.picFilter = New System.Windows.Forms.PictureBox()
        Me.txtFilter = New System.Windows.Forms.TextBox()
        Me.lblFilter = New System.Windows.Forms.Label()
        Me.cmnuFilter = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuOpLike = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAllCells = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        CType(Me.dgInv, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picFilter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmnuFilter.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgInv
        '
        Me.dgInv.AllowUserToAddRows = False
        Me.dgInv.AllowUserToDeleteRows = False
        Me.dgInv.AllowUserToOrderColumns = True
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(253, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(223, Byte), Integer))
        Me.dgInv.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.dgInv.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgInv.BackgroundColor = System.Drawing.Color.White
        Me.dgInv.BorderStyle = System.Windows.Forms.BorderStyle.None
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(CType(CType(252, Byte), Integer), CType(CType(185, Byte), Integer), CType(CType(151, Byte), Integer))
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgInv.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.dgInv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgInv.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colReport, Me.colGewerk, Me.colLiegenschaft, Me.colFirma, Me.colUIDNummer, Me.colOrt, Me.colPLZ, Me.colAdresse, Me.colHandy, Me.colTel, Me.colFax, Me.colEmail, Me.colAnspr1, Me.colAnspr2, Me.colZahlun, Me.colBemerkung, Me.colKommentar, Me.colurl, Me.colAenderung, Me.colAenderungVon, Me.colSpan, Me.colAutoid})
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.Khaki
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgInv.DefaultCellStyle = DataGridViewCellStyle3
        Me.dgInv.EnableHeadersVisualStyles = False
        Me.dgInv.Location = New System.Drawing.Point(12, 40)
        Me.dgInv.MultiSelect = False
        Me.dgInv.Name = "dgInv"
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgInv.RowHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.dgInv.RowHeadersWidth = 25
        Me.dgInv.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgInv.Size = New System.Drawing.Size(735, 342)
        Me.dgInv.TabIndex = 1
        '
        'colReport
        '
        Me.colReport.HeaderText = ""
        Me.colReport.Name = "colReport"
        Me.colReport.Width = 20
        '
        'colGewerk
        '
        Me.colGewerk.DataPropertyName = "gewerk"
        Me.colGewerk.HeaderText = "Gewerk"
        Me.colGewerk.Name = "colGewerk"
        Me.colGewerk.ReadOnly = True
        '
        'colLiegenschaft
        '
        Me.colLiegenschaft.DataPropertyName = "wirtschaftskoerper"
        Me.colLiegenschaft.HeaderText = "Liegenschaft"
        Me.colLiegenschaft.MaxInputLength = 200
        Me.colLiegenschaft.Name = "colLiegenschaft"
        Me.colLiegenschaft.ReadOnly = True
        Me.colLiegenschaft.Width = 180
        '
        'colFirma
        '
        Me.colFirma.DataPropertyName = "firma"
        Me.colFirma.HeaderText = "Firma"
        Me.colFirma.Name = "colFirma"
        Me.colFirma.ReadOnly = True
        Me.colFirma.Width = 180
        '
        'colUIDNummer
        '
        Me.colUIDNummer.DataPropertyName = "uidnummer"
        Me.colUIDNummer.HeaderText = "UID"
        Me.colUIDNummer.MaxInputLength = 50
        Me.colUIDNummer.Name = "colUIDNummer"
        Me.colUIDNummer.ReadOnly = True
        Me.colUIDNummer.Width = 80
        '
        'colOrt
        '
        Me.colOrt.DataPropertyName = "Ort"
        Me.colOrt.HeaderText = "Ort"
        Me.colOrt.Name = "colOrt"
        Me.colOrt.ReadOnly = True
        '
        'colPLZ
        '
        Me.colPLZ.DataPropertyName = "plz"
        Me.colPLZ.HeaderText = "PLZ"
        Me.colPLZ.Name = "colPLZ"
        Me.colPLZ.ReadOnly = True
        Me.colPLZ.Width = 70
        '
        'colAdresse
        '
        Me.colAdresse.DataPropertyName = "Adresse"
        Me.colAdresse.HeaderText = "Adresse"
        Me.colAdresse.Name = "colAdresse"
        Me.colAdresse.ReadOnly = True
        Me.colAdresse.Width = 150
        '
        'colHandy
        '
        Me.colHandy.DataPropertyName = "Handy"
        Me.colHandy.HeaderText = "Handy"
        Me.colHandy.Name = "colHandy"
        Me.colHandy.ReadOnly = True
        '
        'colTel
        '
        Me.colTel.DataPropertyName = "Tel"
        Me.colTel.HeaderText = "Telefon"
        Me.colTel.Name = "colTel"
        Me.colTel.ReadOnly = True
        '
        'colFax
        '
        Me.colFax.DataPropertyName = "fax"
        Me.colFax.HeaderText = "Faxnr."
        Me.colFax.Name = "colFax"
        Me.colFax.ReadOnly = True
        '
        'colEmail
        '
        Me.colEmail.DataPropertyName = "email"
        Me.colEmail.HeaderText = "Email"
        Me.colEmail.Name = "colEmail"
        Me.colEmail.ReadOnly = True
        Me.colEmail.Width = 150
        '
        'colAnspr1
        '
        Me.colAnspr1.DataPropertyName = "ansp1"
        Me.colAnspr1.HeaderText = "Ansprechpartner 1"
        Me.colAnspr1.Name = "colAnspr1"
        Me.colAnspr1.ReadOnly = True
        Me.colAnspr1.Width = 170
        '
        'colAnspr2
        '
        Me.colAnspr2.DataPropertyName = "ansp2"
        Me.colAnspr2.HeaderText = "Ansprechpartner 2"
        Me.colAnspr2.Name = "colAnspr2"
        Me.colAnspr2.ReadOnly = True
        Me.colAnspr2.Width = 170
        '
        'colZahlun
        '
        Me.colZahlun.DataPropertyName = "Zahlungsbedingungen"
        Me.colZahlun.HeaderText = "Zahlungsbedingung"
        Me.colZahlun.Name = "colZahlun"
        Me.colZahlun.ReadOnly = True
        Me.colZahlun.Width = 120
        '
        'colBemerkung
        '
        Me.colBemerkung.DataPropertyName = "Bemerkung"
        Me.colBemerkung.HeaderText = "Bemerkung"
        Me.colBemerkung.Name = "colBemerkung"
        Me.colBemerkung.ReadOnly = True
        '
        'colKommentar
        '
        Me.colKommentar.DataPropertyName = "kommentar"
        Me.colKommentar.HeaderText = "Kommentar"
        Me.colKommentar.Name = "colKommentar"
        Me.colKommentar.ReadOnly = True
        '
        'colurl
        '
        Me.colurl.DataPropertyName = "homepage"
        Me.colurl.HeaderText = "Homepage"
        Me.colurl.Name = "colurl"
        Me.colurl.ReadOnly = True
        '
        'colAenderung
        '
        Me.colAenderung.DataPropertyName = "chdat"
        Me.colAenderung.HeaderText = "letzte Änderung"
        Me.colAenderung.Name = "colAenderung"
        Me.colAenderung.ReadOnly = True
        '
        'colAenderungVon
        '
        Me.colAenderungVon.DataPropertyName = "chuid"
        Me.colAenderungVon.HeaderText = "Änderung von"
        Me.colAenderungVon.Name = "colAenderungVon"
        Me.colAenderungVon.ReadOnly = True
        '
        'colSpan
        '
        Me.colSpan.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colSpan.HeaderText = ""
        Me.colSpan.Name = "colSpan"
        '
        'colAutoid
        '
        Me.colAutoid.DataPropertyName = "autoid"
        Me.colAutoid.HeaderText = "autoid"
        Me.colAutoid.Name = "colAutoid"
        Me.colAutoid.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(14, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(29, 13)
        Me.Label1.TabIndex = 29
        Me.Label1.Text = "Filter"
        '
        'cmbLiegenschaft
        '
        Me.cmbLiegenschaft.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbLiegenschaft.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLiegenschaft.FormattingEnabled = True
        Me.cmbLiegenschaft.Location = New System.Drawing.Point(49, 12)
        Me.cmbLiegenschaft.Name = "cmbLiegenschaft"
        Me.cmbLiegenschaft.Size = New System.Drawing.Size(411, 21)
        Me.cmbLiegenschaft.TabIndex = 28
        '
        'chkgeloescht
        '
        Me.chkgeloescht.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkgeloescht.AutoSize = True
        Me.chkgeloescht.Location = New System.Drawing.Point(12, 388)
        Me.chkgeloescht.Name = "chkgeloescht"
        Me.chkgeloescht.Size = New System.Drawing.Size(118, 17)
        Me.chkgeloescht.TabIndex = 27
        Me.chkgeloescht.Text = "gelöschte anzeigen"
        Me.chkgeloescht.UseVisualStyleBackColor = True
        '
        'picFilter
        '
        Me.picFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picFilter.BackColor = System.Drawing.Color.WhiteSmoke
        Me.picFilter.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picFilter.Image = CType(resources.GetObject("picFilter.Image"), System.Drawing.Image)
        Me.picFilter.Location = New System.Drawing.Point(725, 12)
        Me.picFilter.Name = "picFilter"
        Me.picFilter.Size = New System.Drawing.Size(22, 22)
        Me.picFilter.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picFilter.TabIndex = 26
        Me.picFilter.TabStop = False
        '
        'txtFilter
        '
        Me.txtFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFilter.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFilter.ForeColor = System.Drawing.Color.Gray
        Me.txtFilter.Location = New System.Drawing.Point(550, 12)
        Me.txtFilter.Name = "txtFilter"
        Me.txtFilter.Size = New System.Drawing.Size(176, 22)
        Me.txtFilter.TabIndex = 24
        Me.txtFilter.Text = "Suchtext hier eingeben..."
        '
        'lblFilter
        '
        Me.lblFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFilter.AutoSize = True
        Me.lblFilter.Font = New System.Drawing.Font("Arial", 9.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFilter.ForeColor = System.Drawing.Color.MidnightBlue
        Me.lblFilter.Location = New System.Drawing.Point(475, 16)
        Me.lblFilter.Name = "lblFilter"
        Me.lblFilter.Size = New System.Drawing.Size(46, 15)
        Me.lblFilter.TabIndex = 25
        Me.lblFilter.Text = "Anzahl"
        '
        'cmnuFilter
        '
        Me.cmnuFilter.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpLike, Me.ToolStripSeparator1, Me.mnuAllCells})
        Me.cmnuFilter.Name = "cmnuFilter"
        Me.cmnuFilter.Size = New System.Drawing.Size(215, 54)
        '
        'mnuOpLike
        '
        Me.mnuOpLike.Checked = True
        Me.mnuOpLike.CheckOnClick = True
        Me.mnuOpLike.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuOpLike.Name = "mnuOpLike"
        Me.mnuOpLike.Size = New System.Drawing.Size(214, 22)
        Me.mnuOpLike.Text = "Teil des Feldes vergleichen"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(211, 6)
        '
        'mnuAllCells
        '
        Me.mnuAllCells.Checked = True
        Me.mnuAllCells.CheckOnClick = True
        Me.mnuAllCells.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuAllCells.Name = "mnuAllCells"
        Me.mnuAllCells.Size = New System.Drawing.Size(214, 22)
        Me.mnuAllCells.Text = "Alle Felder"
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Enabled = False
        Me.cmdOK.Location = New System.Drawing.Point(591, 388)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 30
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(672, 388)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 30
        Me.cmdCancel.Text = "&Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'FCompanyList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(759, 423)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmbLiegenschaft)
        Me.Controls.Add(Me.chkgeloescht)
        Me.Controls.Add(Me.picFilter)
        Me.Controls.Add(Me.txtFilter)
        Me.Controls.Add(Me.lblFilter)
        Me.Controls.Add(Me.dgInv)
        Me.Name = "FCompanyList"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Firmenauswahl..."
        CType(Me.dgInv, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picFilter, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmnuFilter.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents dgInv As System.Windows.Forms.DataGridView
    Friend WithEvents colReport As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colGewerk As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colLiegenschaft As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colFirma As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colUIDNummer As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colOrt As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPLZ As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colAdresse As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colHandy As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colTel As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colFax As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colEmail As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colAnspr1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colAnspr2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colZahlun As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colBemerkung As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colKommentar As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colurl As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents colAenderung As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colAenderungVon As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colSpan As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colAutoid As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbLiegenschaft As System.Windows.Forms.ComboBox
    Friend WithEvents chkgeloescht As System.Windows.Forms.CheckBox
    Friend WithEvents picFilter As System.Windows.Forms.PictureBox
    Friend WithEvents txtFilter As System.Windows.Forms.TextBox
    Friend WithEvents lblFilter As System.Windows.Forms.Label
    Friend WithEvents cmnuFilter As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuOpLike As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAllCells As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
End Class
