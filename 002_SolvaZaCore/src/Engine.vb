Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Belvevan
Imports Polly
Imports Serilog

''' <summary>
''' Lógica de Launcher: consultar la versión, actualizar con archivos.json
''' (sólo los que falten) y arrancar Belvevan.exe.
''' </summary>
Public Module Engine

    Private Const CompleteMarkerName As String = ".completa"

    Private ReadOnly Http As New HttpClient()

    '--- Tiempo máximo que cualquier descarga puede quedarse sin
    ' recibir ni un solo byte. Renueva el temporizador en cada chunk: sólo
    ' cortamos la conexión cuando el servidor lleva este tiempo sin dar nada.
    Private ReadOnly StallTimeout As TimeSpan = TimeSpan.FromSeconds(60)

    ''' <summary>
    ''' Valida una versión recibida de fuera (servidor o línea de comandos)
    ''' antes de usarla para construir rutas. Acepta sólo números y puntos
    ''' (ej. "8.395" o "8.12.3"): así es imposible colar un "..\algo" para
    ''' que se escape de la carpeta de versiones.
    ''' </summary>
    Public Function EsVersionValida(texto As String) As Boolean
        If texto.IsEmpty OrElse texto.Length > 32 Then Return False
        Return Regex.IsMatch(texto, "^[0-9]+(\.[0-9]+)*$")
    End Function

    Private Sub Avisar(progreso As IProgress(Of ProgresoDescarga),
                       indice As Integer, total As Integer, archivo As String,
                       bytesArchivo As Long, bytesArchivoTotal As Long, bytesHechos As Long)
        progreso?.Report(New ProgresoDescarga With {
            .Indice = indice, .Total = total, .Archivo = archivo,
            .BytesArchivo = bytesArchivo, .BytesArchivoTotal = bytesArchivoTotal, .BytesHechos = bytesHechos})
    End Sub

    Public Function DirectorioVersion(version As String) As String
        Return Paths.VersionDirectory(version)
    End Function

    ''' <summary>La versión más alta instalada en disco, o String.Empty.</summary>
    Public Function UltimaVersionLocal() As String
        Try
            If Not Directory.Exists(Paths.DesktopRoot) Then Return ""
            Return If(Directory.EnumerateDirectories(Paths.DesktopRoot) _
                .Select(Function(d) New DirectoryInfo(d).Name) _
                .Where(Function(name) File.Exists(Path.Combine(Paths.VersionDirectory(name), "Belvevan.exe")) _
                                      AndAlso TieneMarker(Paths.VersionDirectory(name))) _
                .OrderByDescending(AddressOf VersionOCero) _
                .FirstOrDefault(), "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Borra una carpeta de versión. Sólo lo hace si está dentro de la
    ''' carpeta de versiones <seealso cref="Paths.VersionDirectory"/>.
    ''' La ruta se valida antes de nada; el marcador .completa se elimina
    ''' primero, para que una versión a medio borrar no se considere instalada.
    ''' </summary>
    Public Function BorrarVersion(version As String) As Boolean
        Try
            If Not EsVersionValida(version) Then Return False

            Dim dir = Path.GetFullPath(Paths.VersionDirectory(version))
            Dim raiz = Path.GetFullPath(Paths.DesktopRoot)
            If Not dir.StartsWith(raiz & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                Log.Warning("Intento de borrar fuera de la carpeta de versiones: {dir}", dir)
                Return False
            End If

            If Not Directory.Exists(dir) Then Return True

            '--- Quita el marcador primero, de modo que si el borrado revienta
            ' a mitad el marker ya no aplica.
            Try : File.Delete(Path.Combine(dir, CompleteMarkerName)) : Catch : End Try
            Directory.Delete(dir, True)
            Return True
        Catch ex As Exception
            Log.Warning(ex, "No se ha podido borrar la version {version}.", version)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Limpia carpetas de versiones antiguas, dejando la actual y la más
    ''' alta de las demás. No borra versiones cuyo ejecutable está en uso.
    ''' </summary>
    Public Sub PurgarVersionesAntiguas(versionActual As String)
        Try
            If Not Directory.Exists(Paths.DesktopRoot) Then Exit Sub
            Dim versiones = Directory.EnumerateDirectories(Paths.DesktopRoot) _
                .Select(Function(d) New DirectoryInfo(d).Name) _
                .Where(Function(nombre) Not String.Equals(nombre, versionActual, StringComparison.OrdinalIgnoreCase)) _
                .OrderByDescending(AddressOf VersionOCero) _
                .ToList()
            For Each version In versiones.Skip(1)
                Dim dirviejo = Paths.VersionDirectory(version)
                If BelvevanCorriendoDesde(dirviejo) Then Continue For
                Try : File.Delete(Path.Combine(dirviejo, CompleteMarkerName)) : Catch : End Try
                Try
                    Directory.Delete(dirviejo, True)
                    Log.Information("Purged old Belvevan version {version}.", version)
                Catch
                    '--- Si el AV o el explorer lo tienen abierto, sigue la
                    ' siguiente vez que arranque el launcher.
                End Try
            Next
        Catch
            '--- Los errores de disco o permisos se ignoran.
        End Try
    End Sub

    Private Function BelvevanCorriendoDesde(versionDir As String) As Boolean
        Dim exe = Path.Combine(versionDir, "Belvevan.exe")
        If Not File.Exists(exe) Then Return False
        Try
            '--- No es posible abrirlo en exclusiva mientras esté corriendo.
            Using File.Open(exe, FileMode.Open, FileAccess.Read, FileShare.None)
            End Using
            Return False
        Catch
            Return True
        End Try
    End Function

    Private Function VersionOCero(name As String) As Version
        Dim v As Version = Nothing
        Return If(Version.TryParse(name, v), v, New Version(0, 0))
    End Function

    '--- Marca de instalación completa de cada versión
    '
    ' El marker se escribe sólo cuando la descarga terminó sin perder
    ' ningún archivo. Si el proceso se interrumpe (corte de luz, cierre del
    ' usuario, error de red) el marker no queda y UltimaVersionLocal ignora
    ' esa versión y sigue con la siguiente más alta.
    '---

    Private Sub MarcarVersionCompleta(versionDir As String)
        Try
            File.WriteAllText(Path.Combine(versionDir, CompleteMarkerName),
                              DateTime.UtcNow.ToString("o"))
        Catch
            '--- Sin marcador la versión no se considera completa.
        End Try
    End Sub

    Private Function TieneMarker(versionDir As String) As Boolean
        Return File.Exists(Path.Combine(versionDir, CompleteMarkerName))
    End Function

    '--- Qué se descarga, y dónde

    ''' <summary>
    ''' Sólo binarios (.dll, .exe) y configuraciones (.exe.config,
    ''' .exe.config.txt).
    ''' </summary>
    Private Function EsDescargable(fileName As String) As Boolean
        Return fileName.EndsWith(".dll") _
            OrElse fileName.EndsWith(".exe") _
            OrElse fileName.EndsWith(".exe.config") _
            OrElse fileName.EndsWith(".exe.config.txt")
    End Function

    Private Function NombreLocal(fileName As String) As String
        If fileName.EndsWith(".exe.config.txt") Then Return fileName.Substring(0, fileName.Length - ".txt".Length)
        Return fileName
    End Function

    ''' <summary>
    ''' Indica si el archivo, una vez guardado con su nombre local, queda
    ''' dentro de la carpeta indicada.
    ''' </summary>
    Private Function DentroDeCarpeta(carpeta As String, fileName As String) As Boolean
        Try
            Dim raiz = Path.GetFullPath(carpeta).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim destino = Path.GetFullPath(Path.Combine(raiz, NombreLocal(fileName)))
            Return destino.StartsWith(raiz, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    Private Function NombreRemoto(fileName As String) As String
        If fileName.EndsWith(".exe.config") Then Return fileName & ".txt"
        Return fileName
    End Function

    '--- Consulta del servidor

    Public Async Function ConsultarVersionAsync(license As String, settings As AppSettings) As Task(Of ConsultaVersion)
        Dim url = settings.UpdateUrl
        If Not url.EndsWith("/") Then url &= "/"
        '--- El servidor lee la licencia desde el query param ?lic=
        Dim fullUrl As String = $"{url}?lic={license.ToURL()}"

        Try
            Dim policy = Utils.CreateRetryPolicy(Log.Logger, "GetVersion")
            Return Await policy.ExecuteAsync(
                Async Function()
                    Log.Information("Requesting version from: {url}", fullUrl)
                    Dim resp = Await Http.GetAsync(fullUrl)
                    If resp.StatusCode = HttpStatusCode.NotFound Then
                        Return ConsultaVersion.NoReconocida
                    End If
                    resp.EnsureSuccessStatusCode()
                    Dim cuerpo = (Await resp.Content.ReadAsStringAsync()).Trim()
                    If Not EsVersionValida(cuerpo) Then
                        Log.Warning("Respuesta de version no valida ({length} car.): {body}",
                                    cuerpo.Length, cuerpo.Substring(0, Math.Min(cuerpo.Length, 80)))
                        Return ConsultaVersion.SinRed
                    End If
                    Return ConsultaVersion.Hallada(cuerpo)
                End Function)
        Catch ex As Exception
            Log.Error(ex, "Error retrieving version.")
            Return ConsultaVersion.SinRed
        End Try
    End Function

    '--- Descarga incremental con reintentos

    Public Async Function DescargarVersionAsync(version As String, settings As AppSettings, progreso As IProgress(Of ProgresoDescarga),
                                                ct As Threading.CancellationToken) As Task(Of ResultadoDescarga)
        Dim baseUrl = settings.CdnBaseUrl
        If Not baseUrl.EndsWith("/") Then baseUrl &= "/"
        baseUrl &= $"{version}/Desktop/"
        Dim dirVersion = DirectorioVersion(version)
        Try
            '--- 1. Lista del servidor
            Dim files As List(Of String)
            Try
                Dim policy = Utils.CreateRetryPolicy(Log.Logger, "FileListFetch")
                files = Await policy.ExecuteAsync(
                    Async Function()
                        Dim resp = Await Http.GetAsync(baseUrl & "archivos.json", ct)
                        resp.EnsureSuccessStatusCode()
                        Dim json = Await resp.Content.ReadAsStringAsync(ct)
                        Return JsonSerializer.Deserialize(Of List(Of String))(json)
                    End Function)
            Catch ex As OperationCanceledException
                Return New ResultadoDescarga With {.Estado = EstadoDescarga.Cancelada}
            Catch ex As Exception
                Log.Error(ex, "Failed to fetch file list.")
                Return New ResultadoDescarga With {.Estado = EstadoDescarga.SinLista, .Mensaje = ex.Message}
            End Try
            If files Is Nothing OrElse files.Count = 0 Then
                Return New ResultadoDescarga With {
                    .Estado = EstadoDescarga.SinLista,
                    .Mensaje = "El servidor no ha devuelto ningún archivo para esta versión."
                }
            End If

            Directory.CreateDirectory(dirVersion)

            '--- 2. Pendientes: los que aún no están en disco
            Dim descargables = files.Where(AddressOf EsDescargable).ToList()
            For Each fuera In descargables.Where(Function(f) Not DentroDeCarpeta(dirVersion, f)).ToList()
                Log.Warning("Archivo fuera de la carpeta de la version, se ignora: {fileName}", fuera)
                descargables.Remove(fuera)
            Next
            Dim pendientes = descargables.Where(Function(f) Not File.Exists(Path.Combine(dirVersion, NombreLocal(f)))).ToList()
            If pendientes.Count = 0 Then
                MarcarVersionCompleta(dirVersion)
                Return New ResultadoDescarga With {.Estado = EstadoDescarga.Completa, .Total = descargables.Count}
            End If

            '--- 3. Se descargan en serie
            Dim contador = 0, fallidos = 0
            Dim bytesAcumulados = 0L
            For Each archivo In pendientes
                If ct.IsCancellationRequested Then Return New ResultadoDescarga With {.Estado = EstadoDescarga.Cancelada}
                contador += 1
                Dim bytesArchivo As Long = Await DescargarArchivoAsync(baseUrl, dirVersion, archivo, contador, pendientes.Count, bytesAcumulados, progreso, ct)
                If bytesArchivo < 0 Then
                    '--- Se agotaron todos los reintentos del archivo
                    If ct.IsCancellationRequested Then Return New ResultadoDescarga With {.Estado = EstadoDescarga.Cancelada}
                    fallidos += 1
                Else
                    bytesAcumulados += bytesArchivo
                End If
            Next

            '--- 4. Resultado
            If fallidos > 0 Then
                Return New ResultadoDescarga With {.Estado = EstadoDescarga.Incompleta, .Fallidos = fallidos, .Total = pendientes.Count}
            End If
            MarcarVersionCompleta(dirVersion)
            Return New ResultadoDescarga With {.Estado = EstadoDescarga.Completa, .Total = pendientes.Count}
        Catch ex As Exception
            Log.Error(ex, "Error downloading version {version}.", version)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Descarga un único archivo en un .tmp y, al terminar, lo mueve a su
    ''' nombre definitivo (File.Move sobreescribiendo). Los reintentos los
    ''' hace Polly. Devuelve los bytes del archivo, o -1 si la descarga
    ''' falló. El .exe.config.txt del CDN se guarda como .exe.config.
    ''' </summary>
    Private Async Function DescargarArchivoAsync(baseUrl As String, carpeta As String,
                                                 fileName As String, indice As Integer, total As Integer,
                                                 bytesPrevios As Long, progreso As IProgress(Of ProgresoDescarga),
                                                 ct As Threading.CancellationToken) As Task(Of Long)
        Dim remoto = baseUrl & NombreRemoto(fileName)
        Dim archivo = Path.Combine(carpeta, NombreLocal(fileName))
        Dim tmp = archivo & $".{Environment.ProcessId}.tmp"
        Dim bytes As Long = 0

        Try
            Dim politica = Utils.CreateRetryPolicy(Log.Logger, "Download:" & fileName)

            Await politica.ExecuteAsync(
                Async Function()
                    Using resp = Await Http.GetAsync(remoto, HttpCompletionOption.ResponseHeadersRead, ct)
                        resp.EnsureSuccessStatusCode()
                        Dim size = resp.Content.Headers.ContentLength
                        Dim recibidos As Long = 0

                        Using crono As New CancellationTokenSource(StallTimeout)
                            Using enlazado = CancellationTokenSource.CreateLinkedTokenSource(crono.Token, ct)
                                Using flujo = Await resp.Content.ReadAsStreamAsync(enlazado.Token)
                                    Using salida = File.Create(tmp)
                                        Dim buffer(81919) As Byte
                                        Dim leidos As Integer
                                        Dim ultimoInforme As Long = 0
                                        Do
                                            leidos = Await flujo.ReadAsync(buffer.AsMemory(0, buffer.Length), enlazado.Token)
                                            If leidos <= 0 Then Exit Do
                                            Await salida.WriteAsync(buffer.AsMemory(0, leidos), enlazado.Token)

                                            '--- Renueva el temporizador de bloqueo: el servidor
                                            ' está mandando, así que no se corta la conexión.
                                            crono.CancelAfter(StallTimeout)
                                            recibidos += leidos
                                            '--- Aviso de progreso cada 256 KB
                                            If recibidos - ultimoInforme >= 256 * 1024 Then
                                                ultimoInforme = recibidos
                                                Avisar(progreso, indice, total, fileName,
                                                       recibidos, size.GetValueOrDefault(0), bytesPrevios + recibidos)
                                            End If
                                        Loop
                                    End Using
                                End Using
                            End Using
                        End Using

                        '--- Si no coincide con el tamaño anunciado, la descarga ha fallado.
                        If size.HasValue AndAlso recibidos <> size.Value Then
                            Throw New IOException($"Size mismatch for {fileName}: expected {size.Value}, got {recibidos}.")
                        End If

                        '--- Consolida el archivo.
                        File.Move(tmp, archivo, True)
                        bytes = recibidos
                    End Using
                End Function)

            Avisar(progreso, indice, total, fileName, bytes, bytes, bytesPrevios + bytes)
            Return bytes
        Catch ex As Exception
            Try
                If File.Exists(tmp) Then File.Delete(tmp)
            Catch
            End Try
            If TypeOf ex Is OperationCanceledException Then
                Log.Information("Descarga cancelada en {fileName}.", fileName)
            Else
                Log.Error(ex, "Failed to download {fileName}.", fileName)
            End If
            Return -1
        End Try
    End Function

    '--- Arrancar Belvevan

    Public Async Function ArrancarBelvevanAsync(version As String, license As String) As Task(Of ResultadoArranque)
        Try
            Dim exe = Path.Combine(DirectorioVersion(version), "Belvevan.exe")
            Dim workDir = Paths.OrganizationDirectory(license)
            Directory.CreateDirectory(workDir)

            Log.Information("Starting Belvevan v{version} for {lic} at {exe} (workdir {dir})", version, license, exe, workDir)
            Dim si As New ProcessStartInfo(exe) With {.UseShellExecute = False, .WorkingDirectory = workDir}

            ' Resuelve la ruta TCP asociada a la licencia y la pasa como
            ' variable de entorno al proceso.
            Dim lic = LicenseService.Find(license)
            If lic IsNot Nothing AndAlso lic.TcpDir.IsNotEmpty Then
                si.EnvironmentVariables("BELVEVAN_TCP_DIR") = lic.TcpDir
                If lic.TcpPass.IsNotEmpty Then
                    si.EnvironmentVariables("BELVEVAN_TCP_PASS") = lic.TcpPass
                End If
            End If

            si.EnvironmentVariables.Remove("WEBVIEW2_USER_DATA_FOLDER")
            Using proc = Process.Start(si)

                Await Task.Delay(2500)           ' tiempo de gracia para arrancar

                If proc IsNot Nothing AndAlso proc.HasExited Then
                    Return New ResultadoArranque With {.Estado = EstadoArranque.Petado, .CodigoSalida = proc.ExitCode}
                End If
            End Using

            PurgarVersionesAntiguas(version)
            Return New ResultadoArranque With {.Estado = EstadoArranque.Arrancado}
        Catch ex As Exception
            Log.Error(ex, "Failed to start Belvevan.")
            Return New ResultadoArranque With {.Estado = EstadoArranque.NoSePudo, .Mensaje = ex.Message}
        End Try
    End Function
End Module
