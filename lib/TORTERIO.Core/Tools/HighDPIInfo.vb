Imports System.Windows.Forms

Namespace TORTERIO.Tools

    ''' <summary>Hilfen für Bildschirme mit mehr als 96 dpi.</summary>
    Public Class HighDPIInfo

        ''' <summary>
        ''' Passt feste Pixelmaße, die WinForms beim automatischen Skalieren nicht anfasst, an die dpi
        ''' des Bildschirms an: beim DataGridView Zeilen-, Kopf- und Spaltenmaße.
        ''' </summary>
        Public Shared Sub CorrectDPIScaleForControl(ByVal ctl As Control)
            Dim factor As Single
            Using g As Graphics = ctl.CreateGraphics()
                factor = g.DpiX / 96.0F
            End Using
            If factor = 1.0F Then Return
            Dim dgv As DataGridView = TryCast(ctl, DataGridView)
            If dgv IsNot Nothing Then
                dgv.RowTemplate.Height = CInt(dgv.RowTemplate.Height * factor)
                dgv.ColumnHeadersHeight = CInt(dgv.ColumnHeadersHeight * factor)
                dgv.RowHeadersWidth = CInt(dgv.RowHeadersWidth * factor)
                For Each col As DataGridViewColumn In dgv.Columns
                    col.Width = CInt(col.Width * factor)
                Next
            End If
        End Sub

    End Class

End Namespace
