Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Belvevan
Imports Serilog

Namespace SolvaZa
''' <summary>
''' Two public entry points share the private helpers. DiagnoseAsync reports versions and may hand
''' off to TryUpdateAsync. TryUpdateAsync reads the published version, downloads the newer
''' executable next to the running one, and starts a batch script that swaps the files once this
''' process lets go of its executable.
''' </summary>
Public Module SelfUpdate

    ''' <summary>
    ''' Shared client for the small version.txt requests, with a 5-second timeout. DownloadAsync
    ''' builds its own client with a two-minute timeout for the executable.
    ''' </summary>
    Private ReadOnly Http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(5)}

    ''' <summary>
    ''' Returns Nothing when the file version does not parse or reading the metadata throws. Callers
    ''' treat Nothing as "cannot compare" and skip the update.
    ''' </summary>
    Private Function GetOwnVersion(exePath As String) As Version
        Try
            Dim fileVersion = FileVersionInfo.GetVersionInfo(exePath).FileVersion
            If fileVersion Is Nothing Then fileVersion = "0.0.0.0"
            Dim parsed As Version = Nothing
            If Version.TryParse(fileVersion, parsed) Then Return Normalize(parsed)
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Trata Build = -1 como 0</summary>
    Private Function Normalize(v As Version) As Version
        ' Only Major, Minor and Build are kept, and Revision is dropped. "2.1" parses with Build
        ' -1 and becomes 2.1.0, so a published "2.1" equals a local 2.1.0.7. Both sides go through
        ' this, so equality and ordering work on three parts.
        Return New Version(v.Major, v.Minor, Math.Max(0, v.Build))
    End Function

    ''' <summary>
    ''' DownloadAsync passes total = 0 when the response has no Content-Length. The label then shows
    ''' only the byte count.
    ''' </summary>
    Private Sub RenderDownloadProgress(downloaded As Long, total As Long)
        Dim label As String
        If total > 0 Then
            label = $"{HumanBytes(downloaded)} / {HumanBytes(total)}"
        Else
            label = HumanBytes(downloaded)
        End If
        ConsoleUI.Progress(downloaded, total, label)
    End Sub

    Private Sub LaunchReplaceHelper(exePath As String, newExePath As String, originalArgs As String())
        ' The GUID in the name keeps two concurrent updates from writing the same script.
        Dim scriptPath = Path.Combine(Path.GetTempPath(), $"belvevan_upd_{Guid.NewGuid():N}.cmd")
        Dim argsJoined = JoinArgs(originalArgs)

        ' The script retries the move once a second for up to 30 tries, while the running
        ' executable is still locked. On success it starts the new executable with the original
        ' arguments, and its last line deletes the script file. After 30 failures it exits with
        ' code 1, leaving the ".new" file and the old executable in place.
        Dim script = "@echo off" & vbCrLf &
                     "setlocal" & vbCrLf &
                     "set ""NUEVO=%~1""" & vbCrLf &
                     "set ""DESTINO=%~2""" & vbCrLf &
                     "set TRIES=0" & vbCrLf &
                     ":wait" & vbCrLf &
                     "timeout /t 1 /nobreak >nul" & vbCrLf &
                     "move /y ""%NUEVO%"" ""%DESTINO%"" >nul 2>&1" & vbCrLf &
                     "if not errorlevel 1 goto done" & vbCrLf &
                     "set /a TRIES+=1" & vbCrLf &
                     "if %TRIES% lss 30 goto wait" & vbCrLf &
                     "exit /b 1" & vbCrLf &
                     ":done" & vbCrLf &
                     "start """" ""%DESTINO%"" " & argsJoined & vbCrLf &
                     "(goto) 2>nul & del ""%~f0""" & vbCrLf

        ' argsJoined is written into the script body itself, unlike the two paths.
        File.WriteAllText(scriptPath, script, Encoding.ASCII)
        ' The paths go as arguments (the script is ASCII, a path with other letters would lose them);
        ' cmd /c drops the outer pair of quotes.
        Dim psi As New ProcessStartInfo("cmd.exe", $"/c """"{scriptPath}"" ""{newExePath}"" ""{exePath}""""") With {
            .UseShellExecute = True,
            .CreateNoWindow = True,
            .WindowStyle = ProcessWindowStyle.Hidden
        }
        ' The helper is not awaited. The caller must exit so the locked executable can be
        ' replaced.
        Process.Start(psi)
    End Sub

    ''' <summary>
    ''' Each argument is quoted, inner quotes are doubled, and % becomes %% so cmd does not expand
    ''' it inside the script. For example, ab"c%d becomes "ab""c%%d".
    ''' </summary>
    Private Function JoinArgs(args As String()) As String
        If args Is Nothing OrElse args.Length = 0 Then Return ""
        Return String.Join(" ", args.Select(Function(a) """" & a.Replace("""", """""").Replace("%", "%%") & """"))
    End Function

    ''' <summary>
    ''' The trailing slash is needed because callers append "latest/version.txt" or
    ''' "v{version}/SolvaZa.exe" directly.
    ''' </summary>
    Private Function NormalizeBase(url As String) As String
        ' Si no hay ningún url, poner el por defecto
        If IsEmpty(url) Then
            url = "https://dinaupcdn.com/dl/"
        End If

        ' Si no acaba en /, lo añadimos
        Return If(url.EndsWith("/"), url, url & "/")
    End Function

    ''' <summary>
    ''' Interactive check. It prints the local version and path, queries version.txt with timing,
    ''' shows the status and raw body, and then compares. If the published version is newer and the
    ''' user confirms, it calls TryUpdateAsync with an empty argument list, so the restarted
    ''' launcher gets no arguments.
    ''' </summary>
    Public Async Function DiagnoseAsync(settings As AppSettings) As Task

        ConsoleUI.Section("COMPROBAR ACTUALIZACIONES")

        Dim ownVersion = SelfUpdate.GetOwnVersion(Environment.ProcessPath)
        Dim versionTxt = If(ownVersion IsNot Nothing, ownVersion.ToString(), "desconocida")

        ' Versión instalada y ruta; el usuario necesita ver siempre la local
        ConsoleUI.Info($"Version instalada: {ConsoleUI.FgBrandCyan}{versionTxt}{ConsoleUI.Reset}")
        ConsoleUI.Muted($"  Ejecutable: {Environment.ProcessPath}")

        Dim base = SelfUpdate.NormalizeBase(settings.LauncherUpdateBaseUrl)
        ' Cache-bust para evitar la caché del txt
        Dim versionFileUrl = base & "latest/version.txt?t=" & Guid.NewGuid().ToString("N")
        Console.WriteLine()
        ConsoleUI.Muted($"  Consultando: {versionFileUrl}")

        ' Stopwatch: con esto se mide el tiempo en milisegundos para meter diagnósticos
        Dim sw = Stopwatch.StartNew()
        Dim versionText As String = Nothing
        Dim statusCode As HttpStatusCode = 0
        Try
            Using req As New HttpRequestMessage(HttpMethod.Get, versionFileUrl)
                req.Headers.CacheControl = New CacheControlHeaderValue() With {
                    .NoCache = True,
                    .NoStore = True
                }
                req.Headers.Pragma.ParseAdd("no-cache")
                Using resp = Await Http.SendAsync(req)
                    statusCode = resp.StatusCode
                    versionText = (Await resp.Content.ReadAsStringAsync()).Trim()
                End Using
            End Using
            ' The stopwatch is stopped in both branches so the elapsed time is reported for
            ' success and for a network error.
            sw.Stop()
        Catch ex As Exception
            sw.Stop()
            ConsoleUI.Danger($"Error de red tras {sw.ElapsedMilliseconds} ms: {ex.Message}")
            Return
        End Try

        ConsoleUI.Muted($"  Respuesta:   HTTP {CInt(statusCode)} en {sw.ElapsedMilliseconds} ms")
        ConsoleUI.Muted($"  Contenido:   '{If(versionText, "")}'")
        Console.WriteLine()

        ' Only codes 400 and above abort here. Any other status falls through to parsing the body.
        If CInt(statusCode) >= 400 Then
            ConsoleUI.Danger("El servidor ha devuelto un error")
            Return
        End If

        Dim latest As Version = Nothing
        ' TryParse needs at least "major.minor", so text like "1" or "v1.2" is rejected.
        If Not Version.TryParse(versionText, latest) Then
            ConsoleUI.Danger("La respuesta no parece un numero de version")
            Return
        End If
        latest = Normalize(latest)
        ConsoleUI.Info($"Ultima publicada:  {ConsoleUI.FgBrandCyan}{latest}{ConsoleUI.Reset}")
        Console.WriteLine()

        If ownVersion Is Nothing Then
            ConsoleUI.Warn("No se ha podido leer la version local, no puedo comparar")
            Return
        End If

        ' Version compares part by part, so 1.10.0 is newer than 1.9.0.
        If latest = ownVersion Then
            ConsoleUI.Success("Estas en la ultima version")
        ElseIf latest < ownVersion Then
            ConsoleUI.Muted($"Tu version ({ownVersion}) es mas nueva que la publicada ({latest}).")
        Else
            ConsoleUI.Warn($"Hay una version mas reciente: {ownVersion} -> {latest}")
            If ConsoleUI.Confirm("Actualizar ahora?") Then
                If Await SelfUpdate.TryUpdateAsync(settings, New String() {}) Then
                    ConsoleUI.Success("Actualizacion iniciada, el launcher se reiniciara en unos segundos")
                Else
                    ConsoleUI.Danger("No se ha podido iniciar la actualizacion")
                End If
            Else
                ConsoleUI.Muted("No se ha actualizado.")
            End If
        End If
    End Function


    ''' <summary>
    ''' Devuelve True si ha lanzado el helper y el caller debería salir inmediatamente.
    ''' </summary>
    Public Async Function TryUpdateAsync(settings As AppSettings, originalArgs As String()) As Task(Of Boolean)
        ' Any exception is logged and turned into False, so startup carries on with the current
        ' version.
        Try
            Dim exePath = Environment.ProcessPath
            If IsEmpty(exePath) Then Return False

            Dim ownVersion = SelfUpdate.GetOwnVersion(exePath)
            If ownVersion Is Nothing Then Return False

            Dim latest As Version = Nothing
            Using spinner = ConsoleUI.Spinner("Buscando actualizaciones del launcher...")
                latest = Await SelfUpdate.FetchLatestVersionAsync(settings)
                ' Returning inside the Using disposes the spinner. An unreachable server, an
                ' unparsable body, or a version that is not strictly newer all return False, so
                ' equal versions never trigger a download.
                If latest Is Nothing OrElse latest <= ownVersion Then
                    Return False
                End If
                spinner.Done($"Nueva versión disponible: v{ownVersion} {ConsoleUI.FgGray}→{ConsoleUI.Reset} {ConsoleUI.FgBrandCyan}v{latest}{ConsoleUI.Reset}")
            End Using

            Log.Information("Launcher update available: {current} -> {latest}", ownVersion, latest)

            ' The download sits in the same directory as the executable, so the helper's move
            ' stays within one folder.
            Dim newExePath = exePath & ".new"
            ' latest.ToString() gives the normalized three-part form, e.g. "2.1.0", which selects
            ' the v2.1.0 folder.
            Await SelfUpdate.DownloadAsync(settings, latest.ToString(), newExePath)
            Using spinner = ConsoleUI.Spinner("Preparando reinicio...")
                SelfUpdate.LaunchReplaceHelper(exePath, newExePath, originalArgs)
                ' The short pause lets the spinner finish while cmd starts. The script itself
                ' waits one second before its first move.
                Await Task.Delay(400)
                spinner.Done("Reiniciando con la versión nueva")
            End Using
            Return True
        Catch ex As Exception
            Log.Warning(ex, "Self-update check failed; continuing with current version.")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for a non-success status or an unparsable body. Network errors and timeouts
    ''' propagate to TryUpdateAsync's catch.
    ''' </summary>
    Private Async Function FetchLatestVersionAsync(settings As AppSettings) As Task(Of Version)
        Dim base = NormalizeBase(settings.LauncherUpdateBaseUrl)
        ' Cache-bust para evitar la caché del txt
        Dim versionUrl = base & "latest/version.txt?t=" & Guid.NewGuid().ToString("N")

        Using req As New HttpRequestMessage(HttpMethod.Get, versionUrl)
            req.Headers.CacheControl = New CacheControlHeaderValue() With {
                .NoCache = True,
                .NoStore = True
            }
            req.Headers.Pragma.ParseAdd("no-cache")
            Using resp = Await Http.SendAsync(req)
                If Not resp.IsSuccessStatusCode Then Return Nothing
                Dim text = (Await resp.Content.ReadAsStringAsync()).Trim()
                Dim parsed As Version = Nothing
                If Version.TryParse(text, parsed) Then
                    Return Normalize(parsed)
                End If
                Return Nothing
            End Using
        End Using
    End Function

    Private Async Function DownloadAsync(settings As AppSettings, latestVersion As String, destPath As String) As Task
        Dim base = NormalizeBase(settings.LauncherUpdateBaseUrl)
        Dim exeUrl = $"{base}v{latestVersion}/SolvaZa.exe"

        Using downloadClient As New HttpClient() With {.Timeout = TimeSpan.FromMinutes(2)}
            ' ResponseHeadersRead lets the body stream so progress can be drawn.
            ' EnsureSuccessStatusCode throws before the destination file is created.
            Using resp = Await downloadClient.GetAsync(exeUrl, HttpCompletionOption.ResponseHeadersRead)
                resp.EnsureSuccessStatusCode()
                Dim total = If(resp.Content.Headers.ContentLength.HasValue, resp.Content.Headers.ContentLength.Value, 0L)
                Using stream = Await resp.Content.ReadAsStreamAsync()
                    ' File.Create overwrites a ".new" file left by an earlier attempt.
                    Using fs = File.Create(destPath)
                        Dim buffer = New Byte(81920 - 1) {}
                        Dim downloaded As Long = 0
                        Dim lastRenderedAt As Long = 0
                        RenderDownloadProgress(0, total)
                        Do
                            Dim read = Await stream.ReadAsync(buffer.AsMemory(0, buffer.Length))
                            If read <= 0 Then Exit Do
                            Await fs.WriteAsync(buffer.AsMemory(0, read))
                            downloaded += read
                            ' Sólo re-dibujo cada ≥256 KB para no saturar el terminal
                            If downloaded - lastRenderedAt >= 256 * 1024 Then
                                lastRenderedAt = downloaded
                                RenderDownloadProgress(downloaded, total)
                            End If
                        Loop
                        ' Pinto el último estado antes de salir del Using
                        RenderDownloadProgress(downloaded, If(total > 0, total, downloaded))
                    End Using
                End Using
            End Using
        End Using

        ' cerrar la línea de la barra
        ConsoleUI.ProgressDone()
    End Function

End Module
End Namespace
