''' <summary>
''' Holds a value that stays valid for a fixed number of seconds, timed in UTC. GetValue refills an
''' expired or Nothing value from the updater, if one was given, and restarts the clock. SetValue
''' stores a value and restarts the clock too.
''' </summary>
Public Class ExpirableValue(Of T)
    Private _value As T
    Private _expirationInSeconds As Integer
    Private _expirationDate As Date
    Private _updater As Func(Of T)
    Sub New(value As T, expirationInSeconds As Integer)
        _value = value
        _expirationInSeconds = expirationInSeconds
        _expirationDate = DateTime.UtcNow.AddSeconds(expirationInSeconds)
    End Sub
    Sub New(updater As Func(Of T), expirationInSeconds As Integer)
        _updater = updater
        _expirationInSeconds = expirationInSeconds
    End Sub
    Public Function GetValue() As T
        If _expirationDate < DateTime.UtcNow _
        OrElse _value Is Nothing Then

            ' The value is cleared before refilling, so with no updater, or an updater that
            ' returns Nothing, an expired value reads as Nothing.
            _value = Nothing

            If _updater IsNot Nothing Then
                Dim newValue = _updater.Invoke()
                If Not newValue Is Nothing Then
                    _value = newValue
                    _expirationDate = DateTime.UtcNow.AddSeconds(_expirationInSeconds)

                    Return newValue
                End If
            End If
        End If

        Return _value
    End Function
    Public Sub SetValue(value As T)
        _value = value
        _expirationDate = DateTime.UtcNow.AddSeconds(_expirationInSeconds)
    End Sub
End Class
