Public Class FReportOpenOrPrint

    ''' <summary>
    ''' Holds no controls or logic, only the designer's default size and title.
    ''' </summary>
    Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

End Class
