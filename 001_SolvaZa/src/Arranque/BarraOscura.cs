using System.Runtime.InteropServices;

namespace SolvaZa.Arranque;

/// <summary>
/// Pide a Windows la barra de título en modo oscuro, a juego con el fondo de las ventanas.
/// </summary>
public static class BarraOscura
{
    /// <summary>
    /// Attribute 20 is tried first and 19 only when it is rejected; the value is a 4-byte BOOL set
    /// to 1.
    /// </summary>
    private const int USE_IMMERSIVE_DARK_MODE = 20;
    private const int USE_IMMERSIVE_DARK_MODE_ANTIGUO = 19; // mismo atributo en versiones anteriores de Windows 10

    [DllImport("dwmapi.dll", EntryPoint = "DwmSetWindowAttribute")]
    private static extern int DwmSetWindowAttribute(nint hwnd, int atributo, ref int valor, int tamano);

    public static void Aplicar(nint ventana)
    {
        var oscuro = 1;

        // Si el sistema no acepta el atributo actual se prueba con el antiguo; si tampoco,
        // la barra se queda como está.
        if (DwmSetWindowAttribute(ventana, USE_IMMERSIVE_DARK_MODE, ref oscuro, 4) != 0)
            DwmSetWindowAttribute(ventana, USE_IMMERSIVE_DARK_MODE_ANTIGUO, ref oscuro, 4);
    }
}
