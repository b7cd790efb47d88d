<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FReportUmbauDetail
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
    Me.cmdClose = New System.Windows.Forms.Button()
    Me.dgDetails = New TORTERIO_DataGridView()
    Me.colRkvId = New System.Windows.Forms.DataGridViewTextBoxColumn()
    Me.colBezeichnung = New System.Windows.Forms.DataGridViewTextBoxColumn()
    Me.colBeginn = New System.Windows.Forms.DataGridViewTextBoxColumn()
    Me.colFertig = New System.Windows.Forms.DataGridViewTextBoxColumn()
    Me.colFill = New System.Windows.Forms.DataGridViewTextBoxColumn()
    CType(Me.dgDetails, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'cmdClose
    '
    Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.cmdClose.Location = New System.Drawing.Point(615, 181)
    Me.cmdClose.Name = "cmdClose"
    Me.cmdClose.Size = New System.Drawing.Size(75, 23)
    Me.cmdClose.TabIndex = 0
    Me.cmdClose.Text = "Schließen"
    Me.cmdClose.UseVisualStyleBackColor = True
    '
    'dgDetails
    '
    Me.dgDetails.AllowUserToAddRows = False
    Me.dgDetails.AllowUserToDeleteRows = False
    Me.dgDetails.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.dgDetails.BackgroundColor = System.Drawing.Color.White
    Me.dgDetails.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
    Me.dgDetails.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colRkvId, Me.colBezeichnung, Me.colBeginn, Me.colFertig, Me.colFill})
    Me.dgDetails.Location = New System.Drawing.Point(12, 12)
    Me.dgDetails.Name = "dgDetails"
    Me.dgDetails.ReadOnly = True
    Me.dgDetails.RowHeadersWidth = 21
    Me.dgDetails.Size = New System.Drawing.Size(678, 163)
    Me.dgDetails.TabIndex = 1
    '
    'colRkvId
    '
    Me.colRkvId.DataPropertyName = "RKV_ID"
    Me.colRkvId.HeaderText = "Rkv Id"
    Me.colRkvId.Name = "colRkvId"
    Me.colRkvId.ReadOnly = True
    '
    'colBezeichnung
    '
    Me.colBezeichnung.DataPropertyName = "BEZEICHNUNG"
    Me.colBezeichnung.HeaderText = "Bezeichnung"
    Me.colBezeichnung.Name = "colBezeichnung"
    Me.colBezeichnung.ReadOnly = True
    Me.colBezeichnung.Width = 200
    '
    'colBeginn
    '
    Me.colBeginn.DataPropertyName = "BEGINN"
    Me.colBeginn.HeaderText = "Beginn"
    Me.colBeginn.Name = "colBeginn"
    Me.colBeginn.ReadOnly = True
    Me.colBeginn.Width = 80
    '
    'colFertig
    '
    Me.colFertig.DataPropertyName = "VORAUSSICHTLICHE_FERTIGSTELLUNG"
    Me.colFertig.HeaderText = "Vorraussichtliche Fertigstellung"
    Me.colFertig.Name = "colFertig"
    Me.colFertig.ReadOnly = True
    Me.colFertig.Width = 200
    '
    'colFill
    '
    Me.colFill.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
    Me.colFill.HeaderText = ""
    Me.colFill.Name = "colFill"
    Me.colFill.ReadOnly = True
    '
    'FReportUmbauDetail
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(702, 216)
    Me.ControlBox = False
    Me.Controls.Add(Me.dgDetails)
    Me.Controls.Add(Me.cmdClose)
    Me.Name = "FReportUmbauDetail"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "Umbau Details..."
    CType(Me.dgDetails, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents cmdClose As System.Windows.Forms.Button
  Friend WithEvents dgDetails As TORTERIO_DataGridView
  Friend WithEvents colRkvId As System.Windows.Forms.DataGridViewTextBoxColumn
  Friend WithEvents colBezeichnung As System.Windows.Forms.DataGridViewTextBoxColumn
  Friend WithEvents colBeginn As System.Windows.Forms.DataGridViewTextBoxColumn
  Friend WithEvents colFertig As System.Windows.Forms.DataGridViewTextBoxColumn
  Friend WithEvents colFill As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
