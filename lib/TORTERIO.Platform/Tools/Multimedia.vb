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

Namespace TORTERIO.Software.FM.Web
    ''' <summary>Hilfen zu Planelementen des WebPlans.</summary>
    Public Class Plan
        ''' <summary>Attribute "SCHLÜSSEL:Wert" getrennt durch "\n" (als Text oder Zeilenumbruch) als Wörterbuch; der erste Wert eines Schlüssels gilt.</summary>
        Public Shared Function AttributesToDictonary(attributes As String) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            For Each entry In If(attributes, "").Split({"\n", vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim pos As Integer = entry.IndexOf(":"c)
                If pos <= 0 Then Continue For
                Dim key As String = entry.Substring(0, pos).Trim()
                If Not result.ContainsKey(key) Then result.Add(key, entry.Substring(pos + 1))
            Next
            Return result
        End Function
    End Class
End Namespace
