Imports System.IO
Imports System.Net.Http
Imports System.Text.Json
Imports Belvevan
Imports Microsoft.Win32
Imports Serilog
Imports Serilog.Events

Namespace SolvaZa
Public Module MainModule
    Private ReadOnly Http As New HttpClient()
    Private Logger As ILogger
    Private Const ProtocolName = "dinaupdsktp"
    Private ReadOnly ProtocolPrefix As String = $"{ProtocolName}://"

    '' <summary>Entry point: runs the async launcher and waits for it to finish.</summary>
    <STAThread>
    Public Sub Main(ByVal args() As String)
        MainAsync(args).GetAwaiter().GetResult()
    End Sub

    '' <summary>Resolves a protocol URI (registered in the URL-scheme handler) into plain arguments.</summary>
    Private Function NormalizeArgs(ByVal args() As String) As String()
        If args.Length = 0 Then Return args
        If Not args(0).StartsWith(ProtocolPrefix, StringComparison.OrdinalIgnoreCase) Then Return args
        Dim inner = args(0).Substring(ProtocolPrefix.Length).TrimEnd("/"c).Trim()
        If inner.IsEmpty() Then Return Array.Empty(Of String)()
        Return {inner}
    End Function

    '' <summary>
    '' Muestra el selector de licencias (cada una con su alias). <c>current</c> es la que ya está
    '' seleccionada. Devuelve la serie elegida, que ya queda en uso.
    '' El selector se repinta entero tras renombrar/olvidar, para reflejar el cambio.
    '' </summary>
    Private Function PickLicense(ByVal known As List(Of License), ByVal current As License) As String
        ConsoleUI.Section("TUS LICENCIAS")
        ConsoleUI.Muted($"Hay {known.Count} licencias. ↵ abre · F2 renombra · Supr olvida.")
        Console.WriteLine()
        Dim preselect = 0
        Do
            '' Recarga la lista en cada vuelta para pintar el estado actual.
            known = LicenseService.List()
            If known.Count = 0 Then Return PromptLicense()
            current = LicenseService.Current()

            Dim items As New List(Of ConsoleUI.MenuItem)
            For Each lic In known
                Dim text = lic.Serie & "  " & ConsoleUI.FgGray & lic.Label & ConsoleUI.Reset
                Dim note As String = Nothing
                If current IsNot Nothing AndAlso String.Equals(lic.Serie, current.Serie, StringComparison.OrdinalIgnoreCase) Then note = "(la última que abriste)"
                items.Add(New ConsoleUI.MenuItem(text, note))
            Next
            Dim useAnotherIndex = items.Count
            items.Add(New ConsoleUI.MenuItem("+ Usar otra licencia...", Nothing))

            Dim pre = Math.Max(0, Math.Min(preselect, items.Count - 1))
            Dim res = ConsoleUI.SelectFromMenuEx("¿Cuál quieres abrir?", items, pre, True)
            preselect = Math.Max(0, res.Index)
            Dim isUseAnother = (res.Index = useAnotherIndex)

            Select Case res.Action
                Case ConsoleUI.MenuAction.Cancel
                    ConsoleUI.Muted("Cancelado.")
                    Environment.Exit(0)
                Case ConsoleUI.MenuAction.Open
                    If isUseAnother Then Return PromptLicense()
                    Dim lic = known(res.Index)
                    LicenseService.Use(lic.Serie)
                    CommandsModule.EnsureAlias(lic.Serie)
                    ConsoleUI.Success($"Abriendo {lic.Serie} · {lic.Label}")
                    Return lic.Serie
                Case ConsoleUI.MenuAction.Rename
                    If isUseAnother Then Continue Do
                    CommandsModule.ChangeAlias(known(res.Index))
                Case ConsoleUI.MenuAction.Forget
                    If isUseAnother Then Continue Do
                    CommandsModule.ConfirmAndForget(known(res.Index), current)
            End Select
        Loop
    End Function

    '' <summary>Pide una licencia al usuario y la guarda, reintentando hasta que no sea vacía.</summary>
    Private Function PromptLicense() As String
        ConsoleUI.Section("LICENCIA")
        ConsoleUI.Muted("Introduce tu licencia (o si no la tienes a mano usa 'dl login').")
        Dim lic As String = ""
        Do While lic.IsEmpty()
            lic = ConsoleUI.PromptLine("Licencia:")
        Loop
        LicenseService.Use(lic)
        ConsoleUI.Success("Licencia guardada")
        Return lic
    End Function

    Private Sub TryDeleteLicenseFile()
        '' Se usa cuando el servidor dice 'notfound': la licencia guardada no es reconocida, hay que limpiarla (luego se pide otra).
        LicenseService.ClearCurrent()
    End Sub

    '' <summary>
    '' Pins the launcher home folder as the FIRST entry of the user PATH, so the user
    '' always finds this launcher install, not older ones.
    '' No admin rights required.
    '' </summary>
    Private Sub RegisterInPath()
        Try
            Dim target = Paths.LauncherHome.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            Dim existing = If(Environment.GetEnvironmentVariable("PATH", EnvironmentVariableTarget.User), "") _
                .Split(";"c, StringSplitOptions.RemoveEmptyEntries) _
                .Select(Function(e) e.Trim()).Where(Function(e) e.Length > 0).ToList()
            Dim rest = existing.Where(Function(e) _
                Not String.Equals(e.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar), target, _
                StringComparison.OrdinalIgnoreCase)).ToList()
            If existing.Count > 0 AndAlso String.Equals(existing(0).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar), target, StringComparison.OrdinalIgnoreCase) Then
                Return  '' home ya es la primera entrada
            End If
            Dim newPath = target
            If rest.Count > 0 Then newPath &= ";" & String.Join(";", rest)
            Environment.SetEnvironmentVariable("PATH", newPath, EnvironmentVariableTarget.User)
            Logger.Information("Registered in user PATH (first entry): {path}", target)
        Catch ex As Exception
            Logger.Error(ex, "Failed to register in user PATH.")
        End Try
    End Sub

    '' <summary>
    '' Creates a sibling <c>dl.cmd</c> next to the launcher exe so the user can type <c>dl ...</c>
    '' from any terminal. A .cmd needs no registry association.
    '' </summary>
    Private Sub RegisterDlAlias()
        Try
            Dim exePath = Environment.ProcessPath
            If exePath.IsEmpty() Then Return
            Dim exeName = Path.GetFileName(exePath)
            Dim dlCmd = Path.Combine(Path.GetDirectoryName(exePath), "dl.cmd")
            Dim content = $"@echo off{vbCrLf}""%~dp0{exeName}"" %*{vbCrLf}"
            '' Evita reescribir si ya está bien.
            If File.Exists(dlCmd) AndAlso String.Equals(File.ReadAllText(dlCmd), content, StringComparison.Ordinal) Then Return
            File.WriteAllText(dlCmd, content, Text.Encoding.ASCII)
            Logger.Information("Created alias dl.cmd -> {exe}", exeName)
        Catch ex As Exception
            Logger.Warning(ex, "Failed to create dl alias.")
        End Try
    End Sub

    '' <summary>
    '' Registers the <c>dinaupdsktp://</c> URL-scheme handler so the Belvevan server can open the
    '' launcher with a license (e.g. <c>dinaupdsktp://&lt;license&gt;</c>).
    '' </summary>
    Private Sub RegisterProtocolHandler()
        Try
            Dim exePath = Environment.ProcessPath
            If exePath.IsEmpty() Then Return
            Dim openCmd = $"""{exePath}"" ""%1"""
            Dim defaultIcon = $"""{exePath}"",0"

            '' Evita reescribir si ya está bien apuntado.
            Using existing = Registry.CurrentUser.OpenSubKey($"Software\Classes\{ProtocolName}\shell\open\command", False)
                If existing IsNot Nothing AndAlso _
                   String.Equals(TryCast(existing.GetValue(""), String), openCmd, StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If
            End Using

            Using key = Registry.CurrentUser.CreateSubKey($"Software\Classes\{ProtocolName}")
                key.SetValue("", "URL:Belvevan Desktop Protocol")
                key.SetValue("URL Protocol", "")
            End Using
            Using key = Registry.CurrentUser.CreateSubKey($"Software\Classes\{ProtocolName}\DefaultIcon")
                key.SetValue("", defaultIcon)
            End Using
            Using key = Registry.CurrentUser.CreateSubKey($"Software\Classes\{ProtocolName}\shell\open\command")
                key.SetValue("", openCmd)
            End Using
            Logger.Information("Registered {protocol}:// handler -> {exe}", ProtocolName, exePath)
        Catch ex As Exception
            Logger.Warning(ex, "Failed to register {protocol}:// handler.", ProtocolName)
        End Try
    End Sub

    '' Determina qué archivos necesita el cliente de la carpeta Desktop del servidor.
    Private Function IsDownloadable(ByVal fileName As String) As Boolean
        Return fileName.EndsWith(".dll") OrElse fileName.EndsWith(".exe") OrElse fileName.EndsWith(".exe.config") OrElse fileName.EndsWith(".exe.config.txt")
    End Function

    '' Nombre con el que se guarda localmente: <c>Belvevan.exe.config.txt</c> -> <c>Belvevan.exe.config</c>.
    Private Function LocalName(ByVal fileName As String) As String
        Return If(fileName.EndsWith(".exe.config.txt"), fileName.Substring(0, fileName.Length - ".txt".Length), fileName)
    End Function

    '' Nombre con el que se sirve: se le añade ".txt" al .exe.config.
    Private Function RemoteName(ByVal fileName As String) As String
        Return If(fileName.EndsWith(".exe.config"), fileName & ".txt", fileName)
    End Function

    '' Indica si <c>candidate</c> queda dentro de la carpeta <c>baseDir</c>.
    Private Function IsInsideFolder(ByVal baseDir As String, ByVal candidate As String) As Boolean
        Dim root = Path.GetFullPath(baseDir)
        If Not root.EndsWith(Path.DirectorySeparatorChar) Then root &= Path.DirectorySeparatorChar
        Dim full = Path.GetFullPath(candidate)
        Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

    '' <summary>Pregunta a la API por la última versión disponible para la licencia dada.</summary>
    Public Async Function GetVersionAsync(ByVal license As String, ByVal settings As AppSettings) As Task(Of String)
        Dim versionUrl = settings.UpdateUrl
        If Not versionUrl.EndsWith("/") Then versionUrl = $"{versionUrl}/"
        Dim url = $"{versionUrl}?lic={license.ToURL()}"
        Try
            Return Await Utils.CreateRetryPolicy(Logger, "GetVersion").ExecuteAsync(Of String)(
                Async Function()
                    Logger.Information("Requesting version from: {url}", url)
                    Dim response = Await Http.GetAsync(url)
                    '' Token especial: el servidor responde 404 cuando no reconoce la licencia.
                    If response.StatusCode = Net.HttpStatusCode.NotFound Then Return "notfound"
                    response.EnsureSuccessStatusCode()
                    Return (Await response.Content.ReadAsStringAsync()).Trim()
                End Function)
        Catch ex As Exception
            Logger.Error(ex, "Error retrieving version.")
            Return Nothing
        End Try
    End Function

    '' <summary>Descarga sólo los archivos del cliente que falten, desde la CDN.</summary>
    Public Async Function DownloadVersionAsync(ByVal version As String, ByVal settings As AppSettings) As Task
        Dim versionDir = Paths.VersionDirectory(version)
        Dim cdnUrl = settings.CdnBaseUrl
        If Not cdnUrl.EndsWith("/") Then cdnUrl &= "/"
        cdnUrl &= $"{version}/Desktop/"

        Dim files As List(Of String) = Nothing
        Using spinner As ConsoleUI.SpinnerScope = ConsoleUI.Spinner("Consultando qué hay que descargar...")
            Try
                files = Await Utils.CreateRetryPolicy(Logger, "FileListFetch").ExecuteAsync(Of List(Of String))(
                    Async Function()
                        Dim response = Await Http.GetAsync($"{cdnUrl}archivos.json")
                        response.EnsureSuccessStatusCode()
                        Dim json = Await response.Content.ReadAsStringAsync()
                        Return JsonSerializer.Deserialize(Of List(Of String))(json)
                    End Function)
                spinner.Done($"{files.Count} archivos disponibles")
            Catch ex As Exception
                spinner.Fail("No se ha podido saber qué descargar")
                Logger.Error(ex, "Failed to fetch file list.")
                Return
            End Try
        End Using

        If files Is Nothing OrElse files.Count = 0 Then
            ConsoleUI.Warn("No hay nada que descargar.")
            Return
        End If

        '' Solo los archivos del cliente que aún no estén en disco.
        Directory.CreateDirectory(versionDir)
        Dim clientFiles = files.Where(AddressOf IsDownloadable).ToList()
        Dim missing = clientFiles.Where(Function(f) Not File.Exists(Path.Combine(versionDir, LocalName(f)))).ToList()
        If missing.Count = 0 Then
            ConsoleUI.Success($"Ya lo tienes todo descargado ({clientFiles.Count} archivos)")
            Return
        End If

        Dim total = missing.Count
        Dim idx = 0
        For Each f In missing
            idx += 1
            Await DownloadFileAsync(cdnUrl, versionDir, f, idx, total)
        Next
        '' Imprime un salto de línea extra después de la última barra de progreso.
        ConsoleUI.ProgressDone()

        ConsoleUI.Success($"{total} archivo(s) descargados")
    End Function

    '' Descarga un único archivo, reintentando ante errores transitorios. Se escribe
    '' directamente en la ruta de destino (sin archivo temporal).
    Private Async Function DownloadFileAsync(ByVal baseUrl As String, ByVal directory As String, ByVal fileName As String, ByVal idx As Integer, ByVal total As Integer) As Task
        Dim remote = $"{baseUrl}{RemoteName(fileName)}"
        Dim destination = Path.Combine(directory, LocalName(fileName))
        Try
            If Not IsInsideFolder(directory, destination) Then
                Throw New IOException($"Invalid file name: {fileName}.")
            End If
            Await Utils.CreateRetryPolicy(Logger, $"Download:{fileName}").ExecuteAsync(
                Async Function()
                    Dim response = Await Http.GetAsync(remote)
                    response.EnsureSuccessStatusCode()
                    Dim expected As Long? = response.Content.Headers.ContentLength
                    Dim bytes = Await response.Content.ReadAsByteArrayAsync()
                    '' Si se conoce Content-Length y no coincide con lo recibido, se descarta
                    '' (el reintento vuelve a pedirlo).
                    If expected.HasValue AndAlso bytes.Length <> expected.Value Then
                        Throw New IOException($"Size mismatch for {fileName}: expected {expected.Value}, got {bytes.Length}.")
                    End If
                    Await File.WriteAllBytesAsync(destination, bytes)
                End Function)
            '' Barra de progreso: N/M. No escribe "descargado" por archivo para no saturar la consola.
            ConsoleUI.Progress(idx, total, $"{fileName} ({idx}/{total})")
        Catch ex As Exception
            '' Un fichero fallido no aborta el resto (se reintentará en la próxima ejecución).
            '' Salto de línea para no pisar la barra de progreso.
            Console.WriteLine()
            ConsoleUI.Danger($"Error descargando {fileName}: {ex.Message}")
            Logger.Error(ex, "Failed to download {fileName}.", fileName)
        End Try
    End Function

    '' <summary>Arranca el ejecutable del proceso Belvevan dejándolo desacoplado del launcher.</summary>
    Public Async Function StartBelvevanAsync(ByVal version As String, ByVal license As String) As Task
        Try
            Dim belvevanExe = Path.Combine(Paths.VersionDirectory(version), "Belvevan.exe")
            Dim workdir = Paths.OrganizationDirectory(license)
            '' Crea la carpeta de trabajo de la licencia por si no existe.
            Directory.CreateDirectory(workdir)
            Logger.Information("Starting Belvevan v{version} for {lic}", version, license)
            ConsoleUI.Info($"Programa:  {ConsoleUI.FgGray}{belvevanExe}{ConsoleUI.Reset}")
            ConsoleUI.Info($"Carpeta:   {ConsoleUI.FgGray}{workdir}{ConsoleUI.Reset}")
            Dim psi As New ProcessStartInfo(belvevanExe) With {.UseShellExecute = False, .WorkingDirectory = workdir}
            '' Si la licencia define una dirección alternativa para la parte TCP, se le pasa al
            '' cliente vía variable de entorno (BELVEVAN_TCP_DIR).
            Dim tcpLicense = LicenseService.Find(license)
            If tcpLicense IsNot Nothing AndAlso tcpLicense.TcpDir.IsNotEmpty() Then
                psi.EnvironmentVariables("BELVEVAN_TCP_DIR") = tcpLicense.TcpDir
                If tcpLicense.TcpPass.IsNotEmpty() Then psi.EnvironmentVariables("BELVEVAN_TCP_PASS") = tcpLicense.TcpPass
                ConsoleUI.Info($"Servidor:  {ConsoleUI.FgGray}{tcpLicense.TcpDir}{ConsoleUI.Reset}")
            End If
            '' Separador antes de los logs de Belvevan.
            Console.WriteLine()
            '' El proceso queda desacoplado del launcher (no se espera).
            Process.Start(psi)
            ConsoleUI.Success($"Belvevan v{version} está abriendo...")
        Catch ex As Exception
            Logger.Error(ex, "Failed to start Belvevan.")
            ConsoleUI.Danger("No se ha podido abrir Belvevan: " & ex.Message)
        End Try
        Await Task.CompletedTask
    End Function

    Private Async Function MainAsync(ByVal args() As String) As Task
        ConsoleUI.EnableAnsi()
        Logs.Initialize("logs\log.txt")
        Logs.SetLoggingLevel(LogEventLevel.Debug)
        Logger = Log.Logger
        Dim settings = AppSettings.Load()

        '' Si SelfInstall relanza el launcher desde su instalación, este proceso termina.
        If Await SelfInstall.EnsureInstalledAsync(args, settings) Then Return

        Await ConsoleUI.WriteLogoAsync()

        '' La comprobación de actualizaciones del launcher va antes que cualquier comando.
        If Await SelfUpdate.TryUpdateAsync(settings, args) Then Return

        RegisterInPath()
        RegisterDlAlias()
        RegisterProtocolHandler()
        '' Un comando se despacha y termina antes de exigir licencia.
        args = NormalizeArgs(args)
        If args.Length > 0 AndAlso CommandsModule.IsCommand(args(0)) Then
            Await CommandsModule.Dispatch(args)
            Return
        End If

        Try
            Dim license = Await ResolveLicenseAsync(args)
            If license.IsEmpty() Then Return
            Await LaunchAsync(license, settings)
        Catch ex As Exception
            Logger.Error(ex, "Unhandled error in Main.")
            ConsoleUI.Danger("Error inesperado: " & ex.Message)
        End Try
    End Function

    '' <summary>Lanza un ciclo de actualizar→descargar→abrir; si la licencia no es reconocida, la olvida y la pide de nuevo.</summary>
    Private Async Function LaunchAsync(ByVal initialLicense As String, ByVal settings As AppSettings) As Task
        Dim license = initialLicense
        Do
            ConsoleUI.Section("LICENCIA")
            ConsoleUI.Info($"Licencia actual: {ConsoleUI.FgBrandCyan}{license}{ConsoleUI.Reset}")
            Dim version As String = Nothing
            Using spinner As ConsoleUI.SpinnerScope = ConsoleUI.Spinner("Comprobando si hay actualizaciones...")
                version = Await GetVersionAsync(license, settings)
                If version = "notfound" Then
                    spinner.Fail("El servidor no reconoce esta licencia")
                ElseIf version.IsEmpty() Then
                    spinner.Fail("No se ha podido contactar con el servidor")
                Else
                    spinner.Done($"Versión disponible: {ConsoleUI.FgBrandCyan}{version}{ConsoleUI.Reset}")
                End If
            End Using

            If version = "notfound" Then
                TryDeleteLicenseFile()
                license = PromptLicense()
                Continue Do
            End If
            If version.IsEmpty() Then Return

            DefenderExclusion.EnsureFirstTime()

            ConsoleUI.Section("DESCARGANDO BELVEVAN")
            Await DownloadVersionAsync(version, settings)

            ConsoleUI.Section("ABRIENDO BELVEVAN")
            Await StartBelvevanAsync(version, license)
            Return
        Loop
    End Function

    '' Prioridad: argumento posicional -> inicio de sesión o petición si no hay licencias -> única licencia -> selector.
    Private Async Function ResolveLicenseAsync(ByVal args() As String) As Task(Of String)
        If args.Length > 0 AndAlso args(0).IsNotEmpty() Then
            Logger.Information("License received from command-line arguments.")
            Dim pos = args(0).Trim()
            LicenseService.Use(pos)
            Return pos
        End If

        Dim current = LicenseService.Current()
        Dim known = LicenseService.List()
        If known.Count = 0 Then
            Dim logged = Await CommandsModule.LoginInteractiveAsync()
            If logged.IsNotEmpty() Then Return logged
            Return PromptLicense()
        End If
        If known.Count = 1 Then
            '' Una sola licencia: se asume que es la que quieres abrir y se salta el selector.
            LicenseService.Use(known(0).Serie)
            Return known(0).Serie
        End If
        Return PickLicense(known, current)
    End Function

End Module
End Namespace
