<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FAuswahl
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FAuswahl))
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.DataGridFilterBox1 = New TORTERIO.BLL.DataGridFilterBox()
        Me.dgAuswahl = New TORTERIO.ADGV.AdvancedDataGridView()
        Me.cmsAuswahl = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmnuAlle = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuKeine = New System.Windows.Forms.ToolStripMenuItem()
        Me.lbAnzahl = New System.Windows.Forms.Label()
        Me.cmbFilter1 = New System.Windows.Forms.ComboBox()
        Me.lbFilter1 = New System.Windows.Forms.Label()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.lbUeberschrift = New System.Windows.Forms.Label()
        Me.cmdMehrfachauswahl = New System.Windows.Forms.Button()
        Me.FlowLayoutPanel2 = New System.Windows.Forms.FlowLayoutPanel()
        Me.cmdDelZuweisung = New System.Windows.Forms.Button()
        Me.FlowLayoutPanel1.SuspendLayout()
        CType(Me.dgAuswahl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmsAuswahl.SuspendLayout()
        Me.FlowLayoutPanel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BackColor = TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.Panel1.Location = New System.Drawing.Point(9, 41)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(801, 3)
        Me.Panel1.TabIndex = 113
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FlowLayoutPanel1.Controls.Add(Me.DataGridFilterBox1)
        Me.FlowLayoutPanel1.Controls.Add(Me.lbAnzahl)
        Me.FlowLayoutPanel1.Controls.Add(Me.cmbFilter1)
        Me.FlowLayoutPanel1.Controls.Add(Me.lbFilter1)
        Me.FlowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(217, 3)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(596, 32)
        Me.FlowLayoutPanel1.TabIndex = 112
        '
        'DataGridFilterBox1
        '
        Me.DataGridFilterBox1.Datagrid = Me.dgAuswahl
        Me.DataGridFilterBox1.ExcludeColumns = New String(-1) {}
        Me.DataGridFilterBox1.FilterDelay = 250
        Me.DataGridFilterBox1.FilterLabel = Me.lbAnzahl
        Me.DataGridFilterBox1.FilterPrefix = Nothing
        Me.DataGridFilterBox1.FilterPrefixOr = False
        Me.DataGridFilterBox1.Location = New System.Drawing.Point(396, 3)
        Me.DataGridFilterBox1.ManualFilter = Nothing
        Me.DataGridFilterBox1.ManualFilterOr = False
        Me.DataGridFilterBox1.MinimumSize = New System.Drawing.Size(0, 22)
        Me.DataGridFilterBox1.Name = "DataGridFilterBox1"
        Me.DataGridFilterBox1.SetFiltertext = ""
        Me.DataGridFilterBox1.Size = New System.Drawing.Size(197, 22)
        Me.DataGridFilterBox1.TabIndex = 13
        '
        'dgAuswahl
        '
        Me.dgAuswahl.AllowUserToAddRows = False
        Me.dgAuswahl.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Cornsilk
        Me.dgAuswahl.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgAuswahl.BackgroundColor = System.Drawing.Color.White
        Me.dgAuswahl.BorderStyle = System.Windows.Forms.BorderStyle.None
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(CType(CType(252, Byte), Integer), CType(CType(185, Byte), Integer), CType(CType(151, Byte), Integer))
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(252, Byte), Integer), CType(CType(185, Byte), Integer), CType(CType(151, Byte), Integer))
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgAuswahl.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgAuswahl.ContextMenuStrip = Me.cmsAuswahl
        Me.dgAuswahl.DefaultCellBehavior = TORTERIO.ADGV.ADGVColumnHeaderCellBehavior.AllowMovingDataGridViewColumns
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.Khaki
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgAuswahl.DefaultDateTimeGrouping = TORTERIO.ADGV.ADGVFilterMenuDateTimeGrouping.YearMonthDayHourMinuteSecondMillisecond
        Me.dgAuswahl.EnableHeadersVisualStyles = False
        Me.dgAuswahl.Location = New System.Drawing.Point(12, 47)
        Me.dgAuswahl.Margin = New System.Windows.Forms.Padding(0)
        Me.dgAuswahl.MultiSelect = False
        Me.dgAuswahl.Name = "dgAuswahl"
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgAuswahl.RowHeadersWidth = 25
        Me.dgAuswahl.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgAuswahl.ShowEditingIcon = False
        Me.dgAuswahl.Size = New System.Drawing.Size(801, 384)
        Me.dgAuswahl.SortDescription = CType(resources.GetObject("dgAuswahl.SortDescription"), System.Collections.Generic.Dictionary(Of String, String))
        Me.dgAuswahl.TabIndex = 109
        '
        'cmsAuswahl
        '
        Me.cmsAuswahl.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnuAlle, Me.cmnuKeine})
        Me.cmsAuswahl.Name = "cmsAuswahl"
        Me.cmsAuswahl.Size = New System.Drawing.Size(165, 48)
        '
        'cmnuAlle
        '
        Me.cmnuAlle.Name = "cmnuAlle"
        Me.cmnuAlle.Size = New System.Drawing.Size(164, 22)
        Me.cmnuAlle.Text = "Alle Auswählen"
        '
        'cmnuKeine
        '
        Me.cmnuKeine.Name = "cmnuKeine"
        Me.cmnuKeine.Size = New System.Drawing.Size(164, 22)
        Me.cmnuKeine.Text = "Keine Auswählen"
        '
        'lbAnzahl
        '
        Me.lbAnzahl.AutoSize = True
        Me.lbAnzahl.Location = New System.Drawing.Point(274, 8)
        Me.lbAnzahl.Margin = New System.Windows.Forms.Padding(3, 8, 3, 0)
        Me.lbAnzahl.Name = "lbAnzahl"
        Me.lbAnzahl.Size = New System.Drawing.Size(116, 13)
        Me.lbAnzahl.TabIndex = 14
        Me.lbAnzahl.Text = "keine Daten gefunden!"
        '
        'cmbFilter1
        '
        Me.cmbFilter1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFilter1.FormattingEnabled = True
        Me.cmbFilter1.Location = New System.Drawing.Point(70, 3)
        Me.cmbFilter1.Name = "cmbFilter1"
        Me.cmbFilter1.Size = New System.Drawing.Size(198, 21)
        Me.cmbFilter1.TabIndex = 15
        '
        'lbFilter1
        '
        Me.lbFilter1.AutoSize = True
        Me.lbFilter1.Location = New System.Drawing.Point(21, 8)
        Me.lbFilter1.Margin = New System.Windows.Forms.Padding(3, 8, 3, 0)
        Me.lbFilter1.Name = "lbFilter1"
        Me.lbFilter1.Size = New System.Drawing.Size(43, 13)
        Me.lbFilter1.TabIndex = 16
        Me.lbFilter1.Text = "lbFilter1"
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.Image = CType(resources.GetObject("cmdClose.Image"), System.Drawing.Image)
        Me.cmdClose.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdClose.Location = New System.Drawing.Point(528, 3)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(79, 23)
        Me.cmdClose.TabIndex = 111
        Me.cmdClose.Text = "Schließen"
        Me.cmdClose.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'lbUeberschrift
        '
        Me.lbUeberschrift.AutoSize = True
        Me.lbUeberschrift.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbUeberschrift.Location = New System.Drawing.Point(9, 13)
        Me.lbUeberschrift.Name = "lbUeberschrift"
        Me.lbUeberschrift.Size = New System.Drawing.Size(86, 13)
        Me.lbUeberschrift.TabIndex = 110
        Me.lbUeberschrift.Text = "lbUeberschrift"
        '
        'cmdMehrfachauswahl
        '
        Me.cmdMehrfachauswahl.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdMehrfachauswahl.Image = Global.TORTERIO.BLL.My.Resources.Resources.Zuweisen
        Me.cmdMehrfachauswahl.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdMehrfachauswahl.Location = New System.Drawing.Point(357, 3)
        Me.cmdMehrfachauswahl.Name = "cmdMehrfachauswahl"
        Me.cmdMehrfachauswahl.Size = New System.Drawing.Size(165, 23)
        Me.cmdMehrfachauswahl.TabIndex = 114
        Me.cmdMehrfachauswahl.Text = "ausgewählten Übernehmen"
        Me.cmdMehrfachauswahl.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdMehrfachauswahl.UseVisualStyleBackColor = True
        '
        'FlowLayoutPanel2
        '
        Me.FlowLayoutPanel2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FlowLayoutPanel2.Controls.Add(Me.cmdClose)
        Me.FlowLayoutPanel2.Controls.Add(Me.cmdMehrfachauswahl)
        Me.FlowLayoutPanel2.Controls.Add(Me.cmdDelZuweisung)
        Me.FlowLayoutPanel2.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.FlowLayoutPanel2.Location = New System.Drawing.Point(203, 434)
        Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
        Me.FlowLayoutPanel2.Size = New System.Drawing.Size(610, 30)
        Me.FlowLayoutPanel2.TabIndex = 115
        '
        'cmdDelZuweisung
        '
        Me.cmdDelZuweisung.Image = CType(resources.GetObject("cmdDelZuweisung.Image"), System.Drawing.Image)
        Me.cmdDelZuweisung.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdDelZuweisung.Location = New System.Drawing.Point(220, 3)
        Me.cmdDelZuweisung.Name = "cmdDelZuweisung"
        Me.cmdDelZuweisung.Size = New System.Drawing.Size(131, 23)
        Me.cmdDelZuweisung.TabIndex = 115
        Me.cmdDelZuweisung.Text = "Zuweisung entfernen"
        Me.cmdDelZuweisung.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdDelZuweisung.UseVisualStyleBackColor = True
        Me.cmdDelZuweisung.Visible = False
        '
        'FAuswahl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(825, 469)
        Me.Controls.Add(Me.FlowLayoutPanel2)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.Controls.Add(Me.lbUeberschrift)
        Me.Controls.Add(Me.dgAuswahl)
        Me.Name = "FAuswahl"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Auswahlfenster"
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        CType(Me.dgAuswahl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmsAuswahl.ResumeLayout(False)
        Me.FlowLayoutPanel2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Panel1 As Panel
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents DataGridFilterBox1 As DataGridFilterBox
    Friend WithEvents dgAuswahl As ADGV.AdvancedDataGridView
    Friend WithEvents lbAnzahl As Label
    Friend WithEvents cmdClose As Button
    Friend WithEvents lbUeberschrift As Label
    Friend WithEvents cmbFilter1 As ComboBox
    Friend WithEvents lbFilter1 As Label
    Friend WithEvents cmdMehrfachauswahl As Button
    Friend WithEvents cmsAuswahl As ContextMenuStrip
    Friend WithEvents cmnuAlle As ToolStripMenuItem
    Friend WithEvents cmnuKeine As ToolStripMenuItem
    Friend WithEvents FlowLayoutPanel2 As FlowLayoutPanel
    Friend WithEvents cmdDelZuweisung As Button
End Class
