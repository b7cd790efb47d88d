<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FAutomZuweisung
    Inherits System.Windows.Forms.Form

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FAutomZuweisung))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.cmbZuweisung = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.FlowLayoutPanel5 = New System.Windows.Forms.FlowLayoutPanel()
        Me.cmbZuwLiegenschaft = New System.Windows.Forms.ComboBox()
        Me.chkShowGeschoss = New System.Windows.Forms.CheckBox()
        Me.chkMehrfach = New System.Windows.Forms.CheckBox()
        Me.cmdLiegauswahl = New System.Windows.Forms.Button()
        Me.FlowLayoutPanel4 = New System.Windows.Forms.FlowLayoutPanel()
        Me.cmbAuswahl = New System.Windows.Forms.ComboBox()
        Me.cmbNorm = New System.Windows.Forms.ComboBox()
        Me.dgDaten = New TORTERIO_DataGridView()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.FlowLayoutPanel2 = New System.Windows.Forms.FlowLayoutPanel()
        Me.cmbObjekttyp = New System.Windows.Forms.ComboBox()
        Me.cmbLiegenschaft = New System.Windows.Forms.ComboBox()
        Me.cmbObjekttypRefTabelle = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbVersion = New System.Windows.Forms.ComboBox()
        Me.FlowLayoutPanel3 = New System.Windows.Forms.FlowLayoutPanel()
        Me.DataGridFilterBox1 = New TORTERIO.BLL.DataGridFilterBox()
        Me.lbAnzahl = New System.Windows.Forms.Label()
        Me.cmdVorschau = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.chkFilter = New System.Windows.Forms.CheckBox()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.FlowLayoutPanel5.SuspendLayout()
        Me.FlowLayoutPanel4.SuspendLayout()
        CType(Me.dgDaten, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FlowLayoutPanel2.SuspendLayout()
        Me.FlowLayoutPanel3.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmbZuweisung
        '
        Me.cmbZuweisung.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbZuweisung.FormattingEnabled = True
        Me.cmbZuweisung.Location = New System.Drawing.Point(159, 88)
        Me.cmbZuweisung.Name = "cmbZuweisung"
        Me.cmbZuweisung.Size = New System.Drawing.Size(290, 21)
        Me.cmbZuweisung.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 90)
        Me.Label1.Margin = New System.Windows.Forms.Padding(3, 5, 3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(111, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Zuweisungsgrundlage"
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FlowLayoutPanel1.BackColor = System.Drawing.SystemColors.Window
        Me.FlowLayoutPanel1.Controls.Add(Me.cmdClose)
        Me.FlowLayoutPanel1.Controls.Add(Me.cmdSave)
        Me.FlowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(930, 445)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(262, 28)
        Me.FlowLayoutPanel1.TabIndex = 2
        '
        'cmdClose
        '
        Me.cmdClose.Image = CType(resources.GetObject("cmdClose.Image"), System.Drawing.Image)
        Me.cmdClose.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdClose.Location = New System.Drawing.Point(184, 3)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(75, 23)
        Me.cmdClose.TabIndex = 1
        Me.cmdClose.Text = "Schließen"
        Me.cmdClose.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'cmdSave
        '
        Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSave.Image = My.Resources.Zuweisen
        Me.cmdSave.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdSave.Location = New System.Drawing.Point(55, 3)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(123, 23)
        Me.cmdSave.TabIndex = 0
        Me.cmdSave.Text = "Zuweisung starten"
        Me.cmdSave.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdSave.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 156.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.FlowLayoutPanel5, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.FlowLayoutPanel4, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.dgDaten, 0, 7)
        Me.TableLayoutPanel1.Controls.Add(Me.Label1, 0, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.cmbZuweisung, 1, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.Label5, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.FlowLayoutPanel2, 1, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.Label2, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Label3, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.cmbVersion, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.FlowLayoutPanel3, 0, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.Label4, 0, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel1, 0, 2)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(12, 12)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 8
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(1180, 427)
        Me.TableLayoutPanel1.TabIndex = 3
        '
        'FlowLayoutPanel5
        '
        Me.FlowLayoutPanel5.Controls.Add(Me.cmbZuwLiegenschaft)
        Me.FlowLayoutPanel5.Controls.Add(Me.chkShowGeschoss)
        Me.FlowLayoutPanel5.Controls.Add(Me.chkMehrfach)
        Me.FlowLayoutPanel5.Controls.Add(Me.cmdLiegauswahl)
        Me.FlowLayoutPanel5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel5.Location = New System.Drawing.Point(156, 0)
        Me.FlowLayoutPanel5.Margin = New System.Windows.Forms.Padding(0)
        Me.FlowLayoutPanel5.Name = "FlowLayoutPanel5"
        Me.FlowLayoutPanel5.Size = New System.Drawing.Size(1024, 25)
        Me.FlowLayoutPanel5.TabIndex = 18
        '
        'cmbZuwLiegenschaft
        '
        Me.cmbZuwLiegenschaft.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbZuwLiegenschaft.Enabled = False
        Me.cmbZuwLiegenschaft.FormattingEnabled = True
        Me.cmbZuwLiegenschaft.Location = New System.Drawing.Point(3, 3)
        Me.cmbZuwLiegenschaft.Name = "cmbZuwLiegenschaft"
        Me.cmbZuwLiegenschaft.Size = New System.Drawing.Size(178, 21)
        Me.cmbZuwLiegenschaft.TabIndex = 3
        '
        'chkShowGeschoss
        '
        Me.chkShowGeschoss.AutoSize = True
        Me.chkShowGeschoss.Location = New System.Drawing.Point(187, 3)
        Me.chkShowGeschoss.Name = "chkShowGeschoss"
        Me.chkShowGeschoss.Size = New System.Drawing.Size(174, 17)
        Me.chkShowGeschoss.TabIndex = 6
        Me.chkShowGeschoss.Text = "Daten vom aktuellen Geschoss"
        Me.chkShowGeschoss.UseVisualStyleBackColor = True
        '
        'chkMehrfach
        '
        Me.chkMehrfach.AutoSize = True
        Me.chkMehrfach.Location = New System.Drawing.Point(444, 3)
        Me.chkMehrfach.Margin = New System.Windows.Forms.Padding(80, 3, 3, 3)
        Me.chkMehrfach.Name = "chkMehrfach"
        Me.chkMehrfach.Size = New System.Drawing.Size(255, 17)
        Me.chkMehrfach.TabIndex = 4
        Me.chkMehrfach.Text = "Autom. Zuweisung über mehrere Liegenschaften"
        Me.chkMehrfach.UseVisualStyleBackColor = True
        '
        'cmdLiegauswahl
        '
        Me.cmdLiegauswahl.Image = CType(resources.GetObject("cmdLiegauswahl.Image"), System.Drawing.Image)
        Me.cmdLiegauswahl.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdLiegauswahl.Location = New System.Drawing.Point(702, 0)
        Me.cmdLiegauswahl.Margin = New System.Windows.Forms.Padding(0)
        Me.cmdLiegauswahl.Name = "cmdLiegauswahl"
        Me.cmdLiegauswahl.Size = New System.Drawing.Size(141, 23)
        Me.cmdLiegauswahl.TabIndex = 5
        Me.cmdLiegauswahl.Text = "Liegenschaftsauswahl"
        Me.cmdLiegauswahl.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdLiegauswahl.UseVisualStyleBackColor = True
        '
        'FlowLayoutPanel4
        '
        Me.FlowLayoutPanel4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FlowLayoutPanel4.Controls.Add(Me.cmbAuswahl)
        Me.FlowLayoutPanel4.Controls.Add(Me.cmbNorm)
        Me.FlowLayoutPanel4.Location = New System.Drawing.Point(156, 60)
        Me.FlowLayoutPanel4.Margin = New System.Windows.Forms.Padding(0)
        Me.FlowLayoutPanel4.Name = "FlowLayoutPanel4"
        Me.FlowLayoutPanel4.Size = New System.Drawing.Size(1024, 25)
        Me.FlowLayoutPanel4.TabIndex = 18
        '
        'cmbAuswahl
        '
        Me.cmbAuswahl.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAuswahl.FormattingEnabled = True
        Me.cmbAuswahl.Location = New System.Drawing.Point(3, 3)
        Me.cmbAuswahl.Name = "cmbAuswahl"
        Me.cmbAuswahl.Size = New System.Drawing.Size(173, 21)
        Me.cmbAuswahl.TabIndex = 21
        '
        'cmbNorm
        '
        Me.cmbNorm.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbNorm.FormattingEnabled = True
        Me.cmbNorm.Location = New System.Drawing.Point(182, 3)
        Me.cmbNorm.Name = "cmbNorm"
        Me.cmbNorm.Size = New System.Drawing.Size(168, 21)
        Me.cmbNorm.TabIndex = 20
        '
        'dgDaten
        '
        Me.dgDaten.AllowUserToAddRows = False
        Me.dgDaten.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Cornsilk
        Me.dgDaten.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgDaten.BackgroundColor = System.Drawing.Color.White
        Me.dgDaten.BorderStyle = System.Windows.Forms.BorderStyle.None
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(252, 185, 151)
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(252, 185, 151)
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgDaten.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.TableLayoutPanel1.SetColumnSpan(Me.dgDaten, 2)
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.Khaki
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgDaten.EnableHeadersVisualStyles = False
        Me.dgDaten.Location = New System.Drawing.Point(0, 173)
        Me.dgDaten.Margin = New System.Windows.Forms.Padding(0)
        Me.dgDaten.MultiSelect = False
        Me.dgDaten.Name = "dgDaten"
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgDaten.RowHeadersWidth = 25
        Me.dgDaten.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.dgDaten.ShowEditingIcon = False
        Me.dgDaten.Size = New System.Drawing.Size(1180, 254)
        Me.dgDaten.TabIndex = 16
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(3, 65)
        Me.Label5.Margin = New System.Windows.Forms.Padding(3, 5, 3, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(32, 13)
        Me.Label5.TabIndex = 21
        Me.Label5.Text = "Norm"
        '
        'FlowLayoutPanel2
        '
        Me.FlowLayoutPanel2.Controls.Add(Me.cmbObjekttyp)
        Me.FlowLayoutPanel2.Controls.Add(Me.cmbLiegenschaft)
        Me.FlowLayoutPanel2.Controls.Add(Me.cmbObjekttypRefTabelle)
        Me.FlowLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel2.Location = New System.Drawing.Point(156, 113)
        Me.FlowLayoutPanel2.Margin = New System.Windows.Forms.Padding(0)
        Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
        Me.FlowLayoutPanel2.Size = New System.Drawing.Size(1024, 25)
        Me.FlowLayoutPanel2.TabIndex = 2
        '
        'cmbObjekttyp
        '
        Me.cmbObjekttyp.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbObjekttyp.FormattingEnabled = True
        Me.cmbObjekttyp.Location = New System.Drawing.Point(3, 3)
        Me.cmbObjekttyp.Name = "cmbObjekttyp"
        Me.cmbObjekttyp.Size = New System.Drawing.Size(290, 21)
        Me.cmbObjekttyp.TabIndex = 0
        '
        'cmbLiegenschaft
        '
        Me.cmbLiegenschaft.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLiegenschaft.FormattingEnabled = True
        Me.cmbLiegenschaft.Location = New System.Drawing.Point(299, 3)
        Me.cmbLiegenschaft.Name = "cmbLiegenschaft"
        Me.cmbLiegenschaft.Size = New System.Drawing.Size(290, 21)
        Me.cmbLiegenschaft.TabIndex = 1
        '
        'cmbObjekttypRefTabelle
        '
        Me.cmbObjekttypRefTabelle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbObjekttypRefTabelle.FormattingEnabled = True
        Me.cmbObjekttypRefTabelle.Location = New System.Drawing.Point(595, 3)
        Me.cmbObjekttypRefTabelle.Name = "cmbObjekttypRefTabelle"
        Me.cmbObjekttypRefTabelle.Size = New System.Drawing.Size(290, 21)
        Me.cmbObjekttypRefTabelle.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 5)
        Me.Label2.Margin = New System.Windows.Forms.Padding(3, 5, 3, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(140, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Zuweisung zur Liegenschaft"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(3, 30)
        Me.Label3.Margin = New System.Windows.Forms.Padding(3, 5, 3, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(114, 13)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Zuweisung zur Version"
        '
        'cmbVersion
        '
        Me.cmbVersion.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVersion.FormattingEnabled = True
        Me.cmbVersion.Location = New System.Drawing.Point(159, 28)
        Me.cmbVersion.Name = "cmbVersion"
        Me.cmbVersion.Size = New System.Drawing.Size(290, 21)
        Me.cmbVersion.TabIndex = 4
        '
        'FlowLayoutPanel3
        '
        Me.FlowLayoutPanel3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.SetColumnSpan(Me.FlowLayoutPanel3, 2)
        Me.FlowLayoutPanel3.Controls.Add(Me.DataGridFilterBox1)
        Me.FlowLayoutPanel3.Controls.Add(Me.lbAnzahl)
        Me.FlowLayoutPanel3.Controls.Add(Me.cmdVorschau)
        Me.FlowLayoutPanel3.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.FlowLayoutPanel3.Location = New System.Drawing.Point(3, 141)
        Me.FlowLayoutPanel3.Name = "FlowLayoutPanel3"
        Me.FlowLayoutPanel3.Size = New System.Drawing.Size(1174, 29)
        Me.FlowLayoutPanel3.TabIndex = 18
        '
        'DataGridFilterBox1
        '
        Me.DataGridFilterBox1.Datagrid = Me.dgDaten
        Me.DataGridFilterBox1.ExcludeColumns = New String(-1) {}
        Me.DataGridFilterBox1.FilterDelay = 250
        Me.DataGridFilterBox1.FilterLabel = Me.lbAnzahl
        Me.DataGridFilterBox1.FilterPrefix = Nothing
        Me.DataGridFilterBox1.FilterPrefixOr = False
        Me.DataGridFilterBox1.Location = New System.Drawing.Point(977, 0)
        Me.DataGridFilterBox1.ManualFilter = Nothing
        Me.DataGridFilterBox1.ManualFilterOr = False
        Me.DataGridFilterBox1.Margin = New System.Windows.Forms.Padding(0)
        Me.DataGridFilterBox1.MinimumSize = New System.Drawing.Size(0, 22)
        Me.DataGridFilterBox1.Name = "DataGridFilterBox1"
        Me.DataGridFilterBox1.SetFiltertext = ""
        Me.DataGridFilterBox1.Size = New System.Drawing.Size(197, 22)
        Me.DataGridFilterBox1.TabIndex = 18
        '
        'lbAnzahl
        '
        Me.lbAnzahl.AutoSize = True
        Me.lbAnzahl.Location = New System.Drawing.Point(858, 6)
        Me.lbAnzahl.Margin = New System.Windows.Forms.Padding(3, 6, 3, 0)
        Me.lbAnzahl.Name = "lbAnzahl"
        Me.lbAnzahl.Size = New System.Drawing.Size(116, 13)
        Me.lbAnzahl.TabIndex = 19
        Me.lbAnzahl.Text = "keine Daten gefunden!"
        '
        'cmdVorschau
        '
        Me.cmdVorschau.Image = CType(resources.GetObject("cmdVorschau.Image"), System.Drawing.Image)
        Me.cmdVorschau.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdVorschau.Location = New System.Drawing.Point(694, 3)
        Me.cmdVorschau.Margin = New System.Windows.Forms.Padding(3, 3, 30, 3)
        Me.cmdVorschau.Name = "cmdVorschau"
        Me.cmdVorschau.Size = New System.Drawing.Size(131, 23)
        Me.cmdVorschau.TabIndex = 20
        Me.cmdVorschau.Text = "Vorschau der Daten"
        Me.cmdVorschau.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdVorschau.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(3, 118)
        Me.Label4.Margin = New System.Windows.Forms.Padding(3, 5, 3, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(52, 13)
        Me.Label4.TabIndex = 1
        Me.Label4.Text = "Objekttyp"
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BackColor = Global.TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.TableLayoutPanel1.SetColumnSpan(Me.Panel1, 2)
        Me.Panel1.Location = New System.Drawing.Point(3, 53)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1174, 3)
        Me.Panel1.TabIndex = 22
        '
        'chkFilter
        '
        Me.chkFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkFilter.AutoSize = True
        Me.chkFilter.Location = New System.Drawing.Point(18, 452)
        Me.chkFilter.Margin = New System.Windows.Forms.Padding(3, 5, 3, 3)
        Me.chkFilter.Name = "chkFilter"
        Me.chkFilter.Size = New System.Drawing.Size(312, 17)
        Me.chkFilter.TabIndex = 17
        Me.chkFilter.Text = "nur die anzeigen die keine Flächennutzungzuweisung haben"
        Me.chkFilter.UseVisualStyleBackColor = True
        '
        'FAutomZuweisung
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(1197, 485)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.Controls.Add(Me.chkFilter)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FAutomZuweisung"
        Me.Text = "Automatische Zuweisung"
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.FlowLayoutPanel5.ResumeLayout(False)
        Me.FlowLayoutPanel5.PerformLayout()
        Me.FlowLayoutPanel4.ResumeLayout(False)
        CType(Me.dgDaten, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FlowLayoutPanel2.ResumeLayout(False)
        Me.FlowLayoutPanel3.ResumeLayout(False)
        Me.FlowLayoutPanel3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cmbZuweisung As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents cmdSave As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents FlowLayoutPanel2 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents cmbObjekttyp As System.Windows.Forms.ComboBox
    Friend WithEvents cmbLiegenschaft As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbZuwLiegenschaft As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmbVersion As System.Windows.Forms.ComboBox
    Friend WithEvents cmbObjekttypRefTabelle As System.Windows.Forms.ComboBox
    Friend WithEvents dgDaten As TORTERIO_DataGridView
    Friend WithEvents FlowLayoutPanel3 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents DataGridFilterBox1 As TORTERIO.BLL.DataGridFilterBox
    Friend WithEvents lbAnzahl As Label
    Friend WithEvents chkFilter As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As Label
    Friend WithEvents cmbNorm As ComboBox
    Friend WithEvents Label5 As Label
    Friend WithEvents FlowLayoutPanel4 As FlowLayoutPanel
    Friend WithEvents cmbAuswahl As ComboBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents cmdVorschau As Button
    Friend WithEvents FlowLayoutPanel5 As FlowLayoutPanel
    Friend WithEvents chkMehrfach As CheckBox
    Friend WithEvents cmdLiegauswahl As Button
    Friend WithEvents chkShowGeschoss As CheckBox
End Class
