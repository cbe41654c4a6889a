''' <summary>
''' Holds pending background work as delegates paired with a description, in first-in, first-out
''' order, for consumers that await items one at a time. Enqueue adds an item to the concurrent
''' queue and releases the semaphore once, so each DequeueAsync waits for a release and then takes
''' one item. Once more than 10000 items are waiting, Enqueue empties the queue but leaves the
''' semaphore count unchanged, so later DequeueAsync calls can return Nothing and callers must check
''' for it. ResumenCola counts waiting items per description and returns early once it has more than
''' 1000 distinct descriptions.
''' </summary>
Public Class BackgroundTaskQueue
    Implements IBackgroundTaskQueue
    Private ReadOnly _tasks As New Collections.Concurrent.ConcurrentQueue(Of TaskWithDescription)
    Private ReadOnly _signal As New Threading.SemaphoreSlim(0)
    Public Class TaskWithDescription
        Public refTask As Func(Of Threading.CancellationToken, Task)
        Public description As String
        Public Sub New(refTask As Func(Of Threading.CancellationToken, Task), description As String)
            Me.refTask = refTask
            Me.description = description
        End Sub
    End Class

    Public Sub Enqueue(task As Func(Of Threading.CancellationToken, Task), ByVal description As String) Implements IBackgroundTaskQueue.Enqueue
        If _tasks.Count > 10000 Then
            _tasks.Clear()
        End If

        _tasks.Enqueue(New TaskWithDescription(task, description))
        _signal.Release()
    End Sub
    Public Function Count() As Integer Implements IBackgroundTaskQueue.Count
        Return _tasks.Count

    End Function
    Public Function ResumenCola() As Dictionary(Of String, Integer) Implements IBackgroundTaskQueue.ResumenCola
        Dim d = New Dictionary(Of String, Integer)()
        For Each task In _tasks
            If Not d.ContainsKey(task.description) Then
                d.Add(task.description, 1)
            Else
                d(task.description) += 1
            End If
            If d.Count > 1000 Then
                Return d
            End If
        Next
        Return d
    End Function
    Public Async Function DequeueAsync(cancellationToken As Threading.CancellationToken) As Task(Of TaskWithDescription) Implements IBackgroundTaskQueue.DequeueAsync
        Await _signal.WaitAsync(cancellationToken)
        Dim task As TaskWithDescription = Nothing
        _tasks.TryDequeue(task)

        Return task
    End Function
End Class
