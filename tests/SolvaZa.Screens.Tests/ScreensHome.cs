using System.Collections;
using System.Reflection;
using Bunit;
using Microsoft.Extensions.DependencyInjection;
using SolvaZa.Components;
using SolvaZa.Core;
using SolvaZa.Services;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SolvaZa.Screens.Tests;

/// <summary>
/// Points the user's folders (HOME, XDG_CONFIG_HOME, XDG_DATA_HOME; Core's Paths reads them once)
/// at a temporary home before any test touches them, and gives each test an empty store. Abrir puts
/// the window together as ShellForm does: a LauncherFlowService with the start's arguments and a
/// callback for the live interface, and the Shell component over it.
/// </summary>
public abstract class ScreensHome : IDisposable
{
    protected static readonly string Home = Path.Combine(Path.GetTempPath(), "solvaza-screens-" + Guid.NewGuid().ToString("N"));
    protected static readonly string Escritorio = Path.Combine(Home, "Desktop");

    static ScreensHome()
    {
        // The folders must exist: on Linux a missing one is given back as "".
        foreach (var (variable, carpeta) in new[] { ("HOME", ""), ("XDG_CONFIG_HOME", "config"), ("XDG_DATA_HOME", "data") })
        {
            Directory.CreateDirectory(Path.Combine(Home, carpeta));
            Environment.SetEnvironmentVariable(variable, Path.Combine(Home, carpeta));
        }
        Directory.CreateDirectory(Escritorio);
    }

    private readonly List<BunitContext> _contextos = new();

    protected LauncherFlowService Flow { get; private set; }

    /// <summary>Whether the flow told the window that the interface is up (what stops its watchdog).</summary>
    protected bool UiViva { get; private set; }

    /// <summary>The screens the flow went through, each change once.</summary>
    protected List<ScreenE> Vistas { get; } = new();

    protected ScreensHome()
    {
        if (Directory.Exists(Paths.AppDataRoot)) Directory.Delete(Paths.AppDataRoot, true);
        foreach (var atajo in Directory.GetFiles(Escritorio)) File.Delete(atajo);
        var flags = BindingFlags.NonPublic | BindingFlags.Static;
        var t = typeof(LicenseService);
        t.GetField("_loaded", flags).SetValue(null, false);
        t.GetField("_currentSerie", flags).SetValue(null, "");
        ((IDictionary)t.GetField("_items", flags).GetValue(null)).Clear();
    }

    protected IRenderedComponent<Shell> Abrir(params string[] args)
    {
        Vistas.Clear();
        UiViva = false;
        Flow = new LauncherFlowService(args, () => UiViva = true);
        Flow.Changed += () =>
        {
            if (Vistas.Count == 0 || Vistas[^1] != Flow.Screen) Vistas.Add(Flow.Screen);
            // A downloaded file has no exec bit here: it is given one before the start step.
            if (Flow.Screen == ScreenE.Launching && !OperatingSystem.IsWindows())
            {
                var exe = Path.Combine(Paths.VersionDirectory(Flow.BelvevanVersion), "Belvevan.exe");
                if (File.Exists(exe)) File.SetUnixFileMode(exe, File.GetUnixFileMode(exe) | UnixFileMode.UserExecute);
            }
        };

        var ctx = new BunitContext();
        _contextos.Add(ctx);
        ctx.Services.AddSingleton(Flow);
        return ctx.Render<Shell>();
    }

    /// <summary>Saves licences as a sign-in leaves them; the last one is the current one.</summary>
    protected static void Guardar(params (string Serie, string Alias)[] licencias)
    {
        foreach (var (serie, alias) in licencias)
        {
            License lic = LicenseService.Use(serie);
            lic.Alias = alias;
            LicenseService.Save(lic);
        }
    }

    /// <summary>What the stand-in of Belvevan.exe wrote in the folder it was started in.</summary>
    protected static string Arranque(string serie) =>
        File.ReadAllText(Path.Combine(Paths.OrganizationDirectory(serie), "belvevan-arranque.txt"));

    protected static TimeSpan Plazo(int segundos) => TimeSpan.FromSeconds(segundos);

    public void Dispose()
    {
        foreach (var ctx in _contextos) ctx.Dispose();
        GC.SuppressFinalize(this);
    }
}
