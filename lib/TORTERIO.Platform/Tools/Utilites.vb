Namespace TORTERIO.Utilites

    ''' <summary>Angaben zur Arbeitsumgebung des Programms.</summary>
    Public Class Info
        ''' <summary>Temporärer Ordner des Programms (wird bei Bedarf angelegt).</summary>
        Public Shared ReadOnly Property TempFolder As String
            Get
                Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "TORTERIO")
                IO.Directory.CreateDirectory(folder)
                Return folder
            End Get
        End Property

        ''' <summary>Angemeldeter Windows-Benutzer als "Domäne\Name".</summary>
        Public Shared ReadOnly Property UserName As String
            Get
                Return If(String.IsNullOrEmpty(Environment.UserDomainName), "", Environment.UserDomainName & "\") & Environment.UserName
            End Get
        End Property
    End Class

    ''' <summary>Meldungsfenster des Programms (im Vordergrund des aktiven Fensters).</summary>
    Public Class MessageBox
        Public Shared Function Show(text As String, Optional caption As String = "", Optional buttons As MessageBoxButtons = MessageBoxButtons.OK, Optional icon As MessageBoxIcon = MessageBoxIcon.None) As DialogResult
            Return System.Windows.Forms.MessageBox.Show(Form.ActiveForm, text, caption, buttons, icon)
        End Function
    End Class

    ''' <summary>Zwischenablage; läuft auch aus einem Thread ohne STA (dann über einen eigenen STA-Thread).</summary>
    Public Class Clipboard
        Public Shared Sub SetText(text As String)
            If String.IsNullOrEmpty(text) Then Return
            If Threading.Thread.CurrentThread.GetApartmentState() = Threading.ApartmentState.STA Then
                System.Windows.Forms.Clipboard.SetText(text)
            Else
                Dim t As New Threading.Thread(Sub() System.Windows.Forms.Clipboard.SetText(text))
                t.SetApartmentState(Threading.ApartmentState.STA)
                t.Start()
                t.Join()
            End If
        End Sub
    End Class

End Namespace
