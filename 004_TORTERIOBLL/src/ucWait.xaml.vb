' Code-behind for a wait control that shows an info text, an optional title and a progress bar.
' Its cancel button signals a CancellationTokenSource supplied by the caller, so the running work
' can observe the cancellation through its token. All update methods may be called from a worker
' thread: each checks dispatcher access and otherwise blocks on a synchronous Invoke.
' SetProgressbar switches the bar to determinate mode; UpdateProgressbarValue then only moves the
' value.
Imports MahApps.Metro.Controls
Imports System.Windows
Imports System.Windows.Threading
Imports System.Threading

Public Class ucWait

#Region "Members"
    ''' <summary>
    ''' The token source is owned by the caller; this control only calls Cancel on it and never
    ''' disposes it.
    ''' </summary>
    Dim m_CancelTokenSrc As CancellationTokenSource
#End Region

#Region "Constructor"
    Public Sub New(cts As CancellationTokenSource, infoText As String)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_CancelTokenSrc = cts
        tbDescription.Text = infoText
    End Sub
    ''' <summary>
    ''' Chains to the two-argument constructor, so the description and token source are set before
    ''' the title.
    ''' </summary>
    Public Sub New(cts As CancellationTokenSource, infoText As String, titleText As String)
        Me.New(cts, infoText)
        lTitle.Content = titleText
    End Sub
#End Region

#Region "Eventhandling"
    ''' <summary>
    ''' Cancel only requests cancellation; the work stops only where it checks the token.
    ''' </summary>
    Private Sub OnCancel_Click(sender As Object, e As RoutedEventArgs)
        m_CancelTokenSrc.Cancel()
    End Sub
#End Region

#Region "Methode"
    Public Sub SetProgressbar(min As Double, max As Double, value As Double)
        If pgInfo.Dispatcher.CheckAccess() Then
            pgInfo.Minimum = min
            pgInfo.Maximum = max
            pgInfo.Value = value
            pgInfo.IsIndeterminate = False
            bProgress.BorderThickness = New Thickness(2)
        Else
            ' Each assignment is a separate blocking Invoke, so the calling thread waits on the UI
            ' thread five times in a row.
            pgInfo.Dispatcher.Invoke(New Action(Sub() pgInfo.Minimum = min))
            pgInfo.Dispatcher.Invoke(New Action(Sub() pgInfo.Maximum = max))
            pgInfo.Dispatcher.Invoke(New Action(Sub() pgInfo.Value = value))
            pgInfo.Dispatcher.Invoke(New Action(Sub() pgInfo.IsIndeterminate = False))
            pgInfo.Dispatcher.Invoke(New Action(Sub() bProgress.BorderThickness = New Thickness(2)))
        End If
    End Sub
    ''' <summary>
    ''' Meant for use after SetProgressbar. WPF coerces a value outside Minimum..Maximum into that
    ''' range.
    ''' </summary>
    Public Sub UpdateProgressbarValue(value As Double)
        If pgInfo.Dispatcher.CheckAccess() Then
            pgInfo.Value = value
        Else
            pgInfo.Dispatcher.Invoke(New Action(Sub() pgInfo.Value = value))
        End If
    End Sub
    Public Sub SetInfoText(newText As String)
        If tbDescription.Dispatcher.CheckAccess() Then
            tbDescription.Text = newText
        Else
            tbDescription.Dispatcher.Invoke(New Action(Sub() tbDescription.Text = newText))
        End If
    End Sub
    Public Sub SetTitleText(newText As String)
        If lTitle.Dispatcher.CheckAccess() Then
            lTitle.Content = newText
        Else
            lTitle.Dispatcher.Invoke(New Action(Sub() lTitle.Content = newText))
        End If
    End Sub
#End Region
End Class
