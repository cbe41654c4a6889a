Imports System.IO
Imports Microsoft.Win32
Imports Serilog
Imports Belvevan

''' <summary>
''' Registro del launcher en el sistema del usuario: pone el launcher home
''' (Paths.LauncherHome) al principio del PATH de usuario, crea el alias de
''' comando dl.cmd junto al ejecutable y registra el protocolo dinaupdsktp://,
''' que pasa su argumento (la serie) al proceso. Pura mecánica con log: la
''' lógica de instalación vive fuera.
''' </summary>
Public Module Registro
  ''' <summary>
  ''' ProtocolName is a Const, so it is usable here even though it is declared below.
  ''' </summary>
  Public ReadOnly _
    ProtocolPrefix As String = ProtocolName & "://"

  Public Const ProtocolName As String = "dinaupdsktp"

  ''' <summary>Lleva el lanzamiento por la URL del protocolo (ProtocolPrefix)
  ''' a su forma canónica: si args(0) empieza por el prefijo, devuelve solo el
  ''' fragmento tras él (la serie), sin barras finales ni espacios, o ningún
  ''' argumento si queda vacío. Si no viene del protocolo, los argumentos se
  ''' devuelven tal cual.</summary>
  Public Function NormalizarArgs(args As String()) As String()
    ' A Nothing array becomes an empty array. An empty array is returned unchanged.
    If args Is Nothing OrElse args.Length = 0 Then Return If(args, System.Array.Empty(Of String)())
    If Not args(0).StartsWith(ProtocolPrefix, StringComparison.OrdinalIgnoreCase) Then Return args
    Dim serie = args(0).Substring(ProtocolPrefix.Length).TrimEnd("/"c).Trim()
    Return If(serie.IsEmpty, System.Array.Empty(Of String)(), {serie})
  End Function

  ''' <summary>
  ''' Each step catches its own errors, so a failure in one does not stop the others.
  ''' </summary>
  Public Sub RegistrarTodo()
    RegistrarEnPath()
    RegistrarAlias()
    RegistrarProtocolo()
  End Sub

  ''' <summary>Registra el launcher home (Paths.LauncherHome) en el PATH de
  ''' usuario, dejándolo como primera entrada. Es idempotente: si ya es la
  ''' primera no se toca nada; si no, se quitan sus otras apariciones. Si
  ''' falla, solo se registra el error.</summary>
  Private Sub RegistrarEnPath()
    Try
      ' Trailing separators are trimmed on both sides so "...\bin" and "...\bin\" compare equal.
      Dim home = Paths.LauncherHome.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
      Dim current = If(System.Environment.GetEnvironmentVariable("PATH", EnvironmentVariableTarget.User), "")
      Dim entries = current.Split(";"c, StringSplitOptions.RemoveEmptyEntries) _
        .Select(Function(e) e.Trim()).Where(Function(e) e.Length > 0).ToList()
      ' Sin entradas repetidas: el home va primero y se quita de donde estuviera.
      Dim rest = entries.Where(Function(e) Not String.Equals(e.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar), home, StringComparison.OrdinalIgnoreCase)).ToList()
      ' Already first means no write at all. In that case later copies of the home are left as
      ' they are.
      If entries.Count > 0 AndAlso String.Equals(entries(0).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar), home, StringComparison.OrdinalIgnoreCase) Then Return
      Dim newPath = home
      If rest.Count > 0 Then newPath &= ";" & String.Join(";", rest)
      ' This updates only the stored user PATH. Consoles opened afterwards see it; this process's
      ' environment is unchanged.
      Environment.SetEnvironmentVariable("PATH", newPath, EnvironmentVariableTarget.User)
      Log.Information("Registered in user PATH (first entry): {path}", home)
    Catch ex As Exception
      Log.Error(ex, "Failed to register in user PATH.")
    End Try
  End Sub

  ''' <summary>Crea junto al ejecutable un alias de comando (dl.cmd) que lo
  ''' invoca con los mismos argumentos, para poder lanzarlo como "dl" desde
  ''' cualquier consola (con la carpeta en el PATH; ver RegistrarEnPath). Es
  ''' idempotente, y si falla, solo se registra un aviso.</summary>
  Private Sub RegistrarAlias()
    Try
      Dim exePath = System.Environment.ProcessPath
      If exePath.IsEmpty Then Return
      Dim exeName = System.IO.Path.GetFileName(exePath)
      Dim cmdPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(exePath), "dl.cmd")
      ' For "SolvaZa.exe" this gives "%~dp0SolvaZa.exe" %*. %~dp0 is the script's own folder, so
      ' the alias works from any working directory.
      Dim content = "@echo off" & vbCrLf & """%~dp0" & exeName & """ %*" & vbCrLf
      ' The file is rewritten only when its exact text differs, e.g. after the executable is
      ' renamed.
      If System.IO.File.Exists(cmdPath) AndAlso String.Equals(System.IO.File.ReadAllText(cmdPath), content, StringComparison.Ordinal) Then Return
      System.IO.File.WriteAllText(cmdPath, content, System.Text.Encoding.ASCII)
      Log.Information("Created alias dl.cmd -> {exe}", exeName)
    Catch ex As Exception
      Log.Warning(ex, "Failed to create dl alias.")
    End Try
  End Sub

  ''' <summary>Registra el protocolo (ProtocolName) para el usuario actual,
  ''' apuntando al ejecutable con la URL como primer argumento. Si ya está
  ''' registrado con el mismo comando no se toca nada.</summary>
  Private Sub RegistrarProtocolo()
    Try
      Dim exePath = Environment.ProcessPath
      If exePath.IsEmpty Then Return
      Dim command = $"""{exePath}"" ""%1"""
      Dim icon = $"""{exePath}"",0"

      ' Only the command value is compared. When it matches, the name and icon keys are not
      ' rewritten either.
      Using key = Registry.CurrentUser.OpenSubKey($"Software\Classes\{ProtocolName}\shell\open\command", False)
        If key IsNot Nothing AndAlso String.Equals(TryCast(key.GetValue(""), String), command, StringComparison.OrdinalIgnoreCase) Then Return
      End Using

      Using key = Registry.CurrentUser.CreateSubKey($"Software\Classes\{ProtocolName}")
        key.SetValue("", "URL:Belvevan Desktop Protocol")
        ' The empty "URL Protocol" value is what marks this key as a URL scheme handler for
        ' Windows.
        key.SetValue("URL Protocol", "")
      End Using
      Using key = Registry.CurrentUser.CreateSubKey($"Software\Classes\{ProtocolName}\DefaultIcon")
        key.SetValue("", icon)
      End Using
      Using key = Registry.CurrentUser.CreateSubKey($"Software\Classes\{ProtocolName}\shell\open\command")
        key.SetValue("", command)
      End Using
      Log.Information("Registered {protocol}:// handler -> {exe}", ProtocolName, exePath)
    Catch ex As Exception
      Log.Warning(ex, "Failed to register {protocol}:// handler.", ProtocolName)
    End Try
  End Sub
End Module
