''' <summary>
''' Accepts at most _maxEvents TryAdd calls within any trailing window, 1000 per 10 seconds by
''' default. Each call first drops timestamps older than now minus the window. It then refuses if
''' the remaining count has reached the limit, and otherwise records now. The lock makes prune,
''' check and enqueue a single step.
''' </summary>
Public Class SlidingCounter

    Private ReadOnly _window As TimeSpan
    Private ReadOnly _maxEvents As Integer
    Private ReadOnly _timestamps As New Concurrent.ConcurrentQueue(Of Long)

    Public Sub New()
        _window = TimeSpan.FromSeconds(10)
        _maxEvents = 1000
    End Sub

    Public Sub New(maxEvents As Integer, window As TimeSpan)
        _maxEvents = maxEvents
        _window = window
    End Sub

    Public Function TryAdd() As Boolean
        Dim now = Date.UtcNow.Ticks
        Dim cutoff = now - _window.Ticks
        Dim peek As Long

        SyncLock _timestamps
            While _timestamps.TryPeek(peek) AndAlso peek < cutoff
                _timestamps.TryDequeue(peek)
            End While

            If _timestamps.Count >= _maxEvents Then Return False
            _timestamps.Enqueue(now)
        End SyncLock
        Return True
    End Function

End Class
