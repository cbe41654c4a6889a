/*
 * Renders a fixed startup screen with no parameters or state. It holds an icon, a title, a message
 * about checking for a new version, and four empty i elements hidden from screen readers. Because
 * nothing can change it, the output is identical on every render.
 */
using Microsoft.AspNetCore.Components;
using Microsoft.AspNetCore.Components.Rendering;

namespace SolvaZa.Components.Screens
{
    /// <summary>
    /// Pantalla de arranque mientras se comprueba si hay una versión nueva.
    /// </summary>
    public class Splash : ComponentBase
    {
        protected override void BuildRenderTree(RenderTreeBuilder builder)
        {
            builder.AddMarkupContent(0, "<div class=\"contenido\"><div class=\"arranque\"><img class=\"icono\" src=\"icoa.svg\" alt>\r\n\r\n        <span class=\"rotulo\">Belvevan Desktop</span>\r\n        <h1>Preparando tu Belvevan</h1>\r\n        <p>Comprobando si hay una versión nueva...</p>\r\n\r\n        <span class=\"cuadros\" aria-hidden=\"true\"><i></i><i></i><i></i><i></i></span></div></div>");
        }
    }
}
