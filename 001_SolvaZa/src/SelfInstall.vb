Imports System.Diagnostics
Imports System.IO
Imports System.Net.Http
Imports System.Threading.Tasks
Imports Belvevan
Imports Serilog

Namespace SolvaZa
Public Module SelfInstall
    ' Anything smaller is not a real bundle.
    ' Acts as a sanity check against truncated/bad downloads.
    Const MinBundleSize As Long = 10 * 1024 * 1024

    Private Function PathsEqual(first As String, second As String) As Boolean
        Try
            Dim fullFirst = Path.GetFullPath(first).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            Dim fullSecond = Path.GetFullPath(second).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            Return String.Equals(fullFirst, fullSecond, StringComparison.OrdinalIgnoreCase)
        Catch
            Return String.Equals(first, second, StringComparison.OrdinalIgnoreCase)
        End Try
    End Function

    Private Function IsLikelyBundle(exePath As String) As Boolean
        Try
            Return New FileInfo(exePath).Length >= MinBundleSize
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Garantiza que el launcher bundle esté instalado en la ruta canónica
    ''' estable (Paths.CanonicalLauncherExe) y, en caso afirmativo, vuelve a
    ''' lanzar la copia instalada pasando los args. Devuelve True sólo si ha
    ''' reejecutado AQUÍ (el caller debe hacer return inmediato). False = seguir
    ''' en el ejecutable actual.
    '''
    ''' Decisión del instalador con orden jerárquico:
    '''   1. Si el proceso actual ya ES el canónico -> no hace nada, seguimos.
    '''   2. Si el canónico ya existe -> lo lanzamos (auto-update normal).
    '''   3. Si el canónico NO existe aún y esta copia es un bundle (≥ 10MB),
    '''      copiamos nosotros mismos la copia actual al canónico y la lanzamos.
    '''   4. Si esta copia no es bundle y el canónico no existe, descargamos
    '''      el bundle desde el CDN y lo instalamos.
    ''' </summary>
    Public Async Function EnsureInstalledAsync(args As String(), settings As AppSettings) As Task(Of Boolean)
        Dim current = Environment.ProcessPath
        If Belvevan.extensions.IsEmpty(current) Then Return False

        Dim canonical = Paths.CanonicalLauncherExe
        If PathsEqual(current, canonical) Then Return False

        ' Caso normal: ya hay un canónico instalado por una corrida previa.
        Dim isInstalled As Boolean = File.Exists(canonical) AndAlso IsLikelyBundle(canonical)

        If Not isInstalled Then
            ' Garantiza que el directorio existe incluso si llegamos por las ramas
            ' inferiores.
            Try : Directory.CreateDirectory(Path.GetDirectoryName(canonical)) : Catch : End Try

            ' Opción A: caer a la copia local sólo si ya es bundle.
            If IsLikelyBundle(current) Then
                Try
                    File.Copy(current, canonical, overwrite:=True)
                    Log.Information("Self-installed by copy {from} -> {to}", current, canonical)
                    isInstalled = File.Exists(canonical) AndAlso IsLikelyBundle(canonical)
                Catch ex As Exception
                    Log.Warning(ex, "Copy to {to} failed, falling back to CDN.", canonical)
                End Try
            End If

            ' Opción B: la copia local no es un bundle → descargarlo.
            If Not isInstalled Then
                Try
                    Await DownloadFromCdnAsync(settings, canonical)
                    Log.Information("Self-installed by CDN download -> {to}", canonical)
                    isInstalled = File.Exists(canonical) AndAlso IsLikelyBundle(canonical)
                Catch ex As Exception
                    Log.Error(ex, "CDN download for self-install failed.")
                End Try
            End If
        End If

        If Not isInstalled Then Return False

        ' Re-launch from the installed copy and exit.
        Try
            Dim psi As New ProcessStartInfo(canonical) With {.UseShellExecute = False}
            For Each arg In args
                psi.ArgumentList.Add(arg)
            Next
            Process.Start(psi)
            Return True
        Catch ex As Exception
            Log.Warning(ex, "Failed to relaunch from canonical exe.")
            Return False
        End Try
    End Function

    Private Async Function DownloadFromCdnAsync(settings As AppSettings, destPath As String) As Task
        Dim cdn = settings.LauncherUpdateBaseUrl
        If Belvevan.extensions.IsEmpty(cdn) Then cdn = "https://launcher-cdn.example/dl"
        If Not cdn.EndsWith("/") Then cdn &= "/"
        Dim url = cdn & "latest/SolvaZa.exe"

        Using sp = ConsoleUI.Spinner($"Instalando launcher en {destPath}...")
        Try
            Dim client As New HttpClient
            client.Timeout = TimeSpan.FromMinutes(2)
            Using client
                Using resp = Await client.GetAsync(url)
                    resp.EnsureSuccessStatusCode()
                    Dim bytes = Await resp.Content.ReadAsByteArrayAsync()
                    Await File.WriteAllBytesAsync(destPath, bytes)
                End Using
            End Using
            sp.Done("Launcher instalado")
        Catch
            sp.Fail("No se ha podido descargar el launcher")
            Throw
        End Try
        End Using
    End Function
End Module
End Namespace
