<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormTreeAuswahl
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormTreeAuswahl))
        Me.trvFMS = New TORTERIO_TreeView()
        Me.imgDataTree16 = New System.Windows.Forms.ImageList(Me.components)
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.cmdAbbruch = New System.Windows.Forms.Button()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'trvFMS
        '
        Me.trvFMS.CheckBoxes = True
        Me.TableLayoutPanel1.SetColumnSpan(Me.trvFMS, 2)
        Me.trvFMS.Dock = System.Windows.Forms.DockStyle.Fill
        Me.trvFMS.ImageIndex = 0
        Me.trvFMS.ImageList = Me.imgDataTree16
        Me.trvFMS.Location = New System.Drawing.Point(3, 33)
        Me.trvFMS.Name = "trvFMS"
        Me.trvFMS.SelectedImageIndex = 0
        Me.trvFMS.ShowNodeToolTips = True
        Me.trvFMS.Size = New System.Drawing.Size(535, 591)
        Me.trvFMS.TabIndex = 1
        '
        'imgDataTree16
        '
        Me.imgDataTree16.ImageStream = CType(resources.GetObject("imgDataTree16.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgDataTree16.TransparentColor = System.Drawing.Color.White
        Me.imgDataTree16.Images.SetKeyName(0, "ansicht")
        Me.imgDataTree16.Images.SetKeyName(1, "aussenpl")
        Me.imgDataTree16.Images.SetKeyName(2, "gesch")
        Me.imgDataTree16.Images.SetKeyName(3, "objekt")
        Me.imgDataTree16.Images.SetKeyName(4, "schnitt")
        Me.imgDataTree16.Images.SetKeyName(5, "hollaus")
        Me.imgDataTree16.Images.SetKeyName(6, "boxout")
        Me.imgDataTree16.Images.SetKeyName(7, "box")
        Me.imgDataTree16.Images.SetKeyName(8, "dwf_notfound")
        Me.imgDataTree16.Images.SetKeyName(9, "dir")
        Me.imgDataTree16.Images.SetKeyName(10, "filedefault")
        Me.imgDataTree16.Images.SetKeyName(11, "dwf")
        Me.imgDataTree16.Images.SetKeyName(12, "mdb")
        Me.imgDataTree16.Images.SetKeyName(13, "zip")
        Me.imgDataTree16.Images.SetKeyName(14, "pic")
        Me.imgDataTree16.Images.SetKeyName(15, "doc")
        Me.imgDataTree16.Images.SetKeyName(16, "dwg")
        Me.imgDataTree16.Images.SetKeyName(17, "pdf")
        Me.imgDataTree16.Images.SetKeyName(18, "txt")
        Me.imgDataTree16.Images.SetKeyName(19, "xls")
        Me.imgDataTree16.Images.SetKeyName(20, "gbmp")
        Me.imgDataTree16.Images.SetKeyName(21, "lieg")
        Me.imgDataTree16.Images.SetKeyName(22, "land")
        Me.imgDataTree16.Images.SetKeyName(23, "refresh.bmp")
        Me.imgDataTree16.Images.SetKeyName(24, "lieg_ix")
        Me.imgDataTree16.Images.SetKeyName(25, "abort")
        Me.imgDataTree16.Images.SetKeyName(26, "view")
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.BackColor = System.Drawing.SystemColors.Window
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.trvFMS, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.FlowLayoutPanel1, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.CheckBox1, 1, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(541, 662)
        Me.TableLayoutPanel1.TabIndex = 2
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FlowLayoutPanel1.Controls.Add(Me.cmdAbbruch)
        Me.FlowLayoutPanel1.Controls.Add(Me.cmdClose)
        Me.FlowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(273, 630)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(265, 29)
        Me.FlowLayoutPanel1.TabIndex = 4
        '
        'cmdAbbruch
        '
        Me.cmdAbbruch.Image = CType(resources.GetObject("cmdAbbruch.Image"), System.Drawing.Image)
        Me.cmdAbbruch.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAbbruch.Location = New System.Drawing.Point(180, 3)
        Me.cmdAbbruch.Name = "cmdAbbruch"
        Me.cmdAbbruch.Size = New System.Drawing.Size(82, 23)
        Me.cmdAbbruch.TabIndex = 2
        Me.cmdAbbruch.Text = "Abbrechen"
        Me.cmdAbbruch.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdAbbruch.UseVisualStyleBackColor = True
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.Image = CType(resources.GetObject("cmdClose.Image"), System.Drawing.Image)
        Me.cmdClose.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdClose.Location = New System.Drawing.Point(14, 3)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Padding = New System.Windows.Forms.Padding(2, 0, 4, 0)
        Me.cmdClose.Size = New System.Drawing.Size(160, 24)
        Me.cmdClose.TabIndex = 1
        Me.cmdClose.Text = "Speichern und Schließen"
        Me.cmdClose.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'CheckBox1
        '
        Me.CheckBox1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(340, 7)
        Me.CheckBox1.Margin = New System.Windows.Forms.Padding(3, 7, 3, 3)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(198, 17)
        Me.CheckBox1.TabIndex = 5
        Me.CheckBox1.Text = "nur die selektierten Knoten anzeigen"
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'FormTreeAuswahl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(541, 662)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FormTreeAuswahl"
        Me.Text = "FMS-Baum Auswahl"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents trvFMS As System.Windows.Forms.TreeView
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents imgDataTree16 As System.Windows.Forms.ImageList
    Friend WithEvents cmdAbbruch As System.Windows.Forms.Button
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
End Class
