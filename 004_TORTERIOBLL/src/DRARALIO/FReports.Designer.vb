Namespace DRARALIO
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FReports
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim ReportDataSource1 As Microsoft.Reporting.WinForms.ReportDataSource = New Microsoft.Reporting.WinForms.ReportDataSource()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FReports))
        Me.repView = New Microsoft.Reporting.WinForms.ReportViewer()
        Me.cmbReports = New System.Windows.Forms.ComboBox()
        Me.cmdShow = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.panReport = New System.Windows.Forms.Panel()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.tbDebug = New System.Windows.Forms.TextBox()
        Me.cmbObjekt = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.rbSelektObj = New System.Windows.Forms.RadioButton()
        Me.rbLieg = New System.Windows.Forms.RadioButton()
        Me.rbObj = New System.Windows.Forms.RadioButton()
        Me.rbGeschoss = New System.Windows.Forms.RadioButton()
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
        Me.panReport.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.mnuMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'repView
        '
        Me.repView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.repView.AutoSize = True
        Me.repView.BorderStyle = System.Windows.Forms.BorderStyle.None
        ReportDataSource1.Name = "DRARALIO_QRR_Flaechennutzung"
        ReportDataSource1.Value = Nothing
        Me.repView.LocalReport.DataSources.Add(ReportDataSource1)
        Me.repView.LocalReport.ReportEmbeddedResource = "WindowsApplication1.FM_Flaechennutzung.rdlc"
        Me.repView.Location = New System.Drawing.Point(0, 0)
        Me.repView.Margin = New System.Windows.Forms.Padding(5)
        Me.repView.Name = "repView"
        Me.repView.Size = New System.Drawing.Size(1078, 269)
        Me.repView.TabIndex = 0
        '
        'cmbReports
        '
        Me.cmbReports.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbReports.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbReports.FormattingEnabled = True
        Me.cmbReports.Location = New System.Drawing.Point(115, 27)
        Me.cmbReports.MaxDropDownItems = 12
        Me.cmbReports.Name = "cmbReports"
        Me.cmbReports.Size = New System.Drawing.Size(957, 21)
        Me.cmbReports.TabIndex = 1
        Me.cmbReports.Visible = False
        '
        'cmdShow
        '
        Me.cmdShow.Location = New System.Drawing.Point(590, 50)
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
        Me.panReport.Controls.Add(Me.SplitContainer1)
        Me.panReport.Controls.Add(Me.Label1)
        Me.panReport.Location = New System.Drawing.Point(0, 27)
        Me.panReport.Name = "panReport"
        Me.panReport.Size = New System.Drawing.Size(1084, 662)
        Me.panReport.TabIndex = 4
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.Location = New System.Drawing.Point(3, 51)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.repView)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.WebBrowser1)
        Me.SplitContainer1.Size = New System.Drawing.Size(1069, 611)
        Me.SplitContainer1.SplitterDistance = 269
        Me.SplitContainer1.TabIndex = 4
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WebBrowser1.Location = New System.Drawing.Point(0, 0)
        Me.WebBrowser1.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.Size = New System.Drawing.Size(1069, 338)
        Me.WebBrowser1.TabIndex = 0
        Me.WebBrowser1.Url = New System.Uri("", System.UriKind.Relative)
        '
        'tbDebug
        '
        Me.tbDebug.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbDebug.BackColor = System.Drawing.Color.Purple
        Me.tbDebug.ForeColor = System.Drawing.Color.White
        Me.tbDebug.Location = New System.Drawing.Point(12, 52)
        Me.tbDebug.Name = "tbDebug"
        Me.tbDebug.Size = New System.Drawing.Size(457, 20)
        Me.tbDebug.TabIndex = 12
        Me.tbDebug.Visible = False
        '
        'cmbObjekt
        '
        Me.cmbObjekt.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbObjekt.FormattingEnabled = True
        Me.cmbObjekt.Location = New System.Drawing.Point(115, 51)
        Me.cmbObjekt.Name = "cmbObjekt"
        Me.cmbObjekt.Size = New System.Drawing.Size(101, 21)
        Me.cmbObjekt.TabIndex = 5
        Me.cmbObjekt.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(68, 54)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(41, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Objekt:"
        Me.Label2.Visible = False
        '
        'rbSelektObj
        '
        Me.rbSelektObj.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rbSelektObj.AutoSize = True
        Me.rbSelektObj.Location = New System.Drawing.Point(229, 52)
        Me.rbSelektObj.Margin = New System.Windows.Forms.Padding(0, 3, 0, 3)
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
        Me.rbLieg.Location = New System.Drawing.Point(344, 52)
        Me.rbLieg.Margin = New System.Windows.Forms.Padding(0, 3, 0, 3)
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
        Me.rbObj.Location = New System.Drawing.Point(430, 52)
        Me.rbObj.Margin = New System.Windows.Forms.Padding(0, 3, 0, 3)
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
        Me.rbGeschoss.Location = New System.Drawing.Point(486, 52)
        Me.rbGeschoss.Margin = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.rbGeschoss.Name = "rbGeschoss"
        Me.rbGeschoss.Size = New System.Drawing.Size(482, 17)
        Me.rbGeschoss.TabIndex = 10
        Me.rbGeschoss.TabStop = True
        Me.rbGeschoss.Text = "Geschoss  "
        Me.rbGeschoss.UseVisualStyleBackColor = True
        Me.rbGeschoss.Visible = False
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
        Me.Panel1.BackColor = TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1084, 3)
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
        'FReports
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(1084, 689)
        Me.Controls.Add(Me.cmbReports)
        Me.Controls.Add(Me.cmdShow)
        Me.Controls.Add(Me.cmdArrangeWindows)
        Me.Controls.Add(Me.cmdRefreshData)
        Me.Controls.Add(Me.cmdRestoreWindows)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.chkAlwaysOnTop)
        Me.Controls.Add(Me.tbDebug)
        Me.Controls.Add(Me.rbGeschoss)
        Me.Controls.Add(Me.rbObj)
        Me.Controls.Add(Me.rbLieg)
        Me.Controls.Add(Me.rbSelektObj)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cmbObjekt)
        Me.Controls.Add(Me.panReport)
        Me.Controls.Add(Me.cmdMinimizeWindows)
        Me.Controls.Add(Me.mnuMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuMain
        Me.MinimumSize = New System.Drawing.Size(150, 200)
        Me.Name = "FReports"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Berichte"
        Me.panReport.ResumeLayout(False)
        Me.panReport.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmbReports As System.Windows.Forms.ComboBox
    Friend WithEvents cmdShow As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents panReport As System.Windows.Forms.Panel
    Friend WithEvents cmbObjekt As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents rbSelektObj As System.Windows.Forms.RadioButton
    Friend WithEvents rbLieg As System.Windows.Forms.RadioButton
    Friend WithEvents rbObj As System.Windows.Forms.RadioButton
    Friend WithEvents rbGeschoss As System.Windows.Forms.RadioButton
    Friend WithEvents tbDebug As System.Windows.Forms.TextBox
    Friend WithEvents chkAlwaysOnTop As System.Windows.Forms.CheckBox
    Friend WithEvents cmdArrangeWindows As System.Windows.Forms.Button
    Friend WithEvents cmdMinimizeWindows As System.Windows.Forms.Button
    Friend WithEvents cmdRestoreWindows As System.Windows.Forms.Button
    Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuReport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReports As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents mnuChooseObject As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuObject As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents mnuChooseSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFilterSel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFilterLieg As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFilterObj As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFilterGes As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuShow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuArrangeReportWindows As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMinimizeWindows As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRestoreWindows As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuRefrshReportData As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmdRefreshData As System.Windows.Forms.Button
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents WebBrowser1 As System.Windows.Forms.WebBrowser
    Private WithEvents repView As Microsoft.Reporting.WinForms.ReportViewer

End Class
End Namespace
