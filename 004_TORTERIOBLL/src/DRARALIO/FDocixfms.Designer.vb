Namespace DRARALIO
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FDocixfms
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FDocixfms))
        Me.lstixDocs = New TORTERIO_ListView
        Me.colName = New System.Windows.Forms.ColumnHeader
        Me.colLabel = New System.Windows.Forms.ColumnHeader
        Me.colCategory = New System.Windows.Forms.ColumnHeader
        Me.colWords = New System.Windows.Forms.ColumnHeader
        Me.panAttach = New System.Windows.Forms.Panel
        Me.cmdAttach = New System.Windows.Forms.Button
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtDesc = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.cmbWord = New System.Windows.Forms.ComboBox
        Me.cmbCat = New System.Windows.Forms.ComboBox
        Me.lblAttach = New System.Windows.Forms.Label
        Me.panHL = New System.Windows.Forms.Panel
        Me.errPro = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.cmdClose = New System.Windows.Forms.Button
        Me.panAttach.SuspendLayout()
        CType(Me.errPro, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lstixDocs
        '
        Me.lstixDocs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstixDocs.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colName, Me.colLabel, Me.colCategory, Me.colWords})
        Me.lstixDocs.FullRowSelect = True
        Me.lstixDocs.HideSelection = False
        Me.lstixDocs.Location = New System.Drawing.Point(12, 12)
        Me.lstixDocs.Name = "lstixDocs"
        Me.lstixDocs.Size = New System.Drawing.Size(582, 139)
        Me.lstixDocs.TabIndex = 0
        Me.lstixDocs.UseCompatibleStateImageBehavior = False
        Me.lstixDocs.View = System.Windows.Forms.View.Details
        '
        'colName
        '
        Me.colName.Text = "Name"
        Me.colName.Width = 136
        '
        'colLabel
        '
        Me.colLabel.Text = "Beschriftung"
        Me.colLabel.Width = 184
        '
        'colCategory
        '
        Me.colCategory.Text = "Kategorie"
        Me.colCategory.Width = 118
        '
        'colWords
        '
        Me.colWords.Text = "Unterkategorie"
        Me.colWords.Width = 135
        '
        'panAttach
        '
        Me.panAttach.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.panAttach.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.panAttach.Controls.Add(Me.cmdAttach)
        Me.panAttach.Controls.Add(Me.Label4)
        Me.panAttach.Controls.Add(Me.txtDesc)
        Me.panAttach.Controls.Add(Me.Label3)
        Me.panAttach.Controls.Add(Me.Label2)
        Me.panAttach.Controls.Add(Me.cmbWord)
        Me.panAttach.Controls.Add(Me.cmbCat)
        Me.panAttach.Location = New System.Drawing.Point(12, 195)
        Me.panAttach.Name = "panAttach"
        Me.panAttach.Size = New System.Drawing.Size(462, 129)
        Me.panAttach.TabIndex = 1
        '
        'cmdAttach
        '
        Me.cmdAttach.Location = New System.Drawing.Point(389, 103)
        Me.cmdAttach.Name = "cmdAttach"
        Me.cmdAttach.Size = New System.Drawing.Size(66, 23)
        Me.cmdAttach.TabIndex = 6
        Me.cmdAttach.Text = "Zuweisen"
        Me.cmdAttach.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(11, 27)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(70, 14)
        Me.Label4.TabIndex = 5
        Me.Label4.Text = "Bezeichnung"
        '
        'txtDesc
        '
        Me.txtDesc.Location = New System.Drawing.Point(14, 44)
        Me.txtDesc.MaxLength = 200
        Me.txtDesc.Multiline = True
        Me.txtDesc.Name = "txtDesc"
        Me.txtDesc.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtDesc.Size = New System.Drawing.Size(441, 53)
        Me.txtDesc.TabIndex = 4
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(199, 6)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(77, 14)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Unterkategorie"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(11, 6)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 14)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Kategorie"
        '
        'cmbWord
        '
        Me.cmbWord.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbWord.FormattingEnabled = True
        Me.cmbWord.Location = New System.Drawing.Point(282, 3)
        Me.cmbWord.Name = "cmbWord"
        Me.cmbWord.Size = New System.Drawing.Size(173, 21)
        Me.cmbWord.TabIndex = 1
        '
        'cmbCat
        '
        Me.cmbCat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCat.FormattingEnabled = True
        Me.cmbCat.Location = New System.Drawing.Point(70, 3)
        Me.cmbCat.Name = "cmbCat"
        Me.cmbCat.Size = New System.Drawing.Size(118, 21)
        Me.cmbCat.TabIndex = 0
        '
        'lblAttach
        '
        Me.lblAttach.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblAttach.AutoSize = True
        Me.lblAttach.Font = New System.Drawing.Font("Arial", 9.75!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAttach.Location = New System.Drawing.Point(12, 176)
        Me.lblAttach.Name = "lblAttach"
        Me.lblAttach.Size = New System.Drawing.Size(91, 16)
        Me.lblAttach.TabIndex = 2
        Me.lblAttach.Text = "Zuweisungen"
        '
        'panHL
        '
        Me.panHL.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.panHL.BackColor = TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.panHL.Location = New System.Drawing.Point(8, 165)
        Me.panHL.Name = "panHL"
        Me.panHL.Size = New System.Drawing.Size(592, 3)
        Me.panHL.TabIndex = 52
        '
        'errPro
        '
        Me.errPro.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink
        Me.errPro.ContainerControl = Me
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.Location = New System.Drawing.Point(517, 301)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(83, 23)
        Me.cmdClose.TabIndex = 53
        Me.cmdClose.Text = "Schließen"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'FDocixfms
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(606, 338)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.panHL)
        Me.Controls.Add(Me.lblAttach)
        Me.Controls.Add(Me.panAttach)
        Me.Controls.Add(Me.lstixDocs)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(614, 365)
        Me.Name = "FDocixfms"
        Me.Text = "Dokumente ixFMS"
        Me.panAttach.ResumeLayout(False)
        Me.panAttach.PerformLayout()
        CType(Me.errPro, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lstixDocs As System.Windows.Forms.ListView
    Friend WithEvents colName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colLabel As System.Windows.Forms.ColumnHeader
    Friend WithEvents colCategory As System.Windows.Forms.ColumnHeader
    Friend WithEvents colWords As System.Windows.Forms.ColumnHeader
    Friend WithEvents panAttach As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbWord As System.Windows.Forms.ComboBox
    Friend WithEvents cmbCat As System.Windows.Forms.ComboBox
    Friend WithEvents lblAttach As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtDesc As System.Windows.Forms.TextBox
    Friend WithEvents cmdAttach As System.Windows.Forms.Button
    Friend WithEvents panHL As System.Windows.Forms.Panel
    Friend WithEvents errPro As System.Windows.Forms.ErrorProvider
    Friend WithEvents cmdClose As System.Windows.Forms.Button
End Class
End Namespace
