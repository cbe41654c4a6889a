Imports System.IO

''' <summary>
''' Each test starts with the app-data folder deleted and LicenseService's loaded state reset by the
''' TestHome constructor, and tests never run in parallel, so they share one temporary home without
''' clashing.
''' </summary>
Public Class EngineTests
    Inherits TestHome

    <Fact>
    Public Sub NormalizarArgs_TakesTheSerieFromTheProtocolUrl()
        ' The scheme is recognised in either letter case and the host becomes the only argument.
        ' An empty host leaves no arguments, arguments that are not URLs pass through unchanged,
        ' and Nothing gives an empty array rather than failing.
        Assert.Equal({"AB1234"}, Registro.NormalizarArgs({"DinaupDsktp://AB1234/"}))
        Assert.Empty(Registro.NormalizarArgs({"dinaupdsktp:///"}))
        Assert.Equal({"connect", "AB1"}, Registro.NormalizarArgs({"connect", "AB1"}))
        Assert.Empty(Registro.NormalizarArgs(Nothing))
    End Sub

    <Fact>
    Public Sub EsVersionValida_OnlyNumbersAndDots()
        Assert.True(Engine.EsVersionValida("8.395"))
        Assert.True(Engine.EsVersionValida("8.12.3"))
        ' A version string later becomes a folder name, so a path such as "../x" must be refused.
        ' A trailing dot, an empty string and a 33-character string are refused too, so there is a
        ' length limit.
        Assert.False(Engine.EsVersionValida(".." & Path.DirectorySeparatorChar & "x"))
        Assert.False(Engine.EsVersionValida("8."))
        Assert.False(Engine.EsVersionValida(""))
        Assert.False(Engine.EsVersionValida(New String("1"c, 33)))
    End Sub

    <Fact>
    Public Sub UltimaVersionLocal_OnlyCountsCompleteVersions()
        ' 9.0 is the highest number but has no .completa marker, so it is ignored. 8.10 beats 8.9,
        ' which shows the parts are compared as numbers: compared as text, "8.9" would win.
        Instalar("8.9", completa:=True)
        Instalar("8.10", completa:=True)
        Instalar("9.0", completa:=False)
        Assert.Equal("8.10", Engine.UltimaVersionLocal())
    End Sub

    <Fact>
    Public Sub BorrarVersion_RefusesPathsOutsideDesktop()
        Directory.CreateDirectory(Paths.OrganizationDirectory("AB1"))
        ' The argument is resolved under the versions' folder, and "../Organization" would point
        ' outside it. The call is refused and AB1's folder survives, while a plain version name is
        ' deleted.
        Assert.False(Engine.BorrarVersion(Path.Combine("..", "Organization")))
        Assert.True(Directory.Exists(Paths.OrganizationDirectory("AB1")))
        Instalar("8.1", completa:=True)
        Assert.True(Engine.BorrarVersion("8.1"))
        Assert.False(Directory.Exists(Paths.VersionDirectory("8.1")))
    End Sub

    <Fact>
    Public Sub PorCiento_CountsFinishedFilesAndThePartOfTheCurrentOne()
        ' Worked from the cases below: (Indice - 1 + BytesArchivo / BytesArchivoTotal) / Total ×
        ' 100. For file 1 of 2 at 50/100 bytes: (0 + 0.5) / 2 = 25. A default object with Total 0
        ' gives 0, not a division error.
        Assert.Equal(0, New ProgresoDescarga().PorCiento)
        Assert.Equal(25, New ProgresoDescarga With {.Indice = 1, .Total = 2, .BytesArchivo = 50, .BytesArchivoTotal = 100}.PorCiento)
        Assert.Equal(50, New ProgresoDescarga With {.Indice = 2, .Total = 2}.PorCiento)
        Assert.Equal(100, New ProgresoDescarga With {.Indice = 2, .Total = 2, .BytesArchivo = 100, .BytesArchivoTotal = 100}.PorCiento)
    End Sub

    <Fact>
    Public Sub BytesLegibles_UsesTheLargestUnit()
        ' 5242880 is 5 × 1024², shown without decimals. 1610612736 is 1.5 × 1024³, so the expected
        ' text is built with the current culture's decimal separator.
        Assert.Equal("1023 B", Mantenimiento.BytesLegibles(1023))
        Assert.Equal("5 MB", Mantenimiento.BytesLegibles(5242880))
        Assert.Equal(1.5.ToString("0.0") & " GB", Mantenimiento.BytesLegibles(1610612736))
    End Sub

    <Fact>
    Public Sub DescargarVersion_Complete_LeavesTheFilesAndTheMarker()
        Dim r = Descargar(Nothing, Threading.CancellationToken.None)
        Assert.Equal(EstadoDescarga.Completa, r.Estado)
        Assert.Equal(3, r.Total)
        Dim dir = Paths.VersionDirectory(StandIn.Version)
        Assert.True(File.Exists(Path.Combine(dir, "Belvevan.exe.config")))
        Assert.True(File.Exists(Path.Combine(dir, ".completa")))
    End Sub

    <Fact>
    Public Sub DescargarVersion_AFileThatCannotBeWritten_IsIncompleteWithoutMarker()
        '--- Where Belvevan.Datos.dll is first written stands a folder: every try of that file fails.
        Dim dir = Paths.VersionDirectory(StandIn.Version)
        ' The process id in the name matches the temporary name this process's download uses for
        ' that file.
        Directory.CreateDirectory(Path.Combine(dir, $"Belvevan.Datos.dll.{Environment.ProcessId}.tmp"))
        Dim r = Descargar(Nothing, Threading.CancellationToken.None)
        Assert.Equal(EstadoDescarga.Incompleta, r.Estado)
        ' One failed file is enough to make the result Incompleta. The other files are still
        ' written, but the .completa marker is not.
        Assert.Equal(1, r.Fallidos)
        Assert.True(File.Exists(Path.Combine(dir, "Belvevan.exe")))
        Assert.False(File.Exists(Path.Combine(dir, ".completa")))
    End Sub

    <Fact>
    Public Sub DescargarVersion_CancelledAfterTheFirstFile_IsCancelledWithoutMarker()
        Using cts As New Threading.CancellationTokenSource()
            Dim r = Descargar(New CancelaAlAvisar(cts), cts.Token)
            Assert.Equal(EstadoDescarga.Cancelada, r.Estado)
        End Using
        ' The first report cancels the download, so only one file is left in the version folder,
        ' with no marker.
        Assert.Single(Directory.GetFiles(Paths.VersionDirectory(StandIn.Version)))
    End Sub

    ''' <summary>
    ''' Runs the async download to completion on the test thread with default AppSettings. Without
    ''' the proxy variable the test fails early instead of timing out.
    ''' </summary>
    Private Shared Function Descargar(progreso As IProgress(Of ProgresoDescarga), ct As Threading.CancellationToken) As ResultadoDescarga
        StandIn.Requerido()
        Return Engine.DescargarVersionAsync(StandIn.Version, New AppSettings(), progreso, ct).GetAwaiter().GetResult()
    End Function

    ''' <summary>Cancels the download at the first progress report, before the next file.</summary>
    Private Class CancelaAlAvisar
        Implements IProgress(Of ProgresoDescarga)
        Private ReadOnly _cts As Threading.CancellationTokenSource
        Public Sub New(cts As Threading.CancellationTokenSource)
            _cts = cts
        End Sub
        ''' <summary>
        ''' The download reports progress after each file. Calling Cancel again on an
        ''' already-cancelled source does nothing, so repeated reports are harmless.
        ''' </summary>
        Public Sub Report(value As ProgresoDescarga) Implements IProgress(Of ProgresoDescarga).Report
            _cts.Cancel()
        End Sub
    End Class

    ''' <summary>
    ''' Fakes an installed version: the folder with a Belvevan.exe, plus the .completa marker only
    ''' when completa is True.
    ''' </summary>
    Private Shared Sub Instalar(version As String, completa As Boolean)
        Dim dir = Paths.VersionDirectory(version)
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "Belvevan.exe"), "x")
        If completa Then File.WriteAllText(Path.Combine(dir, ".completa"), "")
    End Sub
End Class
