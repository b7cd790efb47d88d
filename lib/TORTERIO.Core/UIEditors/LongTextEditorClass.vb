' Lets the property grid edit a string in a modal window with a multi-line text box. Only the OK
' button returns the edited text; any other way of closing returns the incoming value untouched.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms

Namespace TORTERIO.UIEditors

    ''' <summary>Editor für lange, mehrzeilige Texte im Eigenschaftenfenster (eigenes Fenster mit OK/Abbrechen).</summary>
    Public Class LongTextEditorClass
        Inherits UITypeEditor

        Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
            ' The form and the listed controls are disposed when the block ends. The panel, which
            ' is not in the Using list, is disposed as a child of the form.
            Using frm As New Form(), txt As New TextBox(), ok As New Button(), cancel As New Button()
                frm.Text = "Text bearbeiten"
                frm.Size = New Size(500, 350)
                frm.StartPosition = FormStartPosition.CenterParent
                txt.Multiline = True
                txt.AcceptsReturn = True
                txt.ScrollBars = ScrollBars.Both
                txt.Dock = DockStyle.Fill
                txt.Text = If(value Is Nothing, "", value.ToString())
                Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 35}
                cancel.Text = "Abbrechen"
                cancel.DialogResult = DialogResult.Cancel
                ok.Text = "OK"
                ok.DialogResult = DialogResult.OK
                pnl.Controls.Add(cancel)
                pnl.Controls.Add(ok)
                ' The text box is added before the panel. WinForms docks in reverse z-order, so
                ' the panel claims the bottom strip first and the filled text box takes the rest.
                frm.Controls.Add(txt)
                frm.Controls.Add(pnl)
                ' With no accept button, Enter stays in the text as a line break. Escape triggers
                ' the cancel button.
                frm.AcceptButton = Nothing
                frm.CancelButton = cancel
                If frm.ShowDialog() = DialogResult.OK Then Return txt.Text
            End Using
            ' Reached after cancelling or closing the window, so the property keeps its old value.
            Return value
        End Function

    End Class

End Namespace
