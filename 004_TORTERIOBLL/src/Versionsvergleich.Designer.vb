<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<Global.System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1726")> _
Partial Class Versionsvergleich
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Versionsvergleich))
        Me.cmbAusgangsversion = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbZielversion = New System.Windows.Forms.ComboBox()
        Me.cmdShowReport = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmbAusgangsversion
        '
        Me.cmbAusgangsversion.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbAusgangsversion.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAusgangsversion.FormattingEnabled = True
        Me.cmbAusgangsversion.Location = New System.Drawing.Point(12, 28)
        Me.cmbAusgangsversion.Name = "cmbAusgangsversion"
        Me.cmbAusgangsversion.Size = New System.Drawing.Size(225, 21)
        Me.cmbAusgangsversion.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(88, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Ausgangsversion"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 55)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(58, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Zielversion"
        '
        'cmbZielversion
        '
        Me.cmbZielversion.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbZielversion.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbZielversion.FormattingEnabled = True
        Me.cmbZielversion.Location = New System.Drawing.Point(12, 74)
        Me.cmbZielversion.Name = "cmbZielversion"
        Me.cmbZielversion.Size = New System.Drawing.Size(225, 21)
        Me.cmbZielversion.TabIndex = 2
        '
        'cmdShowReport
        '
        Me.cmdShowReport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdShowReport.Location = New System.Drawing.Point(145, 114)
        Me.cmdShowReport.Name = "cmdShowReport"
        Me.cmdShowReport.Size = New System.Drawing.Size(92, 23)
        Me.cmdShowReport.TabIndex = 4
        Me.cmdShowReport.Text = "Bericht starten"
        Me.cmdShowReport.UseVisualStyleBackColor = True
        '
        'Versionsvergleich
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(256, 149)
        Me.Controls.Add(Me.cmdShowReport)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cmbZielversion)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmbAusgangsversion)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Versionsvergleich"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Versionsvergleich"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmbAusgangsversion As ComboBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents cmbZielversion As ComboBox
    Friend WithEvents cmdShowReport As Button
End Class
