Imports System.Collections.Concurrent
Imports System.Threading
Imports Microsoft.AspNetCore.Mvc
Imports Microsoft.AspNetCore.Mvc.Filters

Public Class SingleExecutionControllerAttribute
    Inherits ActionFilterAttribute

    Private Shared ReadOnly _locks As New ConcurrentDictionary(Of String, SemaphoreSlim)
    Private Shared ReadOnly _lastExecution As New ConcurrentDictionary(Of String, DateTime)
    Private ReadOnly _minInterval As TimeSpan

    Public Sub New()
        ' Comportamiento original: solo evita ejecuciones simultaneas
        _minInterval = TimeSpan.Zero
    End Sub

    Public Sub New(minIntervalSeconds As Integer)
        ' Nuevo comportamiento: evita ejecuciones simultaneas y respeta un intervalo minimo entre ejecuciones
        If minIntervalSeconds > 0 Then
            _minInterval = TimeSpan.FromSeconds(minIntervalSeconds)
        Else
            _minInterval = TimeSpan.Zero
        End If
    End Sub

    Public Overrides Async Function OnActionExecutionAsync(context As ActionExecutingContext, nextDelegate As ActionExecutionDelegate) As Task
        ' Genera una clave única a partir de la ruta de la petición
        Dim key = context.HttpContext.Request.Path.ToString()

        ' Obtiene o crea un semáforo para la acción
        Dim semaphore = _locks.GetOrAdd(key, Function() New SemaphoreSlim(1, 1))

        ' Si hay intervalo minimo configurado, valida frecuencia antes de intentar ejecutar
        If _minInterval > TimeSpan.Zero Then
            Dim lastExecution = _lastExecution.GetOrAdd(key, DateTime.MinValue)
            If DateTime.UtcNow - lastExecution < _minInterval Then
                context.Result = New StatusCodeResult(429)
                Return
            End If
        End If

        ' Intenta adquirir el semáforo de forma no bloqueante
        Dim acquired = Await semaphore.WaitAsync(0)

        If Not acquired Then
            ' Si no se puede adquirir, detiene la petición con un error 429
            context.Result = New StatusCodeResult(429)
            Return
        End If

        Try
            ' Ejecuta el método original
            Await nextDelegate()

            If _minInterval > TimeSpan.Zero Then
                ' Marca la ultima ejecucion exitosa
                _lastExecution(key) = DateTime.UtcNow
            End If
        Finally
            ' Libera el semáforo después de la ejecución
            semaphore.Release()
        End Try
    End Function
End Class
