Namespace DRARALIO
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FDoc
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
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FDoc))
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.dgDoc = New TORTERIO_DataGridView
        Me.colOpen = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colEdit = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colDel = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colOpen2 = New TORTERIO_LinkColumn()
        Me.colEdit2 = New TORTERIO_LinkColumn()
        Me.colDel2 = New TORTERIO_LinkColumn()
        Me.colCatID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colWID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colRKVID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDocId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colBez = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAZ = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDatVertrag = New CalendarColumn()
        Me.colDatBeginn = New CalendarColumn()
        Me.colDatEnde = New CalendarColumn()
        Me.colDatErinner = New CalendarColumn()
        Me.colEMail = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colEmailZusatz = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colEmailZusatzPNR = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colIPA = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colPerson1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPerson1PNR = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPerson1Btn = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colToolTip = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPath = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colExt = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFirma = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.colFirmaAuswahl = New TORTERIO_LinkColumn()
        Me.colSchlagwoerter = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colEditSchlagwort = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colSchlagwoerter2 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colEditSchlagwoerter2 = New System.Windows.Forms.DataGridViewImageColumn()
        Me.colLaufzeitVon = New CalendarColumn()
        Me.colLaufzeitBis = New CalendarColumn()
        Me.colJahr = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.LetzteÄnderung = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.LetzteÄnderungVon = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colIsAssign = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.cms = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MarkierteDokumenteSpeichernToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAddFromClip = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddDocsToClip = New System.Windows.Forms.ToolStripMenuItem()
        Me.panDoc = New System.Windows.Forms.Panel()
        Me.cmdQuerySignatures = New System.Windows.Forms.Button()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.cmdDocAdd = New System.Windows.Forms.Button()
        Me.DragDropPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.PictureBoxDragDrop = New System.Windows.Forms.PictureBox()
        Me.cmdClipboard = New System.Windows.Forms.Button()
        Me.chkAbgelaufene = New System.Windows.Forms.CheckBox()
        Me.lbAnzahl = New System.Windows.Forms.Label()
        Me.DataGridFilterBox1 = New DataGridFilterBox()
        Me.cmdAdd2Outlook = New System.Windows.Forms.Button()
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.CalendarColumn1 = New CalendarColumn()
        Me.CalendarColumn2 = New CalendarColumn()
        Me.CalendarColumn3 = New CalendarColumn()
        Me.CalendarColumn4 = New CalendarColumn()
        Me.cmnuDocMove = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuMoveTo = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn7 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn8 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn9 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn10 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn11 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn12 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn13 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn14 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn15 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn16 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn17 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.dgDoc, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cms.SuspendLayout()
        Me.panDoc.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.DragDropPanel.SuspendLayout()
        CType(Me.PictureBoxDragDrop, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmnuDocMove.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgDoc
        '
        Me.dgDoc.AllowUserToAddRows = False
        Me.dgDoc.AllowUserToDeleteRows = False
        Me.dgDoc.AllowUserToResizeRows = False
        Me.dgDoc.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.dgDoc.BackgroundColor = System.Drawing.Color.White
        Me.dgDoc.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgDoc.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgDoc.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colOpen, Me.colEdit, Me.colDel, Me.colOpen2, Me.colEdit2, Me.colDel2, Me.colCatID, Me.colWID, Me.colRKVID, Me.colDocId, Me.colBez, Me.colAZ, Me.colDatVertrag, Me.colDatBeginn, Me.colDatEnde, Me.colDatErinner, Me.colEMail, Me.colEmailZusatz, Me.colEmailZusatzPNR, Me.colIPA, Me.colPerson1, Me.colPerson1PNR, Me.colPerson1Btn, Me.colToolTip, Me.colPath, Me.colExt, Me.colName, Me.colFirma, Me.colFirmaAuswahl, Me.colSchlagwoerter, Me.colEditSchlagwort, Me.colSchlagwoerter2, Me.colEditSchlagwoerter2, Me.colLaufzeitVon, Me.colLaufzeitBis, Me.colJahr, Me.LetzteÄnderung, Me.LetzteÄnderungVon, Me.colIsAssign})
        Me.dgDoc.ContextMenuStrip = Me.cms
        Me.dgDoc.EnableHeadersVisualStyles = False
        Me.dgDoc.Location = New System.Drawing.Point(0, 0)
        Me.dgDoc.MultiSelect = False
        Me.dgDoc.Name = "dgDoc"
        Me.dgDoc.RowHeadersVisible = False
        Me.dgDoc.RowHeadersWidth = 20
        Me.dgDoc.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.dgDoc.ShowCellErrors = False
        Me.dgDoc.ShowCellToolTips = False
        Me.dgDoc.Size = New System.Drawing.Size(1278, 289)
        Me.dgDoc.TabIndex = 0
        '
        'colOpen
        '
        Me.colOpen.Description = "Öffnen"
        Me.colOpen.HeaderText = ""
        Me.colOpen.Image = CType(resources.GetObject("colOpen.Image"), System.Drawing.Image)
        Me.colOpen.Name = "colOpen"
        Me.colOpen.ToolTipText = "Öffnen"
        Me.colOpen.Width = 30
        '
        'colEdit
        '
        Me.colEdit.Description = "Bearbeiten"
        Me.colEdit.HeaderText = ""
        Me.colEdit.Image = My.Resources.Resources.i_edit
        Me.colEdit.Name = "colEdit"
        Me.colEdit.ToolTipText = "Bearbeiten"
        Me.colEdit.Width = 30
        '
        'colDel
        '
        Me.colDel.Description = "Löschen"
        Me.colDel.HeaderText = ""
        Me.colDel.Image = My.Resources.Resources.i_del
        Me.colDel.Name = "colDel"
        Me.colDel.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colDel.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.colDel.ToolTipText = "Löschen"
        Me.colDel.Width = 30
        '
        'colOpen2
        '
        Me.colOpen2.DataPropertyName = "LaufzeitVon"
        Me.colOpen2.HeaderText = ""
        Me.colOpen2.Name = "colOpen2"
        Me.colOpen2.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colOpen2.Text = "Öffnen"
        Me.colOpen2.UseColumnTextForLinkValue = True
        Me.colOpen2.Visible = False
        Me.colOpen2.Width = 60
        '
        'colEdit2
        '
        Me.colEdit2.HeaderText = ""
        Me.colEdit2.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.colEdit2.Name = "colEdit2"
        Me.colEdit2.ReadOnly = True
        Me.colEdit2.Text = "Bearbeiten"
        Me.colEdit2.UseColumnTextForLinkValue = True
        Me.colEdit2.Visible = False
        Me.colEdit2.Width = 77
        '
        'colDel2
        '
        Me.colDel2.HeaderText = ""
        Me.colDel2.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.colDel2.Name = "colDel2"
        Me.colDel2.Text = "Entfernen"
        Me.colDel2.UseColumnTextForLinkValue = True
        Me.colDel2.Visible = False
        Me.colDel2.Width = 75
        '
        'colCatID
        '
        Me.colCatID.DataPropertyName = "CategoryId"
        Me.colCatID.HeaderText = "CatID"
        Me.colCatID.Name = "colCatID"
        Me.colCatID.Visible = False
        '
        'colWID
        '
        Me.colWID.DataPropertyName = "wid"
        Me.colWID.HeaderText = "WID"
        Me.colWID.Name = "colWID"
        Me.colWID.Visible = False
        '
        'colRKVID
        '
        Me.colRKVID.DataPropertyName = "rkv_id"
        Me.colRKVID.HeaderText = "RKVID"
        Me.colRKVID.Name = "colRKVID"
        Me.colRKVID.Visible = False
        '
        'colDocId
        '
        Me.colDocId.DataPropertyName = "DocId"
        Me.colDocId.HeaderText = "DocId"
        Me.colDocId.Name = "colDocId"
        Me.colDocId.Visible = False
        '
        'colBez
        '
        Me.colBez.DataPropertyName = "bezeichnung"
        Me.colBez.HeaderText = "Bezeichnung"
        Me.colBez.MaxInputLength = 200
        Me.colBez.Name = "colBez"
        Me.colBez.Width = 140
        '
        'colAZ
        '
        Me.colAZ.DataPropertyName = "az"
        Me.colAZ.HeaderText = "Aktenzeichen"
        Me.colAZ.MaxInputLength = 200
        Me.colAZ.Name = "colAZ"
        '
        'colDatVertrag
        '
        Me.colDatVertrag.DataPropertyName = "Datum_Vertrag"
        DataGridViewCellStyle5.Format = "dd.MM.yyyy"
        Me.colDatVertrag.DefaultCellStyle = DataGridViewCellStyle5
        Me.colDatVertrag.EditOnEnter = False
        Me.colDatVertrag.HeaderText = "Datum Dokument"
        Me.colDatVertrag.Name = "colDatVertrag"
        Me.colDatVertrag.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colDatBeginn
        '
        Me.colDatBeginn.DataPropertyName = "Datum_Beginn"
        DataGridViewCellStyle6.Format = "dd.MM.yyyy"
        Me.colDatBeginn.DefaultCellStyle = DataGridViewCellStyle6
        Me.colDatBeginn.EditOnEnter = False
        Me.colDatBeginn.HeaderText = "Datum Beginn"
        Me.colDatBeginn.Name = "colDatBeginn"
        Me.colDatBeginn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colDatEnde
        '
        Me.colDatEnde.DataPropertyName = "Datum_Ende"
        DataGridViewCellStyle7.Format = "dd.MM.yyyy"
        Me.colDatEnde.DefaultCellStyle = DataGridViewCellStyle7
        Me.colDatEnde.EditOnEnter = False
        Me.colDatEnde.HeaderText = "Datum Ende"
        Me.colDatEnde.Name = "colDatEnde"
        Me.colDatEnde.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'colDatErinner
        '
        Me.colDatErinner.DataPropertyName = "Datum_Erinnerung"
        DataGridViewCellStyle8.Format = "dd.MM.yyyy"
        Me.colDatErinner.DefaultCellStyle = DataGridViewCellStyle8
        Me.colDatErinner.EditOnEnter = False
        Me.colDatErinner.HeaderText = "Datum Erinnerung"
        Me.colDatErinner.Name = "colDatErinner"
        Me.colDatErinner.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.colDatErinner.Width = 120
        '
        'colEMail
        '
        Me.colEMail.DataPropertyName = "email"
        Me.colEMail.HeaderText = "E-Mail"
        Me.colEMail.Name = "colEMail"
        Me.colEMail.Width = 210
        '
        'colEmailZusatz
        '
        Me.colEmailZusatz.DataPropertyName = "EmailZusaetzliche"
        Me.colEmailZusatz.HeaderText = "Zusätzliche Emailadresse (Erinnerung)"
        Me.colEmailZusatz.Name = "colEmailZusatz"
        Me.colEmailZusatz.ReadOnly = True
        Me.colEmailZusatz.Width = 210
        '
        'colEmailZusatzPNR
        '
        Me.colEmailZusatzPNR.DataPropertyName = "EmailZusaetzlichePNR"
        Me.colEmailZusatzPNR.HeaderText = "zusatz email pnrs"
        Me.colEmailZusatzPNR.Name = "colEmailZusatzPNR"
        Me.colEmailZusatzPNR.Visible = False
        '
        'colIPA
        '
        Me.colIPA.HeaderText = ""
        Me.colIPA.Image = CType(resources.GetObject("colIPA.Image"), System.Drawing.Image)
        Me.colIPA.Name = "colIPA"
        Me.colIPA.Width = 20
        '
        'colPerson1
        '
        Me.colPerson1.DataPropertyName = "person1"
        Me.colPerson1.HeaderText = "Person 1"
        Me.colPerson1.Name = "colPerson1"
        Me.colPerson1.ReadOnly = True
        '
        'colPerson1PNR
        '
        Me.colPerson1PNR.DataPropertyName = "person1pnr"
        Me.colPerson1PNR.HeaderText = "Person1PNR"
        Me.colPerson1PNR.Name = "colPerson1PNR"
        Me.colPerson1PNR.Visible = False
        '
        'colPerson1Btn
        '
        Me.colPerson1Btn.HeaderText = ""
        Me.colPerson1Btn.Image = CType(resources.GetObject("colPerson1Btn.Image"), System.Drawing.Image)
        Me.colPerson1Btn.Name = "colPerson1Btn"
        Me.colPerson1Btn.Width = 20
        '
        'colToolTip
        '
        Me.colToolTip.DataPropertyName = "tooltip"
        Me.colToolTip.HeaderText = "Kurzinfo"
        Me.colToolTip.Name = "colToolTip"
        '
        'colPath
        '
        Me.colPath.DataPropertyName = "path"
        Me.colPath.HeaderText = "path"
        Me.colPath.Name = "colPath"
        Me.colPath.Visible = False
        '
        'colExt
        '
        Me.colExt.DataPropertyName = "ext"
        Me.colExt.HeaderText = "ext"
        Me.colExt.Name = "colExt"
        '
        'colName
        '
        Me.colName.DataPropertyName = "name"
        Me.colName.HeaderText = "Beschreibung"
        Me.colName.Name = "colName"
        Me.colName.Width = 250
        '
        'colFirma
        '
        Me.colFirma.DataPropertyName = "FirmenID"
        Me.colFirma.HeaderText = "Firma"
        Me.colFirma.Name = "colFirma"
        Me.colFirma.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colFirma.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.colFirma.Width = 180
        '
        'colFirmaAuswahl
        '
        Me.colFirmaAuswahl.DataPropertyName = "FirmaAuswahl"
        Me.colFirmaAuswahl.HeaderText = ""
        Me.colFirmaAuswahl.Name = "colFirmaAuswahl"
        Me.colFirmaAuswahl.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colFirmaAuswahl.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.colFirmaAuswahl.Width = 30
        '
        'colSchlagwoerter
        '
        Me.colSchlagwoerter.DataPropertyName = "schlagwoerter"
        Me.colSchlagwoerter.HeaderText = "Schlagwörter"
        Me.colSchlagwoerter.MaxInputLength = 250
        Me.colSchlagwoerter.Name = "colSchlagwoerter"
        Me.colSchlagwoerter.ReadOnly = True
        '
        'colEditSchlagwort
        '
        Me.colEditSchlagwort.HeaderText = ""
        Me.colEditSchlagwort.Image = My.Resources.Resources.i_edit
        Me.colEditSchlagwort.Name = "colEditSchlagwort"
        Me.colEditSchlagwort.ToolTipText = "Schlagwörter bearbeiten"
        Me.colEditSchlagwort.Width = 30
        '
        'colSchlagwoerter2
        '
        Me.colSchlagwoerter2.DataPropertyName = "schlagwoerter2"
        Me.colSchlagwoerter2.HeaderText = "Dokumentenart"
        Me.colSchlagwoerter2.MaxInputLength = 250
        Me.colSchlagwoerter2.Name = "colSchlagwoerter2"
        Me.colSchlagwoerter2.ReadOnly = True
        '
        'colEditSchlagwoerter2
        '
        Me.colEditSchlagwoerter2.HeaderText = ""
        Me.colEditSchlagwoerter2.Image = My.Resources.Resources.i_edit
        Me.colEditSchlagwoerter2.Name = "colEditSchlagwoerter2"
        Me.colEditSchlagwoerter2.Width = 25
        '
        'colLaufzeitVon
        '
        Me.colLaufzeitVon.DataPropertyName = "LaufzeitVon"
        DataGridViewCellStyle9.Format = "dd.MM.yyyy"
        Me.colLaufzeitVon.DefaultCellStyle = DataGridViewCellStyle9
        Me.colLaufzeitVon.EditOnEnter = False
        Me.colLaufzeitVon.HeaderText = "Laufzeit Von"
        Me.colLaufzeitVon.Name = "colLaufzeitVon"
        '
        'colLaufzeitBis
        '
        Me.colLaufzeitBis.DataPropertyName = "LaufzeitBis"
        DataGridViewCellStyle10.Format = "dd.MM.yyyy"
        Me.colLaufzeitBis.DefaultCellStyle = DataGridViewCellStyle10
        Me.colLaufzeitBis.EditOnEnter = False
        Me.colLaufzeitBis.HeaderText = "Laufzeit Bis"
        Me.colLaufzeitBis.Name = "colLaufzeitBis"
        '
        'colJahr
        '
        Me.colJahr.DataPropertyName = "jahr"
        Me.colJahr.HeaderText = "Jahr"
        Me.colJahr.Name = "colJahr"
        '
        'LetzteÄnderung
        '
        Me.LetzteÄnderung.DataPropertyName = "chdat"
        Me.LetzteÄnderung.HeaderText = "Letzte Änderung"
        Me.LetzteÄnderung.Name = "LetzteÄnderung"
        Me.LetzteÄnderung.ReadOnly = True
        '
        'LetzteÄnderungVon
        '
        Me.LetzteÄnderungVon.DataPropertyName = "chuser"
        Me.LetzteÄnderungVon.HeaderText = "Letzte Änderung von"
        Me.LetzteÄnderungVon.Name = "LetzteÄnderungVon"
        Me.LetzteÄnderungVon.ReadOnly = True
        '
        'colIsAssign
        '
        Me.colIsAssign.DataPropertyName = "IsAssign"
        Me.colIsAssign.HeaderText = "Zugewiesen"
        Me.colIsAssign.Name = "colIsAssign"
        Me.colIsAssign.ReadOnly = True
        '
        'cms
        '
        Me.cms.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MarkierteDokumenteSpeichernToolStripMenuItem, Me.ToolStripSeparator1, Me.mnuAddFromClip, Me.mnuAddDocsToClip})
        Me.cms.Name = "cms"
        Me.cms.Size = New System.Drawing.Size(245, 76)
        '
        'MarkierteDokumenteSpeichernToolStripMenuItem
        '
        Me.MarkierteDokumenteSpeichernToolStripMenuItem.Name = "MarkierteDokumenteSpeichernToolStripMenuItem"
        Me.MarkierteDokumenteSpeichernToolStripMenuItem.Size = New System.Drawing.Size(244, 22)
        Me.MarkierteDokumenteSpeichernToolStripMenuItem.Text = "markierte Dokumente Speichern"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(241, 6)
        '
        'mnuAddFromClip
        '
        Me.mnuAddFromClip.Name = "mnuAddFromClip"
        Me.mnuAddFromClip.Size = New System.Drawing.Size(244, 22)
        Me.mnuAddFromClip.Text = "von Zwischenablage zuweisen..."
        '
        'mnuAddDocsToClip
        '
        Me.mnuAddDocsToClip.Name = "mnuAddDocsToClip"
        Me.mnuAddDocsToClip.Size = New System.Drawing.Size(244, 22)
        Me.mnuAddDocsToClip.Text = "in Zwischenablage kopieren"
        '
        'panDoc
        '
        Me.panDoc.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.panDoc.Controls.Add(Me.cmdQuerySignatures)
        Me.panDoc.Controls.Add(Me.FlowLayoutPanel1)
        Me.panDoc.Controls.Add(Me.cmdAdd2Outlook)
        Me.panDoc.Controls.Add(Me.cmdSave)
        Me.panDoc.Controls.Add(Me.cmdClose)
        Me.panDoc.Controls.Add(Me.dgDoc)
        Me.panDoc.Location = New System.Drawing.Point(12, 12)
        Me.panDoc.Name = "panDoc"
        Me.panDoc.Size = New System.Drawing.Size(1278, 327)
        Me.panDoc.TabIndex = 2
        '
        'cmdQuerySignatures
        '
        Me.cmdQuerySignatures.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdQuerySignatures.Location = New System.Drawing.Point(934, 298)
        Me.cmdQuerySignatures.Name = "cmdQuerySignatures"
        Me.cmdQuerySignatures.Size = New System.Drawing.Size(135, 23)
        Me.cmdQuerySignatures.TabIndex = 7
        Me.cmdQuerySignatures.Text = "Signaturen abfragen"
        Me.cmdQuerySignatures.UseVisualStyleBackColor = True
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FlowLayoutPanel1.Controls.Add(Me.cmdDocAdd)
        Me.FlowLayoutPanel1.Controls.Add(Me.DragDropPanel)
        Me.FlowLayoutPanel1.Controls.Add(Me.cmdClipboard)
        Me.FlowLayoutPanel1.Controls.Add(Me.chkAbgelaufene)
        Me.FlowLayoutPanel1.Controls.Add(Me.lbAnzahl)
        Me.FlowLayoutPanel1.Controls.Add(Me.DataGridFilterBox1)
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(3, 295)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(802, 32)
        Me.FlowLayoutPanel1.TabIndex = 6
        '
        'cmdDocAdd
        '
        Me.cmdDocAdd.Image = CType(resources.GetObject("cmdDocAdd.Image"), System.Drawing.Image)
        Me.cmdDocAdd.Location = New System.Drawing.Point(3, 3)
        Me.cmdDocAdd.Name = "cmdDocAdd"
        Me.cmdDocAdd.Size = New System.Drawing.Size(64, 23)
        Me.cmdDocAdd.TabIndex = 8
        Me.ToolTip1.SetToolTip(Me.cmdDocAdd, "Dokumente hinzufügen")
        Me.cmdDocAdd.UseVisualStyleBackColor = True
        '
        'DragDropPanel
        '
        Me.DragDropPanel.AllowDrop = True
        Me.DragDropPanel.BackColor = System.Drawing.Color.Transparent
        Me.DragDropPanel.ColumnCount = 1
        Me.DragDropPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.DragDropPanel.Controls.Add(Me.PictureBoxDragDrop, 0, 0)
        Me.DragDropPanel.Location = New System.Drawing.Point(70, 0)
        Me.DragDropPanel.Margin = New System.Windows.Forms.Padding(0)
        Me.DragDropPanel.Name = "DragDropPanel"
        Me.DragDropPanel.RowCount = 1
        Me.DragDropPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.DragDropPanel.Size = New System.Drawing.Size(194, 27)
        Me.DragDropPanel.TabIndex = 7
        '
        'PictureBoxDragDrop
        '
        Me.PictureBoxDragDrop.Image = CType(resources.GetObject("PictureBoxDragDrop.Image"), System.Drawing.Image)
        Me.PictureBoxDragDrop.Location = New System.Drawing.Point(10, 0)
        Me.PictureBoxDragDrop.Margin = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.PictureBoxDragDrop.Name = "PictureBoxDragDrop"
        Me.PictureBoxDragDrop.Size = New System.Drawing.Size(184, 27)
        Me.PictureBoxDragDrop.TabIndex = 0
        Me.PictureBoxDragDrop.TabStop = False
        Me.ToolTip1.SetToolTip(Me.PictureBoxDragDrop, "Ziehen Sie eine Datei auf diesen Bereich" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "--> das Dokument wird hin" & _
                "zugefügt (Excel, Word, Textfile,...)")
        '
        'cmdClipboard
        '
        Me.cmdClipboard.Image = CType(resources.GetObject("cmdClipboard.Image"), System.Drawing.Image)
        Me.cmdClipboard.Location = New System.Drawing.Point(267, 3)
        Me.cmdClipboard.Name = "cmdClipboard"
        Me.cmdClipboard.Size = New System.Drawing.Size(44, 24)
        Me.cmdClipboard.TabIndex = 11
        Me.ToolTip1.SetToolTip(Me.cmdClipboard, "aus der Zwischenablage kopieren")
        Me.cmdClipboard.UseVisualStyleBackColor = True
        Me.cmdClipboard.Visible = False
        '
        'chkAbgelaufene
        '
        Me.chkAbgelaufene.AutoSize = True
        Me.chkAbgelaufene.Location = New System.Drawing.Point(317, 7)
        Me.chkAbgelaufene.Margin = New System.Windows.Forms.Padding(3, 7, 3, 3)
        Me.chkAbgelaufene.Name = "chkAbgelaufene"
        Me.chkAbgelaufene.Size = New System.Drawing.Size(147, 17)
        Me.chkAbgelaufene.TabIndex = 5
        Me.chkAbgelaufene.Text = "Alle Dokumente anzeigen"
        Me.chkAbgelaufene.UseVisualStyleBackColor = True
        '
        'lbAnzahl
        '
        Me.lbAnzahl.AutoSize = True
        Me.lbAnzahl.Location = New System.Drawing.Point(470, 8)
        Me.lbAnzahl.Margin = New System.Windows.Forms.Padding(3, 8, 3, 0)
        Me.lbAnzahl.Name = "lbAnzahl"
        Me.lbAnzahl.Size = New System.Drawing.Size(116, 13)
        Me.lbAnzahl.TabIndex = 10
        Me.lbAnzahl.Text = "keine Daten gefunden!"
        '
        'DataGridFilterBox1
        '
        Me.DataGridFilterBox1.Datagrid = Me.dgDoc
        Me.DataGridFilterBox1.ExcludeColumns = New String(-1) {}
        Me.DataGridFilterBox1.FilterDelay = 250
        Me.DataGridFilterBox1.FilterLabel = Me.lbAnzahl
        Me.DataGridFilterBox1.FilterPrefix = Nothing
        Me.DataGridFilterBox1.FilterPrefixOr = False
        Me.DataGridFilterBox1.Location = New System.Drawing.Point(592, 3)
        Me.DataGridFilterBox1.ManualFilter = Nothing
        Me.DataGridFilterBox1.ManualFilterOr = False
        Me.DataGridFilterBox1.MinimumSize = New System.Drawing.Size(0, 22)
        Me.DataGridFilterBox1.Name = "DataGridFilterBox1"
        Me.DataGridFilterBox1.SetFiltertext = ""
        Me.DataGridFilterBox1.Size = New System.Drawing.Size(197, 22)
        Me.DataGridFilterBox1.TabIndex = 9
        '
        'cmdAdd2Outlook
        '
        Me.cmdAdd2Outlook.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAdd2Outlook.Location = New System.Drawing.Point(1075, 299)
        Me.cmdAdd2Outlook.Name = "cmdAdd2Outlook"
        Me.cmdAdd2Outlook.Size = New System.Drawing.Size(23, 23)
        Me.cmdAdd2Outlook.TabIndex = 4
        Me.cmdAdd2Outlook.Text = "In Outlook eintragen..."
        Me.cmdAdd2Outlook.UseVisualStyleBackColor = True
        Me.cmdAdd2Outlook.Visible = False
        '
        'cmdSave
        '
        Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSave.Enabled = False
        Me.cmdSave.Image = My.Resources.Resources.icon_save
        Me.cmdSave.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdSave.Location = New System.Drawing.Point(1104, 298)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(84, 23)
        Me.cmdSave.TabIndex = 3
        Me.cmdSave.Text = "Speichern"
        Me.cmdSave.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdSave.UseVisualStyleBackColor = True
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.Location = New System.Drawing.Point(1194, 298)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(84, 23)
        Me.cmdClose.TabIndex = 3
        Me.cmdClose.Text = "Schließen"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'CalendarColumn1
        '
        Me.CalendarColumn1.DataPropertyName = "Datum_Vertrag"
        DataGridViewCellStyle11.Format = "dd.MM.yyyy"
        Me.CalendarColumn1.DefaultCellStyle = DataGridViewCellStyle11
        Me.CalendarColumn1.EditOnEnter = False
        Me.CalendarColumn1.HeaderText = "Datum Vertrag"
        Me.CalendarColumn1.Name = "CalendarColumn1"
        '
        'CalendarColumn2
        '
        Me.CalendarColumn2.DataPropertyName = "Datum_Beginn"
        DataGridViewCellStyle12.Format = "dd.MM.yyyy"
        Me.CalendarColumn2.DefaultCellStyle = DataGridViewCellStyle12
        Me.CalendarColumn2.EditOnEnter = False
        Me.CalendarColumn2.HeaderText = "Datum Beginn"
        Me.CalendarColumn2.Name = "CalendarColumn2"
        '
        'CalendarColumn3
        '
        Me.CalendarColumn3.DataPropertyName = "Datum_Ende"
        DataGridViewCellStyle13.Format = "dd.MM.yyyy"
        Me.CalendarColumn3.DefaultCellStyle = DataGridViewCellStyle13
        Me.CalendarColumn3.EditOnEnter = False
        Me.CalendarColumn3.HeaderText = "Datum Ende"
        Me.CalendarColumn3.Name = "CalendarColumn3"
        '
        'CalendarColumn4
        '
        Me.CalendarColumn4.DataPropertyName = "Datum_Erinnerung"
        DataGridViewCellStyle14.Format = "dd.MM.yyyy"
        Me.CalendarColumn4.DefaultCellStyle = DataGridViewCellStyle14
        Me.CalendarColumn4.EditOnEnter = False
        Me.CalendarColumn4.HeaderText = "Datum Erinnerung"
        Me.CalendarColumn4.Name = "CalendarColumn4"
        Me.CalendarColumn4.Width = 120
        '
        'cmnuDocMove
        '
        Me.cmnuDocMove.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMoveTo})
        Me.cmnuDocMove.Name = "cmnuDocMove"
        Me.cmnuDocMove.Size = New System.Drawing.Size(167, 26)
        '
        'mnuMoveTo
        '
        Me.mnuMoveTo.Name = "mnuMoveTo"
        Me.mnuMoveTo.Size = New System.Drawing.Size(166, 22)
        Me.mnuMoveTo.Text = "Verschieben nach"
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 3000
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.DataPropertyName = "CategoryId"
        Me.DataGridViewTextBoxColumn1.HeaderText = "CatID"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.Visible = False
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.DataPropertyName = "wid"
        Me.DataGridViewTextBoxColumn2.HeaderText = "WID"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.Visible = False
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.DataPropertyName = "rkv_id"
        Me.DataGridViewTextBoxColumn3.HeaderText = "RKVID"
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.Visible = False
        '
        'DataGridViewTextBoxColumn4
        '
        Me.DataGridViewTextBoxColumn4.DataPropertyName = "DocId"
        Me.DataGridViewTextBoxColumn4.HeaderText = "DocId"
        Me.DataGridViewTextBoxColumn4.Name = "DataGridViewTextBoxColumn4"
        Me.DataGridViewTextBoxColumn4.Visible = False
        '
        'DataGridViewTextBoxColumn5
        '
        Me.DataGridViewTextBoxColumn5.DataPropertyName = "bezeichnung"
        Me.DataGridViewTextBoxColumn5.HeaderText = "Bezeichnung"
        Me.DataGridViewTextBoxColumn5.MaxInputLength = 200
        Me.DataGridViewTextBoxColumn5.Name = "DataGridViewTextBoxColumn5"
        Me.DataGridViewTextBoxColumn5.Width = 140
        '
        'DataGridViewTextBoxColumn6
        '
        Me.DataGridViewTextBoxColumn6.DataPropertyName = "az"
        Me.DataGridViewTextBoxColumn6.HeaderText = "Aktenzeichen"
        Me.DataGridViewTextBoxColumn6.MaxInputLength = 200
        Me.DataGridViewTextBoxColumn6.Name = "DataGridViewTextBoxColumn6"
        '
        'DataGridViewTextBoxColumn7
        '
        Me.DataGridViewTextBoxColumn7.DataPropertyName = "tooltip"
        Me.DataGridViewTextBoxColumn7.HeaderText = "ToolTip"
        Me.DataGridViewTextBoxColumn7.Name = "DataGridViewTextBoxColumn7"
        Me.DataGridViewTextBoxColumn7.Visible = False
        Me.DataGridViewTextBoxColumn7.Width = 210
        '
        'DataGridViewTextBoxColumn8
        '
        Me.DataGridViewTextBoxColumn8.DataPropertyName = "path"
        Me.DataGridViewTextBoxColumn8.HeaderText = "path"
        Me.DataGridViewTextBoxColumn8.Name = "DataGridViewTextBoxColumn8"
        Me.DataGridViewTextBoxColumn8.ReadOnly = True
        Me.DataGridViewTextBoxColumn8.Visible = False
        Me.DataGridViewTextBoxColumn8.Width = 210
        '
        'DataGridViewTextBoxColumn9
        '
        Me.DataGridViewTextBoxColumn9.DataPropertyName = "ext"
        Me.DataGridViewTextBoxColumn9.HeaderText = "ext"
        Me.DataGridViewTextBoxColumn9.Name = "DataGridViewTextBoxColumn9"
        Me.DataGridViewTextBoxColumn9.Visible = False
        '
        'DataGridViewTextBoxColumn10
        '
        Me.DataGridViewTextBoxColumn10.DataPropertyName = "name"
        Me.DataGridViewTextBoxColumn10.HeaderText = "Name"
        Me.DataGridViewTextBoxColumn10.Name = "DataGridViewTextBoxColumn10"
        Me.DataGridViewTextBoxColumn10.Visible = False
        '
        'DataGridViewTextBoxColumn11
        '
        Me.DataGridViewTextBoxColumn11.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn11.DataPropertyName = "name"
        Me.DataGridViewTextBoxColumn11.HeaderText = ""
        Me.DataGridViewTextBoxColumn11.Name = "DataGridViewTextBoxColumn11"
        Me.DataGridViewTextBoxColumn11.Visible = False
        '
        'DataGridViewTextBoxColumn12
        '
        Me.DataGridViewTextBoxColumn12.DataPropertyName = "schlagwoerter"
        Me.DataGridViewTextBoxColumn12.HeaderText = "Schlagwörter"
        Me.DataGridViewTextBoxColumn12.Name = "DataGridViewTextBoxColumn12"
        Me.DataGridViewTextBoxColumn12.ReadOnly = True
        '
        'DataGridViewTextBoxColumn13
        '
        Me.DataGridViewTextBoxColumn13.DataPropertyName = "name"
        Me.DataGridViewTextBoxColumn13.HeaderText = "Beschreibung"
        Me.DataGridViewTextBoxColumn13.Name = "DataGridViewTextBoxColumn13"
        Me.DataGridViewTextBoxColumn13.Width = 250
        '
        'DataGridViewTextBoxColumn14
        '
        Me.DataGridViewTextBoxColumn14.DataPropertyName = "schlagwoerter"
        Me.DataGridViewTextBoxColumn14.HeaderText = "Schlagwörter"
        Me.DataGridViewTextBoxColumn14.MaxInputLength = 250
        Me.DataGridViewTextBoxColumn14.Name = "DataGridViewTextBoxColumn14"
        Me.DataGridViewTextBoxColumn14.ReadOnly = True
        '
        'DataGridViewTextBoxColumn15
        '
        Me.DataGridViewTextBoxColumn15.DataPropertyName = "schlagwoerter2"
        Me.DataGridViewTextBoxColumn15.HeaderText = "Dokumentenart"
        Me.DataGridViewTextBoxColumn15.MaxInputLength = 250
        Me.DataGridViewTextBoxColumn15.Name = "DataGridViewTextBoxColumn15"
        Me.DataGridViewTextBoxColumn15.ReadOnly = True
        '
        'DataGridViewTextBoxColumn16
        '
        Me.DataGridViewTextBoxColumn16.DataPropertyName = "cruser"
        Me.DataGridViewTextBoxColumn16.HeaderText = "Letzte Änderung"
        Me.DataGridViewTextBoxColumn16.Name = "DataGridViewTextBoxColumn16"
        Me.DataGridViewTextBoxColumn16.ReadOnly = True
        '
        'DataGridViewTextBoxColumn17
        '
        Me.DataGridViewTextBoxColumn17.DataPropertyName = "crdat"
        Me.DataGridViewTextBoxColumn17.HeaderText = "Letzte Änderung von"
        Me.DataGridViewTextBoxColumn17.Name = "DataGridViewTextBoxColumn17"
        Me.DataGridViewTextBoxColumn17.ReadOnly = True
        '
        'FDoc
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(1302, 341)
        Me.Controls.Add(Me.panDoc)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FDoc"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Dokumentenverwaltung"
        CType(Me.dgDoc, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cms.ResumeLayout(False)
        Me.panDoc.ResumeLayout(False)
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        Me.DragDropPanel.ResumeLayout(False)
        CType(Me.PictureBoxDragDrop, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmnuDocMove.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dgDoc As TORTERIO_DataGridView
    Friend WithEvents panDoc As System.Windows.Forms.Panel
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents CalendarColumn1 As CalendarColumn
    Friend WithEvents CalendarColumn2 As CalendarColumn
    Friend WithEvents CalendarColumn3 As CalendarColumn
    Friend WithEvents CalendarColumn4 As CalendarColumn
    Friend WithEvents DataGridViewTextBoxColumn7 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn8 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn9 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn10 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn11 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cmdAdd2Outlook As System.Windows.Forms.Button
    Friend WithEvents cmnuDocMove As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuMoveTo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmdSave As System.Windows.Forms.Button
    Friend WithEvents chkAbgelaufene As System.Windows.Forms.CheckBox
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents DataGridViewTextBoxColumn12 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DragDropPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents PictureBoxDragDrop As System.Windows.Forms.PictureBox
    Friend WithEvents cmdDocAdd As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents lbAnzahl As System.Windows.Forms.Label
    Friend WithEvents DataGridFilterBox1 As DataGridFilterBox
    Friend WithEvents cmdClipboard As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents cms As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents MarkierteDokumenteSpeichernToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAddFromClip As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAddDocsToClip As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DataGridViewTextBoxColumn13 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn14 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn15 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn16 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn17 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colOpen As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colEdit As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colDel As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colOpen2 As TORTERIO_LinkColumn
    Friend WithEvents colEdit2 As TORTERIO_LinkColumn
    Friend WithEvents colDel2 As TORTERIO_LinkColumn
    Friend WithEvents colCatID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colWID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colRKVID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDocId As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colBez As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colAZ As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDatVertrag As CalendarColumn
    Friend WithEvents colDatBeginn As CalendarColumn
    Friend WithEvents colDatEnde As CalendarColumn
    Friend WithEvents colDatErinner As CalendarColumn
    Friend WithEvents colEMail As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colEmailZusatz As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colEmailZusatzPNR As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colIPA As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colPerson1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPerson1PNR As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPerson1Btn As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colToolTip As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPath As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colExt As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colFirma As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents colFirmaAuswahl As TORTERIO_LinkColumn
    Friend WithEvents colSchlagwoerter As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colEditSchlagwort As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colSchlagwoerter2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colEditSchlagwoerter2 As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents colLaufzeitVon As CalendarColumn
    Friend WithEvents colLaufzeitBis As CalendarColumn
    Friend WithEvents colJahr As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents LetzteÄnderung As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents LetzteÄnderungVon As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colIsAssign As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents cmdQuerySignatures As System.Windows.Forms.Button

End Class
End Namespace
