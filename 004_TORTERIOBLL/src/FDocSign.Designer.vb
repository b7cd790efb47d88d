<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FDocSign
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
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.qrPictureBox = New System.Windows.Forms.PictureBox()
        Me.lblinkLabelUrl = New System.Windows.Forms.LinkLabel()
        Me.lblinkLabelEmail = New System.Windows.Forms.LinkLabel()
        CType(Me.qrPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(581, 334)
        Me.cmdCancel.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(109, 28)
        Me.cmdCancel.TabIndex = 6
        Me.cmdCancel.Text = "Schließen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'qrPictureBox
        '
        Me.qrPictureBox.Location = New System.Drawing.Point(197, 15)
        Me.qrPictureBox.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.qrPictureBox.Name = "qrPictureBox"
        Me.qrPictureBox.Size = New System.Drawing.Size(293, 271)
        Me.qrPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.qrPictureBox.TabIndex = 7
        Me.qrPictureBox.TabStop = False
        '
        'lblinkLabelUrl
        '
        Me.lblinkLabelUrl.AutoSize = True
        Me.lblinkLabelUrl.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lblinkLabelUrl.Location = New System.Drawing.Point(257, 302)
        Me.lblinkLabelUrl.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblinkLabelUrl.Name = "lblinkLabelUrl"
        Me.lblinkLabelUrl.Size = New System.Drawing.Size(159, 16)
        Me.lblinkLabelUrl.TabIndex = 8
        Me.lblinkLabelUrl.TabStop = True
        Me.lblinkLabelUrl.Text = "Dokument unterschreiben"
        '
        'lblinkLabelEmail
        '
        Me.lblinkLabelEmail.AutoSize = True
        Me.lblinkLabelEmail.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lblinkLabelEmail.Location = New System.Drawing.Point(297, 316)
        Me.lblinkLabelEmail.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblinkLabelEmail.Name = "lblinkLabelEmail"
        Me.lblinkLabelEmail.Size = New System.Drawing.Size(72, 16)
        Me.lblinkLabelEmail.TabIndex = 9
        Me.lblinkLabelEmail.TabStop = True
        Me.lblinkLabelEmail.Text = "E-Mail Link"
        '
        'FDocSign
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(693, 364)
        Me.Controls.Add(Me.lblinkLabelEmail)
        Me.Controls.Add(Me.lblinkLabelUrl)
        Me.Controls.Add(Me.qrPictureBox)
        Me.Controls.Add(Me.cmdCancel)
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.Name = "FDocSign"
        Me.ShowIcon = False
        Me.Text = "Dokument unterschreiben"
        CType(Me.qrPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents qrPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents lblinkLabelUrl As LinkLabel
    Friend WithEvents lblinkLabelEmail As LinkLabel
End Class
