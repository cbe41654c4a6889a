Imports System.IO
Imports Serilog
Imports Belvevan

''' <summary>Mantenimiento y estado de disco: abrir la carpeta del programa,
''' resumen de tamaños, borrado total y la limpieza silenciosa de restos de
''' una actualización anterior. La UI y la consola lo invocan con resultados
''' planos y la política vive aquí.</summary>
Public Module Mantenimiento
  ''' <summary>Abre en el Explorador la carpeta del programa
  ''' (%APPDATA%\Belvevan\Desktop, DesktopRoot), creándola si no existe.
  ''' Devuelve True si se lanzó; False si no se pudo (la capa presentacional
  ''' muestra el aviso informativo).</summary>
  Public Function AbrirCarpeta() As Boolean
    Try
      ' The folder is created first so Explorer always opens an existing path.
      If Not Directory.Exists(DesktopRoot) Then Directory.CreateDirectory(DesktopRoot)
      ' The path is quoted because it can contain spaces.
      Process.Start(New ProcessStartInfo("explorer.exe", $"""{DesktopRoot}""") With {.UseShellExecute = True})
      Return True
    Catch ex As Exception
      Log.Warning(ex, "No se ha podido abrir la carpeta de Belvevan.")
      Return False
    End Try
  End Function

  ''' <summary>Calcula el resumen del uso de disco: número de versiones y
  ''' tamaño del programa (DesktopRoot), número de organizaciones y tamaño de
  ''' sus datos (OrganizationRoot), tamaño de la carpeta local del launcher
  ''' (LocalAppDataRoot) y número de licencias conocidas. No es tiempo real:
  ''' solo se calcula al pedirlo.</summary>
  Public Function Resumen() As ResumenDatos
    Dim datos As New ResumenDatos()
    Try
      If Directory.Exists(DesktopRoot) Then
        ' Only immediate subfolders are counted, one per deployed version.
        datos.Versiones = Directory.EnumerateDirectories(DesktopRoot).Count
        datos.BytesPrograma = TamanoTotal(DesktopRoot)
      End If

      If Directory.Exists(OrganizationRoot) Then
        datos.Organizaciones = Directory.EnumerateDirectories(OrganizationRoot).Count
        datos.BytesDatos = TamanoTotal(OrganizationRoot)
      End If

      If Directory.Exists(LocalAppDataRoot) Then
        datos.BytesLauncher = TamanoTotal(LocalAppDataRoot)
      End If

      ' Triggers loading of the licence store if it has not happened yet.
      datos.Licencias = LicenseService.List().Count
    Catch ex As Exception
      ' Fields filled before the failure are kept. The rest stay at their defaults.
      Log.Warning(ex, "No se ha podido calcular el resumen de datos.")
    End Try
    Return datos
  End Function

  ''' <summary>Borra los datos del launcher: el Desktop, las licencias
  ''' conocidas (con sus carpetas de Organization) y el appsettings.json junto
  ''' al ejecutable. Devuelve un string vacío si lo borra bien o el mensaje del
  ''' error si no.</summary>
  Public Function BorrarTodo() As String
    Try
      ' If this throws, the licences are not forgotten and the message is returned. ForgetAll
      ' swallows its own errors.
      If Directory.Exists(DesktopRoot) Then Directory.Delete(DesktopRoot, True)
      LicenseService.ForgetAll()
      Try
        Dim appSettingsPath = Path.Combine(AppContext.BaseDirectory, "appsettings.json")
        ' This has its own Try, so failing to delete appsettings.json still returns "".
        If File.Exists(appSettingsPath) Then File.Delete(appSettingsPath)
      Catch
        ' Si no se puede borrar, el resto del borrado sigue valiendo.
      End Try
      Return "" ' Vacío si ok, si no el mensaje de error
    Catch ex As Exception
      Log.Error(ex, "Fallo al borrar todo.")
      Return ex.Message
    End Try
  End Function

  ''' <summary>Limpieza silenciosa de los restos de una actualización
  ''' anterior: los ficheros .new/.part que quedan al lado del ejecutable se
  ''' eliminan sin que el asistente ni la consola lo sepan. Devuelve los bytes
  ''' de los restos encontrados (para el log); si no hay ninguno, 0.</summary>
  Public Function LimpiarRestosDeActualizacion() As Long
    Dim liberados As Long = 0
    Try
      ' With no process path there is nothing to locate, and 0 is returned.
      Dim exePath = System.Environment.ProcessPath
      If exePath.IsEmpty Then Return 0
      For Each sufijo In {".new", ".part"}
        Dim resto = exePath & sufijo
        If File.Exists(resto) Then
          Try
            ' The length is read before deleting, so a remnant that cannot be deleted is still
            ' counted.
            liberados += New FileInfo(resto).Length
            File.Delete(resto)
          Catch
            ' Un resto que no se pueda borrar (bloqueado, etc.) no debe
            ' romper nada: lo dejamos y seguimos con el siguiente.
          End Try
        End If
      Next
    Catch
      ' Es limpieza: si algo falla, se devuelve lo contado hasta entonces.
    End Try
    Return liberados
  End Function

  ''' <summary>Tamaño total en bytes de los archivos bajo dir (recursivo),
  ''' o 0 si no se puede calcular.</summary>
  Private Function TamanoTotal(dir As String) As Long
    Try
      ' Any unreadable file or folder under dir makes the whole total 0, not a partial sum.
      Return New DirectoryInfo(dir).EnumerateFiles("*", SearchOption.AllDirectories).Sum(Function(f) f.Length)
    Catch
      Return 0
    End Try
  End Function

  ''' <summary>Bytes en formato legible (KB/MB/GB) para que la UI presente.</summary>
  Public Function BytesLegibles(bytes As Long) As String
    ' Thresholds are 1 GiB, 1 MiB and 1 KiB. For example, 1610612736 gives "1.5 GB", 5242880 gives
    ' "5 MB" and 1023 gives "1023 B". The decimal separator follows the current culture.
    If bytes >= 1073741824 Then Return $"{bytes / 1073741824.0:0.0} GB"
    If bytes >= 1048576 Then Return $"{bytes / 1048576.0:0} MB"
    If bytes >= 1024 Then Return $"{bytes / 1024.0:0} KB"
    Return $"{bytes} B"
  End Function
End Module
