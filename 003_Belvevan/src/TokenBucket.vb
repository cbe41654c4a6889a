''' <summary>
''' Allows bursts of up to maxTokens and a steady rate of refillPerSecond. Each TryConsume first
''' adds the elapsed seconds times the rate, capped at maxTokens, and then deducts count only if
''' enough tokens remain. For example, with a rate of 2 and an empty bucket, 3 tokens are available
''' 1.5 seconds later.
''' </summary>
Public Class TokenBucket

    Private ReadOnly _maxTokens As Integer
    Private ReadOnly _refillRate As Double ' tokens por segundo
    Private _tokens As Double
    Private _lastRefill As Long
    Public Sub New(ByVal maxTokens As Integer, ByVal refillPerSecond As Double)
        _maxTokens = maxTokens
        _refillRate = refillPerSecond
        _tokens = maxTokens
        _lastRefill = Date.UtcNow.Ticks
    End Sub

    Public Function TryConsume(Optional ByVal count As Integer = 1) As Boolean
        Refill()
        If _tokens < count Then Return False
        _tokens -= count
        Return True
    End Function

    Private Sub Refill()
        Dim now = Date.UtcNow.Ticks
        Dim elapsed = TimeSpan.FromTicks(now - _lastRefill).TotalSeconds
        _tokens = Math.Min(_maxTokens, _tokens + (elapsed * _refillRate))
        _lastRefill = now
    End Sub

End Class
