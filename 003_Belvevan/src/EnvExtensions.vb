' Resolves process-level facts and keeps each in a module-level cache shared by every caller: the
' deployment environment read from environment variables, its domain suffix, the entry assembly
' with its name and version, and the public IP address. Once a getter has filled its cache, later
' calls return the cached value. The two runtime-info builders draw on these getters and await the
' IP lookup, then lay out the same facts either as plain text for logs or as HTML.
Imports System.Net.Http
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Text

Public Module EnvExtensions

    ''' <summary>
    ''' Nullable, so "not yet computed" can be told apart from every Env value.
    ''' </summary>
    Private _cachedEnv As Env? = Nothing
    ''' <summary>
    ''' Filled lazily by GetEntryAssembly or directly by SetEntryAssembly; once non-null it is
    ''' returned unchanged.
    ''' </summary>
    Private _entryAssembly As Assembly = Nothing

    Private _cachedPublicIp As String = Nothing
    ''' <summary>
    ''' The flag, not the string, marks the lookup as done, so a failed lookup that leaves the IP as
    ''' Nothing is cached too and never retried.
    ''' </summary>
    Private _publicIpFetched As Boolean = False

    Public Function GetCurrentEnv() As Env
        If _cachedEnv.HasValue Then Return _cachedEnv.Value

        ' ASPNETCORE_ENVIRONMENT takes precedence; DOTNET_ENVIRONMENT is read only when the first
        ' is unset or empty.
        Dim envStr = Environment.GetEnvironmentVariable("ASPNETCORE_ENVIRONMENT")
        If String.IsNullOrEmpty(envStr) Then
            envStr = Environment.GetEnvironmentVariable("DOTNET_ENVIRONMENT")
        End If

        Dim result As Env
        ' Matching ignores case, and a null value falls to Case Else. For example "Live" gives
        ' Staging, while an unset variable or "Test" gives Production.
        Select Case envStr?.ToLowerInvariant()
            Case "development", "dev"
                result = Env.Dev
            Case "staging", "stage", "live"
                result = Env.Staging
            Case Else
                result = Env.Production
        End Select

        ' Cached for the life of the process, so later changes to the environment variables are
        ' not seen.
        _cachedEnv = result
        Return result
    End Function

    Public Function GetDomainSuffix(env As Env) As String
        Select Case env
            Case Env.Staging : Return ".live"
            Case Env.Dev : Return ".dev"
            Case Else : Return ".com"
        End Select
    End Function

    Public Function GetCurrentDomainSuffix() As String
        Return GetDomainSuffix(GetCurrentEnv())
    End Function

    ''' <summary>
    ''' NoInlining keeps GetExecutingAssembly tied to this module's assembly; if inlined, it could
    ''' report the caller's assembly and break the stack walk below.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Function GetEntryAssembly() As Assembly
        ' Any exception skips to the next statement, so a failed step falls through to the
        ' fallbacks instead of throwing.
        On Error Resume Next

        If _entryAssembly IsNot Nothing Then Return _entryAssembly

        ' Assembly.GetEntryAssembly can return Nothing, for example when the process was not
        ' started from a managed executable.
        _entryAssembly = Assembly.GetEntryAssembly()

        If _entryAssembly Is Nothing Then
            Dim host = Assembly.GetExecutingAssembly()
            ' Walks from the innermost frame outward and keeps the first frame whose declaring
            ' type lies outside this library, giving the nearest calling assembly.
            Dim trace = New StackTrace().GetFrames()

            For Each frame As StackFrame In trace
                Dim asm = frame.GetMethod()?.DeclaringType?.Assembly
                If asm IsNot Nothing AndAlso asm IsNot host Then
                    _entryAssembly = asm
                    Exit For
                End If
            Next
        End If

        ' Last fallback, so a non-null assembly is returned.
        If _entryAssembly Is Nothing Then
            _entryAssembly = Assembly.GetExecutingAssembly()
        End If

        Return _entryAssembly
    End Function

    ''' <summary>
    ''' Passing Nothing clears the cache, so the next GetEntryAssembly call resolves the assembly
    ''' again.
    ''' </summary>
    Public Sub SetEntryAssembly(assembly As Assembly)
        _entryAssembly = assembly
    End Sub

    Public Function GetAppName() As String
        Return GetEntryAssembly()?.GetName()?.Name
    End Function

    Public Function GetAppVersion() As String
        Return GetEntryAssembly()?.GetName()?.Version?.ToString()
    End Function

    Public Function GetHostName() As String
        Return Environment.MachineName
    End Function

    ''' <summary>
    ''' Get public IP (async, fire-and-forget safe).
    ''' </summary>
    Private Function GetPublicIpAsync() As Task(Of String)
        ' Returns the cached result once any attempt has finished, including Nothing after a
        ' failure.
        If _publicIpFetched Then Return Task.FromResult(_cachedPublicIp)

        Try
            Dim client As New HttpClient()
            client.Timeout = TimeSpan.FromSeconds(5)

            ' The continuation runs on success, fault or the 5-second timeout, and disposes the
            ' client in each case. Only a successful response stores its trimmed body. Calls made
            ' before the first request completes each start their own request.
            Return client.GetStringAsync("https://ipservice.example/ip") _
                .ContinueWith(Function(t)
                                  client.Dispose()
                                  _publicIpFetched = True
                                  If t.IsCompletedSuccessfully Then
                                      _cachedPublicIp = t.Result?.Trim()
                                  End If
                                  Return _cachedPublicIp
                              End Function)
        Catch
            ' Covers exceptions thrown while starting the request; marking the lookup as done
            ' stops further attempts.
            _publicIpFetched = True
            Return Task.FromResult(Of String)(Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Runtime info for logs (plain text).
    ''' </summary>
    Public Async Function GetRuntimeInfoTextAsync(Optional additionalInfo As String = Nothing) As Task(Of String)
        ' Sections are appended in a fixed order: header, System, Time, Path and an optional
        ' Extra. A blank line separates consecutive sections.
        Dim sb As New StringBuilder()

        sb.AppendLine($"📦 `{EnvExtensions.GetAppName()}`  • v{EnvExtensions.GetAppVersion()} • {EnvExtensions.GetCurrentEnv()}")
        sb.AppendLine()

        sb.AppendLine("🖥️ System")
        sb.AppendLine($"  • Machine: {Environment.MachineName}")
        sb.AppendLine($"  • User: {Environment.UserName}")
        sb.AppendLine($"  • OS: {RuntimeInformation.OSDescription}")
        sb.AppendLine($"  • Arch: {RuntimeInformation.OSArchitecture}")
        sb.AppendLine($"  • Runtime: {RuntimeInformation.FrameworkDescription}")
        sb.AppendLine($"  • CPUs: {Environment.ProcessorCount}")

        ' If process metrics fail, the empty Catch drops the Memory and PID lines instead of
        ' failing the whole report.
        Try
            Dim proc = Process.GetCurrentProcess()
            ' Divides bytes by 1024 twice to get MB, then F0 drops the decimals. For example,
            ' 157286400 bytes shows as 150 MB.
            Dim memMB As Double = proc.WorkingSet64 / 1024 / 1024
            sb.AppendLine($"  • Memory: {memMB:F0} MB")
            sb.AppendLine($"  • PID: {proc.Id}")
        Catch
        End Try

        ' On the first call this can wait up to the 5-second lookup timeout; the IP line is left
        ' out when the result is null or empty.
        Dim ip = Await GetPublicIpAsync()
        If Not String.IsNullOrEmpty(ip) Then
            sb.AppendLine($"  • IP: {ip}")
        End If
        sb.AppendLine()

        sb.AppendLine("🕐 Time")
        ' The time the report is built, not the time the process started.
        sb.AppendLine($"  • Started: {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
        sb.AppendLine($"  • Zone: {TimeZoneInfo.Local.StandardName}")
        sb.AppendLine($"  • Culture: {Threading.Thread.CurrentThread.CurrentCulture.Name}")

        Try
            sb.AppendLine()
            sb.AppendLine("📂 Path")
            sb.AppendLine($"  {Environment.CurrentDirectory}")
        Catch
        End Try

        ' Whitespace-only extra text is treated as absent.
        If Not String.IsNullOrWhiteSpace(additionalInfo) Then
            sb.AppendLine()
            sb.AppendLine("📝 Extra")
            sb.AppendLine($"  {additionalInfo}")
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Runtime info for email (HTML).
    ''' </summary>
    Public Async Function GetRuntimeInfoHtmlAsync(Optional additionalInfo As String = Nothing) As Task(Of String)
        Dim sb As New StringBuilder()

        sb.AppendLine("<div style='font-family: sans-serif; font-size: 14px;'>")
        sb.AppendLine($"📦 `{EnvExtensions.GetAppName()}`  • v{EnvExtensions.GetAppVersion()} • {EnvExtensions.GetCurrentEnv()}")

        sb.AppendLine("<h3>🖥️ System</h3>")
        sb.AppendLine("<ul>")
        sb.AppendLine($"<li><b>Machine:</b> {Environment.MachineName}</li>")
        sb.AppendLine($"<li><b>User:</b> {Environment.UserName}</li>")
        sb.AppendLine($"<li><b>OS:</b> {RuntimeInformation.OSDescription}</li>")
        sb.AppendLine($"<li><b>Arch:</b> {RuntimeInformation.OSArchitecture}</li>")
        sb.AppendLine($"<li><b>Runtime:</b> {RuntimeInformation.FrameworkDescription}</li>")
        sb.AppendLine($"<li><b>CPUs:</b> {Environment.ProcessorCount}</li>")

        Try
            Dim proc = Process.GetCurrentProcess()
            Dim memMB As Double = proc.WorkingSet64 / 1024 / 1024
            sb.AppendLine($"<li><b>Memory:</b> {memMB:F0} MB</li>")
            sb.AppendLine($"<li><b>PID:</b> {proc.Id}</li>")
        Catch
        End Try

        ' Uses the same cached lookup as the text builder, so whichever report is built second
        ' reuses the first result.
        Dim ip = Await GetPublicIpAsync()
        If Not String.IsNullOrEmpty(ip) Then
            sb.AppendLine($"<li><b>IP:</b> {ip}</li>")
        End If
        sb.AppendLine("</ul>")

        sb.AppendLine("<h3>🕐 Time</h3>")
        sb.AppendLine("<ul>")
        sb.AppendLine($"<li><b>Started:</b> {DateTime.Now:yyyy-MM-dd HH:mm:ss}</li>")
        sb.AppendLine($"<li><b>Zone:</b> {TimeZoneInfo.Local.StandardName}</li>")
        sb.AppendLine($"<li><b>Culture:</b> {Threading.Thread.CurrentThread.CurrentCulture.Name}</li>")
        sb.AppendLine("</ul>")

        Try
            sb.AppendLine("<h3>📂 Path</h3>")
            sb.AppendLine($"<code>{Environment.CurrentDirectory}</code>")
        Catch
        End Try

        If Not String.IsNullOrWhiteSpace(additionalInfo) Then
            sb.AppendLine("<h3>📝 Extra</h3>")
            sb.AppendLine($"<p>{additionalInfo}</p>")
        End If

        sb.AppendLine("</div>")

        Return sb.ToString()
    End Function

End Module
