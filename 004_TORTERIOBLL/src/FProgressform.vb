' Shows a progress bar and an output text box in a window whose caption and size can be set, with
' buttons to copy the output to the clipboard and to close. Each property keeps a backing field
' and writes the value straight to its control, so the constructors must call InitializeComponent
' before any setter runs. Construction errors go to LogHandler.ShowError instead of propagating,
' so the caller still gets a form that may be only partly initialised.
Imports MessageBox = TORTERIO.Utilites.MessageBox
Public Class FProgressform
    Private m_ProgressMax As Integer = 100
    Private m_ProgressMin As Integer = 0
    Private m_ProgressValue As Integer = 0
    Private m_Ausgabetext As String = ""
    Private m_Fenstertext As String = "Fortschrittsanzeige / Loggingfenster"
    Private m_FensterHoehe As Integer = 800
    Private m_FensterBreite As Integer = 60

    Public Property ProgressMin() As Integer
        Get
            Return m_ProgressMin
        End Get
        Set(ByVal value As Integer)
            m_ProgressMin = value
            ProgressBar1.Minimum = value
        End Set
    End Property

    Public Property ProgressMax() As Integer
        Get
            Return m_ProgressMax
        End Get
        Set(ByVal value As Integer)
            m_ProgressMax = value
            ProgressBar1.Maximum = value
        End Set
    End Property

    Public Property ProgressValue() As Integer
        Get
            Return m_ProgressValue
        End Get
        Set(ByVal value As Integer)
            m_ProgressValue = value
            ' The bar only accepts values from ProgressMin to ProgressMax and raises
            ' ArgumentOutOfRangeException otherwise, e.g. 150 with the default range 0 to 100.
            ProgressBar1.Value = value
        End Set
    End Property


    Public Property AusgabeText() As String
        Get
            Return m_Ausgabetext
        End Get
        Set(ByVal value As String)
            m_Ausgabetext = value
            tbAusgabe.Text = value
        End Set
    End Property

    Public Property Fenstertext() As String
        Get
            Return m_Fenstertext
        End Get
        Set(ByVal value As String)
            m_Fenstertext = value
            Me.Text = value
        End Set
    End Property

    ''' <summary>
    ''' The String value is converted to Integer implicitly, so "800" sets a height of 800 pixels
    ''' while non-numeric text raises InvalidCastException. The default 800 is only what the getter
    ''' returns and is not applied to the form until the setter runs.
    ''' </summary>
    Public Property FensterHoehe() As String
        Get
            Return m_FensterHoehe
        End Get
        Set(ByVal value As String)
            m_FensterHoehe = value
            Me.Height = value
        End Set
    End Property

    Public Property FensterBreite() As String
        Get
            Return m_FensterBreite
        End Get
        Set(ByVal value As String)
            m_FensterBreite = value
            Me.Width = value
        End Set
    End Property


    Public Sub New(ByVal MinValue As Integer, ByVal MaxValue As Integer, ByVal Fensterbreite As Integer, ByVal FensterHoehe As Integer, ByVal FensterText As String)
        Try
            'Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()

            ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
            ProgressMin = MinValue
            ProgressMax = MaxValue
            ' Me is required because the parameters Fensterbreite and FensterHoehe match the
            ' property names case-insensitively, so without it the line would just assign the
            ' parameter to itself.
            Me.FensterBreite = Fensterbreite
            Me.FensterHoehe = FensterHoehe
            Me.Fenstertext = FensterText
        Catch ex As Exception
            LogHandler.ShowError(GetType(FProgressform), " " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves the window size and caption at their designer values.
    ''' </summary>
    Public Sub New(ByVal MinValue As Integer, ByVal MaxValue As Integer)
        Try
            'Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()

            ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
            ProgressMin = MinValue
            ProgressMax = MaxValue
        Catch ex As Exception
            LogHandler.ShowError(GetType(FProgressform), " " & vbCrLf & ex.Message, ex)
        End Try
    End Sub


    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Me.Close()

    End Sub

    Private Sub cmdCopyClipboard_Click(sender As Object, e As EventArgs) Handles cmdCopyClipboard.Click
        ' Copies the current text box content rather than m_Ausgabetext.
        TORTERIO.Utilites.Clipboard.SetText(Me.tbAusgabe.Text)
    End Sub
End Class
