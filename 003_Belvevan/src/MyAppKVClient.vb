' Stores and reads string values in a remote key-value service over HTTP, and reports health by
' writing a timestamp there. The constructor checks the settings and builds the authorization and
' app-id headers once. Each call then creates its own HttpClient, copies those headers onto it,
' and sends a POST or GET to the base URL with the escaped key appended. A non-success status
' raises HttpRequestException carrying the response body. A successful body is parsed
' case-insensitively into the nested response classes; a set returns its success flag, while a get
' throws when that flag is false.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Json

Imports System.Text.Json
Imports System.Text.Json.Serialization

Imports Belvevan.Models
Imports Microsoft.Extensions.Diagnostics.HealthChecks

Public Class MyAppKVClient
    Implements IHealthCheck

    Private Const kvURL As String = "https://api.platform.example/myapp-kv"
    ''' <summary>
    ''' Compared against the UTF-8 byte count, not the character count: 10 * 1024 * 1024 =
    ''' 10,485,760 bytes.
    ''' </summary>
    Private Const MAX_BYTES As Integer = 10 * 1024 * 1024

    Private _externalApp As BelvevanExternalAppSettings

    Private defaultHeaders As New Dictionary(Of String, String)

    Private Shared ReadOnly JsonOpts As New JsonSerializerOptions With {
                   .PropertyNameCaseInsensitive = True}

    Sub New(belvevanExternalAppSettings As BelvevanExternalAppSettings)
        ThrowIf_IsNull(belvevanExternalAppSettings, "belvevanExternalAppSettings")
        ThrowIf_IsEmpty(belvevanExternalAppSettings.AppId, "belvevanExternalAppSettings.id")
        ThrowIf_IsEmpty(belvevanExternalAppSettings.AppToken, "belvevanExternalAppSettings.Token")
        ' The token goes into an Authorization header that is later added with
        ' TryAddWithoutValidation, so CR and LF are rejected here.
        If belvevanExternalAppSettings.AppToken.Contains(Chr(13)) OrElse belvevanExternalAppSettings.AppToken.Contains(Chr(10)) Then
            Throw New ArgumentException("AppToken contains invalid characters (CR/LF).", "belvevanExternalAppSettings")
        End If

        _externalApp = belvevanExternalAppSettings

        defaultHeaders = New Dictionary(Of String, String) From {
            {"Authorization", "Bearer " & belvevanExternalAppSettings.AppToken},
            {"dup-myappid", belvevanExternalAppSettings.AppId.STR}
        }
    End Sub

    Private Class MyAppKVResponse
        Public Property success As Boolean
        Public Property message As String
        Public Property [error] As String
        ''' <summary>
        ''' Uses the error field when present and falls back to message when error is Nothing.
        ''' </summary>
        Public ReadOnly Property ErrorMessage As String
            Get
                Return If([error], message)
            End Get
        End Property
        Public Sub New()
        End Sub
    End Class

    Private Class MyAppKVGetResponse
        Inherits MyAppKVResponse
        Public Property value As String
        Public Sub New()
        End Sub
    End Class

    Public Async Function CheckHealthAsync(context As HealthCheckContext, Optional cancellationToken As Threading.CancellationToken = Nothing) As Task(Of HealthCheckResult) Implements IHealthCheck.CheckHealthAsync
        ' Writes the current UTC time under a fixed key; an exception thrown by SetKVAsync
        ' propagates out of this method rather than becoming an Unhealthy result.
        If Await SetKVAsync("myappkvclient.health", ToSQL(DateTime.UtcNow, False)) Then
            Return HealthCheckResult.Healthy("MyAppKVClient:  OK")
        Else
            Return HealthCheckResult.Unhealthy("MyAppKVClient:  FAILED")
        End If
    End Function

    Public Async Function SetKVAsync(key As String, value As String) As Task(Of Boolean)
        ThrowIf_IsEmpty(key, "key")
        ' A Nothing value is treated as an empty string, both for this size check and for the
        ' posted body; for example, "café" is four characters but five bytes.
        Dim payloadBytes = System.Text.Encoding.UTF8.GetByteCount(If(value, String.Empty))
        If payloadBytes > MAX_BYTES Then
            Throw New InvalidOperationException("Payload exceeds 10MB limit.")
        End If

        Dim headers = defaultHeaders
        ' Escaping keeps the key as one path segment; for example, "a/b" becomes "a%2Fb".
        Dim endpoint = $"{kvURL}/{Uri.EscapeDataString(key)}"
        Dim content = New StringContent(If(value, String.Empty), System.Text.Encoding.UTF8, "text/plain")

        Using httpClient As New HttpClient
            For Each kvp In headers
                httpClient.DefaultRequestHeaders.TryAddWithoutValidation(kvp.Key, kvp.Value)
            Next

            Dim httpResponse = Await httpClient.PostAsync(endpoint, content)
            Dim body = Await httpResponse.Content.ReadAsStringAsync()

            If Not httpResponse.IsSuccessStatusCode Then
                Throw New HttpRequestException($"KV POST failed ({CInt(httpResponse.StatusCode)}): {body}")
            End If

            Dim kvResponse = JsonSerializer.Deserialize(Of MyAppKVResponse)(body, JsonOpts)
            ' Returns False instead of throwing when the body deserializes to Nothing or success
            ' is false or absent.
            Return kvResponse IsNot Nothing AndAlso kvResponse.success
        End Using
    End Function

    Public Async Function GetKVAsync(key As String) As Task(Of String)
        ThrowIf_IsEmpty(key, "key")

        Dim headers = defaultHeaders
        Dim endpoint = $"{kvURL}/{Uri.EscapeDataString(key)}"

        Using httpClient As New HttpClient
            For Each kvp In headers
                httpClient.DefaultRequestHeaders.TryAddWithoutValidation(kvp.Key, kvp.Value)
            Next

            Dim httpResponse = Await httpClient.GetAsync(endpoint)
            Dim body = Await httpResponse.Content.ReadAsStringAsync()

            If Not httpResponse.IsSuccessStatusCode Then
                Throw New HttpRequestException($"KV GET failed ({CInt(httpResponse.StatusCode)}): {body}")
            End If

            Dim kvResponse = JsonSerializer.Deserialize(Of MyAppKVGetResponse)(body, JsonOpts)
            ' The ?. operator lets the exception be built even when the body deserialized to
            ' Nothing, leaving the error text empty.
            If kvResponse Is Nothing OrElse Not kvResponse.success Then
                Throw New InvalidOperationException($"KV GET error: {kvResponse?.ErrorMessage}")
            End If

            ' This is Nothing when the response omits the value field.
            Return kvResponse.value
        End Using
    End Function

End Class
