Imports System.Diagnostics
Imports System.IO
Imports System.Net.Http
Imports Belvevan
Imports Serilog

''' <summary>
''' Makes the running executable live at Paths.CanonicalLauncherExe: it replaces an older canonical
''' copy, installs by copying itself or by downloading, and then relaunches from there.
''' </summary>
Public Module SelfInstall

	''' <summary>
	''' IsLikelyBundle judges only by file size, so any file smaller than 10,485,760 bytes is not
	''' treated as a full bundle.
	''' </summary>
	Private Const MinBundleSize As Long = 10L * 1024 * 1024

	Public Function EnRutaCanonica() As Boolean
		Return PathsEqual(Environment.ProcessPath, Paths.CanonicalLauncherExe)
	End Function

	Private Function PathsEqual(a As String, b As String) As Boolean
		Try
			' Both paths are made absolute and stripped of trailing separators before a
			' case-insensitive comparison; if that throws, the raw strings are compared instead.
			Dim fa As String = Path.GetFullPath(a).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
			Dim fb As String = Path.GetFullPath(b).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
			Return String.Equals(fa, fb, StringComparison.OrdinalIgnoreCase)
		Catch
			Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
		End Try
	End Function

	Private Function EsMasNuevo(candidato As String, instalado As String) As Boolean
		Try
			Dim vCand As Version = Nothing
			Dim vInst As Version = Nothing
			If Not Version.TryParse(FileVersionInfo.GetVersionInfo(candidato).FileVersion, vCand) Then Return False
			If Not Version.TryParse(FileVersionInfo.GetVersionInfo(instalado).FileVersion, vInst) Then Return False
			Return vCand > vInst
		Catch
			Return False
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
	''' Returns YaCanonico when already running from the canonical path, Relanzado after starting
	''' the canonical copy with the same arguments, and NoSePudo otherwise.
	''' </summary>
	Public Async Function EnsureInstalledAsync(args As String(), settings As AppSettings, Optional progreso As IProgress(Of ProgresoDescarga) = Nothing) As Task(Of EstadoInstalacion)
		Dim procesoActual As String = Environment.ProcessPath
		If procesoActual.IsEmpty() Then Return EstadoInstalacion.NoSePudo

		Dim canonico As String = Paths.CanonicalLauncherExe
		If PathsEqual(procesoActual, canonico) Then
			Return EstadoInstalacion.YaCanonico
		End If

		' An existing file below the size threshold counts as not installed, so it gets replaced
		' below.
		Dim instalado As Boolean = File.Exists(canonico) AndAlso IsLikelyBundle(canonico)

		' The canonical file is overwritten only when both files look like bundles and the running
		' one has a strictly newer version. If the copy fails, the older canonical copy is still
		' relaunched.
		If instalado AndAlso IsLikelyBundle(procesoActual) AndAlso EsMasNuevo(procesoActual, canonico) Then
			Try
				File.Copy(procesoActual, canonico, True)
				Log.Information("Canonical repaired {from} -> {to}", procesoActual, canonico)
			Catch ex As Exception
				Log.Warning(ex, "Could not repair canonical exe.")
			End Try
		End If

		If Not instalado Then
			Try
				' Errors here are swallowed; a real problem shows up when the copy fails.
				Directory.CreateDirectory(Path.GetDirectoryName(canonico))
			Catch
			End Try

			If IsLikelyBundle(procesoActual) Then
				Try
					File.Copy(procesoActual, canonico, True)
					Log.Information("Self-installed by copy {from} -> {to}", procesoActual, canonico)
					' The copy is checked again, so a copy that ends up too small still falls
					' through to the download.
					instalado = File.Exists(canonico) AndAlso IsLikelyBundle(canonico)
				Catch ex As Exception
					Log.Warning(ex, "Copy to {to} failed, falling back to CDN.", canonico)
				End Try
			End If

			' The download runs only when the copy was skipped, failed, or produced a file below
			' the threshold.
			If Not instalado Then
				Try
					Await DownloadFromCdnAsync(settings, canonico, progreso)
					Log.Information("Self-installed by CDN download -> {to}", canonico)
					instalado = File.Exists(canonico) AndAlso IsLikelyBundle(canonico)
				Catch ex As Exception
					Log.Error(ex, "CDN download for self-install failed.")
				End Try
			End If
		End If

		If Not instalado Then Return EstadoInstalacion.NoSePudo

		Try
			Dim psi As New ProcessStartInfo(canonico) With {.UseShellExecute = False}
			For Each arg In args
				psi.ArgumentList.Add(arg)
			Next
			' The method does not wait for the new process to run.
			Process.Start(psi)
			Return EstadoInstalacion.Relanzado
		Catch ex As Exception
			Log.Warning(ex, "Failed to relaunch from canonical exe.")
			Return EstadoInstalacion.NoSePudo
		End Try
	End Function

	''' <summary>
	''' The download is streamed into destPath plus ".part" and moved over destPath only after it
	''' succeeds, so a failed or short download leaves destPath as it was.
	''' </summary>
	Private Async Function DownloadFromCdnAsync(settings As AppSettings, destPath As String, progreso As IProgress(Of ProgresoDescarga)) As Task

		Dim baseUrl As String = settings.LauncherUpdateBaseUrl
		If baseUrl.IsEmpty() Then baseUrl = "https://cdn.example/dl"
		' The trailing slash lets the relative path be appended directly.
		If Not baseUrl.EndsWith("/") Then baseUrl &= "/"

		Dim exeUrl As String = baseUrl & "latest/SolvaZa.exe"
		Dim tmpPath As String = destPath & ".part"

		Using client As New HttpClient With {.Timeout = TimeSpan.FromMinutes(10)}
			' ResponseHeadersRead streams the body instead of buffering it whole, and a
			' non-success status throws.
			Using response As HttpResponseMessage = Await client.GetAsync(exeUrl, HttpCompletionOption.ResponseHeadersRead)
				response.EnsureSuccessStatusCode()
				' A missing Content-Length becomes 0, which turns off the length check below and
				' keeps PorCiento at 0 in every report.
				Dim total As Long = response.Content.Headers.ContentLength.GetValueOrDefault(0)
				Using entrada As Stream = Await response.Content.ReadAsStreamAsync()
					Using salida As FileStream = File.Create(tmpPath)
						Dim buffer(81919) As Byte
						Dim leidos As Long = 0
						Dim notificados As Long = 0
						Dim n As Integer
						Do
							n = Await entrada.ReadAsync(buffer.AsMemory(0, buffer.Length))
							If n <= 0 Then Exit Do
							Await salida.WriteAsync(buffer.AsMemory(0, n))
							leidos += n
							' Reports are throttled to one per 262,144 bytes: with 81,920-byte
							' reads, the first report comes after the fourth read, at 327,680
							' bytes. Bytes read after the last report are not reported.
							If leidos - notificados >= 262144 Then
								notificados = leidos
								If progreso IsNot Nothing Then progreso.Report(New ProgresoDescarga With {.Indice = 1, .Total = 1, .Archivo = "SolvaZa.exe", .BytesArchivo = leidos, .BytesArchivoTotal = total, .BytesHechos = leidos, .BytesTotales = total})
							End If
						Loop
						' A mismatch throws before File.Move, so the .part file is closed but not
						' moved into place.
						If total > 0 AndAlso leidos <> total Then Throw New IOException($"Instalacion incompleta: esperados {total} bytes, recibidos {leidos}.")
					End Using
				End Using
			End Using
		End Using

		' Any existing file at destPath is overwritten.
		File.Move(tmpPath, destPath, True)
	End Function

End Module
