using AngleSharp.Dom;
using Bunit;
using Microsoft.AspNetCore.Components.Web;
using SolvaZa.Core;
using SolvaZa.Services;
using Xunit;

namespace SolvaZa.Screens.Tests;

/// <summary>
/// The launcher's window through Shell and LauncherFlowService, against the stand-in server (its
/// version service, CDN with the Belvevan.exe stand-in, and sign-in), reached through the proxy
/// variables test.sh exports.
/// </summary>
public class ShellTests : ScreensHome
{
    [Fact]
    public void OneSavedLicence_IsOpened_DownloadThenLaunching()
    {
        Guardar(("BV1001", "Oficina"));
        int total = 0, porCiento = 0;

        var cut = Abrir();
        Flow.Changed += () => { if (Flow.TotalArchivos > 0) (total, porCiento) = (Flow.TotalArchivos, Flow.PorCiento); };

        cut.WaitForState(() => Vistas.Contains(ScreenE.Launching) && Flow.Screen == ScreenE.Licenses, Plazo(30));
        Assert.True(UiViva);
        Assert.True(Vistas.IndexOf(ScreenE.Download) < Vistas.IndexOf(ScreenE.Launching));
        Assert.Equal((3, 100), (total, porCiento));
        Assert.True(File.Exists(Path.Combine(Paths.VersionDirectory("8.395"), "Belvevan.exe.config")));
        Assert.Contains("carpeta=" + Paths.OrganizationDirectory("BV1001"), Arranque("BV1001"));
        Assert.Contains("la última que abriste", cut.Find(".lin").TextContent);
    }

    [Fact]
    public void NoLicence_Login_SignInWithAStandInUser_ListsItsLicence()
    {
        var cut = Abrir();
        cut.WaitForState(() => Flow.Screen == ScreenE.Login);
        Assert.Empty(cut.FindAll(".botones .sec"));

        Entrar(cut, "ana", "Oficina-2024");
        cut.WaitForAssertion(() => Assert.Contains("not a valid e-mail", cut.Find(".aviso.err").TextContent));
        Entrar(cut, "ana@oficina.example", "Otra-clave-1");
        cut.WaitForAssertion(() => Assert.Contains("Usuario o clave incorrectos", cut.Find(".aviso.err").TextContent));

        Entrar(cut, "ana@oficina.example", "Oficina-2024");
        // The only licence is opened at once, and the window comes back to the list.
        cut.WaitForState(() => Vistas.Contains(ScreenE.Launching) && Flow.Screen == ScreenE.Licenses, Plazo(30));
        Assert.Contains("BV1001", cut.Find(".lin").TextContent);
        License lic = LicenseService.Current();
        Assert.Equal(("BV1001", "tcp.oficina.example:9100", "oficina-tcp-7Q2"), (lic.Serie, lic.TcpDir, lic.TcpPass));
        Assert.Contains("BELVEVAN_TCP_DIR=tcp.oficina.example:9100", Arranque("BV1001"));
    }

    [Fact]
    public void LicencesScreen_Filters_Renames_AndForgets()
    {
        Guardar(("AA01", "Carpintería Vidal"), ("AA02", "Talleres Norte"), ("AA03", "Vidal Hermanos"), ("AA04", "Bar Centro"),
            ("AA05", ""), ("AA06", "Clínica Sur"), ("AA07", "Ferretería Este"));
        Directory.CreateDirectory(Paths.OrganizationDirectory("AA03"));
        Assert.Equal(7, Atajos.CrearTodos());

        var cut = Abrir();
        cut.WaitForState(() => Flow.Screen == ScreenE.Licenses);
        Assert.Equal(7, cut.FindAll(".lin").Count);

        // Every word must be in the name or the serie.
        cut.Find(".buscador input").Input("vidal 03");
        Assert.Equal("Vidal Hermanos", cut.Find(".lin .t").TextContent);
        Assert.Contains("1 de 7 licencias", cut.Markup);
        cut.Find(".buscador .boti").Click();
        Assert.Equal(7, cut.FindAll(".lin").Count);

        Fila(cut, "AA05").QuerySelector("[title='Cambiar el nombre']").Click();
        cut.Find(".panel input").Input("  Estudio Oeste ");
        cut.Find(".botones .pri").Click();
        Assert.Equal("Estudio Oeste", LicenseService.Find("AA05").Alias);
        Assert.Contains("Estudio Oeste", Fila(cut, "AA05").TextContent);

        Fila(cut, "AA03").QuerySelector("[title='Olvidar esta licencia']").Click();
        cut.Find(".botones .peligro").Click();
        cut.WaitForState(() => cut.FindAll(".lin").Count == 6);
        Assert.Null(LicenseService.Find("AA03"));
        Assert.False(Directory.Exists(Paths.OrganizationDirectory("AA03")));
        Assert.DoesNotContain(Directory.GetFiles(Escritorio), f => f.Contains("(AA03)"));
        Assert.Equal(6, Directory.GetFiles(Escritorio, "*.url").Length);
    }

