Imports System.Reflection

' The screens share one WinForms message loop (message boxes answered by a timer): test classes run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the screens of the menus in tests: shows a form or a user control (so its Load runs),
''' finds its controls by name and answers the message boxes and dialogs its code shows.
''' </summary>
Friend Module Screens2Helpers

    ''' <summary>Shows the form (or the control in a plain host form) so that its Load handler runs.</summary>
    Public Function Shown(Of T As Control)(ctl As T) As T
        Dim frm = TryCast(ctl, Form)
        If frm Is Nothing Then
            frm = New Form()
            ctl.Dock = DockStyle.Fill
            frm.Controls.Add(ctl)
        End If
        frm.ShowInTaskbar = False
        frm.Show()
        Application.DoEvents()
        Return ctl
    End Function

    Public Function Ctl(Of T As Control)(parent As Control, name As String) As T
        Return CType(parent.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' Runs the action and answers every message box shown meanwhile with the given result; returns the
    ''' texts of those message boxes. Each other modal dialog is handed once to dialog (which fills and closes it).
    ''' </summary>
    Public Function Answer(result As DialogResult, action As Action, Optional dialog As Action(Of Form) = Nothing) As List(Of String)
        Dim texts As New List(Of String)
        Dim handled As New List(Of Form)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                                   If f.GetType().Name = "MessageBoxForm" Then
                                       If f.Visible Then
                                           texts.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)))
                                           f.DialogResult = result
                                       End If
                                   ElseIf dialog IsNot Nothing AndAlso f.Modal AndAlso Not handled.Contains(f) Then
                                       handled.Add(f)
                                       dialog(f)
                                   End If
                               Next
                           End Sub
        t.Start()
        Try
            action()
            Application.DoEvents()
        Finally
            t.Stop()
            t.Dispose()
        End Try
        Return texts
    End Function

    ''' <summary>Types a value into a cell and leaves the row, as a user does (the bound row takes the edit).</summary>
    Public Sub Edit(dg As DataGridView, row As Integer, column As String, value As Object)
        dg.CurrentCell = dg.Rows(row).Cells(column)
        dg.CurrentCell.Value = value
        CType(dg.BindingContext(dg.DataSource, dg.DataMember), CurrencyManager).EndCurrentEdit()
    End Sub

    ''' <summary>Clicks the cell's content as a user does (raises CellContentClick).</summary>
    Public Sub ClickCell(dg As DataGridView, row As Integer, column As String)
        Dim m = GetType(DataGridView).GetMethod("OnCellContentClick", BindingFlags.Instance Or BindingFlags.NonPublic)
        m.Invoke(dg, {New DataGridViewCellEventArgs(dg.Columns(column).Index, row)})
    End Sub

End Module
