namespace SolvaZa.Services;

public enum ScreenE
{
    /// <summary>
    /// Each value names the screen the web interface shows; Aviso covers plain messages.
    /// </summary>
    Splash,       // arranque: comprueba licencia guardada o pide una nueva
    Licenses,     // lista de licencias + botón añadir (con lector)
    Login,        // ingresar contraseña de la licencia activa
    Download,     // descarga de la versión
    Launching,    // ejecuta el .exe del programa y cierra el launcher
    Settings,     // comprobar actualizaciones + salir
    Aviso         // mensaje simple (debe actualizar, error, cargando...)
}
