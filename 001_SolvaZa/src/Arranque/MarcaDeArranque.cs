using System.Diagnostics;
using SolvaZa.Core;
using Serilog;

namespace SolvaZa.Arranque;

/// <summary>
/// La marca de que el montaje de la ventana está en marcha, y de si se quedó colgado.
///
/// Es un archivo pequeño en la carpeta de datos: tiene que sobrevivir aunque el
/// proceso muera sin avisar, para poder leerlo a posteriori, desde el arranque
/// siguiente.
/// </summary>
public static class MarcaDeArranque
{
    private static string Ruta
        => Path.Combine(Paths.AppDataRoot, ".ui-arranque");

    public static void Poner()
    {
        try
        {
            Directory.CreateDirectory(Paths.AppDataRoot);
            // The contents are the process id and the UTC time in round-trip format, which is what
            // QuedoColgada parses back.
            File.WriteAllText(Ruta,
                Environment.ProcessId + "|" + DateTime.UtcNow.ToString("o"));
        }
        catch (Exception e)
        {
            // Si no se puede escribir, el arranque funciona igual.
            Log.Debug(e, "No se ha podido escribir la marca de arranque.");
        }
    }

    public static void Quitar()
    {
        try { if (File.Exists(Ruta)) File.Delete(Ruta); }
        catch (Exception e) { Log.Debug(e, "No se ha podido borrar la marca de arranque."); }
    }

    /// <summary>
    /// <c>true</c> si el arranque anterior se quedó a medias en esta misma máquina.
    /// </summary>
    public static bool QuedoColgada()
    {
        try
        {
            if (!File.Exists(Ruta)) return false;

            // Una marca de hace más de diez minutos no cuenta: se borra y no se da
            // por colgado.
            var contenido = File.ReadAllText(Ruta).Split('|');
            // A marker that cannot be parsed still counts as hung; only a readable timestamp older
            // than ten minutes is discarded.
            if (contenido.Length == 2
                && DateTime.TryParse(contenido[1], null,
                        System.Globalization.DateTimeStyles.RoundtripKind, out var cuando)
                && DateTime.UtcNow - cuando > TimeSpan.FromMinutes(10))
            {
                Quitar();
                return false;
            }

            return true;
        }
        catch { return false; }
    }
}
