Imports System.IO
Imports Belvevan
Imports Serilog

''' <summary>
''' Accesos directos del escritorio, uno por licencia guardada. Cada uno abre el
''' launcher con su licencia por el protocolo que registra Registro
''' (dinaupdsktp://serie): son accesos de internet (.url), que Windows abre con el
''' programa registrado para ese protocolo. Si no hay escritorio o no se puede
''' escribir en él, no se crea nada y queda en el log.
''' </summary>
Public Module Atajos

  ''' <summary>Crea (o rehace) el acceso directo de cada licencia guardada.
  ''' Devuelve cuántos se han hecho.</summary>
  Public Function CrearTodos() As Integer
    Dim escritorio = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
    If escritorio.IsEmpty Then
      Log.Warning("No hay carpeta de escritorio donde crear los accesos directos.")
      Return 0
    End If

    Dim creados = 0
    For Each lic In LicenseService.List()
      Try
        ' The name follows the alias, which may have changed since last time: the old one goes.
        BorrarDe(lic)
        File.WriteAllText(Path.Combine(escritorio, NombreArchivo(lic)), Contenido(lic))
        creados += 1
      Catch ex As Exception
        Log.Warning(ex, "No se ha podido crear el acceso directo de {serie}.", lic.Serie)
      End Try
    Next
    Log.Information("Accesos directos creados: {creados}.", creados)
    Return creados
  End Function

  ''' <summary>Borra del escritorio los accesos directos que abren esa licencia,
  ''' se llamen como se llamen.</summary>
  Public Sub BorrarDe(license As License)
    If license Is Nothing OrElse license.Serie.IsEmpty Then Return
    Try
      Dim escritorio = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
      If escritorio.IsEmpty Then Return
      Dim linea = "URL=" & Registro.ProtocolPrefix & license.Serie
      For Each atajo In Directory.EnumerateFiles(escritorio, "*.url")
        If File.ReadAllLines(atajo).Any(Function(l) l.Trim().EqualsIgnoreCase(linea)) Then File.Delete(atajo)
      Next
    Catch ex As Exception
      Log.Warning(ex, "No se han podido borrar los accesos directos de {serie}.", license.Serie)
    End Try
  End Sub

  Private Function NombreArchivo(lic As License) As String
    Dim nombre = $"{lic.Label} ({lic.Serie})"
    For Each c In Path.GetInvalidFileNameChars()
      nombre = nombre.Replace(c, "_"c)
    Next
    Return nombre & ".url"
  End Function

  Private Function Contenido(lic As License) As String
    Return "[InternetShortcut]" & vbCrLf &
           "URL=" & Registro.ProtocolPrefix & lic.Serie & vbCrLf &
           "IconFile=" & Paths.CanonicalLauncherExe & vbCrLf &
           "IconIndex=0" & vbCrLf
  End Function
End Module
