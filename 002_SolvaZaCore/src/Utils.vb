Imports Serilog
Imports Polly
Imports Polly.Retry

Public Module Utils
    ''' <summary>
    ''' Crea una política de reintentos con backoff exponencial.
    ''' </summary>
    Public Function CreateRetryPolicy(logger As ILogger, operationName As String) As AsyncRetryPolicy
        ' Every exception triggers a retry, up to three times, waiting 2^attempt seconds: 2 s, 4
        ' s, then 8 s, so at most four executions. After the last failure, Polly rethrows to the
        ' caller.
        Return Policy _
            .Handle(Of Exception)() _
            .WaitAndRetryAsync(
                retryCount:=3,
                sleepDurationProvider:=Function(attempt) TimeSpan.FromSeconds(Math.Pow(2, attempt)),
                onRetry:=Sub(ex, delay, attempt, ctx)
                             ' Runs before each wait and logs the attempt number and upcoming
                             ' delay.
                             logger.Warning(ex, "Retry {attempt} for {operation} after {delay}.", attempt, operationName, delay)
                         End Sub)
    End Function
End Module
