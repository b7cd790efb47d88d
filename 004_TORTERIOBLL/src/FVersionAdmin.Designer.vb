<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FVersionAdmin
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FVersionAdmin))
        Me.panVersionUC = New System.Windows.Forms.Panel()
        Me.SuspendLayout()
        '
        'panVersionUC
        '
        Me.panVersionUC.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panVersionUC.Location = New System.Drawing.Point(0, 0)
        Me.panVersionUC.Name = "panVersionUC"
        Me.panVersionUC.Size = New System.Drawing.Size(633, 484)
        Me.panVersionUC.TabIndex = 0
        '
        'FVersionAdmin
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(633, 484)
        Me.Controls.Add(Me.panVersionUC)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(641, 518)
        Me.Name = "FVersionAdmin"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Versionsverwaltung"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents panVersionUC As System.Windows.Forms.Panel
End Class
