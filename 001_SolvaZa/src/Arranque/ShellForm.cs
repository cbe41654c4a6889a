using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using SolvaZa.Components;
using SolvaZa.Core;
using SolvaZa.Services;
using Microsoft.AspNetCore.Components.WebView.WindowsForms;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.FileProviders;
using Serilog;

namespace SolvaZa.Arranque;

/// <summary>
/// El visor de Blazor, que sirve primero los archivos de wwwroot incrustados en el
/// ensamblado y después lo que sirva la clase base.
/// </summary>
internal sealed class VistaBlazor : BlazorWebView
{
    public override IFileProvider CreateFileProvider(string contentRootDir)
    {
        var enEnsamblado = new ManifestEmbeddedFileProvider(typeof(VistaBlazor).Assembly, "wwwroot");

        // Embedded files come first, so a file with the same path in the content folder is
        // shadowed.
        return new CompositeFileProvider(enEnsamblado, base.CreateFileProvider(contentRootDir));
    }
}

/// <summary>
/// Ventana del shell de Blazor bajo WinForms.
///
/// Si la interfaz no llega a mostrarse o WebView2 no arranca, la ventana se cierra
/// indicando que hace falta la ventana de rescate.
/// </summary>
public sealed class ShellForm : Form
{
    private readonly VistaBlazor _vista;
    private readonly System.Windows.Forms.Timer _vigilante = new();
    private bool _uiViva;

    public bool NecesitaRescate { get; private set; }
    public string MotivoRescate { get; private set; } = "";

    public ShellForm(string[] args)
    {
        Text = "Belvevan";
        Icon = Marca.Icono();
        StartPosition = FormStartPosition.CenterScreen;

        // El área de trabajo menos un margen, acotado entre 900x640 y 1000x1080.
        var area = Screen.PrimaryScreen?.WorkingArea ?? new Rectangle(0, 0, 1280, 800);
        // For example, a 1920x1040 work area gives 1000x960: the width is capped at 1000 and the
        // height at 1080.
        ClientSize = new Size(Math.Clamp(area.Width - 80, 900, 1000), Math.Clamp(area.Height - 80, 640, 1080));
        MinimumSize = new Size(900, 640);
        BackColor = Marca.Fondo;

        // Cada ventana tiene su propio proveedor de servicios; el flujo del launcher
        // avisa cuando la interfaz ya está viva.
        var services = new ServiceCollection();
        services.AddWindowsFormsBlazorWebView();
        // The callback runs when the flow reports the interface is live, which stops the watchdog.
        services.AddSingleton(_ => new LauncherFlowService(args, MarcarUiViva));

        _vista = new VistaBlazor()
        {
            Dock = DockStyle.Fill,
            HostPage = @"wwwroot/index.html",
            Services = services.BuildServiceProvider()
        };

        // Los datos de WebView2 van a la carpeta local de la aplicación.
        _vista.WebView.CreationProperties = new Microsoft.Web.WebView2.WinForms.CoreWebView2CreationProperties
        {
            UserDataFolder = Path.Combine(Paths.LocalAppDataRoot, "WebView2")
        };

        _vista.WebView.CoreWebView2InitializationCompleted += AlInicializarWebView;

        _vista.RootComponents.Add<Shell>("#app");

        Controls.Add(_vista);

        // Veinte segundos sin llegar a pintarse nada (por un error de montaje que no
        // lanza excepción, por ejemplo) pasan al rescate solos.
        _vigilante.Interval = 20_000;
        _vigilante.Tick += (_, _) =>
        {
            _vigilante.Stop();
            // The watchdog fires at most once; if the interface already reported in, nothing
            // happens.
            if (_uiViva) return;
            IrAlRescate("La ventana de Belvevan no ha llegado a abrirse.");
        };
        _vigilante.Start();
    }

    private void AlInicializarWebView(object? remitente, Microsoft.Web.WebView2.Core.CoreWebView2InitializationCompletedEventArgs e)
    {
        if (e.IsSuccess) return;

        Log.Error(e.InitializationException, "WebView2 no ha podido inicializarse.");
        IrAlRescate("El componente de Windows que dibuja la ventana no ha podido arrancar.");
    }

    private void MarcarUiViva()
    {
        _uiViva = true;
        _vigilante.Stop();
        // Clearing the marker here means a later start will not treat this successful run as hung.
        MarcaDeArranque.Quitar();
    }

    private void IrAlRescate(string motivo)
    {
        // The watchdog and a WebView2 failure can both fire, so only the first reason is kept.
        if (NecesitaRescate) return;
        NecesitaRescate = true;
        MotivoRescate = motivo;
        // Closing is deferred with BeginInvoke so the form does not close inside the event handler
        // that asked for it.
        BeginInvoke(Close);
    }

    protected override void OnFormClosed(FormClosedEventArgs e)
    {
        _vigilante.Stop();
        _vigilante.Dispose();
        base.OnFormClosed(e);
    }

    protected override void OnHandleCreated(EventArgs e)
    {
        base.OnHandleCreated(e);
        BarraOscura.Aplicar(Handle);
    }
}
