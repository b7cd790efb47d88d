<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FLiegItemZuw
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FLiegItemZuw))
        Me.trv1 = New TORTERIO_TreeView()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.tbVorlage = New System.Windows.Forms.TextBox()
        Me.cmdVorlageAdd = New System.Windows.Forms.Button()
        Me.cmbVorlage = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.panHTrim_Filter = New System.Windows.Forms.Panel()
        Me.cmdDel = New System.Windows.Forms.Button()
        Me.chkAuswahl = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'trv1
        '
        Me.trv1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.trv1.Location = New System.Drawing.Point(12, 49)
        Me.trv1.Name = "trv1"
        Me.trv1.Size = New System.Drawing.Size(611, 345)
        Me.trv1.TabIndex = 0
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel2.ColumnCount = 5
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 217.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 11.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 128.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 83.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 76.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.cmdClose, 4, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.cmdSave, 3, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.tbVorlage, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.cmdVorlageAdd, 2, 0)
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(15, 399)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 1
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(608, 29)
        Me.TableLayoutPanel2.TabIndex = 136
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(442, 3)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(67, 23)
        Me.cmdClose.TabIndex = 1
        Me.cmdClose.Text = "Schließen"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'cmdSave
        '
        Me.cmdSave.Image = CType(resources.GetObject("cmdSave.Image"), System.Drawing.Image)
        Me.cmdSave.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdSave.Location = New System.Drawing.Point(359, 3)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(77, 23)
        Me.cmdSave.TabIndex = 0
        Me.cmdSave.Text = "Zuweisen"
        Me.cmdSave.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdSave.UseVisualStyleBackColor = True
        '
        'tbVorlage
        '
        Me.tbVorlage.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbVorlage.Location = New System.Drawing.Point(3, 3)
        Me.tbVorlage.Name = "tbVorlage"
        Me.tbVorlage.Size = New System.Drawing.Size(211, 20)
        Me.tbVorlage.TabIndex = 141
        '
        'cmdVorlageAdd
        '
        Me.cmdVorlageAdd.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdVorlageAdd.Location = New System.Drawing.Point(231, 3)
        Me.cmdVorlageAdd.Name = "cmdVorlageAdd"
        Me.cmdVorlageAdd.Size = New System.Drawing.Size(122, 23)
        Me.cmdVorlageAdd.TabIndex = 140
        Me.cmdVorlageAdd.Text = "Vorlage hinzufügen"
        Me.cmdVorlageAdd.UseVisualStyleBackColor = True
        '
        'cmbVorlage
        '
        Me.cmbVorlage.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbVorlage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVorlage.FormattingEnabled = True
        Me.cmbVorlage.Location = New System.Drawing.Point(58, 12)
        Me.cmbVorlage.Name = "cmbVorlage"
        Me.cmbVorlage.Size = New System.Drawing.Size(272, 21)
        Me.cmbVorlage.TabIndex = 137
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(43, 13)
        Me.Label1.TabIndex = 138
        Me.Label1.Text = "Vorlage"
        '
        'panHTrim_Filter
        '
        Me.panHTrim_Filter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.panHTrim_Filter.BackColor = TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.panHTrim_Filter.Location = New System.Drawing.Point(12, 40)
        Me.panHTrim_Filter.Name = "panHTrim_Filter"
        Me.panHTrim_Filter.Size = New System.Drawing.Size(611, 3)
        Me.panHTrim_Filter.TabIndex = 139
        '
        'cmdDel
        '
        Me.cmdDel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDel.Location = New System.Drawing.Point(336, 11)
        Me.cmdDel.Name = "cmdDel"
        Me.cmdDel.Size = New System.Drawing.Size(101, 23)
        Me.cmdDel.TabIndex = 140
        Me.cmdDel.Text = "Vorlage löschen"
        Me.cmdDel.UseVisualStyleBackColor = True
        '
        'chkAuswahl
        '
        Me.chkAuswahl.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkAuswahl.AutoSize = True
        Me.chkAuswahl.Location = New System.Drawing.Point(465, 14)
        Me.chkAuswahl.Name = "chkAuswahl"
        Me.chkAuswahl.Size = New System.Drawing.Size(151, 17)
        Me.chkAuswahl.TabIndex = 141
        Me.chkAuswahl.Text = "nur Ausgewählte anzeigen"
        Me.chkAuswahl.UseVisualStyleBackColor = True
        '
        'FLiegItemZuw
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(628, 440)
        Me.Controls.Add(Me.chkAuswahl)
        Me.Controls.Add(Me.cmdDel)
        Me.Controls.Add(Me.panHTrim_Filter)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmbVorlage)
        Me.Controls.Add(Me.TableLayoutPanel2)
        Me.Controls.Add(Me.trv1)
        Me.Name = "FLiegItemZuw"
        Me.Text = "Liegenschaft - Item Zuweisung"
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents trv1 As TreeView
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents cmdSave As Button
    Friend WithEvents cmdClose As Button
    Friend WithEvents cmbVorlage As ComboBox
    Friend WithEvents Label1 As Label
    Friend WithEvents panHTrim_Filter As Panel
    Friend WithEvents cmdVorlageAdd As Button
    Friend WithEvents tbVorlage As TextBox
    Friend WithEvents cmdDel As Button
    Friend WithEvents chkAuswahl As CheckBox
End Class
