Imports System.IO
Imports SolvaZa

''' <summary>The `dl` commands that need no key-reading console, through Dispatch as MainModule calls it.</summary>
Public Class CommandsTests
    Inherits TestHome

    <Fact>
    Public Sub Help_PrintsTheCommandTable()
        ' Dl's first argument is the text typed on the console, the rest are the command's
        ' arguments, and it returns what was printed.
        Dim salida = Dl("", "help")
        For Each comando In {"login", "connect <lic>", "list", "forget", "explorer", "clean", "update", "defender", "help"}
            ' PadRight(18) checks that each command begins a column 18 characters wide.
            Assert.Contains(comando.PadRight(18), salida)
        Next
    End Sub

    <Fact>
    Public Sub Connect_StoresTheLicenceAsCurrent_AndAsksForAnAlias()
        ' An upper-case command word and a padded licence still work: the licence is stored
        ' trimmed as "AB1234", and the typed line answers the alias prompt.
        Dl("Oficina" & vbLf, "CONNECT", " AB1234 ")
        Assert.Equal("AB1234", LicenseService.Current().Serie)
        Assert.Equal("Oficina", LicenseService.Current().Alias)
    End Sub

    <Fact>
    Public Sub Connect_WithoutLicence_ReportsTheMissingArgument()
        Dim salida = Dl("", "connect")
        Assert.Contains("Te falta escribir la licencia", salida)
        Assert.Empty(LicenseService.List())
    End Sub

    <Fact>
    Public Sub Clean_AfterYes_RemovesDownloadsAndLicences()
        ' A downloaded version folder and a licence are set up so clean has something to remove;
        ' the "y" answer confirms it.
        Directory.CreateDirectory(Paths.VersionDirectory("8.1"))
        File.WriteAllText(Path.Combine(Paths.VersionDirectory("8.1"), "Belvevan.exe"), "x")
        LicenseService.Use("AB1")
        Dl("y" & vbLf, "clean")
        Assert.False(Directory.Exists(Paths.DesktopRoot))
        Assert.Empty(LicenseService.List())
    End Sub

    <Fact>
    Public Sub Clean_AfterNo_KeepsEverything()
        LicenseService.Use("AB1")
        Dim salida = Dl("n" & vbLf, "clean")
        Assert.Contains("No se ha borrado nada", salida)
        Assert.Single(LicenseService.List())
    End Sub

    <Fact>
    Public Sub Forget_AfterYes_RemovesTheLicenceAndItsOrganizationFolder()
        LicenseService.Use("AB1")
        LicenseService.Use("CD2")
        Directory.CreateDirectory(Paths.OrganizationDirectory("AB1"))
        ' "ab1" in lower case matches AB1, and once AB1 is forgotten, CD2 becomes current.
        Dl("y" & vbLf, "forget", "ab1")
        Assert.Null(LicenseService.Find("AB1"))
        Assert.False(Directory.Exists(Paths.OrganizationDirectory("AB1")))
        Assert.Equal("CD2", LicenseService.Current().Serie)
    End Sub

    <Fact>
    Public Sub Forget_UnknownSerie_IsReported()
        LicenseService.Use("AB1")
        ' No input is needed, since an unknown serie is reported without asking for confirmation.
        Dim salida = Dl("", "forget", "ZZ9")
        Assert.Contains("No tengo guardada la licencia 'ZZ9'", salida)
        Assert.NotNull(LicenseService.Find("AB1"))
    End Sub

    <Fact>
    Public Sub UnknownWord_IsNotACommand()
        Assert.False(CommandsModule.IsCommand("AB1234"))
        ' Dispatch's task gives False for a word that is not a command.
        Assert.False(CommandsModule.Dispatch({"AB1234"}).Result)
    End Sub

    <Fact>
    Public Sub HumanBytes_UsesPowersOf1024()
        ' 1023 stays in bytes; 1536 = 1.5 × 1024 gives 1.5 KB with the culture's decimal
        ' separator; 5368709120 = 5 × 1024³ gives "5 GB" with no decimals.
        Assert.Equal("1023 B", CommandsModule.HumanBytes(1023))
        Assert.Equal(1.5.ToString("0.#") & " KB", CommandsModule.HumanBytes(1536))
        Assert.Equal("5 GB", CommandsModule.HumanBytes(5368709120))
    End Sub
End Class
