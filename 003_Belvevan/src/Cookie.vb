Imports Microsoft.JSInterop

''' <summary>
''' Reads and writes browser cookies by evaluating document.cookie through JS interop, and falls
''' back to the HTTP request's cookies when the JS read fails.
''' </summary>
Public Class Cookie
    Implements ICookie

    Private ReadOnly _jsRuntime As Microsoft.JSInterop.IJSRuntime
    Private ReadOnly _httpContextAccessor As Microsoft.AspNetCore.Http.IHttpContextAccessor
    ''' <summary>
    ''' Holds a preformatted expiry date string that SetValue uses when no day count is given.
    ''' </summary>
    Private expires As String = ""

    Public Sub New(jsRuntime As Microsoft.JSInterop.IJSRuntime, httpContextAccessor As Microsoft.AspNetCore.Http.IHttpContextAccessor)
        Me._jsRuntime = jsRuntime
        Me._httpContextAccessor = httpContextAccessor
        ' The default expiry is computed once here, 300 days from construction, so later writes
        ' without a day count reuse that fixed date.
        Me.ExpireDays = 300
    End Sub

    Public WriteOnly Property ExpireDays As Integer
        Set(value As Integer)
            expires = DateToUTC(value)
        End Set
    End Property

    ''' <summary>
    ''' Adds the days to local time, converts to UTC and formats with "R" (RFC1123), the form the
    ''' cookie expires attribute expects.
    ''' </summary>
    Private Shared Function DateToUTC(days As Integer) As String
        Dim now = DateTime.Now
        now = now.AddDays(days)
        now = now.ToUniversalTime()
        Return now.ToString("R")
    End Function

    Public Async Function SetValue(key As String, value As String, Optional days As Integer? = Nothing) As Task Implements ICookie.SetValue
        ' Nothing uses the stored default, a positive count computes a fresh date, and zero or a
        ' negative count writes an empty expires value.
        Dim expiration = If(days Is Nothing, Me.expires, If(days > 0, DateToUTC(days), ""))
        Await SetCookie($"{key}={value}; expires={expiration}; path=/")
    End Function

    Public Async Function GetValue(key As String, Optional def As String = "") As Task(Of String) Implements ICookie.GetValue
        Dim allCookies As String = ""

        Try
            ' Intento principal: usar JS
            allCookies = Await GetCookie()
        Catch ex As Exception
            Logs.Debug(ex, "cookie.get.js_failed_fallback_http {CookieKey}", key)
            Try
                ' Fallback: usar el HTTP Context (solo funciona en renders iniciales por controller)
                If _httpContextAccessor.HttpContext IsNot Nothing Then
                    ' This path returns the single named cookie directly and skips the parsing
                    ' loop, with an empty value giving def; without an HttpContext, allCookies
                    ' stays empty and def is returned.
                    allCookies = _httpContextAccessor.HttpContext.Request.Cookies(key)
                    Return If(String.IsNullOrEmpty(allCookies), def, allCookies)
                End If
            Catch ex2 As Exception
                Logs.Debug(ex2, "cookie.get.http_context_failed {CookieKey}", key)
            End Try
        End Try

        If Not String.IsNullOrEmpty(allCookies) Then
            For Each item In allCookies.Split(";"c)
                ' For "a=1; theme=dark", the item " theme=dark" has its name trimmed and matched
                ' case-insensitively, and everything after the first '=' is returned, so values
                ' containing '=' stay whole.
                If Not String.IsNullOrEmpty(item) AndAlso item.IndexOf("="c) > 0 AndAlso item.Substring(0, item.IndexOf("="c)).Trim().Equals(key, StringComparison.OrdinalIgnoreCase) Then
                    Return item.Substring(item.IndexOf("="c) + 1)
                End If
            Next
        End If

        Return def
    End Function

    Private Async Function SetCookie(value As String) As Task
        ' JSON serialization turns the text into a quoted JS string literal, so quotes or
        ' backslashes in the cookie do not break the evaluated script.
        Dim cookieJson As String = System.Text.Json.JsonSerializer.Serialize(value)
        Await _jsRuntime.InvokeVoidAsync("eval", $"document.cookie = {cookieJson}")
    End Function

    Private Async Function GetCookie() As Task(Of String)
        Return Await _jsRuntime.InvokeAsync(Of String)("eval", "document.cookie")
    End Function
End Class
