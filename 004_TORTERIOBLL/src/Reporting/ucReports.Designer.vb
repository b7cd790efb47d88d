Imports TORTERIO.XMLStructure.XMLStructure

Namespace Reporting
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucReports
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
        Dim ReportDataSource1 As Microsoft.Reporting.WinForms.ReportDataSource = New Microsoft.Reporting.WinForms.ReportDataSource()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucReports))
        Me.repView = New Microsoft.Reporting.WinForms.ReportViewer()
        Me.cmbReports = New System.Windows.Forms.ComboBox()
        Me.cmdShow = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.panReport = New System.Windows.Forms.Panel()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbObjekt = New System.Windows.Forms.ComboBox()
        Me.rbSelektObj = New System.Windows.Forms.RadioButton()
        Me.rbLieg = New System.Windows.Forms.RadioButton()
        Me.rbObj = New System.Windows.Forms.RadioButton()
        Me.rbGeschoss = New System.Windows.Forms.RadioButton()
        Me.lbPfadauswahl = New System.Windows.Forms.Label()
        Me.cmdFolderAuswahl = New System.Windows.Forms.Button()
        Me.lblDate = New System.Windows.Forms.Label()
        Me.dtpDateFrom = New System.Windows.Forms.DateTimePicker()
        Me.lblDate2 = New System.Windows.Forms.Label()
        Me.dtpDateTo = New System.Windows.Forms.DateTimePicker()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cmbJahr = New System.Windows.Forms.NumericUpDown()
        Me.lblBezugsdatum = New System.Windows.Forms.Label()
        Me.cmdBezugsdatum = New System.Windows.Forms.ComboBox()
        Me.cmdEmail = New System.Windows.Forms.Button()
        Me.splUmbauNotify = New System.Windows.Forms.SplitContainer()
        Me.lnkUmbauInfo = New System.Windows.Forms.LinkLabel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.splReport = New System.Windows.Forms.SplitContainer()
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.tbDebug = New System.Windows.Forms.TextBox()
        Me.chkAlwaysOnTop = New System.Windows.Forms.CheckBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.cmdArrangeWindows = New System.Windows.Forms.Button()
        Me.cmdMinimizeWindows = New System.Windows.Forms.Button()
        Me.cmdRestoreWindows = New System.Windows.Forms.Button()
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.mnuReport = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuReports = New System.Windows.Forms.ToolStripComboBox()
        Me.mnuChooseObject = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuObject = New System.Windows.Forms.ToolStripComboBox()
        Me.mnuChooseSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFilterSel = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFilterLieg = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFilterObj = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFilterGes = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuShow = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArrangeReportWindows = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMinimizeWindows = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRestoreWindows = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuRefrshReportData = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmdRefreshData = New System.Windows.Forms.Button()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.panReport.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        CType(Me.cmbJahr, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.splUmbauNotify, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splUmbauNotify.Panel1.SuspendLayout()
        Me.splUmbauNotify.Panel2.SuspendLayout()
        Me.splUmbauNotify.SuspendLayout()
        CType(Me.splReport, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splReport.Panel1.SuspendLayout()
        Me.splReport.Panel2.SuspendLayout()
        Me.splReport.SuspendLayout()
        Me.mnuMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'repView
        '
        Me.repView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.repView.AutoSize = True
        Me.repView.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.repView.DocumentMapWidth = 72
        ReportDataSource1.Name = "DRARALIO_QRR_Flaechennutzung"
        ReportDataSource1.Value = Nothing
        Me.repView.LocalReport.DataSources.Add(ReportDataSource1)
        Me.repView.LocalReport.ReportEmbeddedResource = "WindowsApplication1.FM_Flaechennutzung.rdlc"
        Me.repView.Location = New System.Drawing.Point(0, 1)
        Me.repView.Margin = New System.Windows.Forms.Padding(5)
        Me.repView.Name = "repView"
        Me.repView.ServerReport.BearerToken = Nothing
        Me.repView.Size = New System.Drawing.Size(984, 308)
        Me.repView.TabIndex = 0
        '
        'cmbReports
        '
        Me.cmbReports.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbReports.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbReports.FormattingEnabled = True
        Me.cmbReports.Location = New System.Drawing.Point(115, 0)
        Me.cmbReports.MaxDropDownItems = 12
        Me.cmbReports.Name = "cmbReports"
        Me.cmbReports.Size = New System.Drawing.Size(1462, 21)
        Me.cmbReports.TabIndex = 1
        Me.cmbReports.Visible = False
        '
        'cmdShow
        '
        Me.cmdShow.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdShow.Location = New System.Drawing.Point(1502, 24)
        Me.cmdShow.Name = "cmdShow"
        Me.cmdShow.Size = New System.Drawing.Size(75, 21)
        Me.cmdShow.TabIndex = 2
        Me.cmdShow.Text = "Anzeigen"
        Me.cmdShow.UseVisualStyleBackColor = True
        Me.cmdShow.Visible = False
        '
        'Label1
        '
        Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 3)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(97, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Bericht auswählen:"
        Me.Label1.Visible = False
        '
        'panReport
        '
        Me.panReport.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.panReport.Controls.Add(Me.FlowLayoutPanel1)
        Me.panReport.Controls.Add(Me.cmdEmail)
        Me.panReport.Controls.Add(Me.splUmbauNotify)
        Me.panReport.Controls.Add(Me.cmdShow)
        Me.panReport.Controls.Add(Me.cmbReports)
        Me.panReport.Controls.Add(Me.Label1)
        Me.panReport.Controls.Add(Me.tbDebug)
        Me.panReport.Location = New System.Drawing.Point(0, 27)
        Me.panReport.Name = "panReport"
        Me.panReport.Size = New System.Drawing.Size(1589, 662)
        Me.panReport.TabIndex = 4
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FlowLayoutPanel1.Controls.Add(Me.Label2)
        Me.FlowLayoutPanel1.Controls.Add(Me.cmbObjekt)
        Me.FlowLayoutPanel1.Controls.Add(Me.rbSelektObj)
        Me.FlowLayoutPanel1.Controls.Add(Me.rbLieg)
        Me.FlowLayoutPanel1.Controls.Add(Me.rbObj)
        Me.FlowLayoutPanel1.Controls.Add(Me.rbGeschoss)
        Me.FlowLayoutPanel1.Controls.Add(Me.lbPfadauswahl)
        Me.FlowLayoutPanel1.Controls.Add(Me.cmdFolderAuswahl)
        Me.FlowLayoutPanel1.Controls.Add(Me.lblDate)
        Me.FlowLayoutPanel1.Controls.Add(Me.dtpDateFrom)
        Me.FlowLayoutPanel1.Controls.Add(Me.lblDate2)
        Me.FlowLayoutPanel1.Controls.Add(Me.dtpDateTo)
        Me.FlowLayoutPanel1.Controls.Add(Me.Label4)
        Me.FlowLayoutPanel1.Controls.Add(Me.cmbJahr)
        Me.FlowLayoutPanel1.Controls.Add(Me.lblBezugsdatum)
        Me.FlowLayoutPanel1.Controls.Add(Me.cmdBezugsdatum)
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(68, 22)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(1428, 26)
        Me.FlowLayoutPanel1.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 8)
        Me.Label2.Margin = New System.Windows.Forms.Padding(3, 8, 3, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(41, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Objekt:"
        Me.Label2.Visible = False
        '
        'cmbObjekt
        '
        Me.cmbObjekt.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbObjekt.FormattingEnabled = True
        Me.cmbObjekt.Location = New System.Drawing.Point(50, 3)
        Me.cmbObjekt.Margin = New System.Windows.Forms.Padding(3, 3, 10, 3)
        Me.cmbObjekt.Name = "cmbObjekt"
        Me.cmbObjekt.Size = New System.Drawing.Size(101, 21)
        Me.cmbObjekt.TabIndex = 5
        Me.cmbObjekt.Visible = False
        '
        'rbSelektObj
        '
        Me.rbSelektObj.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rbSelektObj.AutoSize = True
        Me.rbSelektObj.Location = New System.Drawing.Point(166, 5)
        Me.rbSelektObj.Margin = New System.Windows.Forms.Padding(5, 5, 0, 3)
        Me.rbSelektObj.Name = "rbSelektObj"
        Me.rbSelektObj.Size = New System.Drawing.Size(115, 17)
        Me.rbSelektObj.TabIndex = 7
        Me.rbSelektObj.TabStop = True
        Me.rbSelektObj.Text = "Selektierte Objekte"
        Me.rbSelektObj.UseVisualStyleBackColor = True
        Me.rbSelektObj.Visible = False
        '
        'rbLieg
        '
        Me.rbLieg.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rbLieg.AutoSize = True
        Me.rbLieg.Location = New System.Drawing.Point(286, 5)
        Me.rbLieg.Margin = New System.Windows.Forms.Padding(5, 5, 0, 3)
        Me.rbLieg.Name = "rbLieg"
        Me.rbLieg.Size = New System.Drawing.Size(86, 17)
        Me.rbLieg.TabIndex = 8
        Me.rbLieg.TabStop = True
        Me.rbLieg.Text = "Liegenschaft"
        Me.rbLieg.UseVisualStyleBackColor = True
        Me.rbLieg.Visible = False
        '
        'rbObj
        '
        Me.rbObj.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rbObj.AutoSize = True
        Me.rbObj.Enabled = False
        Me.rbObj.Location = New System.Drawing.Point(377, 5)
        Me.rbObj.Margin = New System.Windows.Forms.Padding(5, 5, 0, 3)
        Me.rbObj.Name = "rbObj"
        Me.rbObj.Size = New System.Drawing.Size(56, 17)
        Me.rbObj.TabIndex = 9
        Me.rbObj.TabStop = True
        Me.rbObj.Text = "Objekt"
        Me.rbObj.UseVisualStyleBackColor = True
        Me.rbObj.Visible = False
        '
        'rbGeschoss
        '
        Me.rbGeschoss.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rbGeschoss.Location = New System.Drawing.Point(438, 5)
        Me.rbGeschoss.Margin = New System.Windows.Forms.Padding(5, 5, 0, 3)
        Me.rbGeschoss.Name = "rbGeschoss"
        Me.rbGeschoss.Size = New System.Drawing.Size(75, 17)
        Me.rbGeschoss.TabIndex = 10
        Me.rbGeschoss.TabStop = True
        Me.rbGeschoss.Text = "Geschoss  "
        Me.rbGeschoss.UseVisualStyleBackColor = True
        Me.rbGeschoss.Visible = False
        '
        'lbPfadauswahl
        '
        Me.lbPfadauswahl.AutoSize = True
        Me.lbPfadauswahl.Location = New System.Drawing.Point(516, 8)
        Me.lbPfadauswahl.Margin = New System.Windows.Forms.Padding(3, 8, 3, 0)
        Me.lbPfadauswahl.Name = "lbPfadauswahl"
        Me.lbPfadauswahl.Size = New System.Drawing.Size(68, 13)
        Me.lbPfadauswahl.TabIndex = 12
        Me.lbPfadauswahl.Text = "Pfadauswahl"
        '
        'cmdFolderAuswahl
        '
        Me.cmdFolderAuswahl.Location = New System.Drawing.Point(590, 3)
        Me.cmdFolderAuswahl.Name = "cmdFolderAuswahl"
        Me.cmdFolderAuswahl.Size = New System.Drawing.Size(150, 23)
        Me.cmdFolderAuswahl.TabIndex = 11
        Me.cmdFolderAuswahl.Text = "Speicherort für Berichte ..."
        Me.cmdFolderAuswahl.UseVisualStyleBackColor = True
        Me.cmdFolderAuswahl.Visible = False
        '
        'lblDate
        '
        Me.lblDate.AutoSize = True
        Me.lblDate.Location = New System.Drawing.Point(746, 8)
        Me.lblDate.Margin = New System.Windows.Forms.Padding(3, 8, 3, 0)
        Me.lblDate.Name = "lblDate"
        Me.lblDate.Size = New System.Drawing.Size(81, 13)
        Me.lblDate.TabIndex = 13
        Me.lblDate.Text = "Datumsbereich:"
        Me.lblDate.Visible = False
        '
        'dtpDateFrom
        '
        Me.dtpDateFrom.CustomFormat = ""
        Me.dtpDateFrom.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtpDateFrom.Location = New System.Drawing.Point(833, 3)
        Me.dtpDateFrom.Name = "dtpDateFrom"
        Me.dtpDateFrom.Size = New System.Drawing.Size(95, 20)
        Me.dtpDateFrom.TabIndex = 14
        Me.dtpDateFrom.Value = New Date(2015, 10, 8, 0, 0, 0, 0)
        Me.dtpDateFrom.Visible = False
        '
        'lblDate2
        '
        Me.lblDate2.AutoSize = True
        Me.lblDate2.Location = New System.Drawing.Point(934, 8)
        Me.lblDate2.Margin = New System.Windows.Forms.Padding(3, 8, 3, 0)
        Me.lblDate2.Name = "lblDate2"
        Me.lblDate2.Size = New System.Drawing.Size(10, 13)
        Me.lblDate2.TabIndex = 15
        Me.lblDate2.Text = "-"
        Me.lblDate2.Visible = False
        '
        'dtpDateTo
        '
        Me.dtpDateTo.CustomFormat = ""
        Me.dtpDateTo.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtpDateTo.Location = New System.Drawing.Point(950, 3)
        Me.dtpDateTo.Name = "dtpDateTo"
        Me.dtpDateTo.Size = New System.Drawing.Size(95, 20)
        Me.dtpDateTo.TabIndex = 16
        Me.dtpDateTo.Value = New Date(2015, 10, 8, 0, 0, 0, 0)
        Me.dtpDateTo.Visible = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(1051, 8)
        Me.Label4.Margin = New System.Windows.Forms.Padding(3, 8, 3, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(77, 13)
        Me.Label4.TabIndex = 17
        Me.Label4.Text = "Jahresauswahl"
        Me.Label4.Visible = False
        '
        'cmbJahr
        '
        Me.cmbJahr.Location = New System.Drawing.Point(1134, 3)
        Me.cmbJahr.Maximum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.cmbJahr.Minimum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.cmbJahr.Name = "cmbJahr"
        Me.cmbJahr.Size = New System.Drawing.Size(72, 20)
        Me.cmbJahr.TabIndex = 18
        Me.cmbJahr.Value = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.cmbJahr.Visible = False
        '
        'lblBezugsdatum
        '
        Me.lblBezugsdatum.AutoSize = True
        Me.lblBezugsdatum.Location = New System.Drawing.Point(1212, 8)
        Me.lblBezugsdatum.Margin = New System.Windows.Forms.Padding(3, 8, 3, 0)
        Me.lblBezugsdatum.Name = "lblBezugsdatum"
        Me.lblBezugsdatum.Size = New System.Drawing.Size(74, 13)
        Me.lblBezugsdatum.TabIndex = 19
        Me.lblBezugsdatum.Text = "Bezugsdatum:"
        Me.lblBezugsdatum.Visible = False
        '
        'cmdBezugsdatum
        '
        Me.cmdBezugsdatum.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmdBezugsdatum.FormattingEnabled = True
        Me.cmdBezugsdatum.Location = New System.Drawing.Point(1292, 3)
        Me.cmdBezugsdatum.Name = "cmdBezugsdatum"
        Me.cmdBezugsdatum.Size = New System.Drawing.Size(122, 21)
        Me.cmdBezugsdatum.TabIndex = 20
        Me.cmdBezugsdatum.Visible = False
        '
        'cmdEmail
        '
        Me.cmdEmail.Image = CType(resources.GetObject("cmdEmail.Image"), System.Drawing.Image)
        Me.cmdEmail.Location = New System.Drawing.Point(12, 22)
        Me.cmdEmail.Name = "cmdEmail"
        Me.cmdEmail.Size = New System.Drawing.Size(30, 23)
        Me.cmdEmail.TabIndex = 14
        Me.cmdEmail.UseVisualStyleBackColor = True
        '
        'splUmbauNotify
        '
        Me.splUmbauNotify.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.splUmbauNotify.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.splUmbauNotify.IsSplitterFixed = True
        Me.splUmbauNotify.Location = New System.Drawing.Point(3, 51)
        Me.splUmbauNotify.Name = "splUmbauNotify"
        Me.splUmbauNotify.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splUmbauNotify.Panel1
        '
        Me.splUmbauNotify.Panel1.Controls.Add(Me.lnkUmbauInfo)
        Me.splUmbauNotify.Panel1.Controls.Add(Me.Label3)
        '
        'splUmbauNotify.Panel2
        '
        Me.splUmbauNotify.Panel2.Controls.Add(Me.splReport)
        Me.splUmbauNotify.Size = New System.Drawing.Size(1574, 611)
        Me.splUmbauNotify.SplitterDistance = 52
        Me.splUmbauNotify.TabIndex = 13
        '
        'lnkUmbauInfo
        '
        Me.lnkUmbauInfo.ActiveLinkColor = System.Drawing.Color.LightCoral
        Me.lnkUmbauInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkUmbauInfo.AutoSize = True
        Me.lnkUmbauInfo.BackColor = System.Drawing.Color.LightCoral
        Me.lnkUmbauInfo.Location = New System.Drawing.Point(924, 33)
        Me.lnkUmbauInfo.Name = "lnkUmbauInfo"
        Me.lnkUmbauInfo.Size = New System.Drawing.Size(48, 13)
        Me.lnkUmbauInfo.TabIndex = 2
        Me.lnkUmbauInfo.TabStop = True
        Me.lnkUmbauInfo.Text = "Details..."
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.LightCoral
        Me.Label3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label3.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(0, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(1574, 52)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "!! ACHTUNG !! - Liegenschaft derzeit in Umbau." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & _
    "Die Bestandsplanaktualisierung wurde noch nicht durchgeführt." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & _
    "Bei etwaigen Fragen wenden Sie " & _
    "sich bitte an die zuständige CAD-Betreuung."
        '
        'splReport
        '
        Me.splReport.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splReport.Location = New System.Drawing.Point(0, 0)
        Me.splReport.Name = "splReport"
        Me.splReport.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splReport.Panel1
        '
        Me.splReport.Panel1.Controls.Add(Me.repView)
        '
        'splReport.Panel2
        '
        Me.splReport.Panel2.Controls.Add(Me.WebBrowser1)
        Me.splReport.Size = New System.Drawing.Size(1574, 555)
        Me.splReport.SplitterDistance = 277
        Me.splReport.TabIndex = 4
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WebBrowser1.Location = New System.Drawing.Point(0, 0)
        Me.WebBrowser1.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.Size = New System.Drawing.Size(1574, 274)
        Me.WebBrowser1.TabIndex = 0
        Me.WebBrowser1.Url = New System.Uri("", System.UriKind.Relative)
        '
        'tbDebug
        '
        Me.tbDebug.BackColor = System.Drawing.Color.Purple
        Me.tbDebug.ForeColor = System.Drawing.Color.White
        Me.tbDebug.Location = New System.Drawing.Point(40, 24)
        Me.tbDebug.Name = "tbDebug"
        Me.tbDebug.Size = New System.Drawing.Size(22, 20)
        Me.tbDebug.TabIndex = 12
        Me.tbDebug.Visible = False
        '
        'chkAlwaysOnTop
        '
        Me.chkAlwaysOnTop.AutoSize = True
        Me.chkAlwaysOnTop.Location = New System.Drawing.Point(549, 7)
        Me.chkAlwaysOnTop.Name = "chkAlwaysOnTop"
        Me.chkAlwaysOnTop.Size = New System.Drawing.Size(128, 17)
        Me.chkAlwaysOnTop.TabIndex = 13
        Me.chkAlwaysOnTop.Text = "Immer im Vordergrund"
        Me.chkAlwaysOnTop.UseVisualStyleBackColor = True
        Me.chkAlwaysOnTop.Visible = False
        '
        'Panel1
        '
        Me.Panel1.BackColor = Global.TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1577, 3)
        Me.Panel1.TabIndex = 14
        '
        'cmdArrangeWindows
        '
        Me.cmdArrangeWindows.Location = New System.Drawing.Point(12, 4)
        Me.cmdArrangeWindows.Name = "cmdArrangeWindows"
        Me.cmdArrangeWindows.Size = New System.Drawing.Size(151, 20)
        Me.cmdArrangeWindows.TabIndex = 2
        Me.cmdArrangeWindows.Text = "Berichtsfenster anordnen..."
        Me.cmdArrangeWindows.UseVisualStyleBackColor = True
        Me.cmdArrangeWindows.Visible = False
        '
        'cmdMinimizeWindows
        '
        Me.cmdMinimizeWindows.Location = New System.Drawing.Point(169, 4)
        Me.cmdMinimizeWindows.Name = "cmdMinimizeWindows"
        Me.cmdMinimizeWindows.Size = New System.Drawing.Size(106, 20)
        Me.cmdMinimizeWindows.TabIndex = 2
        Me.cmdMinimizeWindows.Text = "Alle minimieren..."
        Me.cmdMinimizeWindows.UseVisualStyleBackColor = True
        Me.cmdMinimizeWindows.Visible = False
        '
        'cmdRestoreWindows
        '
        Me.cmdRestoreWindows.Location = New System.Drawing.Point(281, 4)
        Me.cmdRestoreWindows.Name = "cmdRestoreWindows"
        Me.cmdRestoreWindows.Size = New System.Drawing.Size(135, 20)
        Me.cmdRestoreWindows.TabIndex = 2
        Me.cmdRestoreWindows.Text = "Alle wiederherstellen..."
        Me.cmdRestoreWindows.UseVisualStyleBackColor = True
        Me.cmdRestoreWindows.Visible = False
        '
        'mnuMain
        '
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuReport, Me.mnuView})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(677, 24)
        Me.mnuMain.TabIndex = 15
        Me.mnuMain.Text = "MenuStrip1"
        Me.mnuMain.Visible = False
        '
        'mnuReport
        '
        Me.mnuReport.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuReports, Me.mnuChooseObject, Me.mnuChooseSelection, Me.ToolStripSeparator2, Me.mnuShow})
        Me.mnuReport.Name = "mnuReport"
        Me.mnuReport.Size = New System.Drawing.Size(56, 20)
        Me.mnuReport.Text = "Bericht"
        '
        'mnuReports
        '
        Me.mnuReports.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.mnuReports.Name = "mnuReports"
        Me.mnuReports.Size = New System.Drawing.Size(170, 23)
        '
        'mnuChooseObject
        '
        Me.mnuChooseObject.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuObject})
        Me.mnuChooseObject.Name = "mnuChooseObject"
        Me.mnuChooseObject.Size = New System.Drawing.Size(230, 22)
        Me.mnuChooseObject.Text = "Objekt wählen"
        '
        'mnuObject
        '
        Me.mnuObject.Name = "mnuObject"
        Me.mnuObject.Size = New System.Drawing.Size(121, 23)
        '
        'mnuChooseSelection
        '
        Me.mnuChooseSelection.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFilterSel, Me.ToolStripSeparator1, Me.mnuFilterLieg, Me.mnuFilterObj, Me.mnuFilterGes})
        Me.mnuChooseSelection.Name = "mnuChooseSelection"
        Me.mnuChooseSelection.Size = New System.Drawing.Size(230, 22)
        Me.mnuChooseSelection.Text = "Selektion wählen"
        '
        'mnuFilterSel
        '
        Me.mnuFilterSel.Name = "mnuFilterSel"
        Me.mnuFilterSel.Size = New System.Drawing.Size(172, 22)
        Me.mnuFilterSel.Text = "Selektierte Objekte"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(169, 6)
        '
        'mnuFilterLieg
        '
        Me.mnuFilterLieg.Name = "mnuFilterLieg"
        Me.mnuFilterLieg.Size = New System.Drawing.Size(172, 22)
        Me.mnuFilterLieg.Text = "Liegenschaft"
        '
        'mnuFilterObj
        '
        Me.mnuFilterObj.Name = "mnuFilterObj"
        Me.mnuFilterObj.Size = New System.Drawing.Size(172, 22)
        Me.mnuFilterObj.Text = "Objekt"
        '
        'mnuFilterGes
        '
        Me.mnuFilterGes.Name = "mnuFilterGes"
        Me.mnuFilterGes.Size = New System.Drawing.Size(172, 22)
        Me.mnuFilterGes.Text = "Geschoss"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(227, 6)
        '
        'mnuShow
        '
        Me.mnuShow.Name = "mnuShow"
        Me.mnuShow.Size = New System.Drawing.Size(230, 22)
        Me.mnuShow.Text = "Bericht anzeigen..."
        '
        'mnuView
        '
        Me.mnuView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuArrangeReportWindows, Me.mnuMinimizeWindows, Me.mnuRestoreWindows, Me.ToolStripSeparator3, Me.mnuRefrshReportData})
        Me.mnuView.Name = "mnuView"
        Me.mnuView.Size = New System.Drawing.Size(59, 20)
        Me.mnuView.Text = "Ansicht"
        '
        'mnuArrangeReportWindows
        '
        Me.mnuArrangeReportWindows.Name = "mnuArrangeReportWindows"
        Me.mnuArrangeReportWindows.Size = New System.Drawing.Size(221, 22)
        Me.mnuArrangeReportWindows.Text = "Berichtsfenster anordnen"
        '
        'mnuMinimizeWindows
        '
        Me.mnuMinimizeWindows.Name = "mnuMinimizeWindows"
        Me.mnuMinimizeWindows.Size = New System.Drawing.Size(221, 22)
        Me.mnuMinimizeWindows.Text = "Alle minimieren"
        '
        'mnuRestoreWindows
        '
        Me.mnuRestoreWindows.Name = "mnuRestoreWindows"
        Me.mnuRestoreWindows.Size = New System.Drawing.Size(221, 22)
        Me.mnuRestoreWindows.Text = "Alle wiederherstellen"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(218, 6)
        '
        'mnuRefrshReportData
        '
        Me.mnuRefrshReportData.Name = "mnuRefrshReportData"
        Me.mnuRefrshReportData.Size = New System.Drawing.Size(221, 22)
        Me.mnuRefrshReportData.Text = "Berichtsfenster aktualisieren"
        '
        'cmdRefreshData
        '
        Me.cmdRefreshData.Location = New System.Drawing.Point(422, 4)
        Me.cmdRefreshData.Name = "cmdRefreshData"
        Me.cmdRefreshData.Size = New System.Drawing.Size(121, 20)
        Me.cmdRefreshData.TabIndex = 2
        Me.cmdRefreshData.Text = "Daten aktualisieren"
        Me.cmdRefreshData.UseVisualStyleBackColor = True
        Me.cmdRefreshData.Visible = False
        '
        'ucReports
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.cmdArrangeWindows)
        Me.Controls.Add(Me.cmdRefreshData)
        Me.Controls.Add(Me.cmdRestoreWindows)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.chkAlwaysOnTop)
        Me.Controls.Add(Me.panReport)
        Me.Controls.Add(Me.cmdMinimizeWindows)
        Me.Controls.Add(Me.mnuMain)
        Me.MinimumSize = New System.Drawing.Size(150, 200)
        Me.Name = "ucReports"
        Me.Size = New System.Drawing.Size(1577, 689)
        Me.panReport.ResumeLayout(False)
        Me.panReport.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        CType(Me.cmbJahr, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splUmbauNotify.Panel1.ResumeLayout(False)
        Me.splUmbauNotify.Panel1.PerformLayout()
        Me.splUmbauNotify.Panel2.ResumeLayout(False)
        CType(Me.splUmbauNotify, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splUmbauNotify.ResumeLayout(False)
        Me.splReport.Panel1.ResumeLayout(False)
        Me.splReport.Panel1.PerformLayout()
        Me.splReport.Panel2.ResumeLayout(False)
        CType(Me.splReport, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splReport.ResumeLayout(False)
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cmbReports As ComboBox
    Friend WithEvents cmdShow As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents panReport As Panel
    Friend WithEvents cmbObjekt As ComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents rbSelektObj As RadioButton
    Friend WithEvents rbLieg As RadioButton
    Friend WithEvents rbObj As RadioButton
    Friend WithEvents rbGeschoss As RadioButton
    Friend WithEvents tbDebug As TextBox
    Friend WithEvents chkAlwaysOnTop As CheckBox
    Friend WithEvents cmdArrangeWindows As Button
    Friend WithEvents cmdMinimizeWindows As Button
    Friend WithEvents cmdRestoreWindows As Button
    Friend WithEvents mnuMain As MenuStrip
    Friend WithEvents mnuReport As ToolStripMenuItem
    Friend WithEvents mnuView As ToolStripMenuItem
    Friend WithEvents mnuReports As ToolStripComboBox
    Friend WithEvents mnuChooseObject As ToolStripMenuItem
    Friend WithEvents mnuObject As ToolStripComboBox
    Friend WithEvents mnuChooseSelection As ToolStripMenuItem
    Friend WithEvents mnuFilterSel As ToolStripMenuItem
    Friend WithEvents mnuFilterLieg As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents mnuFilterObj As ToolStripMenuItem
    Friend WithEvents mnuFilterGes As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents mnuShow As ToolStripMenuItem
    Friend WithEvents mnuArrangeReportWindows As ToolStripMenuItem
    Friend WithEvents mnuMinimizeWindows As ToolStripMenuItem
    Friend WithEvents mnuRestoreWindows As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents mnuRefrshReportData As ToolStripMenuItem
    Friend WithEvents cmdRefreshData As Button
    Friend WithEvents splReport As SplitContainer
    Friend WithEvents Panel1 As Panel
    Friend WithEvents WebBrowser1 As WebBrowser
    Friend WithEvents Label3 As Label
    Friend WithEvents lnkUmbauInfo As LinkLabel
    Friend WithEvents splUmbauNotify As SplitContainer
    Friend WithEvents cmdEmail As Button
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents cmdFolderAuswahl As Button
    Friend WithEvents FolderBrowserDialog1 As FolderBrowserDialog
    Friend WithEvents lbPfadauswahl As Label
    Private WithEvents repView As Microsoft.Reporting.WinForms.ReportViewer
    Friend WithEvents lblDate As Label
    Friend WithEvents dtpDateFrom As DateTimePicker
    Friend WithEvents lblDate2 As Label
    Friend WithEvents dtpDateTo As DateTimePicker
    Friend WithEvents Label4 As Label
    Friend WithEvents cmbJahr As NumericUpDown
    Friend WithEvents lblBezugsdatum As Label
    Friend WithEvents cmdBezugsdatum As ComboBox
End Class
End Namespace
