/*
 * Draws the download screen only from what Flow holds when each render happens, and keeps no state
 * of its own. The header names the version; the panel holds either a waiting line or four rows
 * (current file, files done of total, bytes done of total, a percentage bar) built from the same
 * counters. The cancel button calls Flow directly.
 */
using Belvevan;
using SolvaZa.Core;
using SolvaZa.Services;
using Microsoft.AspNetCore.Components;
using Microsoft.AspNetCore.Components.Rendering;
using Microsoft.AspNetCore.Components.Web;

namespace SolvaZa.Components.Screens;

/// <summary>
/// Screen shown while the server is asked for the version and the files Belvevan lacks are
/// downloaded. Everything it shows comes from Flow's counters, which the download's progress
/// updates; the cancel button is there only while Flow says the download can still be cancelled.
/// </summary>
public class Download : FlowComponent
{
    /// <summary>
    /// Both byte counters go through the same formatter, so the done and total figures read alike.
    /// </summary>
    private static string Legible(long bytes) => Mantenimiento.BytesLegibles(bytes);

    /// <summary>
    /// The sequence numbers are fixed per source position. Blazor compares them between renders, so
    /// the waiting branch and the counters branch use separate numbers. An element added here needs
    /// a number not used elsewhere in this method.
    /// </summary>
    protected override void BuildRenderTree(RenderTreeBuilder builder)
    {
        builder.OpenElement(0, "div");
        builder.AddAttribute(1, "class", "cab");
        builder.AddMarkupContent(2, "<span class=\"ico\"><span class=\"material-symbols-rounded i34\">download</span></span> ");
        builder.OpenElement(3, "div");
        builder.OpenElement(4, "h1");
        builder.AddContent(5, "Descargando Belvevan ");
        builder.AddContent(6, Flow.BelvevanVersion);
        builder.CloseElement();
        builder.AddMarkupContent(7, " <p>Solo se baja lo que falta en este equipo.</p>");
        builder.CloseElement();
        builder.CloseElement();

        builder.OpenElement(8, "div");
        builder.AddAttribute(9, "class", "contenido");
        builder.OpenElement(10, "div");
        builder.AddAttribute(11, "class", "col");
        builder.OpenElement(12, "div");
        builder.AddAttribute(13, "class", "panel");

        // Until the first progress report there are no numbers to show: the version is still
        // being asked for, or the file list read.
        if (Flow.TotalArchivos == 0)
        {
            // Markup is sent as it stands, which is why only fixed text goes here and never a
            // value from Flow.
            builder.AddMarkupContent(14, "<div class=\"esperando\"><span class=\"rueda\"></span> <span>Comprobando qué hace falta...</span></div>");
        }
        else
        {
            builder.OpenElement(15, "div");
            builder.AddAttribute(16, "class", "fila");
            builder.AddMarkupContent(17, "<span class=\"dim\">Archivo</span><span class=\"hueco\"></span>");
            builder.OpenElement(18, "span");
            builder.AddAttribute(19, "class", "archivo");
            builder.AddContent(20, Flow.ArchivoActual);
            builder.CloseElement();
            builder.CloseElement();

            builder.OpenElement(21, "div");
            builder.AddAttribute(22, "class", "fila mt1");
            builder.AddMarkupContent(23, "<span class=\"dim\">Archivos</span><span class=\"hueco\"></span>");
            builder.OpenElement(24, "span");
            // Reads as "3 de 12" when 3 of 12 files are done; AddContent turns the numbers into
            // text.
            builder.AddContent(25, Flow.Descargados);
            builder.AddContent(26, " de ");
            builder.AddContent(27, Flow.TotalArchivos);
            builder.CloseElement();
            builder.CloseElement();

            builder.OpenElement(28, "div");
            builder.AddAttribute(29, "class", "fila mt1");
            builder.AddMarkupContent(30, "<span class=\"dim\">Descargado</span><span class=\"hueco\"></span>");
            builder.OpenElement(31, "span");
            // For example, "1,2 MB de 8 MB", with both sides formatted the same way.
            builder.AddContent(32, Legible(Flow.BytesHechos));
            builder.AddContent(33, " de ");
            builder.AddContent(34, Legible(Flow.BytesTotales));
            builder.CloseElement();
            builder.CloseElement();

            builder.OpenElement(35, "div");
            builder.AddAttribute(36, "class", "fila mt1");
            builder.OpenElement(37, "progress");
            builder.AddAttribute(38, "class", "barra");
            builder.AddAttribute(39, "max", "100");
            // The bar's max is 100, so PorCiento is read as a whole percentage. For example, 42
            // fills the bar to 42 of 100 and is shown next to it as "42 %".
            builder.AddAttribute(40, "value", Flow.PorCiento);
            builder.CloseElement();
            builder.AddMarkupContent(41, "<span class=\"hueco\"></span>");
            builder.OpenElement(42, "span");
            builder.AddContent(43, Flow.PorCiento);
            builder.AddContent(44, " %");
            builder.CloseElement();
            builder.CloseElement();
        }

        // Cancelling goes back to the licence list (Flow does it once the download stops).
        if (Flow.Cancelable)
        {
            builder.OpenElement(45, "div");
            builder.AddAttribute(46, "class", "botones");
            builder.OpenElement(47, "button");
            builder.AddAttribute(48, "class", "bot sec");
            // The callback is created with this component as its receiver, so the click goes
            // through this component's event handling before Flow.CancelarDescarga runs.
            builder.AddAttribute(49, "onclick", EventCallback.Factory.Create<MouseEventArgs>(this, Flow.CancelarDescarga));
            builder.AddContent(50, "Cancelar");
            builder.CloseElement();
            builder.CloseElement();
        }

        // These closes end the panel, col and contenido elements, in that order, so the cancel
        // button is drawn inside the panel below the counters or the waiting line.
        builder.CloseElement();
        builder.CloseElement();
        builder.CloseElement();
    }
}
