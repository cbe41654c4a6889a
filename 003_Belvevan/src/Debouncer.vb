' Delays an async action until a given number of milliseconds pass without another call to
' Debounce, so a burst of calls runs the action once, after the last call. Each call cancels the
' pending wait and swaps in a new CancellationTokenSource, whose token the background task keeps
' as its own copy. A cancelled task ends quietly, and any other failure is logged. After Dispose,
' further calls are ignored.
Imports System.Threading

Public Class Debouncer
    Implements IDisposable

    Private ReadOnly action As Func(Of Task)
    Private _cts As New CancellationTokenSource()
    Private _disposed As Boolean = False

    Dim milliseconds As Integer = 0
    Public Sub New(_action As Func(Of Task), _milliseconds As Integer)
        action = _action
        milliseconds = _milliseconds
    End Sub
    Public Sub Debounce()
        If _disposed Then Exit Sub

        ' Cancelling first makes the earlier task's delay throw OperationCanceledException, so
        ' that task never runs the action.
        _cts.Cancel()
        _cts.Dispose()
        _cts = New CancellationTokenSource()

        Dim localToken = _cts.Token

        Task.Run(Async Function()
                     Try
                         Await Task.Delay(milliseconds, localToken)

                         If localToken.IsCancellationRequested Then Exit Function

                         Await action()
                     Catch ex As OperationCanceledException
                         Exit Function
                     Catch ex As Exception
                         Logs.Warning(ex, "debouncer.action.failed")
                     End Try
                 End Function, localToken)
    End Sub

    ' Implementación de IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        On Error Resume Next
        If Not _disposed Then
            If disposing Then
                If _cts IsNot Nothing Then
                    _cts.Cancel()
                    _cts.Dispose()
                    _cts = Nothing
                End If
            End If
            _disposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        On Error Resume Next
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
