Imports System.Threading
Imports System.Threading.Tasks
''' <summary>
''' Verwaltet das starten einer asynchronen Task und deren Abbruch
''' </summary>
'''<example>
'''Public Class frmMain
'''   Private task As TaskHelper(Of Integer)
'''
'''   ''' <summary>
'''   ''' Run the work used in the task helper
'''   ''' </summary>
'''   ''' <param name="status">the task state object</param>
'''   ''' <returns>the result of the work</returns>
'''   ''' <remarks>
'''   ''' The status contains the cancellation token. The invoking thread
'''   ''' should call ThrowIfCancellationRequested on the token to 
'''   ''' cancel the thread
'''   ''' </remarks>
'''   Private Function DoWork(ByVal status As Object) As Integer
'''      Dim result As Integer = 0
'''      Dim token As CancellationToken = CType(status, CancellationToken)
'''      For icount As Integer = 1 To 100
'''         result += icount 'simulate work
'''         Thread.Sleep(500)
'''         token.ThrowIfCancellationRequested()
'''      Next
'''      Return result
'''   End Function 'DoWork
'''
'''   ''' <summary>
'''   ''' Runs when the task has completed, or a cancel event has occurred
'''  ''' </summary>
'''  ''' <param name="task">the task that has finished</param>
'''  ''' <returns>int result of the completed work</returns>
'''  ''' <remarks>
'''   ''' Use the task.Status property to determine if the thread has 
'''   ''' completed or was canceled.
'''   ''' </remarks>
'''   Private Function WorkCompleted(ByVal task As Task) As Integer
'''
'''      'Same thread so safe to update text box and calculate result.
'''      Dim result As String = "Canceled"
'''      If task.Status = TaskStatus.RanToCompletion Then
'''         result = CType(task, Task(Of Integer)).Result.ToString
'''         Console.WriteLine($"Done with {result}")
'''      ElseIf task.Status = TaskStatus.Canceled Then
'''         Console.WriteLine(result)
'''      Else
'''         Console.WriteLine($"{task.Status.ToString}")
'''      End If
'''      Return CType(task, Task(Of Integer)).Result
'''   End Function 'WorkCompleted
'''
'''   ''' <summary>
'''   ''' Starts processing.
'''   ''' </summary>
'''   ''' <remarks>
'''   ''' The synchronization context allows the continuation to access 
'''   ''' the text box and print results.
'''   ''' </remarks>
'''   Private Sub StartTask()
'''      task = TaskHelper(Of Integer).Create(AddressOf DoWork, AddressOf WorkCompleted)
'''   End Sub
'''End Class
'''</example>
Public Class TaskHelper(Of T)

    Private m_Task As Task(Of T)
    Private m_TokenSource As CancellationTokenSource

    Public ReadOnly Property WorkTask() As Task(Of T)
        Get
            Return m_Task
        End Get
    End Property

    Public ReadOnly Property TokenSource() As CancellationTokenSource
        Get
            Return m_TokenSource
        End Get
    End Property
    ''' <summary>
    ''' Starts the work at once. The token is passed both as the state object, so the work can cast
    ''' status to CancellationToken, and as the task's cancellation token, so cancelling before it
    ''' runs skips the work.
    ''' </summary>
    Public Shared Function Create(work As Func(Of Object, T), completed As Func(Of Task, T)) As TaskHelper(Of T)
        Dim th As New TaskHelper(Of T)
        th.m_TokenSource = New System.Threading.CancellationTokenSource
        th.m_Task = Task.Factory.StartNew(work, th.m_TokenSource.Token, th.m_TokenSource.Token)
        ' FromCurrentSynchronizationContext throws InvalidOperationException on a thread without a
        ' synchronization context. The continuation runs after completion, cancellation or fault,
        ' and its return value is not kept.
        CType(th.m_Task, Task).ContinueWith(completed, TaskScheduler.FromCurrentSynchronizationContext)
        Return th
    End Function

    ''' <summary>
    ''' The task is created but not started; the caller must call WorkTask.Start. The work has no
    ''' access to the token.
    ''' </summary>
    Public Shared Function CreateAsync(work As Func(Of T)) As TaskHelper(Of T)
        Dim th As New TaskHelper(Of T)
        th.m_TokenSource = New System.Threading.CancellationTokenSource
        th.m_Task = New Task(Of T)(work, th.m_TokenSource.Token)
        Return th
    End Function

    ''' <summary>
    ''' Cancel execution and throw the first exception when requested
    ''' </summary>
    ''' <param name="throwOnFirstExeption">if true the first exception will be thrown</param>
    Public Sub Cancel(throwOnFirstExeption As Boolean)
        ' This only signals the token; it neither waits for nor disposes the task. With True, the
        ' first exception from a registered callback propagates and later callbacks do not run.
        m_TokenSource.Cancel(throwOnFirstExeption)
    End Sub

    ''' <summary>
    ''' Cancel execution of the task
    ''' </summary>
    Public Sub Cancel()
        m_TokenSource.Cancel()
        Try
            ' A cancelled or faulted task throws here. The exception is ignored; waiting only
            ' ensures the task has finished.
            m_Task.Wait() ' if the task isn't started the cancellationToken do not work
        Catch ex As Exception
        End Try
        ' Dispose requires a finished task, which the Wait above ensures. The helper cannot be
        ' used again afterwards.
        m_Task.Dispose()
    End Sub


End Class
