using System.Drawing;
using System.Reflection;
using Serilog;

namespace SolvaZa.Arranque;

/// <summary>
/// Colores e icono de Belvevan para las ventanas hechas con formularios de Windows.
/// </summary>
public static class Marca
{
    /// <summary>Los cuatro colores de la marca, en el orden en que se pintan.</summary>
    public static readonly Color[] Colores =
    {
        ColorTranslator.FromHtml("#00bffe"),
        ColorTranslator.FromHtml("#f8604d"),
        ColorTranslator.FromHtml("#54de67"),
        ColorTranslator.FromHtml("#fad51b")
    };

    public static readonly Color Fondo = ColorTranslator.FromHtml("#313236");
    public static readonly Color Texto = ColorTranslator.FromHtml("#E2E2E2");
    public static readonly Color Suave = ColorTranslator.FromHtml("#CBCBCB");
    public static readonly Color Acento = ColorTranslator.FromHtml("#5CE0FF");
    public static readonly Color Error = ColorTranslator.FromHtml("#FF5757");

    // El icono se carga una sola vez.
    private static System.Drawing.Icon? _icono;

    /// <summary>
    /// El icono del launcher, sacado de los recursos del propio ensamblado.
    /// </summary>
    public static System.Drawing.Icon? Icono()
    {
        // Once loaded, the same Icon instance is returned to every window.
        if (_icono != null) return _icono;

        try
        {
            var assembly = typeof(Marca).Assembly;
            // The first embedded resource ending in .ico is taken; if there are several, which one
            // depends on the resource order.
            var recurso = assembly.GetManifestResourceNames()
                .FirstOrDefault(n => n.EndsWith(".ico", StringComparison.OrdinalIgnoreCase));
            // Having no icon is allowed: callers assign null and the window keeps the default
            // icon.
            if (recurso == null) return null;

            using var flujo = assembly.GetManifestResourceStream(recurso);
            if (flujo == null) return null;

            // The icon is built while the stream is still open; the stream is disposed when the
            // method returns.
            _icono = new System.Drawing.Icon(flujo);
            return _icono;
        }
        catch (Exception e)
        {
            Log.Debug(e, "No se ha podido cargar el icono de marca.");
            return null;
        }
    }
}
