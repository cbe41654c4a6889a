Imports System.IO

Public Class EngineTests
    Inherits TestHome

    <Fact>
    Public Sub NormalizarArgs_TakesTheSerieFromTheProtocolUrl()
        Assert.Equal({"AB1234"}, Registro.NormalizarArgs({"DinaupDsktp://AB1234/"}))
        Assert.Empty(Registro.NormalizarArgs({"dinaupdsktp:///"}))
        Assert.Equal({"connect", "AB1"}, Registro.NormalizarArgs({"connect", "AB1"}))
        Assert.Empty(Registro.NormalizarArgs(Nothing))
    End Sub

    <Fact>
    Public Sub EsVersionValida_OnlyNumbersAndDots()
        Assert.True(Engine.EsVersionValida("8.395"))
        Assert.True(Engine.EsVersionValida("8.12.3"))
        Assert.False(Engine.EsVersionValida(".." & Path.DirectorySeparatorChar & "x"))
        Assert.False(Engine.EsVersionValida("8."))
        Assert.False(Engine.EsVersionValida(""))
        Assert.False(Engine.EsVersionValida(New String("1"c, 33)))
    End Sub

    <Fact>
    Public Sub UltimaVersionLocal_OnlyCountsCompleteVersions()
        Instalar("8.9", completa:=True)
        Instalar("8.10", completa:=True)
        Instalar("9.0", completa:=False)
        Assert.Equal("8.10", Engine.UltimaVersionLocal())
    End Sub

    <Fact>
    Public Sub BorrarVersion_RefusesPathsOutsideDesktop()
        Directory.CreateDirectory(Paths.OrganizationDirectory("AB1"))
        Assert.False(Engine.BorrarVersion(Path.Combine("..", "Organization")))
        Assert.True(Directory.Exists(Paths.OrganizationDirectory("AB1")))
        Instalar("8.1", completa:=True)
        Assert.True(Engine.BorrarVersion("8.1"))
        Assert.False(Directory.Exists(Paths.VersionDirectory("8.1")))
    End Sub

    <Fact>
    Public Sub PorCiento_CountsFinishedFilesAndThePartOfTheCurrentOne()
        Assert.Equal(0, New ProgresoDescarga().PorCiento)
        Assert.Equal(25, New ProgresoDescarga With {.Indice = 1, .Total = 2, .BytesArchivo = 50, .BytesArchivoTotal = 100}.PorCiento)
        Assert.Equal(50, New ProgresoDescarga With {.Indice = 2, .Total = 2}.PorCiento)
        Assert.Equal(100, New ProgresoDescarga With {.Indice = 2, .Total = 2, .BytesArchivo = 100, .BytesArchivoTotal = 100}.PorCiento)
    End Sub

    <Fact>
    Public Sub BytesLegibles_UsesTheLargestUnit()
        Assert.Equal("1023 B", Mantenimiento.BytesLegibles(1023))
        Assert.Equal("5 MB", Mantenimiento.BytesLegibles(5242880))
        Assert.Equal(1.5.ToString("0.0") & " GB", Mantenimiento.BytesLegibles(1610612736))
    End Sub

    Private Shared Sub Instalar(version As String, completa As Boolean)
        Dim dir = Paths.VersionDirectory(version)
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "Belvevan.exe"), "x")
        If completa Then File.WriteAllText(Path.Combine(dir, ".completa"), "")
    End Sub
End Class
