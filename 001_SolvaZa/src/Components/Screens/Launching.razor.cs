/*
 * Shows either a waiting message with the Belvevan version or, when Flow.HaPetado is true, a
 * recovery panel with two buttons. The main button awaits Flow.RepararAsync through Reparar, and
 * the other calls Flow.Go for the licences screen. The only state kept here is _reparando. Reparar
 * sets it around the awaited repair, so any render while the task is pending shows both buttons
 * disabled and the spinner in place of the main label.
 */
using Belvevan;
using SolvaZa.Services;
using Microsoft.AspNetCore.Components;
using Microsoft.AspNetCore.Components.Rendering;
using Microsoft.AspNetCore.Components.Web;

namespace SolvaZa.Components.Screens;

/// <summary>
/// Screen shown while the launcher waits for Belvevan to start, or the recovery screen when Flow
/// reports that it crashed on start. Which of the two renders depends only on Flow.HaPetado.
/// </summary>
public class Launching : FlowComponent
{
    // Mientras rehace la descarga, el botón se deshabilita para que no se
    // pulse dos veces.
    private bool _reparando;

    /// <summary>
    /// The recovery branch uses sequence numbers 0–35 and the waiting branch uses 36–48, so the
    /// diff never matches elements across branches. Each number must stay fixed to its position in
    /// the source.
    /// </summary>
    protected override void BuildRenderTree(RenderTreeBuilder builder)
    {
        if (Flow.HaPetado)
        {
            builder.AddMarkupContent(0,
                "<div class=\"cab\"><span class=\"ico\"><span class=\"material-symbols-rounded i34\" style=\"color:var(--error)\">error</span></span> " +
                "<div><h1>Belvevan se ha cerrado nada más arrancar</h1> " +
                "<p>Suele pasar cuando la descarga quedó a medias o el antivirus retuvo algún archivo.</p></div></div>");

            builder.OpenElement(1, "div");
            builder.AddAttribute(2, "class", "contenido");
            builder.OpenElement(3, "div");
            builder.AddAttribute(4, "class", "col");
            builder.OpenElement(5, "div");
            builder.AddAttribute(6, "class", "panel");
            builder.AddMarkupContent(7, "<h2>Qué se va a hacer</h2> ");

            builder.OpenElement(8, "div");
            builder.AddAttribute(9, "class", "aviso err");
            builder.AddMarkupContent(10, "<span class=\"ico material-symbols-rounded i20\">refresh</span> ");
            builder.OpenElement(11, "div");
            builder.AddAttribute(12, "class", "cuerpo");
            builder.OpenElement(13, "span");
            builder.AddAttribute(14, "class", "tit");
            builder.AddContent(15, "Se borra la versión ");
            // The version goes in as text content, so it is encoded and never parsed as markup.
            builder.AddContent(16, Flow.BelvevanVersion);
            builder.AddContent(17, " y se descarga limpia");
            builder.CloseElement();
            builder.AddMarkupContent(18, " ");
            builder.AddMarkupContent(19, "<p>Tus datos y tus licencias no se tocan: solo se vuelve a bajar el programa.</p>");
            builder.CloseElement();
            builder.CloseElement();

            builder.AddMarkupContent(20, " ");
            builder.OpenElement(21, "div");
            builder.AddAttribute(22, "class", "botones");

            builder.OpenElement(23, "button");
            builder.AddAttribute(24, "class", "bot pri");
            // A false value makes Blazor omit the disabled attribute, so the button works again as
            // soon as _reparando is back to false and the component renders.
            builder.AddAttribute(25, "disabled", _reparando);
            builder.AddAttribute(26, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, Reparar));
            if (_reparando)
            {
                builder.AddMarkupContent(27, "<span class=\"rueda\"></span> ");
                builder.AddMarkupContent(28, "<span>Preparando...</span>");
            }
            else
            {
                builder.AddMarkupContent(29, "<span>Descargar de nuevo y abrir</span>");
            }
            builder.CloseElement();

            builder.AddMarkupContent(30, " ");
            builder.OpenElement(31, "button");
            builder.AddAttribute(32, "class", "bot sec");
            // The back button is disabled too, so the user cannot leave for the licences screen
            // while the repair is still running.
            builder.AddAttribute(33, "disabled", _reparando);
            builder.AddAttribute(34, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, () => Flow.Go(ScreenE.Licenses)));
            builder.AddContent(35, "Volver a las licencias");
            builder.CloseElement();

            builder.CloseElement();
            builder.CloseElement();
            builder.CloseElement();
            builder.CloseElement();
            // The four CloseElement calls above close the botones, panel, col and contenido divs
            // in that order. The return keeps the waiting markup out of this branch.
            return;
        }

        builder.OpenElement(36, "div");
        builder.AddAttribute(37, "class", "contenido");
        builder.OpenElement(38, "div");
        builder.AddAttribute(39, "class", "arranque");
        builder.OpenElement(40, "div");
        builder.AddAttribute(41, "class", "esperando");
        builder.AddMarkupContent(42, "<span class=\"rueda\"></span> ");
        builder.OpenElement(43, "span");
        builder.AddContent(44, "Abriendo Belvevan ");
        builder.AddContent(45, Flow.BelvevanVersion);
        builder.AddContent(46, "...");
        builder.CloseElement();
        builder.CloseElement();
        builder.AddMarkupContent(47, " ");
        builder.AddMarkupContent(48, "<p class=\"nota mt1\">En cuanto Belvevan aparezca, esta ventana vuelve al inicio.</p>");
        builder.CloseElement();
        builder.CloseElement();
    }

    /// <summary>
    /// Reparar sets the flag before the await, so a render during the repair shows "Preparando...".
    /// The finally block clears it even when RepararAsync throws, so the buttons cannot stay
    /// disabled after a failure.
    /// </summary>
    private async Task Reparar()
    {
        _reparando = true;
        try
        {
            await Flow.RepararAsync();
        }
        finally
        {
            _reparando = false;
        }
    }
}
