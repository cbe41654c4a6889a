using Serilog;

namespace SolvaZa.Arranque;

/// <summary>
/// Registro mínimo de lo último que ha fallado dentro de este proceso, para
/// mostrarlo en la ventana de rescate.
/// </summary>
public static class Fallo
{
    public static string Ultimo { get; private set; } = "";

    public static void Registrar(Exception ex, string origen)
    {
        if (ex == null) return;
        // Only the message is kept, overwriting any earlier one; the full exception goes to the
        // log.
        Ultimo = ex.Message;
        Log.Error(ex, "Excepcion no controlada ({origen}).", origen);
    }
}
