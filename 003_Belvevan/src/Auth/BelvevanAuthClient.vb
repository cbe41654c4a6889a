Imports System.Net.Http
Imports System.Net.Http.Json
Imports Belvevan.Models

Namespace Auth
''' <summary>
''' Checks login input locally, limits attempts per email, then posts the SHA1-hashed password and
''' returns the parsed response, or Nothing on any failure after the local checks.
''' </summary>
Public NotInheritable Class BelvevanAuthClient

    Public Sub New()
        ' The limiter is built with 4 and a 60-second span and is consulted with the email as key,
        ' so counting is per address and lives as long as this instance.
        _rateLimiter = New RateLimiter(4, TimeSpan.FromSeconds(60))
        _httpClient = HttpClientFactory.Create(TimeSpan.FromSeconds(15))
    End Sub

    ''' <summary>
    ''' A new limiter instance drops every attempt counted by the old one.
    ''' </summary>
    Public Sub ResetRateLimiter()
        _rateLimiter = New RateLimiter(4, TimeSpan.FromSeconds(60))
    End Sub

    Public Async Function LoginAsync(email As String, password As String) As Task(Of AuthResponse)
        ' Validaciones de vacío y privacidad (solo lógica, sin UI)
        ThrowIf_IsEmpty(email, NameOf(email))
        ThrowIf_IsEmpty(password, NameOf(password))
        ThrowIf_IsNotEmail(email, NameOf(email))
        ' Rate limiting
        If Not _rateLimiter.TryAttempt(email) Then
            Throw New InvalidOperationException("Se ha superado el límite de intentos de inicio de sesión. Por favor, inténtelo de nuevo más tarde.")
        End If

        Dim errorPwd = ValidatePassword(password, email, LenguajeE.Spanish)

        ' ValidatePassword returns error text, and any non-empty text rejects the password before
        ' the network call.
        If IsNotEmpty(errorPwd) Then
            Throw New ArgumentException($"La contraseña no es válida: {errorPwd}")
        End If

        Try
            ' Envío real al microservicio de autenticación
            ' La contraseña viaja ya haseada; la validación de complejidad debe ocurrir antes.
            Dim hashedPassword = ToSHA1(password)
            Dim request = New AuthRequest With {.Email = email, .Password = hashedPassword}
            Dim requestResponse = Await _httpClient.PostAsJsonAsync(_loginUrl, request)

            ' A non-success status gives Nothing instead of an exception, so callers must treat
            ' Nothing as a failed login.
            If Not requestResponse.IsSuccessStatusCode Then
                Return Nothing
            End If

            Dim authJson = Await requestResponse.Content.ReadAsStringAsync()
            Return System.Text.Json.JsonSerializer.Deserialize(Of AuthResponse)(authJson)
        Catch ex As Exception
            Logs.Error(ex, "BelvevanAuthClient.LoginAsync failed for {Email}", email)
            Return Nothing
        End Try
    End Function

    Private ReadOnly _loginUrl As String = "https://auth.example/auth/signin"
    Private ReadOnly _httpClient As HttpClient
    Private _rateLimiter As RateLimiter
End Class
End Namespace
