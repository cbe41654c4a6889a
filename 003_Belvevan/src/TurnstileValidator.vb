' Checks a Cloudflare Turnstile token by posting secretKey, the token and the client IP as a form
' to the siteverify endpoint through one shared HttpClient. It returns the success field of the
' JSON reply. secretKey must be set before the first call. A non-success HTTP status, or any
' exception such as a failed request or unreadable JSON, is logged as a warning and yields False.
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text.Json

Public Class TurnstileValidator


    Private Shared ReadOnly client As New HttpClient()

    Public Shared Property publickey As String
    Public Shared Property secretKey As String

    Public Shared Async Function ValidateToken(token As String, remoteIp As String) As Task(Of Boolean)
        Try
            Dim content = New FormUrlEncodedContent(New Dictionary(Of String, String) From {
                {"secret", secretKey},
                {"response", token},
                {"remoteip", remoteIp}
            })

            Dim response = Await client.PostAsync("https://challenges.cloudflare.com/turnstile/v0/siteverify", content)

            If Not response.IsSuccessStatusCode Then
                Logs.Warning("turnstile.validate.http_error {StatusCode} {RemoteIp}", CInt(response.StatusCode), remoteIp)
                Return False
            End If

            Dim result = Await response.Content.ReadAsStringAsync()
            Dim validation = JsonSerializer.Deserialize(Of ValidationResult)(result)
            Return validation.success

        Catch ex As Exception
            Logs.Warning(ex, "turnstile.validate.failed {RemoteIp}", remoteIp)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Maps only the success field. System.Text.Json matches names case-sensitively by default, so
    ''' the lowercase property name matches the field in the reply.
    ''' </summary>
    Public Class ValidationResult
        Public Property success As Boolean
    End Class
End Class
