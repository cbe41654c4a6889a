Imports System.IO

''' <summary>The `dl` jobs that reach the outside services, run as the built launcher against the stand-in server.</summary>
Public Class LauncherTests
    Inherits TestHome

    <Fact>
    Public Sub Login_SavesTheAccountsLicenceWithTheAliasAndItsTcpValues()
        IniciarSesion(StandIn.Clave, $"Licencia {StandIn.Serie} guardada")
        Dim lic = LicenseService.Current()
        Assert.Equal(StandIn.Serie, lic.Serie)
        Assert.Equal("Oficina", lic.Alias)
        Assert.Equal(StandIn.TcpDir, lic.TcpDir)
        Assert.Equal(StandIn.TcpPass, lic.TcpPass)
    End Sub

    <Fact>
    Public Sub Login_WithAWrongPassword_IsReportedAndSavesNothing()
        IniciarSesion("Otra-clave-1", "Usuario o clave incorrectos")
        Assert.Empty(LicenseService.List())
        Assert.False(File.Exists(Path.Combine(Paths.AppDataRoot, "licenses.json")))
    End Sub

    ''' <summary>`dl login` typing the alias Oficina, the stand-in account's email and this password; waits for the answer.</summary>
    Private Shared Sub IniciarSesion(clave As String, respuesta As String)
        Using dl As New Launcher("login")
            dl.Esperar("Alias:").Teclear("Oficina" & vbCr)
            dl.Esperar("Usuario:").Teclear(StandIn.Email & vbCr)
            dl.Esperar("Clave:").Teclear(clave & vbCr)
            dl.Esperar(respuesta)
            dl.Terminar()
        End Using
    End Sub

    <Fact>
    Public Sub OpenLicence_DownloadsTheMissingClientFiles_ThenStartsBelvevanInItsOrganizationFolder()
        Dim lic = LicenseService.Use(StandIn.Serie)
        lic.TcpDir = "tcp.prueba.example:9000"
        lic.TcpPass = "clave-tcp"
        LicenseService.Save(lic)
        Dim carpeta = Paths.VersionDirectory(StandIn.Version)
        Directory.CreateDirectory(carpeta)
        File.WriteAllText(Path.Combine(carpeta, "Belvevan.Datos.dll"), "ya estaba")

        Using dl As New Launcher(StandIn.Serie)
            dl.Esperar($"Versión disponible: {StandIn.Version}")
            dl.Esperar("2 archivo(s) descargados")
            '--- Downloaded files carry no exec bit on Linux: the first start fails and is reported.
            dl.Esperar("No se ha podido abrir Belvevan")
            dl.Terminar()
        End Using
        Assert.Equal("ya estaba", File.ReadAllText(Path.Combine(carpeta, "Belvevan.Datos.dll")))
        Assert.Contains("<configuration>", File.ReadAllText(Path.Combine(carpeta, "Belvevan.exe.config")))
        '--- notas-de-version.txt is listed by the CDN but is no client file.
        Assert.Equal({"Belvevan.Datos.dll", "Belvevan.exe", "Belvevan.exe.config"},
                     Directory.GetFiles(carpeta).Select(AddressOf Path.GetFileName).Order(StringComparer.Ordinal))

        Dim exe = Path.Combine(carpeta, "Belvevan.exe")
        File.SetUnixFileMode(exe, File.GetUnixFileMode(exe) Or UnixFileMode.UserExecute)
        Using dl As New Launcher(StandIn.Serie)
            dl.Esperar("Ya lo tienes todo descargado")
            dl.Esperar($"Belvevan v{StandIn.Version} está abriendo")
            dl.Terminar()
        End Using
        Dim organizacion = Paths.OrganizationDirectory(StandIn.Serie)
        '--- Belvevan runs on its own after the launcher ends: give it time to write what it got.
        Dim registro = Path.Combine(organizacion, "belvevan-arranque.txt")
        For espera = 1 To 100
            If File.Exists(registro) AndAlso File.ReadAllLines(registro).Length = 3 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal({"carpeta=" & organizacion, "BELVEVAN_TCP_DIR=tcp.prueba.example:9000", "BELVEVAN_TCP_PASS=clave-tcp"},
                     File.ReadAllLines(registro))
    End Sub

    <Fact>
    Public Sub UnknownLicence_IsForgottenAndAnotherIsAskedFor()
        Using dl As New Launcher("ZZ9999")
            dl.Esperar("El servidor no reconoce esta licencia")
            dl.Esperar("Licencia:")
            ReloadStore()
            Assert.Null(LicenseService.Current())
            Assert.False(File.Exists(Paths.LicensePath))
            dl.Teclear(StandIn.Serie & vbCr)
            dl.Esperar($"Licencia actual: {StandIn.Serie}")
            dl.Esperar($"Versión disponible: {StandIn.Version}")
            dl.Terminar()
        End Using
        ReloadStore()
        Assert.Equal(StandIn.Serie, LicenseService.Current().Serie)
    End Sub

    <Fact>
    Public Sub Update_ReportsThePublishedVersionAgainstTheRunningOne()
        Using dl As New Launcher("update")
            '--- A Linux executable has no version resource: the running launcher reads as 0.0.0 here.
            dl.Esperar("Version instalada: 0.0.0")
            dl.Esperar("Ultima publicada:  0.0.0")
            dl.Esperar("Estas en la ultima version")
            dl.Terminar()
        End Using
    End Sub
End Class
