using Belvevan;
using SolvaZa.Services;
using Microsoft.AspNetCore.Components;
using Microsoft.AspNetCore.Components.Rendering;
using Microsoft.AspNetCore.Components.Web;

namespace SolvaZa.Components.Screens;

/// <summary>
/// A notice: its icon, title, text and detail, and one button per action, all set by Flow when
/// it shows the notice. A serious notice is drawn in the error colour; the highlighted action is
/// the primary button.
/// </summary>
public class Aviso : FlowComponent
{
    // Mientras una acción trabaja, los botones se deshabilitan para que no se
    // pulse dos veces.
    private bool _ocupado;

    protected override void BuildRenderTree(RenderTreeBuilder builder)
    {
        builder.OpenElement(0, "div");
        builder.AddAttribute(1, "class", "cab");
        builder.OpenElement(2, "span");
        builder.AddAttribute(3, "class", "ico");
        builder.OpenElement(4, "span");
        builder.AddAttribute(5, "class", "material-symbols-rounded i34");
        builder.AddAttribute(6, "style", Flow.AvisoGrave ? "color:var(--error)" : null);
        builder.AddContent(7, Flow.AvisoIcono);
        builder.CloseElement();
        builder.CloseElement();
        builder.AddMarkupContent(8, " ");
        builder.OpenElement(9, "div");
        builder.OpenElement(10, "h1");
        builder.AddContent(11, Flow.AvisoTitulo);
        builder.CloseElement();
        builder.AddMarkupContent(12, " ");
        builder.OpenElement(13, "p");
        builder.AddContent(14, Flow.AvisoTexto);
        builder.CloseElement();
        builder.CloseElement();
        builder.CloseElement();

        builder.OpenElement(15, "div");
        builder.AddAttribute(16, "class", "contenido");
        builder.OpenElement(17, "div");
        builder.AddAttribute(18, "class", "col");

        if (extensions.IsNotEmpty(Flow.AvisoDetalle))
        {
            builder.OpenElement(19, "div");
            builder.AddAttribute(20, "class", Flow.AvisoGrave ? "aviso err" : "aviso");
            builder.AddMarkupContent(21, "<span class=\"ico material-symbols-rounded i20\">info</span> ");
            builder.OpenElement(22, "div");
            builder.AddAttribute(23, "class", "cuerpo");
            builder.OpenElement(24, "p");
            builder.AddContent(25, Flow.AvisoDetalle);
            builder.CloseElement();
            builder.CloseElement();
            builder.CloseElement();
        }

        builder.OpenElement(26, "div");
        builder.AddAttribute(27, "class", "botones");
        foreach (AccionAviso accion in Flow.AvisoAcciones)
        {
            builder.OpenElement(28, "button");
            builder.AddAttribute(29, "class", accion.Destacada ? "bot pri" : "bot sec");
            builder.AddAttribute(30, "disabled", _ocupado);
            builder.AddAttribute(31, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, () => Hacer(accion)));
            builder.AddContent(32, accion.Etiqueta);
            builder.CloseElement();
        }
        builder.CloseElement();

        builder.CloseElement();
        builder.CloseElement();
    }

    private async Task Hacer(AccionAviso accion)
    {
        if (_ocupado) return;
        _ocupado = true;
        try
        {
            await accion.Hacer();
        }
        finally
        {
            // Cleared in finally so the buttons come back if the action throws or shows this
            // notice again.
            _ocupado = false;
        }
    }
}
