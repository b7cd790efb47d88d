<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FInventarUebersicht
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FInventarUebersicht))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.dgInventar = New TORTERIO_DataGridView()
        Me.colName = New TORTERIO_LinkColumn()
        Me.colDel = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colautoid = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFill = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lbUeberschrift = New System.Windows.Forms.Label()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.cbQuartal = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cbJahr = New System.Windows.Forms.ComboBox()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.hlp = New TORTERIO.BLL.TORTERIOHelpProvider()
        Me.cmbObjekt = New System.Windows.Forms.ComboBox()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.dgInventar, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.BackColor = System.Drawing.SystemColors.Window
        Me.TableLayoutPanel1.ColumnCount = 5
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 85.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 92.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 44.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.dgInventar, 1, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.lbUeberschrift, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdClose, 4, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdAdd, 4, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel1, 0, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel2, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.cbQuartal, 2, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.Label1, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.Label2, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.cbJahr, 2, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdHelp, 4, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.cmbObjekt, 4, 2)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 7
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(536, 303)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'dgInventar
        '
        Me.dgInventar.AllowDrop = True
        Me.dgInventar.AllowUserToAddRows = False
        Me.dgInventar.AllowUserToDeleteRows = False
        Me.dgInventar.AllowUserToOrderColumns = True
        Me.dgInventar.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(253, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(223, Byte), Integer))
        Me.dgInventar.BorderStyle = System.Windows.Forms.BorderStyle.None
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(CType(CType(252, Byte), Integer), CType(CType(185, Byte), Integer), CType(CType(151, Byte), Integer))
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgInventar.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgInventar.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colName, Me.colDel, Me.colautoid, Me.colFill})
        Me.TableLayoutPanel1.SetColumnSpan(Me.dgInventar, 4)
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.Khaki
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgInventar.DefaultCellStyle = DataGridViewCellStyle3
        Me.dgInventar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgInventar.EnableHeadersVisualStyles = False
        Me.hlp.SetHelpKeyword(Me.dgInventar, "ms-its:hilfesystem.chm::/Liegenschaftsmanagement.chm::/Liegenschaftsmanagement.ht" &
        "m#LiegImmo")
        Me.hlp.SetHelpNavigator(Me.dgInventar, System.Windows.Forms.HelpNavigator.Topic)
        Me.dgInventar.Location = New System.Drawing.Point(33, 103)
        Me.dgInventar.MultiSelect = False
        Me.dgInventar.Name = "dgInventar"
        Me.dgInventar.RowHeadersVisible = False
        Me.dgInventar.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.hlp.SetShowHelp(Me.dgInventar, True)
        Me.dgInventar.Size = New System.Drawing.Size(500, 157)
        Me.dgInventar.TabIndex = 91
        '
        'colName
        '
        Me.colName.DataPropertyName = "NAME"
        Me.colName.HeaderText = "Name"
        Me.colName.Name = "colName"
        Me.colName.ReadOnly = True
        Me.colName.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.colName.Width = 180
        '
        'colDel
        '
        Me.colDel.HeaderText = ""
        Me.colDel.Image = CType(resources.GetObject("colDel.Image"), System.Drawing.Image)
        Me.colDel.Name = "colDel"
        Me.colDel.Width = 40
        '
        'colautoid
        '
        Me.colautoid.DataPropertyName = "id"
        Me.colautoid.HeaderText = "autoid"
        Me.colautoid.Name = "colautoid"
        Me.colautoid.ReadOnly = True
        Me.colautoid.Visible = False
        '
        'colFill
        '
        Me.colFill.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colFill.HeaderText = ""
        Me.colFill.Name = "colFill"
        Me.colFill.ReadOnly = True
        '
        'lbUeberschrift
        '
        Me.lbUeberschrift.AutoSize = True
        Me.TableLayoutPanel1.SetColumnSpan(Me.lbUeberschrift, 4)
        Me.lbUeberschrift.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbUeberschrift.Location = New System.Drawing.Point(3, 3)
        Me.lbUeberschrift.Margin = New System.Windows.Forms.Padding(3)
        Me.lbUeberschrift.Name = "lbUeberschrift"
        Me.lbUeberschrift.Size = New System.Drawing.Size(135, 16)
        Me.lbUeberschrift.TabIndex = 93
        Me.lbUeberschrift.Text = "Übersicht Berichte"
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.hlp.SetHelpKeyword(Me.cmdClose, "ms-its:hilfesystem.chm::/Liegenschaftsmanagement.chm::/Liegenschaftsmanagement.ht" &
        "m#LiegImmo")
        Me.hlp.SetHelpNavigator(Me.cmdClose, System.Windows.Forms.HelpNavigator.Topic)
        Me.cmdClose.Location = New System.Drawing.Point(458, 276)
        Me.cmdClose.Name = "cmdClose"
        Me.hlp.SetShowHelp(Me.cmdClose, True)
        Me.cmdClose.Size = New System.Drawing.Size(75, 23)
        Me.cmdClose.TabIndex = 92
        Me.cmdClose.Text = "Schließen"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'cmdAdd
        '
        Me.hlp.SetHelpKeyword(Me.cmdAdd, "ms-its:hilfesystem.chm::/Liegenschaftsmanagement.chm::/Liegenschaftsmanagement.ht" &
        "m#LiegImmo")
        Me.hlp.SetHelpNavigator(Me.cmdAdd, System.Windows.Forms.HelpNavigator.Topic)
        Me.cmdAdd.Image = CType(resources.GetObject("cmdAdd.Image"), System.Drawing.Image)
        Me.cmdAdd.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAdd.Location = New System.Drawing.Point(254, 73)
        Me.cmdAdd.Name = "cmdAdd"
        Me.hlp.SetShowHelp(Me.cmdAdd, True)
        Me.cmdAdd.Size = New System.Drawing.Size(90, 23)
        Me.cmdAdd.TabIndex = 94
        Me.cmdAdd.Text = "hinzufügen"
        Me.cmdAdd.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdAdd.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BackColor = Global.TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.TableLayoutPanel1.SetColumnSpan(Me.Panel1, 5)
        Me.Panel1.Location = New System.Drawing.Point(3, 266)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(530, 3)
        Me.Panel1.TabIndex = 96
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel2.BackColor = Global.TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.TableLayoutPanel1.SetColumnSpan(Me.Panel2, 5)
        Me.Panel2.Location = New System.Drawing.Point(3, 33)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(530, 3)
        Me.Panel2.TabIndex = 96
        '
        'cbQuartal
        '
        Me.cbQuartal.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbQuartal.FormattingEnabled = True
        Me.hlp.SetHelpKeyword(Me.cbQuartal, "ms-its:hilfesystem.chm::/Liegenschaftsmanagement.chm::/Liegenschaftsmanagement.ht" &
        "m#LiegImmo")
        Me.hlp.SetHelpNavigator(Me.cbQuartal, System.Windows.Forms.HelpNavigator.Topic)
        Me.cbQuartal.Items.AddRange(New Object() {"1. Quartal", "2. Quartal", "3. Quartal", "4. Quartal"})
        Me.cbQuartal.Location = New System.Drawing.Point(118, 43)
        Me.cbQuartal.Name = "cbQuartal"
        Me.hlp.SetShowHelp(Me.cbQuartal, True)
        Me.cbQuartal.Size = New System.Drawing.Size(86, 21)
        Me.cbQuartal.TabIndex = 97
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(33, 45)
        Me.Label1.Margin = New System.Windows.Forms.Padding(3, 5, 3, 3)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(47, 13)
        Me.Label1.TabIndex = 98
        Me.Label1.Text = "Quartal :"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(33, 75)
        Me.Label2.Margin = New System.Windows.Forms.Padding(3, 5, 3, 3)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(33, 13)
        Me.Label2.TabIndex = 98
        Me.Label2.Text = "Jahr :"
        '
        'cbJahr
        '
        Me.cbJahr.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbJahr.FormattingEnabled = True
        Me.hlp.SetHelpKeyword(Me.cbJahr, "ms-its:hilfesystem.chm::/Liegenschaftsmanagement.chm::/Liegenschaftsmanagement.ht" &
        "m#LiegImmo")
        Me.hlp.SetHelpNavigator(Me.cbJahr, System.Windows.Forms.HelpNavigator.Topic)
        Me.cbJahr.Location = New System.Drawing.Point(118, 73)
        Me.cbJahr.Name = "cbJahr"
        Me.hlp.SetShowHelp(Me.cbJahr, True)
        Me.cbJahr.Size = New System.Drawing.Size(86, 21)
        Me.cbJahr.TabIndex = 99
        '
        'cmdHelp
        '
        Me.cmdHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdHelp.Image = CType(resources.GetObject("cmdHelp.Image"), System.Drawing.Image)
        Me.cmdHelp.Location = New System.Drawing.Point(502, 3)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(31, 23)
        Me.cmdHelp.TabIndex = 100
        Me.cmdHelp.UseVisualStyleBackColor = True
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.DataPropertyName = "id"
        Me.DataGridViewTextBoxColumn1.HeaderText = "autoid"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        Me.DataGridViewTextBoxColumn1.Visible = False
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn2.HeaderText = ""
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.ReadOnly = True
        '
        'hlp
        '
        'cmbObjekt
        '
        Me.cmbObjekt.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbObjekt.FormattingEnabled = True
        Me.cmbObjekt.Location = New System.Drawing.Point(254, 43)
        Me.cmbObjekt.Name = "cmbObjekt"
        Me.cmbObjekt.Size = New System.Drawing.Size(248, 21)
        Me.cmbObjekt.TabIndex = 101
        '
        'FInventarUebersicht
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(536, 303)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "FInventarUebersicht"
        Me.Text = "Inventarübersicht"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        CType(Me.dgInventar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents dgInventar As TORTERIO_DataGridView
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents lbUeberschrift As System.Windows.Forms.Label
    Friend WithEvents cmdAdd As System.Windows.Forms.Button
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents cbQuartal As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cbJahr As System.Windows.Forms.ComboBox
    Friend WithEvents colName As TORTERIO_LinkColumn
    Friend WithEvents colDel As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colautoid As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colFill As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents hlp As System.Windows.Forms.HelpProvider
    Friend WithEvents cmbObjekt As System.Windows.Forms.ComboBox
End Class
