/*
 * Renders the launcher window from the state held by LauncherFlowService: a top bar with a
 * settings toggle, a main area that shows the component for the current screen, and a footer with
 * the launcher version and the configuration path. The base class subscribes to Flow.Changed, so
 * every state change in the service re-renders the subclass. After the first render, the shell
 * reports that the UI is alive and only then starts the flow.
 */
using Belvevan;
using SolvaZa.Core;
using SolvaZa.Services;
using Microsoft.AspNetCore.Components;
using Microsoft.AspNetCore.Components.Rendering;
using Microsoft.AspNetCore.Components.Web;

namespace SolvaZa.Components;

/// <summary>
/// A subclass that overrides OnInitialized must call the base method, or it never subscribes to
/// Flow.Changed and will not re-render.
/// </summary>
public abstract class FlowComponent : ComponentBase, IDisposable
{
    [Inject] protected LauncherFlowService Flow { get; set; }

    protected override void OnInitialized() => Flow.Changed += Refrescar;

    /// <summary>
    /// InvokeAsync runs StateHasChanged on the renderer's dispatcher, because Changed may be raised
    /// from code that is not running on it.
    /// </summary>
    private void Refrescar() => InvokeAsync(StateHasChanged);

    public void Dispose()
    {
        // Without unsubscribing, the service would keep the disposed component alive and keep
        // asking it to render.
        Flow.Changed -= Refrescar;
        GC.SuppressFinalize(this);
    }
}

public class Shell : FlowComponent
{
    protected override void BuildRenderTree(RenderTreeBuilder builder)
    {
        builder.OpenElement(0, "div");
        builder.AddAttribute(1, "class", "ventana");
        builder.AddMarkupContent(2, "<span class=\"topline\" aria-hidden=\"true\"><i></i><i></i><i></i><i></i></span>\r\n\r\n    ");

        // Barra superior: marca, nombre y el boton de ajustes.
        builder.OpenElement(3, "div");
        builder.AddAttribute(4, "class", "barrasup");
        builder.AddMarkupContent(5, "<img class=\"marca\" src=\"icoa.svg\" alt>\r\n        ");
        builder.AddMarkupContent(6, "<span class=\"nombre\">Belvevan</span>\r\n        <span class=\"hueco\"></span>");

        // The sequence numbers 7 to 13 are reserved for this button whether it is present or not,
        // so the later numbers stay stable when it appears or disappears.
        if (PuedeIrAAjustes)
        {
            bool enAjustes = Flow.Screen == ScreenE.Settings;

            builder.OpenElement(7, "button");
            builder.AddAttribute(8, "class", "wbtn");
            builder.AddAttribute(9, "title", enAjustes ? "Volver" : "Ajustes");
            builder.AddAttribute(10, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, ToggleAjustes));
            builder.OpenElement(11, "span");
            builder.AddAttribute(12, "class", "material-symbols-rounded i20");
            builder.AddContent(13, enAjustes ? "arrow_back" : "settings");
            builder.CloseElement();
            builder.CloseElement();
        }

        builder.CloseElement();
        builder.AddMarkupContent(14, "\r\n\r\n    ");

        // Zona principal: la pantalla que toque en el flujo.
        builder.OpenElement(15, "div");
        builder.AddAttribute(16, "class", "principal");

        // Each screen has its own sequence number, so changing screens replaces the child
        // component instead of reusing it. A value with no case leaves the main area empty.
        switch (Flow.Screen)
        {
            case ScreenE.Splash:
                builder.OpenComponent<Screens.Splash>(17);
                builder.CloseComponent();
                break;
            case ScreenE.Licenses:
                builder.OpenComponent<Screens.Licenses>(18);
                builder.CloseComponent();
                break;
            case ScreenE.Login:
                builder.OpenComponent<Screens.Login>(19);
                builder.CloseComponent();
                break;
            case ScreenE.Download:
                builder.OpenComponent<Screens.Download>(20);
                builder.CloseComponent();
                break;
            case ScreenE.Launching:
                builder.OpenComponent<Screens.Launching>(21);
                builder.CloseComponent();
                break;
            case ScreenE.Settings:
                builder.OpenComponent<Screens.Settings>(22);
                builder.CloseComponent();
                break;
            case ScreenE.Aviso:
                builder.OpenComponent<Screens.Aviso>(23);
                builder.CloseComponent();
                break;
        }

        builder.CloseElement();
        builder.AddMarkupContent(24, "\r\n\r\n    ");

        // Pie: version del launcher y ruta de configuracion.
        builder.OpenElement(25, "div");
        builder.AddAttribute(26, "class", "pie");
        builder.AddMarkupContent(27, "<span class=\"punto\"></span>\r\n        ");
        builder.OpenElement(28, "span");
        builder.AddContent(29, "launcher ");
        // LauncherVersion shows "?" when the installed version cannot be read.
        builder.AddContent(30, Flow.LauncherVersion);
        builder.CloseElement();
        builder.AddMarkupContent(31, "\r\n        <span class=\"hueco\"></span>\r\n        ");
        builder.OpenElement(32, "span");
        builder.AddAttribute(33, "class", "ruta");
        builder.AddAttribute(34, "title", Flow.RutaConfiguracion);
        builder.AddContent(35, Flow.RutaConfiguracion);
        builder.CloseElement();
        builder.CloseElement();

        builder.CloseElement();
    }

    /// Los ajustes no se ofrecen en la bienvenida ni durante la descarga.
    private bool PuedeIrAAjustes => Flow.Screen is not (ScreenE.Splash or ScreenE.Download);

    /// <summary>
    /// The UI is marked alive before ArrancarAsync, which may wait on the server. This way the
    /// opener learns that the window painted even if starting the flow takes long.
    /// </summary>
    protected override async Task OnAfterRenderAsync(bool firstRender)
    {
        if (!firstRender) return;

        Flow.MarcarUiViva();
        await Flow.ArrancarAsync();
    }

    /// <summary>
    /// Going back from Settings always lands on Licenses, not on the previous screen. For example,
    /// opening settings from Login and going back shows Licenses.
    /// </summary>
    private void ToggleAjustes() =>
        Flow.Go(Flow.Screen == ScreenE.Settings ? ScreenE.Licenses : ScreenE.Settings);
}
