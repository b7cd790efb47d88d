Imports System.ComponentModel

Public Class ucDGVSPFunc

    Private m_timer As Timer = New Timer()
    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        m_timer.Interval = 300
        ' Enabled in the constructor, so the timer starts ticking every 300 ms as soon as the
        ' control is created, before it is shown.
        m_timer.Enabled = True
        AddHandler m_timer.Tick, AddressOf OnTimer
    End Sub

    Protected Overrides ReadOnly Property CreateParams As System.Windows.Forms.CreateParams
        Get
            Return MyBase.CreateParams
        End Get
    End Property

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        MyBase.OnPaintBackground(e)
    End Sub

    Friend Sub InvalidateEx()


    End Sub
    ''' <summary>
    ''' Runs on each tick, so InvalidateEx is called about three times a second for the life of the
    ''' timer.
    ''' </summary>
    Private Sub OnTimer(sender As Object, e As EventArgs)
        InvalidateEx()
    End Sub


#Region "Deklarationen für Drucken/Exportieren..."

    Public Event PrintDGV(sender As Object, e As EventArgs)
    Public Event ExportDGV(sender As Object, e As EventArgs)
    ''' <summary>
    '''  Is rised when Close button is clicked. It used to close DGV viewer.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event Close(sender As Object, e As EventArgs)

#End Region

#Region "Variable für DGV-Viewer Drucken/Exportieren..."

    ''' <summary>
    '''  Fired if print function called. We fire PrintDGVEvent(),
    ''' so user can print the dataGridView content.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub cmdPrint_Click(sender As Object, e As EventArgs) Handles cmdPrint.Click
        ' The bar itself is passed as sender, not the clicked button, so handlers receive this
        ' control.
        RaiseEvent PrintDGV(Me, EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' Is fired when Close button is clicked.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        RaiseEvent Close(Me, EventArgs.Empty)
    End Sub

    Private Sub cmdExcel_Click(sender As Object, e As EventArgs) Handles cmdExcel.Click
        RaiseEvent ExportDGV(Me, EventArgs.Empty)
    End Sub

#End Region




End Class
