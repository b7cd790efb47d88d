<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucVersionAdmin
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.lblBereich = New System.Windows.Forms.Label()
        Me.cmbVersionRanges = New System.Windows.Forms.ComboBox()
        Me.dgVersion = New TORTERIO_DataGridView()
        Me.colVersion = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDesc = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colRKVId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colBestand = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colVersId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDeleted = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colFill = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lblVersionen = New System.Windows.Forms.Label()
        Me.cmbRKVIds = New System.Windows.Forms.ComboBox()
        Me.lblRKVId = New System.Windows.Forms.Label()
        Me.lbl = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.cmdNew = New System.Windows.Forms.Button()
        Me.cmdCopy = New System.Windows.Forms.Button()
        Me.cmdDelete = New System.Windows.Forms.Button()
        Me.cmdBestand = New System.Windows.Forms.Button()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.cmdEdit = New System.Windows.Forms.Button()
        Me.cmdVersionRelations = New System.Windows.Forms.Button()
        Me.btnRestore = New System.Windows.Forms.Button()
        CType(Me.dgVersion, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblBereich
        '
        Me.lblBereich.AutoSize = True
        Me.lblBereich.Location = New System.Drawing.Point(19, 52)
        Me.lblBereich.Name = "lblBereich"
        Me.lblBereich.Size = New System.Drawing.Size(43, 13)
        Me.lblBereich.TabIndex = 0
        Me.lblBereich.Text = "Bereich"
        '
        'cmbVersionRanges
        '
        Me.cmbVersionRanges.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVersionRanges.FormattingEnabled = True
        Me.cmbVersionRanges.Location = New System.Drawing.Point(78, 49)
        Me.cmbVersionRanges.Name = "cmbVersionRanges"
        Me.cmbVersionRanges.Size = New System.Drawing.Size(208, 21)
        Me.cmbVersionRanges.TabIndex = 1
        '
        'dgVersion
        '
        Me.dgVersion.AllowUserToAddRows = False
        Me.dgVersion.AllowUserToDeleteRows = False
        Me.dgVersion.AllowUserToResizeRows = False
        Me.dgVersion.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgVersion.BackgroundColor = System.Drawing.Color.White
        Me.dgVersion.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgVersion.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleHorizontal
        Me.dgVersion.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.dgVersion.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgVersion.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colVersion, Me.colName, Me.colDesc, Me.colRKVId, Me.colBestand, Me.colVersId, Me.colDeleted, Me.colFill})
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle8.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Arial", 9.0!)
        DataGridViewCellStyle8.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(32, Byte), Integer))
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(121, Byte), Integer), CType(CType(255, Byte), Integer))
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.Color.White
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgVersion.DefaultCellStyle = DataGridViewCellStyle8
        Me.dgVersion.EnableHeadersVisualStyles = False
        Me.dgVersion.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.dgVersion.GridColor = System.Drawing.Color.White
        Me.dgVersion.Location = New System.Drawing.Point(18, 149)
        Me.dgVersion.Name = "dgVersion"
        Me.dgVersion.RowHeadersVisible = False
        Me.dgVersion.RowHeadersWidth = 21
        Me.dgVersion.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgVersion.Size = New System.Drawing.Size(504, 326)
        Me.dgVersion.TabIndex = 2
        '
        'colVersion
        '
        Me.colVersion.DataPropertyName = "Version"
        Me.colVersion.HeaderText = "Version"
        Me.colVersion.Name = "colVersion"
        Me.colVersion.ReadOnly = True
        Me.colVersion.Width = 60
        '
        'colName
        '
        Me.colName.DataPropertyName = "NAME"
        Me.colName.HeaderText = "Name"
        Me.colName.Name = "colName"
        Me.colName.ReadOnly = True
        Me.colName.Width = 110
        '
        'colDesc
        '
        Me.colDesc.DataPropertyName = "Beschreibung"
        Me.colDesc.HeaderText = "Beschreibung"
        Me.colDesc.Name = "colDesc"
        Me.colDesc.ReadOnly = True
        Me.colDesc.Width = 180
        '
        'colRKVId
        '
        Me.colRKVId.DataPropertyName = "RKV_ID"
        Me.colRKVId.HeaderText = "RKV-Id"
        Me.colRKVId.Name = "colRKVId"
        Me.colRKVId.ReadOnly = True
        Me.colRKVId.Visible = False
        Me.colRKVId.Width = 80
        '
        'colBestand
        '
        Me.colBestand.DataPropertyName = "Bestand"
        Me.colBestand.HeaderText = "Bestand"
        Me.colBestand.Name = "colBestand"
        Me.colBestand.ReadOnly = True
        Me.colBestand.Width = 65
        '
        'colVersId
        '
        Me.colVersId.DataPropertyName = "ID"
        Me.colVersId.HeaderText = "VersionID"
        Me.colVersId.Name = "colVersId"
        Me.colVersId.ReadOnly = True
        Me.colVersId.Visible = False
        '
        'colDeleted
        '
        Me.colDeleted.DataPropertyName = "Inactive"
        Me.colDeleted.HeaderText = "Gelöscht"
        Me.colDeleted.Name = "colDeleted"
        Me.colDeleted.ReadOnly = True
        Me.colDeleted.Visible = False
        '
        'colFill
        '
        Me.colFill.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colFill.HeaderText = ""
        Me.colFill.Name = "colFill"
        Me.colFill.ReadOnly = True
        '
        'lblVersionen
        '
        Me.lblVersionen.AutoSize = True
        Me.lblVersionen.Location = New System.Drawing.Point(15, 121)
        Me.lblVersionen.Name = "lblVersionen"
        Me.lblVersionen.Size = New System.Drawing.Size(54, 13)
        Me.lblVersionen.TabIndex = 0
        Me.lblVersionen.Text = "Versionen"
        '
        'cmbRKVIds
        '
        Me.cmbRKVIds.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbRKVIds.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRKVIds.FormattingEnabled = True
        Me.cmbRKVIds.Location = New System.Drawing.Point(78, 76)
        Me.cmbRKVIds.Name = "cmbRKVIds"
        Me.cmbRKVIds.Size = New System.Drawing.Size(444, 21)
        Me.cmbRKVIds.TabIndex = 3
        '
        'lblRKVId
        '
        Me.lblRKVId.AutoSize = True
        Me.lblRKVId.Location = New System.Drawing.Point(19, 79)
        Me.lblRKVId.Name = "lblRKVId"
        Me.lblRKVId.Size = New System.Drawing.Size(41, 13)
        Me.lblRKVId.TabIndex = 0
        Me.lblRKVId.Text = "RKV-Id"
        '
        'lbl
        '
        Me.lbl.AutoSize = True
        Me.lbl.Font = New System.Drawing.Font("Arial", 12.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl.Location = New System.Drawing.Point(15, 8)
        Me.lbl.Name = "lbl"
        Me.lbl.Size = New System.Drawing.Size(159, 18)
        Me.lbl.TabIndex = 4
        Me.lbl.Text = "Versionsverwaltung"
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(121, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Panel1.Location = New System.Drawing.Point(3, 33)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(635, 3)
        Me.Panel1.TabIndex = 5
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel2.BackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(121, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Panel2.Location = New System.Drawing.Point(3, 106)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(635, 3)
        Me.Panel2.TabIndex = 5
        '
        'cmdNew
        '
        Me.cmdNew.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdNew.Enabled = False
        Me.cmdNew.Location = New System.Drawing.Point(528, 149)
        Me.cmdNew.Name = "cmdNew"
        Me.cmdNew.Size = New System.Drawing.Size(99, 23)
        Me.cmdNew.TabIndex = 6
        Me.cmdNew.Tag = "0"
        Me.cmdNew.Text = "Neu"
        Me.cmdNew.UseVisualStyleBackColor = True
        '
        'cmdCopy
        '
        Me.cmdCopy.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCopy.Enabled = False
        Me.cmdCopy.Location = New System.Drawing.Point(528, 178)
        Me.cmdCopy.Name = "cmdCopy"
        Me.cmdCopy.Size = New System.Drawing.Size(99, 23)
        Me.cmdCopy.TabIndex = 7
        Me.cmdCopy.Tag = "0"
        Me.cmdCopy.Text = "Kopieren"
        Me.cmdCopy.UseVisualStyleBackColor = True
        '
        'cmdDelete
        '
        Me.cmdDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDelete.Enabled = False
        Me.cmdDelete.Location = New System.Drawing.Point(528, 207)
        Me.cmdDelete.Name = "cmdDelete"
        Me.cmdDelete.Size = New System.Drawing.Size(99, 23)
        Me.cmdDelete.TabIndex = 8
        Me.cmdDelete.Tag = "0"
        Me.cmdDelete.Text = "Löschen"
        Me.cmdDelete.UseVisualStyleBackColor = True
        '
        'cmdBestand
        '
        Me.cmdBestand.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBestand.Enabled = False
        Me.cmdBestand.Location = New System.Drawing.Point(528, 328)
        Me.cmdBestand.Name = "cmdBestand"
        Me.cmdBestand.Size = New System.Drawing.Size(99, 23)
        Me.cmdBestand.TabIndex = 9
        Me.cmdBestand.Tag = "0"
        Me.cmdBestand.Text = "Bestand"
        Me.cmdBestand.UseVisualStyleBackColor = True
        '
        'Panel3
        '
        Me.Panel3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel3.BackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(121, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Panel3.Location = New System.Drawing.Point(3, 481)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(635, 3)
        Me.Panel3.TabIndex = 5
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.Location = New System.Drawing.Point(528, 490)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(99, 23)
        Me.cmdClose.TabIndex = 10
        Me.cmdClose.Text = "Schließen"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'cmdEdit
        '
        Me.cmdEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdEdit.Enabled = False
        Me.cmdEdit.Location = New System.Drawing.Point(528, 236)
        Me.cmdEdit.Name = "cmdEdit"
        Me.cmdEdit.Size = New System.Drawing.Size(99, 23)
        Me.cmdEdit.TabIndex = 9
        Me.cmdEdit.Tag = "0"
        Me.cmdEdit.Text = "Bearbeiten"
        Me.cmdEdit.UseVisualStyleBackColor = True
        '
        'cmdVersionRelations
        '
        Me.cmdVersionRelations.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdVersionRelations.Location = New System.Drawing.Point(528, 357)
        Me.cmdVersionRelations.Name = "cmdVersionRelations"
        Me.cmdVersionRelations.Size = New System.Drawing.Size(99, 23)
        Me.cmdVersionRelations.TabIndex = 11
        Me.cmdVersionRelations.Text = "Beziehungen"
        Me.cmdVersionRelations.UseVisualStyleBackColor = True
        '
        'btnRestore
        '
        Me.btnRestore.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRestore.Enabled = False
        Me.btnRestore.Location = New System.Drawing.Point(528, 265)
        Me.btnRestore.Name = "btnRestore"
        Me.btnRestore.Size = New System.Drawing.Size(99, 23)
        Me.btnRestore.TabIndex = 12
        Me.btnRestore.Tag = "0"
        Me.btnRestore.Text = "Wiederherstellen"
        Me.btnRestore.UseVisualStyleBackColor = True
        Me.btnRestore.Visible = False
        '
        'ucVersionAdmin
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.btnRestore)
        Me.Controls.Add(Me.cmdVersionRelations)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdEdit)
        Me.Controls.Add(Me.cmdBestand)
        Me.Controls.Add(Me.cmdDelete)
        Me.Controls.Add(Me.cmdCopy)
        Me.Controls.Add(Me.cmdNew)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lbl)
        Me.Controls.Add(Me.cmbRKVIds)
        Me.Controls.Add(Me.dgVersion)
        Me.Controls.Add(Me.cmbVersionRanges)
        Me.Controls.Add(Me.lblVersionen)
        Me.Controls.Add(Me.lblRKVId)
        Me.Controls.Add(Me.lblBereich)
        Me.Name = "ucVersionAdmin"
        Me.Size = New System.Drawing.Size(641, 518)
        CType(Me.dgVersion, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblBereich As System.Windows.Forms.Label
    Friend WithEvents cmbVersionRanges As System.Windows.Forms.ComboBox
    Friend WithEvents dgVersion As TORTERIO_DataGridView
    Friend WithEvents lblVersionen As System.Windows.Forms.Label
    Friend WithEvents cmbRKVIds As System.Windows.Forms.ComboBox
    Friend WithEvents lblRKVId As System.Windows.Forms.Label
    Friend WithEvents lbl As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents cmdNew As System.Windows.Forms.Button
    Friend WithEvents cmdCopy As System.Windows.Forms.Button
    Friend WithEvents cmdDelete As System.Windows.Forms.Button
    Friend WithEvents cmdBestand As System.Windows.Forms.Button
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents cmdEdit As System.Windows.Forms.Button
    Friend WithEvents cmdVersionRelations As System.Windows.Forms.Button
    Friend WithEvents btnRestore As Button
    Friend WithEvents colVersion As DataGridViewTextBoxColumn
    Friend WithEvents colName As DataGridViewTextBoxColumn
    Friend WithEvents colDesc As DataGridViewTextBoxColumn
    Friend WithEvents colRKVId As DataGridViewTextBoxColumn
    Friend WithEvents colBestand As DataGridViewCheckBoxColumn
    Friend WithEvents colVersId As DataGridViewTextBoxColumn
    Friend WithEvents colDeleted As DataGridViewCheckBoxColumn
    Friend WithEvents colFill As DataGridViewTextBoxColumn
End Class
