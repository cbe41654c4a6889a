' Publishes notifications to an ntfy server over HTTP and reports each outcome as an NtfyResult
' rather than throwing for network or server errors. Text, Markdown, action, click and
' URL-attachment sends build a JSON dictionary and POST it to the server root. Byte uploads PUT
' the raw file to the topic URL and carry the other fields in headers. Every send validates its
' arguments first, so bad input throws ArgumentException before any request is made. Responses all
' pass through ProcessResponseAsync, and the helper region builds startup, shutdown and error
' reports as Markdown and sends them through SendMarkdownAsync.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json

Namespace Ntfy
''' <summary>
''' Runtime Ntfy Client (non-static, injectable)
''' </summary>
Public Class NtfyClientC
    Implements IDisposable

    ''' <summary>
    ''' Either created by this instance or supplied by the caller; _ownsHttpClient records which,
    ''' and Dispose relies on that to decide whether to dispose it.
    ''' </summary>
    Private ReadOnly _httpClient As HttpClient
    ''' <summary>
    ''' Held by reference for the client's lifetime, so ServerUrl, DefaultPriority, DefaultIcon and
    ''' IsAuthenticated read its current values on each call.
    ''' </summary>
    Private ReadOnly _options As NtfyClientOptions
    ''' <summary>
    ''' True only for the single-options constructor, which creates its own HttpClient; injected
    ''' clients are never disposed here.
    ''' </summary>
    Private ReadOnly _ownsHttpClient As Boolean
    ''' <summary>
    ''' Makes Dispose(Boolean) run its work at most once, so repeated Dispose calls are harmless.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Creates Ntfy client with default options
    ''' </summary>
    ''' <param name="serverUrl">Server URL (e.g., "https://ntfy.sh" or "http://ntfy:80")</param>
    Public Sub New(serverUrl As String)
        ' Delegates to the options constructor, so the same ServerUrl validation and HttpClient
        ' creation apply.
        Me.New(New NtfyClientOptions() With {.ServerUrl = serverUrl})
    End Sub

    ''' <summary>
    ''' Creates authenticated Ntfy client
    ''' </summary>
    ''' <param name="serverUrl">Server URL</param>
    ''' <param name="accessToken">Access token for authentication</param>
    Public Sub New(serverUrl As String, accessToken As String)
        ' A blank accessToken leaves the client unauthenticated, because ConfigureAuthentication
        ' skips whitespace tokens.
        Me.New(New NtfyClientOptions() With {.ServerUrl = serverUrl, .AccessToken = accessToken})
    End Sub

    ''' <summary>
    ''' Creates Ntfy client with custom options
    ''' </summary>
    ''' <param name="options">Client configuration options</param>
    Public Sub New(options As NtfyClientOptions)
        ' Both guards run before any field is set, so a failed construction leaves no HttpClient
        ' behind.
        If options Is Nothing Then
            Throw New ArgumentNullException(NameOf(options))
        End If

        If String.IsNullOrWhiteSpace(options.ServerUrl) Then
            Throw New ArgumentException("ServerUrl is required.", NameOf(options))
        End If

        _options = options
        ' A fresh HttpClient lets the options Timeout be applied; the injected-client constructor
        ' leaves the caller's timeout as it is.
        _httpClient = New HttpClient()
        ' A request that exceeds this timeout surfaces as a TaskCanceledException, which the send
        ' methods rethrow rather than turn into a Failure result.
        _httpClient.Timeout = options.Timeout
        _ownsHttpClient = True

        ' Must run after _httpClient and _options are assigned, since it reads both.
        ConfigureAuthentication()
    End Sub

    ''' <summary>
    ''' Creates Ntfy client with dependency-injected HttpClient
    ''' </summary>
    ''' <param name="options">Client configuration options</param>
    ''' <param name="httpClient">HttpClient instance (injected, will not be disposed)</param>
    Public Sub New(options As NtfyClientOptions, httpClient As HttpClient)
        If options Is Nothing Then
            Throw New ArgumentNullException(NameOf(options))
        End If

        If String.IsNullOrWhiteSpace(options.ServerUrl) Then
            Throw New ArgumentException("ServerUrl is required.", NameOf(options))
        End If

        If httpClient Is Nothing Then
            Throw New ArgumentNullException(NameOf(httpClient))
        End If

        _options = options
        ' The caller keeps ownership, so _ownsHttpClient stays False and Dispose leaves this
        ' client open.
        _httpClient = httpClient
        _ownsHttpClient = False

        ' Sets the Authorization default header on the injected client, which changes it for every
        ' other user of that same instance.
        ConfigureAuthentication()
    End Sub

    ''' <summary>
    ''' Configures authentication header if token is provided
    ''' </summary>
    Private Sub ConfigureAuthentication()
        ' Runs once per constructor call, so changing AccessToken on the options afterwards does
        ' not update the header already set.
        If Not String.IsNullOrWhiteSpace(_options.AccessToken) Then
            ' Produces a header of the form "Bearer <token>" that is sent with every request from
            ' this HttpClient.
            _httpClient.DefaultRequestHeaders.Authorization =
                New AuthenticationHeaderValue("Bearer", _options.AccessToken)
        End If
    End Sub

    ''' <summary>
    ''' Gets the server URL this client connects to
    ''' </summary>
    Public ReadOnly Property ServerUrl As String
        Get
            Return _options.ServerUrl
        End Get
    End Property

    ''' <summary>
    ''' Gets whether this client is authenticated (has access token)
    ''' </summary>
    Public ReadOnly Property IsAuthenticated As Boolean
        Get
            ' Evaluated against the live options object, so it can differ from the header applied
            ' at construction if the token is changed later.
            Return Not String.IsNullOrWhiteSpace(_options.AccessToken)
        End Get
    End Property

    ''' <summary>
    ''' Validates common parameters
    ''' </summary>
    Private Sub ValidateParameters(topic As String, message As String)
        ' Whitespace-only values are rejected as well as null and empty; callers get
        ' ArgumentException synchronously from within the async method, before any HTTP work.
        If String.IsNullOrWhiteSpace(topic) Then
            Throw New ArgumentException("Topic cannot be null or empty.", NameOf(topic))
        End If

        If String.IsNullOrWhiteSpace(message) Then
            Throw New ArgumentException("Message cannot be null or empty.", NameOf(message))
        End If
    End Sub

    ''' <summary>
    ''' Creates HTTP request message for a topic
    ''' </summary>
    Private Function CreateRequest(topic As String) As HttpRequestMessage
        Dim baseUrl = _options.ServerUrl.TrimEnd("/"c)

        ' Create POST request to the topic URL
        Return New HttpRequestMessage(HttpMethod.Post, $"{baseUrl}/{topic}")
    End Function

    ''' <summary>
    ''' Creates HTTP request message for JSON API
    ''' </summary>
    Private Function CreateJsonRequest() As HttpRequestMessage
        ' JSON publishing posts to the server root, so the topic travels inside the body rather
        ' than in the path.
        Dim baseUrl = _options.ServerUrl.TrimEnd("/"c)
        Return New HttpRequestMessage(HttpMethod.Post, baseUrl)
    End Function

    ''' <summary>
    ''' Disposes the HttpClient if owned
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            ' When disposing is False, only the flag is set; an HttpClient the class does not own
            ' is left untouched in every case.
            If disposing AndAlso _ownsHttpClient Then
                _httpClient?.Dispose()
            End If
            _disposed = True
        End If
    End Sub

    ''' <summary>
    ''' Disposes the client and HttpClient (if owned)
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Tells the garbage collector that no finalizer needs to run for this object once it has
        ' been disposed explicitly.
        GC.SuppressFinalize(Me)
    End Sub

#Region "Core Send Functions"

    ''' <summary>
    ''' Sends a simple notification with default priority
    ''' </summary>
    Public Async Function SendAsync(topic As String, message As String,
                                    Optional cancellationToken As System.Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of NtfyResult)
        ' Uses the configured DefaultPriority, with no title, actions or Markdown flag.
        Return Await SendCoreAsync(topic, message, Nothing, _options.DefaultPriority, Nothing, useMarkdown:=False, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Sends a notification with title
    ''' </summary>
    Public Async Function SendAsync(topic As String, message As String, title As String,
                                    Optional cancellationToken As System.Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of NtfyResult)
        ' A null or blank title is simply left out of the payload by SendCoreAsync.
        Return Await SendCoreAsync(topic, message, title, _options.DefaultPriority, Nothing, useMarkdown:=False, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Sends a notification with custom priority
    ''' </summary>
    Public Async Function SendAsync(topic As String, message As String, title As String,
                                    priority As NtfyPriority, Optional cancellationToken As System.Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of NtfyResult)
        ' The caller-chosen priority replaces the configured DefaultPriority.
        Return Await SendCoreAsync(topic, message, title, priority, Nothing, useMarkdown:=False, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Sends a notification with Markdown formatting
    ''' </summary>
    Public Async Function SendMarkdownAsync(topic As String, message As String, Optional title As String = Nothing,
                                            Optional priority As NtfyPriority = NtfyPriority.Default,
                                            Optional cancellationToken As System.Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of NtfyResult)
        ' The optional priority falls back to NtfyPriority.Default, not to the options'
        ' DefaultPriority.
        Return Await SendCoreAsync(topic, message, title, priority, Nothing, useMarkdown:=True, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Sends a notification with action buttons
    ''' </summary>
    Public Async Function SendWithActionsAsync(topic As String, message As String, actions As NtfyAction(),
                                                Optional cancellationToken As System.Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of NtfyResult)
        ' Fills in no title and the configured DefaultPriority, then forwards to the full
        ' overload.
        Return Await SendWithActionsAsync(topic, message, Nothing, _options.DefaultPriority, actions, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Sends a notification with action buttons
    ''' </summary>
    Public Async Function SendWithActionsAsync(topic As String, message As String, title As String,
                                                priority As NtfyPriority, actions As NtfyAction(),
                                                Optional cancellationToken As System.Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of NtfyResult)
        ' A null or empty actions array sends a plain message, because SendCoreAsync adds the
        ' "actions" key only when at least one action is present.
        Return Await SendCoreAsync(topic, message, title, priority, actions, useMarkdown:=False, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Sends a notification with click URL
    ''' </summary>
    Public Async Function SendWithClickUrlAsync(topic As String, message As String, clickUrl As String,
                                                 Optional cancellationToken As System.Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of NtfyResult)
        ' Passes the configured DefaultPriority explicitly, whereas calling the longer overload
        ' without a priority would use NtfyPriority.Default.
        Return Await SendWithClickUrlAsync(topic, message, Nothing, clickUrl, _options.DefaultPriority, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Sends a notification with click URL
    ''' </summary>
    Public Async Function SendWithClickUrlAsync(topic As String, message As String, title As String,
                                                 clickUrl As String, Optional priority As NtfyPriority = NtfyPriority.Default,
                                                 Optional cancellationToken As System.Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of NtfyResult)
        ' Validation sits outside the Try, so argument errors propagate to the caller instead of
        ' becoming a Failure result.
        ValidateParameters(topic, message)

        If String.IsNullOrWhiteSpace(clickUrl) Then
            Throw New ArgumentException("Click URL cannot be null or empty.", NameOf(clickUrl))
        End If

        ' Cancellation, including HttpClient timeouts, is rethrown; any other exception, such as a
        ' connection failure, is returned as NtfyResult.Failure carrying the exception message.
        Try
            Dim request = CreateJsonRequest()

            ' Priority is sent as the enum's integer value, and the "click" key holds the URL
            ' opened when the notification is tapped.
            Dim payload = New Dictionary(Of String, Object) From {
                {"topic", topic},
                {"message", message},
                {"click", clickUrl},
                {"priority", CInt(priority)}
            }

            If Not String.IsNullOrWhiteSpace(title) Then
                payload("title") = title
            End If

            ' The configured icon is attached to every JSON send whenever it is not blank.
            If Not String.IsNullOrWhiteSpace(_options.DefaultIcon) Then
                payload("icon") = _options.DefaultIcon
            End If

            ' The dictionary serializes to a flat JSON object whose keys match the literals used
            ' here.
            Dim json = JsonSerializer.Serialize(payload)
            request.Content = New StringContent(json, Encoding.UTF8, "application/json")

            Dim response = Await _httpClient.SendAsync(request, cancellationToken).ConfigureAwait(False)

            ' ProcessResponseAsync turns both success and HTTP error status codes into a result,
            ' so only transport-level exceptions reach the Catch blocks.
            Return Await ProcessResponseAsync(response).ConfigureAwait(False)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Return NtfyResult.Failure(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sends a notification with attachment from URL
    ''' </summary>
    Public Async Function SendWithAttachmentUrlAsync(topic As String, message As String, attachmentUrl As String,
                                                      filename As String,
                                                      Optional cancellationToken As System.Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of NtfyResult)
        ' Fills in no title and the configured DefaultPriority before delegating to the full
        ' overload.
        Return Await SendWithAttachmentUrlAsync(topic, message, Nothing, attachmentUrl, filename, _options.DefaultPriority, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Sends a notification with attachment from URL
    ''' </summary>
    Public Async Function SendWithAttachmentUrlAsync(topic As String, message As String, title As String,
                                                      attachmentUrl As String, filename As String,
                                                      Optional priority As NtfyPriority = NtfyPriority.Default,
                                                      Optional cancellationToken As System.Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of NtfyResult)
        ' A blank filename is allowed here and just omits the "filename" key; only the topic,
        ' message and attachment URL are mandatory.
        ValidateParameters(topic, message)

        If String.IsNullOrWhiteSpace(attachmentUrl) Then
            Throw New ArgumentException("Attachment URL cannot be null or empty.", NameOf(attachmentUrl))
        End If

        Try
            Dim request = CreateJsonRequest()

            ' The "attach" key holds the attachment URL itself; no file content is uploaded by
            ' this method.
            Dim payload = New Dictionary(Of String, Object) From {
                {"topic", topic},
                {"message", message},
                {"attach", attachmentUrl},
                {"priority", CInt(priority)}
            }

            If Not String.IsNullOrWhiteSpace(title) Then
                payload("title") = title
            End If

            If Not String.IsNullOrWhiteSpace(filename) Then
                payload("filename") = filename
            End If

            If Not String.IsNullOrWhiteSpace(_options.DefaultIcon) Then
                payload("icon") = _options.DefaultIcon
            End If

            Dim json = JsonSerializer.Serialize(payload)
            request.Content = New StringContent(json, Encoding.UTF8, "application/json")

            Dim response = Await _httpClient.SendAsync(request, cancellationToken).ConfigureAwait(False)

            Return Await ProcessResponseAsync(response).ConfigureAwait(False)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Return NtfyResult.Failure(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sends a notification with attachment (automatically uses PUT for file uploads)
    ''' </summary>
    Public Async Function SendWithAttachmentAsync(topic As String, message As String,
                                                   fileBytes As Byte(), filename As String, mimeType As String,
                                                   Optional cancellationToken As System.Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of NtfyResult)
        ' Fills in no title and the configured DefaultPriority, then delegates to the overload
        ' that performs the upload.
        Return Await SendWithAttachmentAsync(topic, message, Nothing, fileBytes, filename, mimeType, _options.DefaultPriority, cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Sends a notification with attachment (automatically uses PUT for file uploads)
    ''' </summary>
    Public Async Function SendWithAttachmentAsync(topic As String, message As String, title As String,
                                                   fileBytes As Byte(), filename As String, mimeType As String,
                                                   Optional priority As NtfyPriority = NtfyPriority.Default,
                                                   Optional cancellationToken As System.Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of NtfyResult)
        ' Unlike the URL variant, this upload also requires non-empty bytes, a filename and a MIME
        ' type before any request is built.
        ValidateParameters(topic, message)

        If fileBytes Is Nothing OrElse fileBytes.Length = 0 Then
            Throw New ArgumentException("File bytes cannot be null or empty.", NameOf(fileBytes))
        End If

        If String.IsNullOrWhiteSpace(filename) Then
            Throw New ArgumentException("Filename cannot be null or empty.", NameOf(filename))
        End If

        If String.IsNullOrWhiteSpace(mimeType) Then
            Throw New ArgumentException("MIME type cannot be null or empty.", NameOf(mimeType))
        End If

        Try
            ' Starts from the topic URL and then switches the method to PUT, so the raw file is
            ' the request body and the notification fields move into headers.
            Dim request = CreateRequest(topic)

            ' For file uploads, use PUT method
            request.Method = HttpMethod.Put

            ' Create content from bytes with MIME type
            Dim content = New ByteArrayContent(fileBytes)
            ' An invalid MIME string makes this constructor throw; the general Catch turns that
            ' into a Failure result.
            content.Headers.ContentType = New MediaTypeHeaderValue(mimeType)
            request.Content = content

            ' Add headers for title and priority
            If Not String.IsNullOrWhiteSpace(title) Then
                ' Title and message are percent-encoded so that spaces and non-ASCII text fit in a
                ' header, for example "Disk full" becomes "Disk%20full"; TryAddWithoutValidation
                ' skips the header parser's format checks.
                request.Headers.TryAddWithoutValidation("X-Title", Uri.EscapeDataString(title))
            End If

            ' Headers.Add validates the value, which is safe here because it is always the enum's
            ' integer rendered as digits.
            request.Headers.Add("Priority", CInt(priority).ToString())

            If Not String.IsNullOrWhiteSpace(_options.DefaultIcon) Then
                request.Headers.TryAddWithoutValidation("Icon", _options.DefaultIcon)
            End If

            ' Add Filename header for proper filename when attachment is delivered. A name with
            ' letters beyond ASCII goes as a MIME encoded word ("=?UTF-8?B?...?="), which ntfy decodes.
            If filename.Any(Function(c) AscW(c) > 127) Then filename = "=?UTF-8?B?" & Convert.ToBase64String(Encoding.UTF8.GetBytes(filename)) & "?="
            ' Added with validation; a value the header parser rejects throws and is reported as a
            ' Failure result.
            request.Headers.Add("Filename", filename)

            ' For file uploads with PUT, the message goes in X-Message header
            request.Headers.TryAddWithoutValidation("X-Message", Uri.EscapeDataString(message))

            Dim response = Await _httpClient.SendAsync(request, cancellationToken).ConfigureAwait(False)

            Return Await ProcessResponseAsync(response).ConfigureAwait(False)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Return NtfyResult.Failure(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Core internal send method
    ''' </summary>
    Private Async Function SendCoreAsync(topic As String, message As String, title As String,
                                         priority As NtfyPriority, actions As NtfyAction(),
                                         useMarkdown As Boolean,
                                         cancellationToken As System.Threading.CancellationToken) As Threading.Tasks.Task(Of NtfyResult)
        ' Shared by every JSON send that has no click URL or attachment, so validation, payload
        ' shape and error handling live in one place.
        ValidateParameters(topic, message)

        Try
            Dim request = CreateJsonRequest()

            ' Only topic and message are always present; every other key is added conditionally so
            ' that absent options are omitted from the JSON entirely.
            Dim payload = New Dictionary(Of String, Object) From {
                {"topic", topic},
                {"message", message}
            }

            If Not String.IsNullOrWhiteSpace(title) Then
                payload("title") = title
            End If

            ' Always written, so the server receives an explicit numeric priority even when it
            ' equals the default.
            payload("priority") = CInt(priority)

            If useMarkdown Then
                payload("markdown") = True
            End If

            If Not String.IsNullOrWhiteSpace(_options.DefaultIcon) Then
                payload("icon") = _options.DefaultIcon
            End If

            ' The action objects are serialized with System.Text.Json's default rules, so their
            ' public property names become the JSON field names.
            If actions IsNot Nothing AndAlso actions.Length > 0 Then
                payload("actions") = actions
            End If

            Dim json = JsonSerializer.Serialize(payload)
            request.Content = New StringContent(json, Encoding.UTF8, "application/json")

            Dim response = Await _httpClient.SendAsync(request, cancellationToken).ConfigureAwait(False)

            Return Await ProcessResponseAsync(response).ConfigureAwait(False)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Return NtfyResult.Failure(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Processes the HTTP response and returns the result
    ''' </summary>
    Private Async Function ProcessResponseAsync(response As HttpResponseMessage) As Threading.Tasks.Task(Of NtfyResult)
        ' Any 2xx status is treated as delivered, even when the body carries no id.
        If response.IsSuccessStatusCode Then
            ' Try to get message ID from response
            Try
                ' A body that is not JSON, or an "id" that is not a string, throws inside this Try
                ' and is swallowed, yielding Success with no id.
                Dim json = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                Using doc = JsonDocument.Parse(json)
                    Dim root = doc.RootElement

                    Dim id As JsonElement
                    ' Only a top-level "id" property is read; all other response fields are
                    ' ignored.
                    If root.TryGetProperty("id", id) Then
                        Return NtfyResult.Success(id.GetString())
                    End If
                End Using
            Catch
                ' If we can't parse ID, that's okay
            End Try

            ' Reached when parsing fails or no "id" exists, so callers must accept a successful
            ' result with a null id.
            Return NtfyResult.Success(Nothing)
        Else
            ' The server's error body is passed through unchanged as part of the failure text.
            Dim errorContent = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
            ' A 403 response with body "forbidden" yields the failure message "HTTP 403:
            ' forbidden".
            Return NtfyResult.Failure($"HTTP {CInt(response.StatusCode)}: {errorContent}")
        End If
    End Function

#End Region

#Region "Helper Methods for Common Scenarios"

    ''' <summary>
    ''' Sends a notification when application starts
    ''' </summary>
    ''' <param name="topic">Topic to send to</param>
    ''' <param name="additionalInfo">Optional additional information (labels, etc.)</param>
    ''' <param name="cancellationToken">Cancellation token</param>
    Public Async Function SendAppStartupAsync(topic As String, Optional additionalInfo As String = Nothing,
                                               Optional cancellationToken As System.Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of NtfyResult)
        ' Whatever text EnvExtensions returns becomes the whole message body, with additionalInfo
        ' passed on to it.
        Dim runtimeInfo = Await EnvExtensions.GetRuntimeInfoTextAsync(additionalInfo)
        ' A bug emoji prefix marks notifications raised while a debugger is attached, making debug
        ' sessions distinguishable from normal runs.
        Dim debugIcon As String = If(Diagnostics.Debugger.IsAttached, "🐛 ", "")
        Dim message = runtimeInfo

        Dim title = $"{debugIcon}🚀 {EnvExtensions.GetAppName()} Started"
        ' Goes through SendMarkdownAsync without a priority, so it is sent at
        ' NtfyPriority.Default.
        Return Await SendMarkdownAsync(topic, message, title, cancellationToken:=cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Sends a notification when application stops
    ''' </summary>
    ''' <param name="topic">Topic to send to</param>
    ''' <param name="reason">Optional reason for stopping</param>
    ''' <param name="cancellationToken">Cancellation token</param>
    Public Async Function SendAppShutdownAsync(topic As String, Optional reason As String = Nothing,
                                                Optional cancellationToken As System.Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of NtfyResult)
        Dim appName = EnvExtensions.GetAppName()
        Dim appVersion = EnvExtensions.GetAppVersion()
        ' Measured as the difference between the current local time and the process start time.
        Dim uptime = DateTime.Now - Diagnostics.Process.GetCurrentProcess().StartTime

        Dim message = New Text.StringBuilder()
        message.AppendLine($"📦 v{appVersion}")
        message.AppendLine()
        message.AppendLine($"🖥️ {Environment.MachineName}")
        ' Uses each TimeSpan component, not totals: 26 hours 3 minutes 4 seconds shows as "1d 2h
        ' 3m 4s".
        message.AppendLine($"⏱️ Uptime: {uptime.Days}d {uptime.Hours}h {uptime.Minutes}m {uptime.Seconds}s")
        ' A local-time timestamp in the fixed format "yyyy-MM-dd HH:mm:ss".
        message.AppendLine($"🕐 {DateTime.Now:yyyy-MM-dd HH:mm:ss}")

        If Not String.IsNullOrWhiteSpace(reason) Then
            message.AppendLine()
            message.AppendLine($"📝 {reason}")
        End If

        Dim debugIcon As String = If(Diagnostics.Debugger.IsAttached, "🐛 ", "")
        Dim title = $"{debugIcon}🛑 {appName} Stopped"
        Return Await SendMarkdownAsync(topic, message.ToString(), title, cancellationToken:=cancellationToken).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Sends an error notification with device and context information
    ''' </summary>
    ''' <param name="topic">Topic to send to</param>
    ''' <param name="exception">Exception that occurred</param>
    ''' <param name="context">Optional context about what was happening</param>
    ''' <param name="cancellationToken">Cancellation token</param>
    Public Async Function SendAppErrorAsync(topic As String, exception As Exception, Optional context As String = Nothing,
                                             Optional cancellationToken As System.Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of NtfyResult)
        Dim appName = EnvExtensions.GetAppName()
        Dim appVersion = EnvExtensions.GetAppVersion()

        Dim message = New Text.StringBuilder()
        message.AppendLine($"📦 {appName} v{appVersion}")
        message.AppendLine($"🖥️ {Environment.MachineName}")
        message.AppendLine($"🕐 {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
        message.AppendLine()

        If Not String.IsNullOrWhiteSpace(context) Then
            message.AppendLine($"📍 {context}")
            message.AppendLine()
        End If

        ' A null exception throws NullReferenceException here, before any request, instead of
        ' returning a Failure result.
        message.AppendLine($"⚠️ {exception.GetType().Name}")
        message.AppendLine($"💬 {exception.Message}")

        ' Exceptions that were never thrown have no stack trace, so the stack section is omitted
        ' for them.
        If exception.StackTrace IsNot Nothing Then
            Dim stackTrace = exception.StackTrace
            ' Caps the trace at 400 characters plus "...": a 1000-character trace becomes 403
            ' characters, keeping the notification short.
            If stackTrace.Length > 400 Then
                stackTrace = stackTrace.Substring(0, 400) & "..."
            End If
            message.AppendLine()
            message.AppendLine("📋 Stack:")
            message.AppendLine(stackTrace)
        End If

        Dim debugIcon As String = If(Diagnostics.Debugger.IsAttached, "🐛 ", "")
        Dim title = $"{debugIcon}❌ Error: {appName}"
        ' Errors are always sent at NtfyPriority.Urgent, whatever the configured DefaultPriority
        ' is.
        Return Await SendMarkdownAsync(topic, message.ToString(), title, NtfyPriority.Urgent, cancellationToken).ConfigureAwait(False)
    End Function

#End Region
End Class
End Namespace
