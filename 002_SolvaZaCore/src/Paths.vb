''' <summary>
''' El layout de disco del launcher.
''' 
''' %APPDATA%\Belvevan\ (AppDataRoot):
'''   settings.cfg (la licencia, forma antigua)
'''   Desktop\{version}\ (versiones desplegadas del programa)
'''   Organization\{license}\ (datos de cada licencia)
''' %LOCALAPPDATA%\Belvevan\ (LocalAppDataRoot):
'''   bin\ (LauncherHome), con el ejecutable canónico del launcher.
''' </summary>
Public Module Paths
  ''' <summary>
  ''' Declaration order matters. Each later field reads a property whose backing field must already
  ''' be set above it.
  ''' </summary>
  Private _AppDataRoot As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Belvevan")

  Public ReadOnly Property AppDataRoot As String
    Get
      Return _AppDataRoot
    End Get
  End Property

  ''' <summary>
  ''' Same file that LicenseService migrates as the legacy selection.
  ''' </summary>
  Private _LicensePath As String = System.IO.Path.Combine(AppDataRoot, "settings.cfg")

  Public ReadOnly Property LicensePath As String
    Get
      Return _LicensePath
    End Get
  End Property

  Private _DesktopRoot As String = System.IO.Path.Combine(AppDataRoot, "Desktop")

  Public ReadOnly Property DesktopRoot As String
    Get
      Return _DesktopRoot
    End Get
  End Property

  Private _OrganizationRoot As String = System.IO.Path.Combine(AppDataRoot, "Organization")

  Public ReadOnly Property OrganizationRoot As String
    Get
      Return _OrganizationRoot
    End Get
  End Property

  ''' <summary>
  ''' This is the local folder, separate from AppDataRoot, which is under roaming ApplicationData.
  ''' </summary>
  Private _LocalAppDataRoot As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Belvevan")

  ''' <summary>La carpeta local (%LOCALAPPDATA%\Belvevan) bajo la que vive
  ''' el launcher.</summary>
  Public ReadOnly Property LocalAppDataRoot As String
    Get
      Return _LocalAppDataRoot
    End Get
  End Property

  ''' <summary>
  ''' Depends on _LocalAppDataRoot being initialised above.
  ''' </summary>
  Private _LauncherHome As String = System.IO.Path.Combine(LocalAppDataRoot, "bin")

  ''' <summary>El launcher home: la carpeta bin bajo LocalAppDataRoot, que se
  ''' registra en el PATH de usuario.</summary>
  Public ReadOnly Property LauncherHome As String
    Get
      Return _LauncherHome
    End Get
  End Property

  ''' <summary>
  ''' Depends on _LauncherHome being initialised above.
  ''' </summary>
  Private _CanonicalLauncherExe As String = System.IO.Path.Combine(LauncherHome, "SolvaZa.exe")

  ''' <summary>El ejecutable canónico del launcher dentro de LauncherHome.</summary>
  Public ReadOnly Property CanonicalLauncherExe As String
    Get
      Return _CanonicalLauncherExe
    End Get
  End Property

  Public Function VersionDirectory(version As String) As String
    Return System.IO.Path.Combine(DesktopRoot, version)
  End Function

  Public Function OrganizationDirectory(license As String) As String
    ' The argument is not validated. A rooted value or one containing ".." points outside
    ' OrganizationRoot, which is why the delete path checks containment.
    Return System.IO.Path.Combine(OrganizationRoot, license)
  End Function
End Module
