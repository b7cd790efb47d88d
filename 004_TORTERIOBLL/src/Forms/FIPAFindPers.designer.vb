Namespace Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FIPAFindPers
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
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich. Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FIPAFindPers))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtVNAM = New System.Windows.Forms.TextBox()
        Me.txtFNAM = New System.Windows.Forms.TextBox()
        Me.cmdSearch = New System.Windows.Forms.Button()
        Me.dgPers = New TORTERIO_DataGridView()
        Me.colPNR = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDVERNR = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colVNAM = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFNAME = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDSTNR = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDSTNRK = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDSTNRZ = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDSTNRZK = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colABWVON = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colABWBIS = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPENSDat = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAUSDAT = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.tabPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.cmbZusatz = New System.Windows.Forms.ComboBox()
        Me.txtZusatz = New System.Windows.Forms.TextBox()
        CType(Me.dgPers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.tabPanel.SetColumnSpan(Me.Label1, 2)
        Me.Label1.Font = New System.Drawing.Font("Arial", 12.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(127, 18)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Suche Person..."
        '
        'txtVNAM
        '
        Me.txtVNAM.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtVNAM.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtVNAM.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.tabPanel.SetColumnSpan(Me.txtVNAM, 2)
        Me.txtVNAM.Location = New System.Drawing.Point(196, 37)
        Me.txtVNAM.Name = "txtVNAM"
        Me.txtVNAM.Size = New System.Drawing.Size(600, 20)
        Me.txtVNAM.TabIndex = 1
        '
        'txtFNAM
        '
        Me.txtFNAM.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFNAM.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtFNAM.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.tabPanel.SetColumnSpan(Me.txtFNAM, 2)
        Me.txtFNAM.Location = New System.Drawing.Point(196, 61)
        Me.txtFNAM.Name = "txtFNAM"
        Me.txtFNAM.Size = New System.Drawing.Size(600, 20)
        Me.txtFNAM.TabIndex = 2
        '
        'cmdSearch
        '
        Me.cmdSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabPanel.SetColumnSpan(Me.cmdSearch, 2)
        Me.cmdSearch.Location = New System.Drawing.Point(712, 109)
        Me.cmdSearch.Name = "cmdSearch"
        Me.cmdSearch.Size = New System.Drawing.Size(84, 24)
        Me.cmdSearch.TabIndex = 3
        Me.cmdSearch.Text = "Suchen"
        Me.cmdSearch.UseVisualStyleBackColor = True
        '
        'dgPers
        '
        Me.dgPers.AllowUserToAddRows = False
        Me.dgPers.AllowUserToDeleteRows = False
        Me.dgPers.AllowUserToResizeRows = False
        Me.dgPers.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgPers.BackgroundColor = System.Drawing.Color.White
        Me.dgPers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgPers.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colPNR, Me.colDVERNR, Me.colVNAM, Me.colFNAME, Me.colDSTNR, Me.colDSTNRK, Me.colDSTNRZ, Me.colDSTNRZK, Me.colABWVON, Me.colABWBIS, Me.colPENSDat, Me.colAUSDAT})
        Me.tabPanel.SetColumnSpan(Me.dgPers, 3)
        Me.dgPers.Location = New System.Drawing.Point(3, 150)
        Me.dgPers.Name = "dgPers"
        Me.dgPers.ReadOnly = True
        Me.dgPers.RowHeadersVisible = False
        Me.dgPers.Size = New System.Drawing.Size(793, 222)
        Me.dgPers.TabIndex = 4
        '
        'colPNR
        '
        Me.colPNR.DataPropertyName = "PNR"
        Me.colPNR.HeaderText = "PNR"
        Me.colPNR.Name = "colPNR"
        Me.colPNR.ReadOnly = True
        Me.colPNR.Width = 60
        '
        'colDVERNR
        '
        Me.colDVERNR.DataPropertyName = "DVERNR"
        Me.colDVERNR.HeaderText = "DVNr."
        Me.colDVERNR.Name = "colDVERNR"
        Me.colDVERNR.ReadOnly = True
        Me.colDVERNR.Width = 50
        '
        'colVNAM
        '
        Me.colVNAM.DataPropertyName = "VNAM"
        Me.colVNAM.HeaderText = "Vorname"
        Me.colVNAM.Name = "colVNAM"
        Me.colVNAM.ReadOnly = True
        '
        'colFNAME
        '
        Me.colFNAME.DataPropertyName = "FNAM"
        Me.colFNAME.HeaderText = "Familienname"
        Me.colFNAME.Name = "colFNAME"
        Me.colFNAME.ReadOnly = True
        '
        'colDSTNR
        '
        Me.colDSTNR.DataPropertyName = "DSTNR"
        Me.colDSTNR.HeaderText = "Dienststelle"
        Me.colDSTNR.Name = "colDSTNR"
        Me.colDSTNR.ReadOnly = True
        Me.colDSTNR.Visible = False
        '
        'colDSTNRK
        '
        Me.colDSTNRK.DataPropertyName = "DSTNRK"
        Me.colDSTNRK.HeaderText = "Dienststelle"
        Me.colDSTNRK.Name = "colDSTNRK"
        Me.colDSTNRK.ReadOnly = True
        Me.colDSTNRK.Width = 95
        '
        'colDSTNRZ
        '
        Me.colDSTNRZ.DataPropertyName = "DSTNRZ"
        Me.colDSTNRZ.HeaderText = "Dienststelle Zei."
        Me.colDSTNRZ.Name = "colDSTNRZ"
        Me.colDSTNRZ.ReadOnly = True
        Me.colDSTNRZ.Visible = False
        Me.colDSTNRZ.Width = 120
        '
        'colDSTNRZK
        '
        Me.colDSTNRZK.DataPropertyName = "DSTNRZK"
        Me.colDSTNRZK.HeaderText = "Dienststelle Zei."
        Me.colDSTNRZK.Name = "colDSTNRZK"
        Me.colDSTNRZK.ReadOnly = True
        Me.colDSTNRZK.Width = 95
        '
        'colABWVON
        '
        Me.colABWVON.DataPropertyName = "ABWVON"
        Me.colABWVON.HeaderText = "Abwesend von"
        Me.colABWVON.Name = "colABWVON"
        Me.colABWVON.ReadOnly = True
        Me.colABWVON.Width = 69
        '
        'colABWBIS
        '
        Me.colABWBIS.DataPropertyName = "ABWBIS"
        Me.colABWBIS.HeaderText = "Abwesend bis"
        Me.colABWBIS.Name = "colABWBIS"
        Me.colABWBIS.ReadOnly = True
        Me.colABWBIS.Width = 67
        '
        'colPENSDat
        '
        Me.colPENSDat.DataPropertyName = "PENSDT"
        Me.colPENSDat.HeaderText = "Pension"
        Me.colPENSDat.Name = "colPENSDat"
        Me.colPENSDat.ReadOnly = True
        Me.colPENSDat.Width = 66
        '
        'colAUSDAT
        '
        Me.colAUSDAT.DataPropertyName = "AUSDAT"
        Me.colAUSDAT.HeaderText = "Austritt"
        Me.colAUSDAT.Name = "colAUSDAT"
        Me.colAUSDAT.ReadOnly = True
        Me.colAUSDAT.Width = 65
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(3, 37)
        Me.Label2.Margin = New System.Windows.Forms.Padding(3)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(60, 15)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Vorname:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(3, 61)
        Me.Label3.Margin = New System.Windows.Forms.Padding(3)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(71, 15)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Nachname:"
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel2.BackColor = Global.TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.tabPanel.SetColumnSpan(Me.Panel2, 3)
        Me.Panel2.Location = New System.Drawing.Point(3, 27)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(793, 3)
        Me.Panel2.TabIndex = 53
        '
        'tabPanel
        '
        Me.tabPanel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabPanel.ColumnCount = 3
        Me.tabPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 26.17801!))
        Me.tabPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 73.82199!))
        Me.tabPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 61.0!))
        Me.tabPanel.Controls.Add(Me.Label1, 0, 0)
        Me.tabPanel.Controls.Add(Me.dgPers, 0, 7)
        Me.tabPanel.Controls.Add(Me.Panel2, 0, 1)
        Me.tabPanel.Controls.Add(Me.Label2, 0, 2)
        Me.tabPanel.Controls.Add(Me.txtFNAM, 1, 3)
        Me.tabPanel.Controls.Add(Me.txtVNAM, 1, 2)
        Me.tabPanel.Controls.Add(Me.Label3, 0, 3)
        Me.tabPanel.Controls.Add(Me.cmdSearch, 1, 5)
        Me.tabPanel.Controls.Add(Me.Panel1, 0, 6)
        Me.tabPanel.Controls.Add(Me.Panel3, 0, 8)
        Me.tabPanel.Controls.Add(Me.cmdClose, 1, 9)
        Me.tabPanel.Controls.Add(Me.cmbZusatz, 0, 4)
        Me.tabPanel.Controls.Add(Me.txtZusatz, 1, 4)
        Me.tabPanel.Location = New System.Drawing.Point(12, 12)
        Me.tabPanel.Name = "tabPanel"
        Me.tabPanel.RowCount = 10
        Me.tabPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.tabPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.tabPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 11.0!))
        Me.tabPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tabPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.tabPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.tabPanel.Size = New System.Drawing.Size(799, 417)
        Me.tabPanel.TabIndex = 54
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BackColor = Global.TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.tabPanel.SetColumnSpan(Me.Panel1, 3)
        Me.Panel1.Location = New System.Drawing.Point(3, 139)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(793, 3)
        Me.Panel1.TabIndex = 53
        '
        'Panel3
        '
        Me.Panel3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel3.BackColor = Global.TORTERIO.TORTERIO_Theming.Theming.CurrentTheme.AccentColor
        Me.tabPanel.SetColumnSpan(Me.Panel3, 3)
        Me.Panel3.Location = New System.Drawing.Point(3, 378)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(793, 3)
        Me.Panel3.TabIndex = 53
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabPanel.SetColumnSpan(Me.cmdClose, 2)
        Me.cmdClose.Location = New System.Drawing.Point(712, 388)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(84, 24)
        Me.cmdClose.TabIndex = 3
        Me.cmdClose.Text = "Schließen"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'cmbZusatz
        '
        Me.cmbZusatz.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbZusatz.FormattingEnabled = True
        Me.cmbZusatz.Items.AddRange(New Object() {"Bitte wählen...", "Personalnummer", "Dienststelle", "Dienststelle Kurzzeichen"})
        Me.cmbZusatz.Location = New System.Drawing.Point(5, 85)
        Me.cmbZusatz.Margin = New System.Windows.Forms.Padding(5, 3, 3, 3)
        Me.cmbZusatz.Name = "cmbZusatz"
        Me.cmbZusatz.Size = New System.Drawing.Size(185, 21)
        Me.cmbZusatz.TabIndex = 54
        '
        'txtZusatz
        '
        Me.txtZusatz.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabPanel.SetColumnSpan(Me.txtZusatz, 2)
        Me.txtZusatz.Location = New System.Drawing.Point(196, 85)
        Me.txtZusatz.Name = "txtZusatz"
        Me.txtZusatz.Size = New System.Drawing.Size(600, 20)
        Me.txtZusatz.TabIndex = 55
        '
        'FIPAFindPers
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(823, 441)
        Me.Controls.Add(Me.tabPanel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FIPAFindPers"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Suche Person..."
        CType(Me.dgPers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabPanel.ResumeLayout(False)
        Me.tabPanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtVNAM As System.Windows.Forms.TextBox
    Friend WithEvents txtFNAM As System.Windows.Forms.TextBox
    Friend WithEvents cmdSearch As System.Windows.Forms.Button
    Friend WithEvents dgPers As TORTERIO_DataGridView
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents tabPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents colPNR As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDVERNR As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colVNAM As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colFNAME As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDSTNR As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDSTNRK As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDSTNRZ As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDSTNRZK As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colABWVON As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colABWBIS As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPENSDat As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colAUSDAT As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cmbZusatz As System.Windows.Forms.ComboBox
    Friend WithEvents txtZusatz As System.Windows.Forms.TextBox
End Class
End Namespace
