''' <summary>
''' Menu "Liegenschaften": properties, inventory, lookups, versions and assignments.
''' </summary>
Partial Public Class MainForm

    Private Function CreateFacilityMenu() As ToolStripMenuItem
        Dim mnu As New ToolStripMenuItem("Liegenschaften")
        Return mnu
    End Function

End Class
