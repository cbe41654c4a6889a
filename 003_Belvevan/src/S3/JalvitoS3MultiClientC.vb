' Spreads S3 storage operations over an ordered list of clients so data stays reachable when some
' of them fail. Writes and uploads go to every client in turn and report success if at least one
' client accepted the data. Reads and downloads walk the list and stop at the first client that
' yields a usable result. The JSON helpers sit on the byte read and write methods, and the health
' check rates redundancy from each client's own check. Per-client failures are logged and
' swallowed, never rethrown.
Imports System.Threading
Imports Microsoft.Extensions.Diagnostics.HealthChecks

Namespace S3
Public Class JalvitoS3MultiClientC
    Implements IHealthCheck

    ''' <summary>
    ''' List order sets read priority and write order; the constructor replaces this list with the
    ''' caller's instance.
    ''' </summary>
    Public Clients As New List(Of JalvitoS3ClientC)
    Public Sub New(ByVal _Clients As List(Of JalvitoS3ClientC))
        Clients = _Clients
    End Sub

    ''' <summary>
    ''' Checks existence before reading, so each client can cost two calls. A missing object, an
    ''' empty or Nothing result, or an exception at either step moves on to the next client, and
    ''' Nothing is returned once all clients are exhausted.
    ''' </summary>
    Public Async Function ReadBytesAsync(ByVal s3Path As String) As Task(Of Byte())
        For Each cliente In Clients
            Try
                If Await cliente.FileExistAsync(s3Path) = True Then
                    Try
                        Dim bytes = Await cliente.BytesReadAsync(s3Path)
                        If bytes IsNot Nothing AndAlso bytes.Length > 0 Then
                            Return bytes
                        End If
                    Catch ex As Exception
                        Logs.Debug(ex, "s3.multi.read_bytes_failed {S3Path} {Host}", s3Path, cliente.host)
                        ' Continue with next client
                    End Try
                End If
            Catch ex As Exception
                Logs.Debug(ex, "s3.multi.exist_check_failed {S3Path} {Host}", s3Path, cliente.host)
                ' Continue with next client
            End Try
        Next
        Return Nothing
    End Function


    Public Async Function WriteBytesAsync(ByVal s3Path As String, data As Byte()) As Task(Of Boolean)

        ' Stays False only if every attempt on every client failed, so True does not mean all
        ' replicas were written: with three clients where only the second accepts, the result is
        ' still True.
        Dim algunExito As Boolean = False
        Try
            For Each cliente In Clients
                ' Primer intento inmediato
                Dim intento1 = False
                Try
                    Await cliente.BytesUploadAsync(s3Path, data)
                    algunExito = True
                    intento1 = True
                Catch ex As Exception
                    Logs.Debug(ex, "s3.multi.write_bytes_attempt1_failed {S3Path} {Host}", s3Path, cliente.host)
                End Try
                ' After a failed first attempt the same upload runs once more immediately, and a
                ' second failure is logged as a warning before the next client.
                If intento1 Then Continue For ' si tuvo éxito, pasar al siguiente cliente

                ' Reintento único (sin espera) si el primero falló
                Try
                    Await cliente.BytesUploadAsync(s3Path, data)
                    algunExito = True
                Catch ex As Exception
                    Logs.Warning(ex, "s3.multi.write_bytes_retry_failed {S3Path} {Host}", s3Path, cliente.host)
                End Try
            Next
        Catch ex As Exception
            Logs.Error(ex, "s3.multi.write_bytes_outer_failed {S3Path}", s3Path)
        End Try

        Return algunExito
    End Function

    Public Async Function UploadFileAsync(ByVal s3Path As String, ByVal [File] As String) As Task(Of Boolean)
        Dim algunExito As Boolean = False
        ' Each client gets up to five immediate attempts. Exit For leaves only the attempt loop,
        ' so later clients still receive the file after an earlier one succeeded.
        For Each cliente In Clients
            ' Máximo 5 intentos por cliente
            For intento = 1 To 5
                Try
                    Await cliente.FileUploadAsync(s3Path, [File])
                    algunExito = True
                    Exit For
                Catch ex As Exception
                    Logs.Debug(ex, "s3.multi.upload_attempt_failed {S3Path} {Host} {Attempt}",
                               s3Path, cliente.host, intento)
                End Try
            Next
        Next
        Return algunExito
    End Function

    Public Async Function ReadFileAsync(ByVal s3Path As String) As Task(Of Byte())
        For Each cliente In Clients
            Try
                Dim bytes = Await cliente.BytesReadAsync(s3Path)
                ' An empty or Nothing result, or a failed read, moves on to the next client.
                If bytes IsNot Nothing AndAlso bytes.Length > 0 Then
                    Return bytes
                End If
            Catch ex As Exception
                Logs.Debug(ex, "s3.multi.read_file_failed {S3Path} {Host}", s3Path, cliente.host)
            End Try
        Next
        Return Nothing
    End Function

    Public Async Function ReadObjectAsync(Of t)(ByVal s3Path As String) As Task(Of t)
        Dim bytes = Await ReadBytesAsync(s3Path)
        If bytes IsNot Nothing AndAlso bytes.Length > 0 Then
            ' Assumes the stored bytes are UTF-8 JSON as produced by WriteObjectAsync; a
            ' deserialization error is not caught here and reaches the caller.
            Return System.Text.Json.JsonSerializer.Deserialize(Of t)(System.Text.Encoding.UTF8.GetString(bytes))
        Else
            ' In a generic function Nothing yields the default of t, so value types come back as
            ' their zero value.
            Return Nothing
        End If
    End Function

    Public Async Function WriteObjectAsync(Of t)(ByVal s3Path As String, ByVal o As t) As Task(Of Boolean)
        Dim bytes = System.Text.Encoding.UTF8.GetBytes(System.Text.Json.JsonSerializer.Serialize(Of t)(o))
        Return Await WriteBytesAsync(s3Path, bytes)
    End Function

    ''' <summary>
    ''' Descarga el archivo desde S3 a la ruta local especificada, intentando en todos los clientes hasta tener éxito.
    ''' </summary>
    Public Async Function DownloadFileAsync(ByVal local As String, ByVal s3Path As String) As Task(Of Boolean)
        ' An existing local file counts as already downloaded and is never overwritten or compared
        ' with the S3 copy.
        If System.IO.File.Exists(local) Then Return True
        For Each cliente In Clients
            Try
                If Await cliente.FileExistAsync(s3Path) = True Then
                    Await cliente.FileDownloadAsync(s3Path, local)
                End If
            Catch ex As Exception
                Logs.Debug(ex, "s3.multi.download_failed {S3Path} {Host}", s3Path, cliente.host)
            End Try
            ' Success is judged by the local file existing after each client, not by the download
            ' call returning.
            If System.IO.File.Exists(local) Then Return True
        Next
        Return False
    End Function

    Public Async Function CheckHealthAsync(context As HealthCheckContext, Optional cancellationToken As CancellationToken = Nothing) As Task(Of HealthCheckResult) Implements IHealthCheck.CheckHealthAsync
        Dim healthyCount = 0
        Dim unhealthyCount = 0

        ' Clients are checked one after another, and the cancellation token is not passed to them.
        For Each cliente In Clients.OrEmpty()
            Dim isHealthy = Await cliente.HealthCheckAsync()
            If isHealthy Then
                healthyCount += 1
            Else
                unhealthyCount += 1
            End If
        Next

        ' The order of tests matters: a single healthy client is reported Degraded even with no
        ' failures, because this branch comes before the all-healthy check. With no clients both
        ' counts are zero, so the Healthy branch is taken.
        If healthyCount = 1 Then
            Return HealthCheckResult.Degraded("Solo hay 1 cliente S3 operativo; redundancia limitada.")
        ElseIf unhealthyCount = 0 Then
            Return HealthCheckResult.Healthy($"Todos los clientes S3 operativos ({healthyCount}).")
        ElseIf healthyCount = 0 Then
            Return HealthCheckResult.Unhealthy($"Todos los clientes S3 inoperativos ({unhealthyCount}).")
        Else
            Return HealthCheckResult.Degraded($"Estado degradado: {healthyCount} operativos y {unhealthyCount} con fallo.")
        End If
    End Function

End Class

End Namespace