    [Fact]
    public void UnknownLicence_ShowsTheNotice_WithItsTwoActions()
    {
        // Saved here, but the version service does not know it (404).
        Guardar(("ZZ0404", "Antigua"));
        var cut = Abrir();
        cut.WaitForState(() => Flow.Screen == ScreenE.Aviso, Plazo(30));
        Assert.Equal("El servidor no reconoce esta licencia", cut.Find("h1").TextContent);
        Assert.Equal(new[] { "Iniciar sesión", "Ver mis licencias" }, cut.FindAll(".botones button").Select(b => b.TextContent));
        Assert.Null(LicenseService.Current());
        cut.FindAll(".botones button")[1].Click();
        cut.WaitForState(() => Flow.Screen == ScreenE.Licenses);

        // Not saved here: it is not added from the command line.
        cut = Abrir("XX9999");
        cut.WaitForState(() => Flow.Screen == ScreenE.Aviso);
        Assert.Equal("Esa licencia no está en este equipo", cut.Find("h1").TextContent);
        Assert.Contains("bot pri", cut.FindAll(".botones button")[0].ClassName);
        cut.FindAll(".botones button")[0].Click();
        cut.WaitForState(() => Flow.Screen == ScreenE.Login);
        Assert.Null(LicenseService.Find("XX9999"));
    }

    [Fact]
    public void DownloadCancelled_GoesBackToTheLicences()
    {
        Guardar(("BV1001", "Oficina"));
        bool cancelada = false;
        string titulo = "";

        var cut = Abrir();
        // Cancelled as soon as the download screen offers it.
        Flow.Changed += () =>
        {
            if (cancelada || !Flow.Cancelable || Flow.Screen != ScreenE.Download) return;
            cancelada = true;
            titulo = cut.Find("h1").TextContent;
            _ = cut.Find(".botones .sec").ClickAsync(new MouseEventArgs());
        };

        cut.WaitForState(() => cancelada && Flow.Screen == ScreenE.Licenses, Plazo(30));
        Assert.Equal("Descargando Belvevan 8.395", titulo);
        Assert.DoesNotContain(ScreenE.Launching, Vistas);
        Assert.False(File.Exists(Path.Combine(Paths.VersionDirectory("8.395"), ".completa")));
    }

    [Fact]
    public void Settings_MakesShortcuts_AndDeletesAllAfterTheSummaryAndConfirmation()
    {
        Guardar(("BV1001", "Oficina"), ("BV2002", "Taller"));
        Directory.CreateDirectory(Paths.VersionDirectory("8.395"));
        File.WriteAllText(Path.Combine(Paths.VersionDirectory("8.395"), "Belvevan.exe"), "x");
        Directory.CreateDirectory(Paths.OrganizationDirectory("BV1001"));

        var cut = Abrir();
        cut.WaitForState(() => Flow.Screen == ScreenE.Licenses);
        cut.Find(".wbtn").Click();
        Assert.Equal(ScreenE.Settings, Flow.Screen);

        Accion(cut, "Accesos directos").Click();
        cut.WaitForAssertion(() => Assert.Contains("2 acceso(s) directo(s)", cut.Find(".aviso.ok").TextContent));
        Assert.Contains("URL=dinaupdsktp://BV2002", File.ReadAllText(Path.Combine(Escritorio, "Taller (BV2002).url")));

        Accion(cut, "Borrar todo").Click();
        cut.WaitForAssertion(() => Assert.Contains("1 versión(es)", cut.Find(".panel .aviso.err").TextContent));
        Assert.Contains("2 licencia(s) guardadas", cut.Find(".panel .aviso.err").TextContent);
        Assert.True(Directory.Exists(Paths.DesktopRoot));

        cut.Find(".botones .peligro").Click();
        cut.WaitForState(() => Flow.Screen == ScreenE.Login);
        Assert.Empty(LicenseService.List());
        Assert.False(Directory.Exists(Paths.DesktopRoot));
        Assert.False(Directory.Exists(Paths.OrganizationDirectory("BV1001")));
    }

    private static void Entrar(IRenderedComponent<Components.Shell> cut, string usuario, string clave)
    {
        cut.Find("input[placeholder='tu@empresa.com']").Input(usuario);
        cut.Find(".val input:not([placeholder])").Input(clave);
        cut.Find(".botones .pri").Click();
    }

    private static IElement Fila(IRenderedComponent<Components.Shell> cut, string serie) =>
        cut.FindAll(".lin").Single(f => f.QuerySelector(".serie").TextContent == serie);

    private static IElement Accion(IRenderedComponent<Components.Shell> cut, string titulo) =>
        cut.FindAll("button.accion").Single(b => b.TextContent.Contains(titulo));
}
