Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports System.Threading.Tasks
Imports Belvevan
Imports Serilog

''' <summary>
''' Checks a remote version file and, when it names a newer version than the running executable's
''' own file version, downloads the new executable next to it and hands the swap to a temporary
''' batch script. StartVersionCheck can begin the remote check early, and TryUpdateAsync awaits that
''' task or fetches the version itself. It then streams the download to a ".new.part" file, renames
''' it to ".new" and starts the helper, which retries the move until it succeeds and then relaunches
''' with the original arguments. Returning True means that helper has been started.
''' </summary>
Public Module SelfUpdate

    ''' <summary>
    ''' Shared client used only for the small version file. Downloads use their own client with a
    ''' two-minute timeout.
    ''' </summary>
    Private ReadOnly Http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(5)}

    ''' <summary>Inicia la comprobación remota del launcher en segundo plano (sin esperar).</summary>
    Public Function StartVersionCheck(settings As AppSettings) As Task(Of Version)
        ' The wrapper turns every exception into Nothing, so awaiting this task yields Nothing on
        ' network failure instead of throwing.
        Return Task.Run(Function() FetchLatestVersionSafeAsync(settings))
    End Function

    Public Function VersionInstalada() As Version
        Return GetOwnVersion(Environment.ProcessPath)
    End Function

    Public Function GetOwnVersion(exePath As String) As Version
        Try
            If exePath.IsEmpty Then Return Nothing
            Dim fvi = FileVersionInfo.GetVersionInfo(exePath)
            Dim v As Version = Nothing
            If Not Version.TryParse(fvi.FileVersion, v) Then Return Nothing
            Return Normalize(v)
        Catch
            Return Nothing
        End Try
    End Function

    Private Function Normalize(v As Version) As Version
        ' Keeps only three components and maps an undefined Build (-1) to 0, so "1.4" becomes
        ' 1.4.0. Both local and remote versions pass through here, so the comparison in
        ' TryUpdateAsync sees the same shape.
        Return New Version(v.Major, v.Minor, Math.Max(0, v.Build))
    End Function

    Private Sub ExigirEspacio(destPath As String, bytesNecesarios As Long)
        ' A length of 0 means Content-Length was absent, and the check is skipped.
        If bytesNecesarios <= 0 Then Return
        Try
            Dim root = Path.GetPathRoot(Path.GetFullPath(destPath))
            If root.IsEmpty Then Return
            Dim libre = New DriveInfo(root).AvailableFreeSpace
            ' For example, a 50 MB download requires 100 MB plus 100 MiB free.
            Dim requerido = bytesNecesarios * 2 + 100 * 1024 * 1024
            If libre < requerido Then
                Throw New IOException($"No hay espacio para actualizar: libres {libre} B, necesarios {requerido} B.")
            End If
        Catch ex As IOException
            ' Rethrows the shortage error from above and any other IOException, including
            ' DriveNotFoundException, so the update aborts. All other exceptions are swallowed,
            ' and the download goes ahead unchecked.
            Throw
        Catch
        End Try
    End Sub

    Private Sub Avisar(progreso As IProgress(Of ProgresoDescarga), hechos As Long, total As Long)
        If progreso Is Nothing Then Return
        ' The update is reported as one file, so the per-file and overall counters carry the same
        ' values.
        progreso.Report(New ProgresoDescarga() With {
            .Indice = 1,
            .Total = 1,
            .Archivo = "SolvaZa.exe",
            .BytesArchivo = hechos,
            .BytesArchivoTotal = total,
            .BytesHechos = hechos,
            .BytesTotales = total})
    End Sub

    Private Sub TryDelete(path As String)
        Try
            If File.Exists(path) Then File.Delete(path)
        Catch ex As Exception
            Log.Debug(ex, "No se ha podido borrar {path}.", path)
        End Try
    End Sub

    Private Sub LaunchReplaceHelper(exePath As String, newExePath As String, originalArgs As String())
        ' The GUID keeps the script name unique between concurrent runs.
        Dim cmdPath As String = Path.Combine(Path.GetTempPath(),
            $"belvevan_upd_{Guid.NewGuid():N}.cmd")
        Dim argsJoined As String = JoinArgs(originalArgs)

        ' The script gets the new file as %~1 and the target as %~2. It tries the move once a
        ' second, up to 90 times. If every try fails, it deletes the new file. Both outcomes fall
        ' through to relaunching the target, and the last line deletes the script itself.
        Dim script As String =
            "@echo off" & vbCrLf &
            "setlocal" & vbCrLf &
            "set ""NUEVO=%~1""" & vbCrLf &
            "set ""DESTINO=%~2""" & vbCrLf &
            "set TRIES=0" & vbCrLf &
            ":wait" & vbCrLf &
            "timeout /t 1 /nobreak >nul" & vbCrLf &
            "move /y ""%NUEVO%"" ""%DESTINO%"" >nul 2>&1" & vbCrLf &
            "if not errorlevel 1 goto done" & vbCrLf &
            "set /a TRIES+=1" & vbCrLf &
            "if %TRIES% lss 90 goto wait" & vbCrLf &
            "del ""%NUEVO%"" >nul 2>&1" & vbCrLf &
            "goto relanzar" & vbCrLf &
            ":done" & vbCrLf &
            ":relanzar" & vbCrLf &
            "start """" ""%DESTINO%"" " & argsJoined & vbCrLf &
            "(goto) 2>nul & del ""%~f0""" & vbCrLf

        File.WriteAllText(cmdPath, script, Text.Encoding.ASCII)

        Dim psi = New ProcessStartInfo("cmd.exe") With {
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .WindowStyle = ProcessWindowStyle.Hidden
        }
        ' The argument order must match %~1 (new file) and %~2 (destination) in the script.
        psi.ArgumentList.Add("/c")
        psi.ArgumentList.Add(cmdPath)
        psi.ArgumentList.Add(newExePath)
        psi.ArgumentList.Add(exePath)
        Process.Start(psi)
    End Sub

    Private Function JoinArgs(args As String()) As String
        If args Is Nothing OrElse args.Length = 0 Then Return ""
        ' Each argument is quoted, with embedded quotes doubled and % doubled so that cmd keeps it
        ' literal. For example, a%b"c becomes "a%%b""c".
        Return String.Join(" ", args.Select(
            Function(arg) """" & arg.Replace("""", """""").Replace("%", "%%") & """"))
    End Function

    Private Function NormalizeBase(url As String) As String
        If url.IsEmpty Then Return "https://cdn.example/dl/"
        ' Ensures a trailing slash, because callers append relative paths directly.
        Return If(url.EndsWith("/"), url, url & "/")
    End Function

    Private Async Function FetchLatestVersionSafeAsync(settings As AppSettings) As Task(Of Version)
        Try
            Return Await FetchLatestVersionAsync(settings)
        Catch
            Return Nothing
        End Try
    End Function

    Public Async Function TryUpdateAsync(settings As AppSettings,
                                         originalArgs As String(),
                                         Optional versionCheck As Task(Of Version) = Nothing,
                                         Optional progreso As IProgress(Of ProgresoDescarga) = Nothing) As Task(Of Boolean)
        Dim exePath As String = Nothing
        Try
            exePath = Environment.ProcessPath
            If exePath.IsEmpty Then Return False
            Dim current = GetOwnVersion(exePath)
            If current Is Nothing Then Return False

            Dim latest As Version
            If versionCheck IsNot Nothing Then
                ' Reuses the early check so its network time overlaps startup.
                latest = Await versionCheck
            Else
                latest = Await FetchLatestVersionSafeAsync(settings)
            End If
            ' An equal version does not update. For example, current 1.4.2 and remote 1.4.2
            ' returns False.
            If latest Is Nothing OrElse latest <= current Then Return False

            Log.Information("Launcher update available: {current} -> {latest}", current, latest)

            Dim newExePath As String = exePath & ".new"
            ' Clears leftovers from an earlier interrupted attempt.
            TryDelete(newExePath)
            TryDelete(newExePath & ".part")

            ' The normalized version prints as three parts, for example "1.5.0", giving the folder
            ' v1.5.0.
            Await DownloadAsync(settings, latest.ToString(), newExePath, progreso)

            LaunchReplaceHelper(exePath, newExePath, originalArgs)
            ' Gives the helper process a moment to start before returning.
            Await Task.Delay(400)
            Return True
        Catch ex As Exception
            Log.Warning(ex, "Self-update check failed; continuing with current version.")
            If exePath.IsNotEmpty Then
                TryDelete(exePath & ".new.part")
                TryDelete(exePath & ".new")
            End If
            Return False
        End Try
    End Function

    Public Async Function FetchLatestVersionAsync(settings As AppSettings) As Task(Of Version)
        ' The random query value and the no-cache headers keep caches from serving a stale
        ' version.
        Dim url As String = $"{NormalizeBase(settings.LauncherUpdateBaseUrl)}latest/version.txt?t={Guid.NewGuid():N}"
        Using request As New HttpRequestMessage(HttpMethod.Get, url)
            request.Headers.CacheControl = New Net.Http.Headers.CacheControlHeaderValue With {
                .NoCache = True, .NoStore = True}
            request.Headers.Pragma.ParseAdd("no-cache")
            Using response As HttpResponseMessage = Await Http.SendAsync(request)
                ' A non-success status returns Nothing, while transport errors throw and are
                ' absorbed by the safe wrapper.
                If Not response.IsSuccessStatusCode Then Return Nothing
                Dim raw As String = (Await response.Content.ReadAsStringAsync()).Trim()
                Dim v As Version = Nothing
                If Version.TryParse(raw, v) Then Return Normalize(v)
                Return Nothing
            End Using
        End Using
    End Function

    Private Async Function DownloadAsync(settings As AppSettings,
                                         version As String,
                                         destPath As String,
                                         progreso As IProgress(Of ProgresoDescarga)) As Task
        Dim baseUrl As String = NormalizeBase(settings.LauncherUpdateBaseUrl)
        Dim exeUrl As String = $"{baseUrl}v{version}/SolvaZa.exe"
        Dim tmpPath As String = destPath & ".part"

        Using client As New HttpClient() With {.Timeout = TimeSpan.FromMinutes(2)}
            ' ResponseHeadersRead streams the body instead of buffering it, and it exposes
            ' Content-Length before any writing.
            Using response As HttpResponseMessage = Await client.GetAsync(exeUrl, HttpCompletionOption.ResponseHeadersRead)
                response.EnsureSuccessStatusCode()
                Dim total As Long = response.Content.Headers.ContentLength.GetValueOrDefault(0)
                ExigirEspacio(destPath, total)
                ' Acts as an inactivity timeout. It is re-armed after each written chunk, so the
                ' download is cancelled only if 60 seconds pass without progress.
                Using watchdog As New CancellationTokenSource(TimeSpan.FromSeconds(60))

                    Using input As Stream = Await response.Content.ReadAsStreamAsync(),
                          output As FileStream = File.Create(tmpPath)
                        Dim buffer = New Byte(81919) {}
                        Dim recibidos As Long = 0
                        Dim ultimoReporte As Long = 0
                        Avisar(progreso, 0, total)
                        Do
                            Dim read As Integer = Await input.ReadAsync(buffer.AsMemory(0, buffer.Length), watchdog.Token)
                            If read <= 0 Then Exit Do
                            Await output.WriteAsync(buffer.AsMemory(0, read), watchdog.Token)
                            watchdog.CancelAfter(TimeSpan.FromSeconds(60))
                            recibidos += read
                            ' Throttles progress reports. With 80 KiB reads, the first report
                            ' comes after four chunks (327,680 bytes).
                            If recibidos - ultimoReporte >= 256 * 1024 Then
                                ultimoReporte = recibidos
                                Avisar(progreso, recibidos, total)
                            End If
                        Loop
                        ' With an unknown length, the received count is used as the total so that
                        ' progress ends complete.
                        Avisar(progreso, recibidos, If(total > 0, total, recibidos))
                        ' Truncation can only be detected when Content-Length was sent.
                        If total > 0 AndAlso recibidos <> total Then
                            Throw New IOException($"Descarga del launcher incompleta: esperados {total} bytes, recibidos {recibidos}.")
                        End If
                    End Using
                End Using
            End Using
        End Using

        ' Runs after both streams are closed, so a ".new" file appears only once the download has
        ' finished.
        File.Move(tmpPath, destPath, True)
    End Function

End Module
