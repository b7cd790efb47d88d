<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FLookup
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
		Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
		Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
		Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
		Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FLookup))
		Me.dgDaten = New TORTERIO_DataGridView()
		Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
		Me.FlowLayoutPanel2 = New System.Windows.Forms.FlowLayoutPanel()
		Me.cmdClose = New System.Windows.Forms.Button()
		Me.cmdSave = New System.Windows.Forms.Button()
		Me.Panel1 = New System.Windows.Forms.Panel()
		Me.cmdAdd = New System.Windows.Forms.Button()
		Me.tbAnzeigename = New System.Windows.Forms.TextBox()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.tbWert = New System.Windows.Forms.TextBox()
		Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
		Me.cmdIpaSelect = New System.Windows.Forms.Button()
		Me.Label3 = New System.Windows.Forms.Label()
		Me.Label4 = New System.Windows.Forms.Label()
		Me.Label5 = New System.Windows.Forms.Label()
		Me.cmbBereich = New System.Windows.Forms.ComboBox()
		Me.cmbSubbereich = New System.Windows.Forms.ComboBox()
		Me.cmbName = New System.Windows.Forms.ComboBox()
		Me.Panel2 = New System.Windows.Forms.Panel()
		Me.DataGridFilterBox1 = New DataGridFilterBox()
		CType(Me.dgDaten, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.TableLayoutPanel1.SuspendLayout()
		Me.FlowLayoutPanel2.SuspendLayout()
		Me.FlowLayoutPanel1.SuspendLayout()
		Me.SuspendLayout()
		'
		'dgDaten
		'
		Me.dgDaten.AllowUserToAddRows = False
		Me.dgDaten.AllowUserToDeleteRows = False
		DataGridViewCellStyle8.BackColor = System.Drawing.Color.Cornsilk
		Me.dgDaten.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
		Me.dgDaten.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.DisplayedCells
		Me.dgDaten.BackgroundColor = System.Drawing.Color.White
		Me.dgDaten.BorderStyle = System.Windows.Forms.BorderStyle.None
		DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
		DataGridViewCellStyle9.BackColor = System.Drawing.Color.FromArgb(CType(CType(252, Byte), Integer), CType(CType(185, Byte), Integer), CType(CType(151, Byte), Integer))
		DataGridViewCellStyle9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		DataGridViewCellStyle9.ForeColor = System.Drawing.SystemColors.WindowText
		DataGridViewCellStyle9.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(252, Byte), Integer), CType(CType(185, Byte), Integer), CType(CType(151, Byte), Integer))
		DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.ControlText
		DataGridViewCellStyle9.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
		Me.dgDaten.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
		Me.TableLayoutPanel1.SetColumnSpan(Me.dgDaten, 4)
		DataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
		DataGridViewCellStyle10.BackColor = System.Drawing.SystemColors.Window
		DataGridViewCellStyle10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		DataGridViewCellStyle10.ForeColor = System.Drawing.SystemColors.ControlText
		DataGridViewCellStyle10.SelectionBackColor = System.Drawing.Color.Khaki
		DataGridViewCellStyle10.SelectionForeColor = System.Drawing.SystemColors.ControlText
		DataGridViewCellStyle10.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
		Me.dgDaten.EnableHeadersVisualStyles = False
		Me.dgDaten.Location = New System.Drawing.Point(0, 167)
		Me.dgDaten.Margin = New System.Windows.Forms.Padding(0)
		Me.dgDaten.MultiSelect = False
		Me.dgDaten.Name = "dgDaten"
		DataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
		DataGridViewCellStyle11.BackColor = System.Drawing.SystemColors.Control
		DataGridViewCellStyle11.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		DataGridViewCellStyle11.ForeColor = System.Drawing.SystemColors.WindowText
		DataGridViewCellStyle11.SelectionBackColor = System.Drawing.SystemColors.Highlight
		DataGridViewCellStyle11.SelectionForeColor = System.Drawing.SystemColors.HighlightText
		DataGridViewCellStyle11.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
		Me.dgDaten.RowHeadersWidth = 25
		Me.dgDaten.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
		Me.dgDaten.ShowEditingIcon = False
		Me.dgDaten.Size = New System.Drawing.Size(873, 236)
		Me.dgDaten.TabIndex = 47
		'
		'TableLayoutPanel1
		'
		Me.TableLayoutPanel1.BackColor = System.Drawing.SystemColors.Window
		Me.TableLayoutPanel1.ColumnCount = 4
		Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 99.0!))
		Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 251.0!))
		Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 126.0!))
		Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 150.0!))
		Me.TableLayoutPanel1.Controls.Add(Me.dgDaten, 0, 8)
		Me.TableLayoutPanel1.Controls.Add(Me.FlowLayoutPanel2, 0, 9)
		Me.TableLayoutPanel1.Controls.Add(Me.Panel1, 0, 7)
		Me.TableLayoutPanel1.Controls.Add(Me.cmdAdd, 2, 6)
		Me.TableLayoutPanel1.Controls.Add(Me.tbAnzeigename, 1, 5)
		Me.TableLayoutPanel1.Controls.Add(Me.Label1, 0, 6)
		Me.TableLayoutPanel1.Controls.Add(Me.Label2, 0, 5)
		Me.TableLayoutPanel1.Controls.Add(Me.tbWert, 1, 6)
		Me.TableLayoutPanel1.Controls.Add(Me.FlowLayoutPanel1, 2, 5)
		Me.TableLayoutPanel1.Controls.Add(Me.Label3, 0, 1)
		Me.TableLayoutPanel1.Controls.Add(Me.Label4, 0, 2)
		Me.TableLayoutPanel1.Controls.Add(Me.Label5, 0, 3)
		Me.TableLayoutPanel1.Controls.Add(Me.cmbBereich, 1, 1)
		Me.TableLayoutPanel1.Controls.Add(Me.cmbSubbereich, 1, 2)
		Me.TableLayoutPanel1.Controls.Add(Me.cmbName, 1, 3)
		Me.TableLayoutPanel1.Controls.Add(Me.Panel2, 0, 4)
		Me.TableLayoutPanel1.Controls.Add(Me.DataGridFilterBox1, 3, 6)
		Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
		Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
		Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
		Me.TableLayoutPanel1.RowCount = 10
		Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
		Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
		Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
		Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
		Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
		Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 31.0!))
		Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 31.0!))
		Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
		Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
		Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35.0!))
		Me.TableLayoutPanel1.Size = New System.Drawing.Size(873, 438)
		Me.TableLayoutPanel1.TabIndex = 48
		'
		'FlowLayoutPanel2
		'
		Me.TableLayoutPanel1.SetColumnSpan(Me.FlowLayoutPanel2, 5)
		Me.FlowLayoutPanel2.Controls.Add(Me.cmdClose)
		Me.FlowLayoutPanel2.Controls.Add(Me.cmdSave)
		Me.FlowLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
		Me.FlowLayoutPanel2.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
		Me.FlowLayoutPanel2.Location = New System.Drawing.Point(0, 403)
		Me.FlowLayoutPanel2.Margin = New System.Windows.Forms.Padding(0)
		Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
		Me.FlowLayoutPanel2.Size = New System.Drawing.Size(873, 35)
		Me.FlowLayoutPanel2.TabIndex = 48
		'
		'cmdClose
		'
		Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdClose.Image = CType(resources.GetObject("cmdClose.Image"), System.Drawing.Image)
		Me.cmdClose.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.cmdClose.Location = New System.Drawing.Point(789, 3)
		Me.cmdClose.Name = "cmdClose"
		Me.cmdClose.Size = New System.Drawing.Size(81, 23)
		Me.cmdClose.TabIndex = 1
		Me.cmdClose.Text = "Schließen"
		Me.cmdClose.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		Me.cmdClose.UseVisualStyleBackColor = True
		'
		'cmdSave
		'
		Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdSave.Image = CType(resources.GetObject("cmdSave.Image"), System.Drawing.Image)
		Me.cmdSave.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.cmdSave.Location = New System.Drawing.Point(696, 3)
		Me.cmdSave.Name = "cmdSave"
		Me.cmdSave.Size = New System.Drawing.Size(87, 23)
		Me.cmdSave.TabIndex = 0
		Me.cmdSave.Text = "Speichern"
		Me.cmdSave.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		Me.cmdSave.UseVisualStyleBackColor = True
		'
		'Panel1
		'
		Me.Panel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Panel1.BackColor = Global.TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
		Me.TableLayoutPanel1.SetColumnSpan(Me.Panel1, 4)
		Me.Panel1.Location = New System.Drawing.Point(3, 160)
		Me.Panel1.Name = "Panel1"
		Me.Panel1.Size = New System.Drawing.Size(867, 3)
		Me.Panel1.TabIndex = 49
		'
		'cmdAdd
		'
		Me.cmdAdd.Image = CType(resources.GetObject("cmdAdd.Image"), System.Drawing.Image)
		Me.cmdAdd.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.cmdAdd.Location = New System.Drawing.Point(353, 129)
		Me.cmdAdd.Name = "cmdAdd"
		Me.cmdAdd.Size = New System.Drawing.Size(84, 23)
		Me.cmdAdd.TabIndex = 2
		Me.cmdAdd.Text = "hinzufügen"
		Me.cmdAdd.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		Me.cmdAdd.UseVisualStyleBackColor = True
		'
		'tbAnzeigename
		'
		Me.tbAnzeigename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.tbAnzeigename.Location = New System.Drawing.Point(102, 98)
		Me.tbAnzeigename.MaxLength = 250
		Me.tbAnzeigename.Name = "tbAnzeigename"
		Me.tbAnzeigename.Size = New System.Drawing.Size(245, 20)
		Me.tbAnzeigename.TabIndex = 0
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Location = New System.Drawing.Point(3, 131)
		Me.Label1.Margin = New System.Windows.Forms.Padding(3, 5, 3, 0)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(30, 13)
		Me.Label1.TabIndex = 50
		Me.Label1.Text = "Wert"
		'
		'Label2
		'
		Me.Label2.AutoSize = True
		Me.Label2.Location = New System.Drawing.Point(3, 100)
		Me.Label2.Margin = New System.Windows.Forms.Padding(3, 5, 3, 0)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(71, 13)
		Me.Label2.TabIndex = 51
		Me.Label2.Text = "Anzeigename"
		'
		'tbWert
		'
		Me.tbWert.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.tbWert.Location = New System.Drawing.Point(102, 129)
		Me.tbWert.MaxLength = 250
		Me.tbWert.Name = "tbWert"
		Me.tbWert.Size = New System.Drawing.Size(245, 20)
		Me.tbWert.TabIndex = 1
		'
		'FlowLayoutPanel1
		'
		Me.FlowLayoutPanel1.Controls.Add(Me.cmdIpaSelect)
		Me.FlowLayoutPanel1.Location = New System.Drawing.Point(350, 95)
		Me.FlowLayoutPanel1.Margin = New System.Windows.Forms.Padding(0)
		Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
		Me.FlowLayoutPanel1.Size = New System.Drawing.Size(126, 25)
		Me.FlowLayoutPanel1.TabIndex = 57
		'
		'cmdIpaSelect
		'
		Me.cmdIpaSelect.AutoSize = True
		Me.cmdIpaSelect.BackgroundImage = CType(resources.GetObject("cmdIpaSelect.BackgroundImage"), System.Drawing.Image)
		Me.cmdIpaSelect.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
		Me.cmdIpaSelect.FlatAppearance.BorderSize = 0
		Me.cmdIpaSelect.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.cmdIpaSelect.ImageKey = "(Keine)"
		Me.cmdIpaSelect.Location = New System.Drawing.Point(3, 5)
		Me.cmdIpaSelect.Margin = New System.Windows.Forms.Padding(3, 5, 3, 3)
		Me.cmdIpaSelect.MinimumSize = New System.Drawing.Size(21, 17)
		Me.cmdIpaSelect.Name = "cmdIpaSelect"
		Me.cmdIpaSelect.Size = New System.Drawing.Size(21, 17)
		Me.cmdIpaSelect.TabIndex = 56
		Me.cmdIpaSelect.UseVisualStyleBackColor = True
		'
		'Label3
		'
		Me.Label3.AutoSize = True
		Me.Label3.Location = New System.Drawing.Point(3, 15)
		Me.Label3.Margin = New System.Windows.Forms.Padding(3, 5, 3, 0)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(43, 13)
		Me.Label3.TabIndex = 51
		Me.Label3.Text = "Bereich"
		'
		'Label4
		'
		Me.Label4.AutoSize = True
		Me.Label4.Location = New System.Drawing.Point(3, 40)
		Me.Label4.Margin = New System.Windows.Forms.Padding(3, 5, 3, 0)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(61, 13)
		Me.Label4.TabIndex = 51
		Me.Label4.Text = "Subbereich"
		'
		'Label5
		'
		Me.Label5.AutoSize = True
		Me.Label5.Location = New System.Drawing.Point(3, 65)
		Me.Label5.Margin = New System.Windows.Forms.Padding(3, 5, 3, 0)
		Me.Label5.Name = "Label5"
		Me.Label5.Size = New System.Drawing.Size(35, 13)
		Me.Label5.TabIndex = 51
		Me.Label5.Text = "Name"
		'
		'cmbBereich
		'
		Me.cmbBereich.Dock = System.Windows.Forms.DockStyle.Fill
		Me.cmbBereich.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbBereich.FormattingEnabled = True
		Me.cmbBereich.Location = New System.Drawing.Point(102, 13)
		Me.cmbBereich.Name = "cmbBereich"
		Me.cmbBereich.Size = New System.Drawing.Size(245, 21)
		Me.cmbBereich.TabIndex = 58
		'
		'cmbSubbereich
		'
		Me.cmbSubbereich.Dock = System.Windows.Forms.DockStyle.Fill
		Me.cmbSubbereich.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbSubbereich.FormattingEnabled = True
		Me.cmbSubbereich.Location = New System.Drawing.Point(102, 38)
		Me.cmbSubbereich.Name = "cmbSubbereich"
		Me.cmbSubbereich.Size = New System.Drawing.Size(245, 21)
		Me.cmbSubbereich.TabIndex = 58
		'
		'cmbName
		'
		Me.cmbName.Dock = System.Windows.Forms.DockStyle.Fill
		Me.cmbName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbName.FormattingEnabled = True
		Me.cmbName.Location = New System.Drawing.Point(102, 63)
		Me.cmbName.Name = "cmbName"
		Me.cmbName.Size = New System.Drawing.Size(245, 21)
		Me.cmbName.TabIndex = 58
		'
		'Panel2
		'
		Me.Panel2.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Panel2.BackColor = Global.TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
		Me.TableLayoutPanel1.SetColumnSpan(Me.Panel2, 4)
		Me.Panel2.Location = New System.Drawing.Point(3, 88)
		Me.Panel2.Name = "Panel2"
		Me.Panel2.Size = New System.Drawing.Size(867, 3)
		Me.Panel2.TabIndex = 49
		'
		'DataGridFilterBox1
		'
		Me.DataGridFilterBox1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.DataGridFilterBox1.Datagrid = Me.dgDaten
		Me.DataGridFilterBox1.ExcludeColumns = New String(-1) {}
		Me.DataGridFilterBox1.FilterDelay = 250
		Me.DataGridFilterBox1.FilterLabel = Nothing
		Me.DataGridFilterBox1.FilterPrefix = Nothing
		Me.DataGridFilterBox1.FilterPrefixOr = False
		Me.DataGridFilterBox1.Location = New System.Drawing.Point(673, 129)
		Me.DataGridFilterBox1.ManualFilter = Nothing
		Me.DataGridFilterBox1.ManualFilterOr = False
		Me.DataGridFilterBox1.MinimumSize = New System.Drawing.Size(0, 22)
		Me.DataGridFilterBox1.Name = "DataGridFilterBox1"
		Me.DataGridFilterBox1.SetFiltertext = "Suchtext hier eingeben..."
		Me.DataGridFilterBox1.Size = New System.Drawing.Size(197, 22)
		Me.DataGridFilterBox1.TabIndex = 59
		'
		'FLookup
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(873, 438)
		Me.Controls.Add(Me.TableLayoutPanel1)
		Me.Name = "FLookup"
		Me.Text = "Lookup bearbeiten"
		CType(Me.dgDaten, System.ComponentModel.ISupportInitialize).EndInit()
		Me.TableLayoutPanel1.ResumeLayout(False)
		Me.TableLayoutPanel1.PerformLayout()
		Me.FlowLayoutPanel2.ResumeLayout(False)
		Me.FlowLayoutPanel1.ResumeLayout(False)
		Me.FlowLayoutPanel1.PerformLayout()
		Me.ResumeLayout(False)

    End Sub
	Friend WithEvents dgDaten As TORTERIO_DataGridView
	Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
	Friend WithEvents FlowLayoutPanel2 As FlowLayoutPanel
	Friend WithEvents cmdClose As Button
	Friend WithEvents cmdSave As Button
	Friend WithEvents Panel1 As Panel
	Friend WithEvents Label1 As Label
	Friend WithEvents Label2 As Label
	Friend WithEvents tbWert As TextBox
	Friend WithEvents tbAnzeigename As TextBox
	Friend WithEvents cmdAdd As Button
	Friend WithEvents cmdIpaSelect As Button
	Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
	Friend WithEvents Label3 As Label
	Friend WithEvents Label4 As Label
	Friend WithEvents Label5 As Label
	Friend WithEvents cmbBereich As ComboBox
	Friend WithEvents cmbSubbereich As ComboBox
	Friend WithEvents cmbName As ComboBox
	Friend WithEvents Panel2 As Panel
	Friend WithEvents DataGridFilterBox1 As DataGridFilterBox
End Class
