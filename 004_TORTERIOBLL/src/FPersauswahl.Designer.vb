<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FPersauswahl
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
        Dim DataGridViewCellStyle9 As TORTERIO_AlternatingRowsDefaultCellStyleDG = New TORTERIO_AlternatingRowsDefaultCellStyleDG()
        Dim DataGridViewCellStyle10 As TORTERIO_ColumnHeadersDefaultCellStyleDG = New TORTERIO_ColumnHeadersDefaultCellStyleDG()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As TORTERIO_RowHeadersDefaultCellStyleDG = New TORTERIO_RowHeadersDefaultCellStyleDG()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FPersauswahl))
        Dim DataGridViewCellStyle5 As TORTERIO_AlternatingRowsDefaultCellStyleDG = New TORTERIO_AlternatingRowsDefaultCellStyleDG()
        Dim DataGridViewCellStyle6 As TORTERIO_ColumnHeadersDefaultCellStyleDG = New TORTERIO_ColumnHeadersDefaultCellStyleDG()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As TORTERIO_RowHeadersDefaultCellStyleDG = New TORTERIO_RowHeadersDefaultCellStyleDG()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel4 = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.DataGridFilterBox1 = New TORTERIO.BLL.DataGridFilterBox()
        Me.dgAllePersonen = New TORTERIO.ADGV.AdvancedDataGridView()
        Me.lbAnzahl = New System.Windows.Forms.Label()
        Me.FlowLayoutPanel2 = New System.Windows.Forms.FlowLayoutPanel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbAbteilung = New System.Windows.Forms.ComboBox()
        Me.cmdSearchAbteilung = New System.Windows.Forms.Button()
        Me.FlowLayoutPanel3 = New System.Windows.Forms.FlowLayoutPanel()
        Me.cmdAddExternePerson = New System.Windows.Forms.Button()
        Me.chkShowAlle = New System.Windows.Forms.CheckBox()
        Me.FlowLayoutPanel6 = New System.Windows.Forms.FlowLayoutPanel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbPerstype = New System.Windows.Forms.ComboBox()
        Me.FlowLayoutPanel4 = New System.Windows.Forms.FlowLayoutPanel()
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.btnSaveFilter = New System.Windows.Forms.Button()
        Me.btnRemoveFilter = New System.Windows.Forms.Button()
        Me.FlowLayoutPanel5 = New System.Windows.Forms.FlowLayoutPanel()
        Me.cmdZuweisen = New System.Windows.Forms.Button()
        Me.cmdDelZuweisen = New System.Windows.Forms.Button()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.dgZugewiesene = New TORTERIO_DataGridView()
        Me.FlowLayoutPanel7 = New System.Windows.Forms.FlowLayoutPanel()
        Me.DataGridFilterBox2 = New TORTERIO.BLL.DataGridFilterBox()
        Me.lbAnzahlZugew = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.TableLayoutPanel4.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        CType(Me.dgAllePersonen, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FlowLayoutPanel2.SuspendLayout()
        Me.FlowLayoutPanel3.SuspendLayout()
        Me.FlowLayoutPanel6.SuspendLayout()
        Me.FlowLayoutPanel4.SuspendLayout()
        Me.FlowLayoutPanel5.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.dgZugewiesene, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FlowLayoutPanel7.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.BackColor = System.Drawing.SystemColors.Window
        Me.TableLayoutPanel3.ColumnCount = 2
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 346.0!))
        Me.TableLayoutPanel3.Controls.Add(Me.Panel1, 0, 2)
        Me.TableLayoutPanel3.Controls.Add(Me.TableLayoutPanel4, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.FlowLayoutPanel4, 0, 6)
        Me.TableLayoutPanel3.Controls.Add(Me.FlowLayoutPanel5, 0, 3)
        Me.TableLayoutPanel3.Controls.Add(Me.Panel3, 0, 4)
        Me.TableLayoutPanel3.Controls.Add(Me.GroupBox1, 0, 5)
        Me.TableLayoutPanel3.Controls.Add(Me.FlowLayoutPanel7, 1, 3)
        Me.TableLayoutPanel3.Controls.Add(Me.dgAllePersonen, 0, 1)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 7
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 92.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 15.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 14.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 188.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 39.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 13.0!))
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(1033, 717)
        Me.TableLayoutPanel3.TabIndex = 1
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Top) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(121, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TableLayoutPanel3.SetColumnSpan(Me.Panel1, 2)
        Me.Panel1.Location = New System.Drawing.Point(3, 436)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(3, 5, 3, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1027, 3)
        Me.Panel1.TabIndex = 53
        '
        'TableLayoutPanel4
        '
        Me.TableLayoutPanel4.ColumnCount = 2
        Me.TableLayoutPanel3.SetColumnSpan(Me.TableLayoutPanel4, 2)
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.69366!))
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 53.30634!))
        Me.TableLayoutPanel4.Controls.Add(Me.Panel2, 0, 2)
        Me.TableLayoutPanel4.Controls.Add(Me.FlowLayoutPanel1, 1, 1)
        Me.TableLayoutPanel4.Controls.Add(Me.FlowLayoutPanel2, 0, 0)
        Me.TableLayoutPanel4.Controls.Add(Me.FlowLayoutPanel3, 1, 0)
        Me.TableLayoutPanel4.Controls.Add(Me.FlowLayoutPanel6, 0, 1)
        Me.TableLayoutPanel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel4.Location = New System.Drawing.Point(3, 3)
        Me.TableLayoutPanel4.Name = "TableLayoutPanel4"
        Me.TableLayoutPanel4.RowCount = 3
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35.0!))
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35.0!))
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 16.0!))
        Me.TableLayoutPanel4.Size = New System.Drawing.Size(1027, 86)
        Me.TableLayoutPanel4.TabIndex = 4
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Top) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel2.BackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(121, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TableLayoutPanel4.SetColumnSpan(Me.Panel2, 2)
        Me.Panel2.Location = New System.Drawing.Point(3, 75)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(3, 5, 3, 3)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(1021, 3)
        Me.Panel2.TabIndex = 53
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.DataGridFilterBox1)
        Me.FlowLayoutPanel1.Controls.Add(Me.lbAnzahl)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(482, 38)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(542, 29)
        Me.FlowLayoutPanel1.TabIndex = 5
        '
        'DataGridFilterBox1
        '
        Me.DataGridFilterBox1.Datagrid = Me.dgAllePersonen
        Me.DataGridFilterBox1.ExcludeColumns = New String(-1) {}
        Me.DataGridFilterBox1.FilterDelay = 250
        Me.DataGridFilterBox1.FilterLabel = Me.lbAnzahl
        Me.DataGridFilterBox1.FilterPrefix = Nothing
        Me.DataGridFilterBox1.FilterPrefixOr = False
        Me.DataGridFilterBox1.Location = New System.Drawing.Point(348, 0)
        Me.DataGridFilterBox1.ManualFilter = Nothing
        Me.DataGridFilterBox1.ManualFilterOr = False
        Me.DataGridFilterBox1.Margin = New System.Windows.Forms.Padding(0)
        Me.DataGridFilterBox1.MinimumSize = New System.Drawing.Size(0, 22)
        Me.DataGridFilterBox1.Name = "DataGridFilterBox1"
        Me.DataGridFilterBox1.SetFiltertext = ""
        Me.DataGridFilterBox1.Size = New System.Drawing.Size(194, 22)
        Me.DataGridFilterBox1.TabIndex = 2
        '
        'dgAllePersonen
        '
        Me.dgAllePersonen.AllowDrop = True
        Me.dgAllePersonen.AllowUserToAddRows = False
        Me.dgAllePersonen.AllowUserToDeleteRows = False
        Me.dgAllePersonen.AllowUserToOrderColumns = True
        Me.dgAllePersonen.AllowUserToResizeRows = False
        DataGridViewCellStyle9.BackColor = System.Drawing.Color.FromArgb(CType(CType(245, Byte), Integer), CType(CType(246, Byte), Integer), CType(CType(246, Byte), Integer))
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(121, Byte), Integer), CType(CType(255, Byte), Integer))
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.Color.White
        Me.dgAllePersonen.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle9
        Me.dgAllePersonen.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.dgAllePersonen.BackgroundColor = System.Drawing.Color.White
        Me.dgAllePersonen.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgAllePersonen.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleHorizontal
        Me.dgAllePersonen.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle10.BackColor = System.Drawing.Color.FromArgb(CType(CType(241, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(242, Byte), Integer))
        DataGridViewCellStyle10.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle10.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(32, Byte), Integer))
        DataGridViewCellStyle10.Padding = New System.Windows.Forms.Padding(0, 5, 0, 5)
        DataGridViewCellStyle10.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(241, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(242, Byte), Integer))
        DataGridViewCellStyle10.SelectionForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(32, Byte), Integer))
        DataGridViewCellStyle10.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgAllePersonen.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle10
        Me.dgAllePersonen.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.TableLayoutPanel3.SetColumnSpan(Me.dgAllePersonen, 2)
        Me.dgAllePersonen.DefaultCellBehavior = TORTERIO.ADGV.ADGVColumnHeaderCellBehavior.Sort Or TORTERIO.ADGV.ADGVColumnHeaderCellBehavior.Filter Or TORTERIO.ADGV.ADGVColumnHeaderCellBehavior.[Status]
        DataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle11.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle11.Font = New System.Drawing.Font("Arial", 9.0!)
        DataGridViewCellStyle11.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(32, Byte), Integer))
        DataGridViewCellStyle11.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(121, Byte), Integer), CType(CType(255, Byte), Integer))
        DataGridViewCellStyle11.SelectionForeColor = System.Drawing.Color.White
        DataGridViewCellStyle11.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgAllePersonen.DefaultCellStyle = DataGridViewCellStyle11
        Me.dgAllePersonen.DefaultDateTimeGrouping = TORTERIO.ADGV.ADGVFilterMenuDateTimeGrouping.ByDay
        Me.dgAllePersonen.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgAllePersonen.EnableHeadersVisualStyles = False
        Me.dgAllePersonen.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.dgAllePersonen.GridColor = System.Drawing.Color.White
        Me.dgAllePersonen.Location = New System.Drawing.Point(0, 92)
        Me.dgAllePersonen.Margin = New System.Windows.Forms.Padding(0)
        Me.dgAllePersonen.Name = "dgAllePersonen"
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle12.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle12.Font = New System.Drawing.Font("Arial", 9.0!)
        DataGridViewCellStyle12.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(32, Byte), Integer))
        DataGridViewCellStyle12.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(121, Byte), Integer), CType(CType(255, Byte), Integer))
        DataGridViewCellStyle12.SelectionForeColor = System.Drawing.Color.White
        DataGridViewCellStyle12.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgAllePersonen.RowHeadersDefaultCellStyle = DataGridViewCellStyle12
        Me.dgAllePersonen.RowHeadersVisible = False
        Me.dgAllePersonen.RowHeadersWidth = 25
        Me.dgAllePersonen.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgAllePersonen.ShowEditingIcon = False
        Me.dgAllePersonen.Size = New System.Drawing.Size(1033, 339)
        Me.dgAllePersonen.SortDescription = CType(resources.GetObject("dgAllePersonen.SortDescription"), System.Collections.Generic.Dictionary(Of String, String))
        Me.dgAllePersonen.TabIndex = 56
        '
        'lbAnzahl
        '
        Me.lbAnzahl.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbAnzahl.AutoSize = True
        Me.lbAnzahl.Location = New System.Drawing.Point(229, 5)
        Me.lbAnzahl.Margin = New System.Windows.Forms.Padding(3, 5, 3, 0)
        Me.lbAnzahl.Name = "lbAnzahl"
        Me.lbAnzahl.Size = New System.Drawing.Size(116, 13)
        Me.lbAnzahl.TabIndex = 3
        Me.lbAnzahl.Text = "keine Daten gefunden!"
        '
        'FlowLayoutPanel2
        '
        Me.FlowLayoutPanel2.Controls.Add(Me.Label1)
        Me.FlowLayoutPanel2.Controls.Add(Me.cmbAbteilung)
        Me.FlowLayoutPanel2.Controls.Add(Me.cmdSearchAbteilung)
        Me.FlowLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel2.Location = New System.Drawing.Point(3, 3)
        Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
        Me.FlowLayoutPanel2.Size = New System.Drawing.Size(473, 29)
        Me.FlowLayoutPanel2.TabIndex = 6
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 5)
        Me.Label1.Margin = New System.Windows.Forms.Padding(3, 5, 3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(51, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Abteilung"
        '
        'cmbAbteilung
        '
        Me.cmbAbteilung.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAbteilung.FormattingEnabled = True
        Me.cmbAbteilung.Location = New System.Drawing.Point(57, 0)
        Me.cmbAbteilung.Margin = New System.Windows.Forms.Padding(0)
        Me.cmbAbteilung.Name = "cmbAbteilung"
        Me.cmbAbteilung.Size = New System.Drawing.Size(228, 21)
        Me.cmbAbteilung.TabIndex = 5
        '
        'cmdSearchAbteilung
        '
        Me.cmdSearchAbteilung.Image = CType(resources.GetObject("cmdSearchAbteilung.Image"), System.Drawing.Image)
        Me.cmdSearchAbteilung.Location = New System.Drawing.Point(290, 0)
        Me.cmdSearchAbteilung.Margin = New System.Windows.Forms.Padding(5, 0, 3, 3)
        Me.cmdSearchAbteilung.Name = "cmdSearchAbteilung"
        Me.cmdSearchAbteilung.Size = New System.Drawing.Size(40, 23)
        Me.cmdSearchAbteilung.TabIndex = 7
        Me.ToolTip1.SetToolTip(Me.cmdSearchAbteilung, "Abteilung suchen")
        Me.cmdSearchAbteilung.UseVisualStyleBackColor = True
        '
        'FlowLayoutPanel3
        '
        Me.FlowLayoutPanel3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FlowLayoutPanel3.Controls.Add(Me.cmdAddExternePerson)
        Me.FlowLayoutPanel3.Controls.Add(Me.chkShowAlle)
        Me.FlowLayoutPanel3.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.FlowLayoutPanel3.Location = New System.Drawing.Point(498, 0)
        Me.FlowLayoutPanel3.Margin = New System.Windows.Forms.Padding(0)
        Me.FlowLayoutPanel3.Name = "FlowLayoutPanel3"
        Me.FlowLayoutPanel3.Size = New System.Drawing.Size(529, 32)
        Me.FlowLayoutPanel3.TabIndex = 7
        '
        'cmdAddExternePerson
        '
        Me.cmdAddExternePerson.Image = CType(resources.GetObject("cmdAddExternePerson.Image"), System.Drawing.Image)
        Me.cmdAddExternePerson.Location = New System.Drawing.Point(466, 3)
        Me.cmdAddExternePerson.Margin = New System.Windows.Forms.Padding(20, 3, 3, 3)
        Me.cmdAddExternePerson.Name = "cmdAddExternePerson"
        Me.cmdAddExternePerson.Size = New System.Drawing.Size(60, 23)
        Me.cmdAddExternePerson.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.cmdAddExternePerson, "externe Person hinzufügen")
        Me.cmdAddExternePerson.UseVisualStyleBackColor = True
        '
        'chkShowAlle
        '
        Me.chkShowAlle.AutoSize = True
        Me.chkShowAlle.Location = New System.Drawing.Point(307, 5)
        Me.chkShowAlle.Margin = New System.Windows.Forms.Padding(3, 5, 3, 3)
        Me.chkShowAlle.Name = "chkShowAlle"
        Me.chkShowAlle.Size = New System.Drawing.Size(136, 17)
        Me.chkShowAlle.TabIndex = 4
        Me.chkShowAlle.Text = "auch inaktive anzeigen"
        Me.chkShowAlle.UseVisualStyleBackColor = True
        '
        'FlowLayoutPanel6
        '
        Me.FlowLayoutPanel6.Controls.Add(Me.Label2)
        Me.FlowLayoutPanel6.Controls.Add(Me.cmbPerstype)
        Me.FlowLayoutPanel6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel6.Location = New System.Drawing.Point(0, 35)
        Me.FlowLayoutPanel6.Margin = New System.Windows.Forms.Padding(0)
        Me.FlowLayoutPanel6.Name = "FlowLayoutPanel6"
        Me.FlowLayoutPanel6.Size = New System.Drawing.Size(479, 35)
        Me.FlowLayoutPanel6.TabIndex = 54
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 5)
        Me.Label2.Margin = New System.Windows.Forms.Padding(3, 5, 3, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(66, 13)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Personentyp"
        '
        'cmbPerstype
        '
        Me.cmbPerstype.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPerstype.FormattingEnabled = True
        Me.cmbPerstype.Location = New System.Drawing.Point(74, 0)
        Me.cmbPerstype.Margin = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.cmbPerstype.Name = "cmbPerstype"
        Me.cmbPerstype.Size = New System.Drawing.Size(258, 21)
        Me.cmbPerstype.TabIndex = 1
        '
        'FlowLayoutPanel4
        '
        Me.TableLayoutPanel3.SetColumnSpan(Me.FlowLayoutPanel4, 2)
        Me.FlowLayoutPanel4.Controls.Add(Me.cmdClose)
        Me.FlowLayoutPanel4.Controls.Add(Me.cmdSave)
        Me.FlowLayoutPanel4.Controls.Add(Me.btnSaveFilter)
        Me.FlowLayoutPanel4.Controls.Add(Me.btnRemoveFilter)
        Me.FlowLayoutPanel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel4.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.FlowLayoutPanel4.Location = New System.Drawing.Point(3, 681)
        Me.FlowLayoutPanel4.Name = "FlowLayoutPanel4"
        Me.FlowLayoutPanel4.Size = New System.Drawing.Size(1027, 33)
        Me.FlowLayoutPanel4.TabIndex = 5
        '
        'cmdSave
        '
        Me.cmdSave.Image = CType(resources.GetObject("cmdSave.Image"), System.Drawing.Image)
        Me.cmdSave.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdSave.Location = New System.Drawing.Point(861, 3)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(82, 23)
        Me.cmdSave.TabIndex = 0
        Me.cmdSave.Text = "Speichern"
        Me.cmdSave.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdSave.UseVisualStyleBackColor = True
        '
        'btnSaveFilter
        '
        Me.btnSaveFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSaveFilter.Image = My.Resources.icon_save
        Me.btnSaveFilter.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveFilter.Location = New System.Drawing.Point(750, 3)
        Me.btnSaveFilter.Name = "btnSaveFilter"
        Me.btnSaveFilter.Size = New System.Drawing.Size(105, 23)
        Me.btnSaveFilter.TabIndex = 2
        Me.btnSaveFilter.Text = "Filter speichern"
        Me.btnSaveFilter.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnRemoveFilter
        '
        Me.btnRemoveFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRemoveFilter.Image = CType(resources.GetObject("btnRemoveFilter.Image"), System.Drawing.Image)
        Me.btnRemoveFilter.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnRemoveFilter.Location = New System.Drawing.Point(640, 3)
        Me.btnRemoveFilter.Name = "btnRemoveFilter"
        Me.btnRemoveFilter.Size = New System.Drawing.Size(104, 23)
        Me.btnRemoveFilter.TabIndex = 3
        Me.btnRemoveFilter.Text = "Filter entfernen"
        Me.btnRemoveFilter.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'FlowLayoutPanel5
        '
        Me.FlowLayoutPanel5.Controls.Add(Me.cmdZuweisen)
        Me.FlowLayoutPanel5.Controls.Add(Me.cmdDelZuweisen)
        Me.FlowLayoutPanel5.Location = New System.Drawing.Point(0, 446)
        Me.FlowLayoutPanel5.Margin = New System.Windows.Forms.Padding(0)
        Me.FlowLayoutPanel5.Name = "FlowLayoutPanel5"
        Me.FlowLayoutPanel5.Size = New System.Drawing.Size(395, 30)
        Me.FlowLayoutPanel5.TabIndex = 7
        '
        'cmdZuweisen
        '
        Me.cmdZuweisen.Image = My.Resources.add
        Me.cmdZuweisen.Location = New System.Drawing.Point(3, 3)
        Me.cmdZuweisen.Name = "cmdZuweisen"
        Me.cmdZuweisen.Size = New System.Drawing.Size(25, 25)
        Me.cmdZuweisen.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.cmdZuweisen, "Personen zuweisen")
        Me.cmdZuweisen.UseVisualStyleBackColor = True
        '
        'cmdDelZuweisen
        '
        Me.cmdDelZuweisen.Image = My.Resources.i_del
        Me.cmdDelZuweisen.Location = New System.Drawing.Point(34, 3)
        Me.cmdDelZuweisen.Name = "cmdDelZuweisen"
        Me.cmdDelZuweisen.Size = New System.Drawing.Size(25, 25)
        Me.cmdDelZuweisen.TabIndex = 1
        Me.ToolTip1.SetToolTip(Me.cmdDelZuweisen, "zugewiesen Personen entfernen")
        Me.cmdDelZuweisen.UseVisualStyleBackColor = True
        '
        'Panel3
        '
        Me.Panel3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Top) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel3.BackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(121, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TableLayoutPanel3.SetColumnSpan(Me.Panel3, 2)
        Me.Panel3.Location = New System.Drawing.Point(3, 481)
        Me.Panel3.Margin = New System.Windows.Forms.Padding(3, 5, 3, 3)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(1027, 3)
        Me.Panel3.TabIndex = 53
        '
        'GroupBox1
        '
        Me.TableLayoutPanel3.SetColumnSpan(Me.GroupBox1, 2)
        Me.GroupBox1.Controls.Add(Me.dgZugewiesene)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox1.Location = New System.Drawing.Point(3, 493)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(1027, 182)
        Me.GroupBox1.TabIndex = 54
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Zugewiesene Personen"
        '
        'dgZugewiesene
        '
        Me.dgZugewiesene.AllowDrop = True
        Me.dgZugewiesene.AllowUserToAddRows = False
        Me.dgZugewiesene.AllowUserToDeleteRows = False
        Me.dgZugewiesene.AllowUserToOrderColumns = True
        Me.dgZugewiesene.AllowUserToResizeRows = False
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.FromArgb(CType(CType(245, Byte), Integer), CType(CType(246, Byte), Integer), CType(CType(246, Byte), Integer))
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(121, Byte), Integer), CType(CType(255, Byte), Integer))
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.Color.White
        Me.dgZugewiesene.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle5
        Me.dgZugewiesene.BackgroundColor = System.Drawing.Color.White
        Me.dgZugewiesene.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgZugewiesene.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleHorizontal
        Me.dgZugewiesene.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.Color.FromArgb(CType(CType(241, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(242, Byte), Integer))
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(32, Byte), Integer))
        DataGridViewCellStyle6.Padding = New System.Windows.Forms.Padding(0, 5, 0, 5)
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(241, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(242, Byte), Integer))
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(32, Byte), Integer))
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgZugewiesene.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.dgZugewiesene.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Arial", 9.0!)
        DataGridViewCellStyle7.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(32, Byte), Integer))
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(121, Byte), Integer), CType(CType(255, Byte), Integer))
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.Color.White
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgZugewiesene.DefaultCellStyle = DataGridViewCellStyle7
        Me.dgZugewiesene.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgZugewiesene.EnableHeadersVisualStyles = False
        Me.dgZugewiesene.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.dgZugewiesene.GridColor = System.Drawing.Color.White
        Me.dgZugewiesene.Location = New System.Drawing.Point(3, 16)
        Me.dgZugewiesene.Margin = New System.Windows.Forms.Padding(0)
        Me.dgZugewiesene.Name = "dgZugewiesene"
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle8.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Arial", 9.0!)
        DataGridViewCellStyle8.ForeColor = System.Drawing.Color.FromArgb(CType(CType(35, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(32, Byte), Integer))
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(121, Byte), Integer), CType(CType(255, Byte), Integer))
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.Color.White
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgZugewiesene.RowHeadersDefaultCellStyle = DataGridViewCellStyle8
        Me.dgZugewiesene.RowHeadersVisible = False
        Me.dgZugewiesene.RowHeadersWidth = 25
        Me.dgZugewiesene.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgZugewiesene.ShowEditingIcon = False
        Me.dgZugewiesene.Size = New System.Drawing.Size(1021, 163)
        Me.dgZugewiesene.TabIndex = 6
        '
        'FlowLayoutPanel7
        '
        Me.FlowLayoutPanel7.Anchor = CType(((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Top) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FlowLayoutPanel7.Controls.Add(Me.DataGridFilterBox2)
        Me.FlowLayoutPanel7.Controls.Add(Me.lbAnzahlZugew)
        Me.FlowLayoutPanel7.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.FlowLayoutPanel7.Location = New System.Drawing.Point(687, 446)
        Me.FlowLayoutPanel7.Margin = New System.Windows.Forms.Padding(0)
        Me.FlowLayoutPanel7.Name = "FlowLayoutPanel7"
        Me.FlowLayoutPanel7.Size = New System.Drawing.Size(346, 30)
        Me.FlowLayoutPanel7.TabIndex = 55
        '
        'DataGridFilterBox2
        '
        Me.DataGridFilterBox2.Datagrid = Me.dgZugewiesene
        Me.DataGridFilterBox2.ExcludeColumns = New String(-1) {}
        Me.DataGridFilterBox2.FilterDelay = 250
        Me.DataGridFilterBox2.FilterLabel = Me.lbAnzahlZugew
        Me.DataGridFilterBox2.FilterPrefix = Nothing
        Me.DataGridFilterBox2.FilterPrefixOr = False
        Me.DataGridFilterBox2.Location = New System.Drawing.Point(145, 5)
        Me.DataGridFilterBox2.ManualFilter = Nothing
        Me.DataGridFilterBox2.ManualFilterOr = False
        Me.DataGridFilterBox2.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.DataGridFilterBox2.MinimumSize = New System.Drawing.Size(0, 22)
        Me.DataGridFilterBox2.Name = "DataGridFilterBox2"
        Me.DataGridFilterBox2.SetFiltertext = ""
        Me.DataGridFilterBox2.Size = New System.Drawing.Size(197, 22)
        Me.DataGridFilterBox2.TabIndex = 1
        '
        'lbAnzahlZugew
        '
        Me.lbAnzahlZugew.AutoSize = True
        Me.lbAnzahlZugew.Location = New System.Drawing.Point(22, 8)
        Me.lbAnzahlZugew.Margin = New System.Windows.Forms.Padding(3, 8, 3, 0)
        Me.lbAnzahlZugew.Name = "lbAnzahlZugew"
        Me.lbAnzahlZugew.Size = New System.Drawing.Size(116, 13)
        Me.lbAnzahlZugew.TabIndex = 0
        Me.lbAnzahlZugew.Text = "keine Daten gefunden!"
        '
        'cmdClose
        '
        Me.cmdClose.Image = CType(resources.GetObject("cmdClose.Image"), System.Drawing.Image)
        Me.cmdClose.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdClose.Location = New System.Drawing.Point(949, 3)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(75, 23)
        Me.cmdClose.TabIndex = 1
        Me.cmdClose.Text = "Schließen"
        Me.cmdClose.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'FPersauswahl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(1033, 717)
        Me.Controls.Add(Me.TableLayoutPanel3)
        Me.Name = "FPersauswahl"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Personalauswahl"
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel4.ResumeLayout(False)
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        CType(Me.dgAllePersonen, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FlowLayoutPanel2.ResumeLayout(False)
        Me.FlowLayoutPanel2.PerformLayout()
        Me.FlowLayoutPanel3.ResumeLayout(False)
        Me.FlowLayoutPanel3.PerformLayout()
        Me.FlowLayoutPanel6.ResumeLayout(False)
        Me.FlowLayoutPanel6.PerformLayout()
        Me.FlowLayoutPanel4.ResumeLayout(False)
        Me.FlowLayoutPanel5.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.dgZugewiesene, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FlowLayoutPanel7.ResumeLayout(False)
        Me.FlowLayoutPanel7.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TableLayoutPanel3 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TableLayoutPanel4 As TableLayoutPanel
    Friend WithEvents lbAnzahl As Label
    Friend WithEvents DataGridFilterBox1 As DataGridFilterBox
    Friend WithEvents chkShowAlle As CheckBox
    Friend WithEvents cmbAbteilung As ComboBox
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents FlowLayoutPanel2 As FlowLayoutPanel
    Friend WithEvents Label1 As Label
    Friend WithEvents FlowLayoutPanel3 As FlowLayoutPanel
    Friend WithEvents Label2 As Label
    Friend WithEvents cmbPerstype As ComboBox
    Friend WithEvents Panel2 As Panel
    Friend WithEvents FlowLayoutPanel4 As FlowLayoutPanel
    Friend WithEvents cmdSave As Button
    Friend WithEvents dgZugewiesene As TORTERIO_DataGridView
    Friend WithEvents FlowLayoutPanel5 As FlowLayoutPanel
    Friend WithEvents cmdZuweisen As Button
    Friend WithEvents cmdDelZuweisen As Button
    Friend WithEvents FlowLayoutPanel6 As FlowLayoutPanel
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Panel3 As Panel
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents cmdSearchAbteilung As Button
    Friend WithEvents FlowLayoutPanel7 As FlowLayoutPanel
    Friend WithEvents DataGridFilterBox2 As DataGridFilterBox
    Friend WithEvents lbAnzahlZugew As Label
    Friend WithEvents dgAllePersonen As New ADGV.AdvancedDataGridView
    Friend WithEvents cmdAddExternePerson As Button
    Friend WithEvents btnSaveFilter As Button
    Friend WithEvents btnRemoveFilter As Button
    Friend WithEvents cmdClose As Button
End Class
