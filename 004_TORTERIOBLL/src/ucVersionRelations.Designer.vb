Imports System.ComponentModel
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucVersionRelations
    Inherits System.Windows.Forms.UserControl

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ucVersionRelations))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbRanges = New System.Windows.Forms.ComboBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.lstSrc = New TORTERIO_ListView()
        Me.imgVersion = New System.Windows.Forms.ImageList(Me.components)
        Me.lstDest = New TORTERIO_ListView()
        Me.cmnuDest = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.cmnuDest.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 53)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(62, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Zielbereich:"
        '
        'cmbRanges
        '
        Me.cmbRanges.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRanges.FormattingEnabled = True
        Me.cmbRanges.Location = New System.Drawing.Point(87, 50)
        Me.cmbRanges.Name = "cmbRanges"
        Me.cmbRanges.Size = New System.Drawing.Size(164, 21)
        Me.cmbRanges.TabIndex = 2
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(337, 281)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(91, 23)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = "Schließen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'lstSrc
        '
        Me.lstSrc.AllowDrop = True
        Me.lstSrc.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstSrc.HideSelection = False
        Me.lstSrc.Location = New System.Drawing.Point(0, 0)
        Me.lstSrc.MultiSelect = False
        Me.lstSrc.Name = "lstSrc"
        Me.lstSrc.Size = New System.Drawing.Size(208, 189)
        Me.lstSrc.SmallImageList = Me.imgVersion
        Me.lstSrc.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lstSrc.TabIndex = 4
        Me.lstSrc.UseCompatibleStateImageBehavior = False
        Me.lstSrc.View = System.Windows.Forms.View.SmallIcon
        '
        'imgVersion
        '
        Me.imgVersion.ImageStream = CType(resources.GetObject("imgVersion.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgVersion.TransparentColor = System.Drawing.Color.Transparent
        Me.imgVersion.Images.SetKeyName(0, "version")
        '
        'lstDest
        '
        Me.lstDest.AllowDrop = True
        Me.lstDest.ContextMenuStrip = Me.cmnuDest
        Me.lstDest.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstDest.HideSelection = False
        Me.lstDest.Location = New System.Drawing.Point(0, 0)
        Me.lstDest.MultiSelect = False
        Me.lstDest.Name = "lstDest"
        Me.lstDest.Size = New System.Drawing.Size(215, 189)
        Me.lstDest.SmallImageList = Me.imgVersion
        Me.lstDest.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lstDest.TabIndex = 5
        Me.lstDest.UseCompatibleStateImageBehavior = False
        Me.lstDest.View = System.Windows.Forms.View.SmallIcon
        '
        'cmnuDest
        '
        Me.cmnuDest.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDelete})
        Me.cmnuDest.Name = "cmnuDest"
        Me.cmnuDest.Size = New System.Drawing.Size(125, 26)
        '
        'mnuDelete
        '
        Me.mnuDelete.Image = CType(resources.GetObject("mnuDelete.Image"), System.Drawing.Image)
        Me.mnuDelete.Name = "mnuDelete"
        Me.mnuDelete.Size = New System.Drawing.Size(124, 22)
        Me.mnuDelete.Text = "Löschen"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.Location = New System.Drawing.Point(6, 77)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.lstSrc)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.lstDest)
        Me.SplitContainer1.Size = New System.Drawing.Size(427, 189)
        Me.SplitContainer1.SplitterDistance = 208
        Me.SplitContainer1.TabIndex = 6
        '
        'cmdSave
        '
        Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSave.Location = New System.Drawing.Point(240, 281)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(91, 23)
        Me.cmdSave.TabIndex = 3
        Me.cmdSave.Text = "Speichern"
        Me.cmdSave.UseVisualStyleBackColor = True
        Me.cmdSave.Visible = False
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Arial", 11.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(3, 10)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(99, 17)
        Me.lblTitle.TabIndex = 1
        Me.lblTitle.Text = "Beziehungen"
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel2.BackColor = TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.Panel2.Location = New System.Drawing.Point(3, 35)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(438, 3)
        Me.Panel2.TabIndex = 7
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BackColor = TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.Panel1.Location = New System.Drawing.Point(3, 272)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(438, 3)
        Me.Panel1.TabIndex = 7
        '
        'ucVersionRelations
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmbRanges)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.Label1)
        Me.Name = "ucVersionRelations"
        Me.Size = New System.Drawing.Size(444, 318)
        Me.cmnuDest.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents cmbRanges As ComboBox
    Friend WithEvents cmdCancel As Button
    Friend WithEvents lstSrc As ListView
    Friend WithEvents lstDest As ListView
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents cmdSave As Button
    Friend WithEvents lblTitle As Label
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Panel1 As Panel
    Friend WithEvents imgVersion As ImageList
    Friend WithEvents cmnuDest As ContextMenuStrip
    Friend WithEvents mnuDelete As ToolStripMenuItem
End Class
