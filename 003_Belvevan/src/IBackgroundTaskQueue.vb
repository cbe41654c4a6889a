''' <summary>
''' Contract for a queue of cancellable background work items, each stored with a description;
''' DequeueAsync returns an item paired with its description.
''' </summary>
Public Interface IBackgroundTaskQueue
    Function Count() As Integer
    Function ResumenCola() As Dictionary(Of String, Integer)

    Sub Enqueue(task As Func(Of Threading.CancellationToken, Threading.Tasks.Task), description As String)
    Function DequeueAsync(cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of BackgroundTaskQueue.TaskWithDescription)

End Interface
