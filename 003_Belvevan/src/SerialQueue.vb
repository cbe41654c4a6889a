' Runs queued work one item at a time, in the order it was enqueued, by chaining each new
' continuation onto _lastTask. The lock makes reading and replacing _lastTask a single step, so
' two callers cannot attach to the same predecessor and run at the same time. The continuations
' carry no OnlyOn options, so a faulted or cancelled item does not stop the items after it. Its
' exception shows up only through the task returned for that item.
Imports System.Threading

Public Class SerialQueue
    Private ReadOnly _lock As New Object
    Private _lastTask As Task = Task.CompletedTask

    ' 🔹 Acción sin retorno
    Public Function Enqueue(action As Action) As Task
        SyncLock _lock
            _lastTask = _lastTask.ContinueWith(
                Sub(t) action(),
                CancellationToken.None,
                TaskContinuationOptions.ExecuteSynchronously,
                TaskScheduler.Default
            )
            Return _lastTask
        End SyncLock
    End Function

    ' 🔹 Función con retorno
    Public Function Enqueue(Of T)(func As Func(Of T)) As Task(Of T)
        Dim task As Task(Of T)

        SyncLock _lock
            task = _lastTask.ContinueWith(
                Function(tx) func(),
                CancellationToken.None,
                TaskContinuationOptions.ExecuteSynchronously,
                TaskScheduler.Default
            )
            _lastTask = task
        End SyncLock

        Return task
    End Function

    ' 🔹 Función asíncrona sin retorno explícito (Task)
    Public Function Enqueue(asyncAction As Func(Of Task)) As Task
        SyncLock _lock
            ' Unwrap makes _lastTask finish when the asynchronous work finishes. Without it the
            ' next item would start as soon as the delegate returned its Task.
            _lastTask = _lastTask.ContinueWith(
                Function(tx) asyncAction(),
                CancellationToken.None,
                TaskContinuationOptions.ExecuteSynchronously,
                TaskScheduler.Default
            ).Unwrap()
            Return _lastTask
        End SyncLock
    End Function

    ' 🔹 Función asíncrona con retorno (Task(Of T))
    Public Function Enqueue(Of T)(asyncFunction As Func(Of Task(Of T))) As Task(Of T)
        Dim task As Task(Of T)

        SyncLock _lock
            task = _lastTask.ContinueWith(
                Function(tx) asyncFunction(),
                CancellationToken.None,
                TaskContinuationOptions.ExecuteSynchronously,
                TaskScheduler.Default
            ).Unwrap()
            _lastTask = task
        End SyncLock

        Return task
    End Function

    ' 🔹 Enqueue con CancellationToken
    Public Function Enqueue(action As Action, cancellationToken As CancellationToken) As Task
        SyncLock _lock
            ' LazyCancellation stops a cancelled item from completing before its predecessor,
            ' which keeps the order. The check inside also stops the action if cancellation
            ' arrives after the item was scheduled but before it runs.
            _lastTask = _lastTask.ContinueWith(
                Sub(t)
                    cancellationToken.ThrowIfCancellationRequested()
                    action()
                End Sub,
                cancellationToken,
                TaskContinuationOptions.ExecuteSynchronously Or TaskContinuationOptions.LazyCancellation,
                TaskScheduler.Default
            )
            Return _lastTask
        End SyncLock
    End Function

End Class
