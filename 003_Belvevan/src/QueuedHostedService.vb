' Runs a hosted background loop that takes work items from an IBackgroundTaskQueue one at a time
' and awaits each before taking the next, so items never overlap within one service. Each run is
' timed and recorded as Ok or Error with its description in a shared log of limited size. The loop
' keeps going until the stopping token is cancelled.
Imports Microsoft.Extensions.Hosting

Public Class QueuedHostedService
    Inherits BackgroundService

    Private ReadOnly _taskQueue As IBackgroundTaskQueue

    Public Sub New(taskQueue As IBackgroundTaskQueue)
        Me._taskQueue = taskQueue
    End Sub

    ''' <summary>
    ''' Shared by all instances; every write holds SyncLock Log and trims the list to its newest 300
    ''' entries.
    ''' </summary>
    Public Shared Log As New List(Of String)

    Protected Overrides Async Function ExecuteAsync(stoppingToken As Threading.CancellationToken) As Task
        'stoppingToken será true cuando se desea cerrar la APP
        Try
            Do
                If Me._taskQueue Is Nothing Then
                    Await Task.Delay(100)
                    Continue Do
                End If

                Dim workItem As BackgroundTaskQueue.TaskWithDescription = Await Me._taskQueue.DequeueAsync(stoppingToken)
                If workItem Is Nothing OrElse workItem.refTask Is Nothing Then
                    Await Task.Delay(100)
                    Continue Do
                End If

                Try
                    Dim watch = New Stopwatch()
                    watch.Restart()

                    'Ejecutamos workItem con una Task abstracta, y esperamos
                    Await workItem.refTask.Invoke(stoppingToken)

                    watch.Stop()
                    SyncLock Log
                        ' ElapsedTicks counts Stopwatch ticks, whose length depends on
                        ' Stopwatch.Frequency, not 100-ns TimeSpan ticks.
                        Log.Add("[" & DateTime.UtcNow.ToTimeMYSQL(False) & "] [Ok] [" & workItem.description & "] - " & watch.ElapsedTicks.ToString)
                        If Log.Count > 300 Then Log.RemoveRange(0, Log.Count - 300)
                    End SyncLock

                Catch ex As Exception
                    SyncLock Log
                        Log.Add("[" & DateTime.UtcNow.ToTimeMYSQL(False) & "] [Error] [" & workItem.description & "] - " & ex.Message)
                        If Log.Count > 300 Then Log.RemoveRange(0, Log.Count - 300)
                    End SyncLock
                End Try
            Loop Until stoppingToken.IsCancellationRequested
        Catch ex As Exception
            ' Only an exception that escapes the loop lands here, and it ends ExecuteAsync, so no
            ' further items are processed.
            Logs.Warning(ex, "background_task.queue.loop_aborted")
        End Try
    End Function

End Class
