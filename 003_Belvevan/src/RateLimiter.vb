''' <summary>
''' Counts attempts per key in a fixed window. All keys reset together when NextClear passes, not
''' each key on its own schedule.
''' </summary>
Public Class RateLimiter
    Private ReadOnly _attempts As New Concurrent.ConcurrentDictionary(Of String, Integer)
    Private ReadOnly _maxAttempts As Integer
    Private ReadOnly _clearInterval As TimeSpan
    Property NextClear As DateTime

    ''' <summary>
    ''' Nuevo rate limiter
    ''' </summary>
    ''' <param name="maxAttempts">Circuit breaker = 20, Anonymous abuse = 5, Normal users = 60</param>
    Public Sub New(maxAttempts As Integer, Optional clearInterval As TimeSpan? = Nothing)
        _maxAttempts = maxAttempts
        ' With no interval given, the window defaults to five minutes.
        _clearInterval = If(clearInterval, TimeSpan.FromMinutes(5))
        NextClear = DateTime.UtcNow.Add(_clearInterval)
    End Sub

    Private Function IsBlocked(key As String) As Boolean
        Dim count As Integer
        If _attempts.TryGetValue(key, count) AndAlso count >= _maxAttempts Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Devuelve true si está bajo el maxAttempts en el tiempo indicado. False si lo ha alcanzado y debe usarse para responder lo que toque en el caso de un Endpoint
    ''' </summary>
    Public Function TryAttempt(key As String) As Boolean
        AutoClear()

        ' A blocked key is not counted further. With maxAttempts 5, calls 1 to 5 return True and
        ' later calls return False until the next clear.
        SyncLock _attempts
            If IsBlocked(key) Then Return False
            _attempts.AddOrUpdate(key, 1, Function(a, value) value + 1)
        End SyncLock

        Return True
    End Function


    ''' <summary>Si NextClear está en el pasado, limpia</summary>
    Private Sub AutoClear()
        If NextClear < DateTime.UtcNow Then
            _attempts.Clear()
            NextClear = DateTime.UtcNow.Add(_clearInterval)
        End If
    End Sub

End Class
