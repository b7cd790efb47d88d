''' <summary>
''' Menu "Dokumente": documents, reports, persons and companies.
''' </summary>
Partial Public Class MainForm

    Private Function CreateDocumentsMenu() As ToolStripMenuItem
        Dim mnu As New ToolStripMenuItem("Dokumente")
        Return mnu
    End Function

End Class
