' Stand-in: die Kamera-Aufnahme des Programms (TORTERIO.Multimedia) braucht einen Kamera-Treiber, den es hier nicht gibt;
' dieses Fenster übernimmt das Foto aus einer Bilddatei.
Namespace TORTERIO.Multimedia.Camera

    ''' <summary>Die zuletzt aufgenommene Aufnahme.</summary>
    Public Class CameraDevice
        Public Property Photo As Image
    End Class

    ''' <summary>
    ''' Aufnahme eines Fotos für ein Dokument. Ohne Kamera-Treiber (hier nicht verfügbar) wird das Foto aus einer
    ''' Bilddatei übernommen; OK gibt es mit Camera.Photo zurück.
    ''' </summary>
    Public Class FCamera
        Inherits Form

        Public ReadOnly Property Camera As New CameraDevice
        Private ReadOnly m_Picture As New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom}
        Private ReadOnly m_OK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Enabled = False}

        Public Sub New()
            Text = "Foto aufnehmen"
            Size = New Size(640, 520)
            StartPosition = FormStartPosition.CenterParent
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
            Dim cancel As New Button With {.Text = "Abbrechen", .DialogResult = DialogResult.Cancel}
            Dim load As New Button With {.Text = "Bild laden...", .AutoSize = True}
            AddHandler load.Click, AddressOf LoadPicture
            buttons.Controls.AddRange({cancel, m_OK, load})
            Controls.Add(m_Picture)
            Controls.Add(buttons)
            AcceptButton = m_OK
            CancelButton = cancel
        End Sub

        Private Sub LoadPicture(sender As Object, e As EventArgs)
            Using dlg As New OpenFileDialog With {.Filter = "Bilder|*.jpg;*.jpeg;*.png;*.bmp"}
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                Using fs As New IO.FileStream(dlg.FileName, IO.FileMode.Open, IO.FileAccess.Read)
                    Camera.Photo = New Bitmap(Image.FromStream(fs))
                End Using
                m_Picture.Image = Camera.Photo
                m_OK.Enabled = True
            End Using
        End Sub
    End Class

End Namespace
