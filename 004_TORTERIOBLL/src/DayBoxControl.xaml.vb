Partial Public Class DayBoxControl
#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="DayBoxControl" /> class.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
#End Region

End Class
