Imports System.ComponentModel
Imports System.IO
Imports Serilog

''' <summary>Exclusión de las carpetas de Belvevan (AppDataRoot, DesktopRoot y
''' OrganizationRoot) en Windows Defender, con un PowerShell elevado
''' (Add-MpPreference -ExclusionPath). La primera vez se hace sola antes de la
''' primera descarga y queda recordado en la carpeta de datos; 'dl defender' y
''' la pantalla de ajustes la vuelven a aplicar.</summary>
Public Module DefenderExclusion

  Public Enum ResultadoExclusion
    OK
    CancelaPermisos
    Rechazada
  End Enum

  ''' <summary>Código de Windows cuando el usuario dice que no al permiso de administrador.</summary>
  Private Const ERROR_CANCELLED As Integer = 1223

  Private ReadOnly MarcaPrimeraVez As String = Path.Combine(AppDataRoot, "defender.done")

  Private ReadOnly Property Carpetas As String()
    Get
      Return {AppDataRoot, DesktopRoot, OrganizationRoot}
    End Get
  End Property

  ''' <summary>Aplica la exclusión solo si nunca se ha intentado en este equipo.</summary>
  Public Sub EnsureFirstTime()
    If File.Exists(MarcaPrimeraVez) Then Return
    Aplicar()
  End Sub

  ''' <summary>Vuelve a aplicar la exclusión (comando 'dl defender') y dice cómo ha ido.</summary>
  Public Sub ForceReapply()
    Select Case Aplicar()
      Case ResultadoExclusion.OK
        Console.WriteLine("Carpetas de Belvevan excluidas de Windows Defender.")
      Case ResultadoExclusion.CancelaPermisos
        Console.WriteLine("Se ha cancelado el permiso de administrador: no se ha añadido la exclusión.")
      Case Else
        Console.WriteLine("Windows no ha aceptado la exclusión (mira el log para más detalle).")
    End Select
  End Sub

  ''' <summary>Pide a PowerShell, elevado, que excluya las carpetas. El intento
  ''' queda recordado en la carpeta de datos, salga como salga.</summary>
  Public Function Aplicar() As ResultadoExclusion
    Dim resultado As ResultadoExclusion
    Try
      Dim rutas = String.Join(",", Carpetas.Select(Function(c) $"'{c.Replace("'", "''")}'"))
      Dim psi As New ProcessStartInfo("powershell.exe",
        $"-NoProfile -NonInteractive -WindowStyle Hidden -Command ""Add-MpPreference -ExclusionPath {rutas}""") With {
        .UseShellExecute = True, .Verb = "runas", .WindowStyle = ProcessWindowStyle.Hidden}
      Using proc = Process.Start(psi)
        proc.WaitForExit()
        resultado = If(proc.ExitCode = 0, ResultadoExclusion.OK, ResultadoExclusion.Rechazada)
      End Using
    Catch ex As Win32Exception When ex.NativeErrorCode = ERROR_CANCELLED
      Log.Information("El usuario ha cancelado la elevación para Windows Defender.")
      resultado = ResultadoExclusion.CancelaPermisos
    Catch ex As Exception
      Log.Warning(ex, "No se ha podido añadir la exclusión de Windows Defender.")
      resultado = ResultadoExclusion.Rechazada
    End Try
    Try
      Directory.CreateDirectory(AppDataRoot)
      File.WriteAllText(MarcaPrimeraVez, DateTime.UtcNow.ToString("o"))
    Catch
      ' Sin marca se volverá a intentar en el próximo arranque.
    End Try
    Log.Information("Exclusión de Windows Defender: {resultado}", resultado)
    Return resultado
  End Function

  ''' <summary>True si todas las carpetas están excluidas, False si falta
  ''' alguna, Nothing si no se ha podido mirar.</summary>
  Public Function EstaAplicada() As Boolean?
    Try
      Dim psi As New ProcessStartInfo("powershell.exe",
        "-NoProfile -NonInteractive -Command ""(Get-MpPreference).ExclusionPath""") With {
        .UseShellExecute = False, .RedirectStandardOutput = True, .CreateNoWindow = True}
      Using proc = Process.Start(psi)
        Dim salida = proc.StandardOutput.ReadToEnd()
        proc.WaitForExit()
        If proc.ExitCode <> 0 Then Return Nothing
        Dim excluidas = salida.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim().TrimEnd("\"c))
        Return Carpetas.All(Function(c) excluidas.Contains(c.TrimEnd("\"c), StringComparer.OrdinalIgnoreCase))
      End Using
    Catch ex As Exception
      Log.Warning(ex, "No se ha podido consultar las exclusiones de Windows Defender.")
      Return Nothing
    End Try
  End Function
End Module
