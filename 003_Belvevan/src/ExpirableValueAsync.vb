''' <summary>
''' Caches one value from an async updater for a fixed number of seconds. GetValueAsync calls the
''' updater when the expiry time has passed or the cached value is Nothing. The expiry time starts
''' at Date.MinValue, so the first call always refreshes. A non-Nothing result is stored and
''' restarts the timer. A Nothing result is returned without being cached, so the next call tries
''' again.
''' </summary>
Public Class ExpirableValueAsync(Of T)

    Private _value As T
    ''' <summary>
    ''' Timespan in seconds to expire the current value
    ''' </summary>
    Private _expirationInSeconds As Integer
    Private _expirationDate As Date
    Private _updaterAsync As Func(Of Task(Of T))

    Public Sub New(updaterAsync As Func(Of Task(Of T)), expirationInSeconds As Integer)
        Me._updaterAsync = updaterAsync
        Me._expirationInSeconds = expirationInSeconds
    End Sub

    Public Async Function GetValueAsync() As Task(Of T)
        If Me._expirationDate < Date.UtcNow OrElse Me._value Is Nothing Then
            Me._value = Nothing
            If Me._updaterAsync IsNot Nothing Then
                Dim newValue As T = Await Me._updaterAsync()
                If newValue IsNot Nothing Then
                    Me._value = newValue
                    Me._expirationDate = Date.UtcNow.AddSeconds(Me._expirationInSeconds)
                    Return newValue
                End If
            End If
        End If
        Return Me._value
    End Function

End Class
