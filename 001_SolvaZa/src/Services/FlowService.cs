using SolvaZa.Core;
using Belvevan;

namespace SolvaZa.Services;

/// Una licencia vista por la interfaz. Es una copia a proposito: <see cref="License"/>
/// es mutable, y la copia es en tres campos que no nos cambia nadie por la
/// espalda.
public class LicenseDTO
{
    public string Serie { get; set; } = "";

    /// <summary>
    /// An empty or null alias shows as a fixed placeholder instead of a blank label.
    /// </summary>
    public string Label => extensions.IsNotEmpty(Alias) ? Alias : "Sin identificar";

    public string Alias { get; set; } = "";

    public bool EsUltima { get; set; }
}

/// Una accion que ofrece un aviso: lo que se ve y lo que pasa al pulsarlo.
/// La destacada es la que hace el trabajo de la pantalla.
public class AccionAviso(string etiqueta, Func<Task> hacer, bool destacada = false)
{
    public string Etiqueta { get; } = etiqueta;

    public Func<Task> Hacer { get; } = hacer;

    public bool Destacada { get; } = destacada;
}

/// <summary>
/// Holds the whole launcher flow: current screen, download progress and notice contents. Every
/// state change ends in Notify so subscribed components redraw.
/// </summary>
public class LauncherFlowService : IDisposable
{
    private readonly AppSettings _settings = AppSettings.Load();
    private readonly string[] _args;
    private readonly Action _avisarUiViva;
    private CancellationTokenSource _cancelacion;

    public ScreenE Screen { get; private set; }
    public string LauncherVersion => SelfUpdate.VersionInstalada()?.ToString() ?? "?";
    public string BelvevanVersion { get; private set; } = "";
    public List<LicenseDTO> Licenses { get; private set; } = new();
    public LicenseDTO Abriendo { get; private set; }
    public string RutaConfiguracion => Paths.AppDataRoot;

    /// Cuanto lleva la descarga, que es lo que pinta la barra.
    public int Descargados { get; private set; }
    public int TotalArchivos { get; private set; }
    public string ArchivoActual { get; private set; } = "";
    public long BytesHechos { get; private set; }
    public long BytesTotales { get; private set; }
    public int PorCiento { get; private set; }

    /// Si la descarga sigue en marcha. Mientras si, se puede cancelar.
    public bool Cancelable => _cancelacion != null && !_cancelacion.IsCancellationRequested;

    /// Si Belvevan no ha salido en el primer intento: lo que cambia el mensaje
    /// y deja repetir.
    public bool HaPetado { get; private set; }

    /// Si hay una comprobación contra el servidor en vuelo.
    public bool Verificando { get; private set; }

    /// El error del ultimo inicio de sesion, si lo hubo.
    public string LoginError { get; private set; } = "";

    /// El texto, los iconos y los botones del aviso, los pone quien llama: cada
    /// aviso sabe bien su matiz.
    public string AvisoTitulo { get; private set; } = "";
    public string AvisoTexto { get; private set; } = "";

    /// El detalle del aviso, si lo hay. Se guarda aparte y no se suelda al
    /// texto.
    public string AvisoDetalle { get; private set; } = "";
    public string AvisoIcono { get; private set; } = "info";
    public List<AccionAviso> AvisoAcciones { get; private set; } = new();

    public event Action Changed;

    public LauncherFlowService(string[] args, Action avisarUiViva)
    {
        // A null argument array is treated as empty so ArrancarAsync can read the first element
        // without a check.
        _args = args ?? Array.Empty<string>();
        _avisarUiViva = avisarUiViva;
        RecargarLicencias();
    }

    private void Notify() => Changed?.Invoke();

    public void Go(ScreenE screen)
    {
        Screen = screen;
        Notify();
    }

    /// Avisa a quien nos ha abierto de que la interfaz ya esta pintada.
    public void MarcarUiViva() => _avisarUiViva?.Invoke();

    /// Lo que pasa al ponerse de pie.
    public async Task ArrancarAsync()
    {
        // Una licencia puede venir como primer argumento del ejecutable.
        string quiso = _args.FirstOrDefault();

        // A license passed as an argument is only opened if it is already saved here; an unknown
        // one never gets added from the command line.
        if (extensions.IsNotEmpty(quiso))
        {
            License asignada = LicenseService.Find(quiso.Trim());

            if (asignada is not null)
            {
                await AbrirAsync(ADto(asignada, asignada.Serie));
            }
            else
            {
                // No la hemos visto nunca: las licencias solo se añaden
                // iniciando sesion.
                MostrarAviso("Esa licencia no está en este equipo",
                    $"La licencia {quiso} no está guardada aquí. Por seguridad, las licencias se añaden iniciando sesión.",
                    "help", false,
                    new AccionAviso("Iniciar sesión", () => { Go(ScreenE.Login); return Task.CompletedTask; }, true),
                    new AccionAviso("Ver mis licencias", () => { Go(ScreenE.Licenses); return Task.CompletedTask; }));
            }

            // With an argument present the saved-license list is never consulted, even when the
            // argument was not found.
            return;
        }

        // No saved licenses leaves only signing in.
        if (Licenses.Count == 0) { Go(ScreenE.Login); return; }

        // Una sola licencia: esta pantalla no aporta nada.
        if (Licenses.Count == 1) { await AbrirAsync(Licenses[0]); return; }

        Go(ScreenE.Licenses);
    }

    /// Comprueba que la licencia sigue viva, se baja lo que le toque y arranca
    /// Belvevan. No se abre nada sin antes haber llamado al servidor. Lo llevan
    /// las fichas y Reintentar: son la misma orden.
    public async Task AbrirAsync(LicenseDTO license)
    {
        if (license is null) return;

        Abriendo = license;
        HaPetado = false;

        // Marked as current and reloaded before asking the server, so the list already shows it as
        // the last one used even if the check fails.
        LicenseService.Use(license.Serie);
        RecargarLicencias();

        Go(ScreenE.Download);

        // Nothing is downloaded or launched before this call returns; the state decides whether
        // the server version is used at all.
        ConsultaVersion consulta = await Engine.ConsultarVersionAsync(license.Serie, _settings);
        switch (consulta.Estado)
        {
            case EstadoVersion.NoReconocida:
                // El servidor no reconoce la licencia: deja de ser la actual y
                // se ofrece iniciar sesion o elegir otra.
                LicenseService.ClearCurrent();
                // Reloading after clearing removes the last-used flag from this license in the
                // list.
                RecargarLicencias();

                MostrarAviso(
                    "El servidor no reconoce esta licencia",
                    $"La licencia {license.Serie} ya no está activa, o este equipo ha perdido el acceso.",
                    "gpp_bad", true,
                    new AccionAviso("Iniciar sesión", () => { Go(ScreenE.Login); return Task.CompletedTask; }, true),
                    new AccionAviso("Ver mis licencias", () => { Go(ScreenE.Licenses); return Task.CompletedTask; }));
                return;

            case EstadoVersion.SinRed:
                await SinRedAsync(license);
                return;
        }

        BelvevanVersion = consulta.Version;
        Notify();

        ResultadoDescarga descarga = await DescargarAsync(consulta.Version);
        // Null means the user cancelled; the screen has already been switched to the license list,
        // so no notice is shown.
        if (descarga is null) return; // cancelada: ya volvimos a la lista

        if (!descarga.Correcta)
        {
            string detalle = descarga.Estado == EstadoDescarga.SinLista
                ? "No se ha podido saber qué archivos hacen falta."
                : $"Faltan {descarga.Fallidos} de {descarga.Total} archivos.";

            // A partial download is never launched; every failure ends in this notice with a retry
            // that repeats the full check.
            MostrarAviso("La descarga no se ha completado", $"{detalle} No se abre Belvevan con una descarga a medias: arrancaría roto.",
                "cloud_off", true,
                new AccionAviso("Reintentar", () => AbrirAsync(license), true),
                new AccionAviso("Ver mis licencias", () => { Go(ScreenE.Licenses); return Task.CompletedTask; }));
            return;
        }

        await LanzarAsync(consulta.Version, license);
    }

    /// Sin red, con algo en local: se abre y se dice. Sin nada, no hay nada
    /// que abrir y se le manda de vuelta.
    private async Task SinRedAsync(LicenseDTO license)
    {
        // Used only when the server could not be asked; an empty result means no version exists
        // locally.
        string local = Engine.UltimaVersionLocal();

        if (extensions.IsEmpty(local))
        {
            MostrarAviso("Sin conexión y sin nada descargado",
                "Este equipo todavía no tiene ninguna versión de Belvevan descargada, y ahora mismo no hay forma de bajarla.",
                "wifi_off", true,
                new AccionAviso("Reintentar", () => AbrirAsync(license), true),
                new AccionAviso("Ver mis licencias", () => { Go(ScreenE.Licenses); return Task.CompletedTask; }));
            return;
        }

        // The local version is offered, not launched: the user must pick the action.
        BelvevanVersion = local;

        MostrarAviso("Sin conexión",
            $"No se ha podido preguntar al servidor qué versión toca. Se puede abrir la última descargada ({local}).",
            "wifi_off", false,
            new AccionAviso($"Abrir la {local}", () => LanzarAsync(local, license), true),
            new AccionAviso("Reintentar", () => AbrirAsync(license)));
    }

    /// Baja lo que le falte a Belvevan. Devuelve null cuando se ha cancelado:
    /// el usuario vuelve a la lista de licencias.
    private async Task<ResultadoDescarga> DescargarAsync(string version)
    {
        // Counters are reset so a retry does not start the bar from the previous attempt's
        // numbers.
        Descargados = 0;
        TotalArchivos = 0;
        ArchivoActual = "";
        BytesHechos = 0;
        BytesTotales = 0;
        PorCiento = 0;

        // Each download gets a fresh token source; the old one is disposed first so repeated
        // retries do not leak it.
        _cancelacion?.Dispose();
        _cancelacion = new CancellationTokenSource();

        Go(ScreenE.Download);

        Progress<ProgresoDescarga> progreso = new(p =>
        {
            // The index appears to count from one and include the file in progress, so one is
            // subtracted; Math.Max keeps it at zero on the first report.
            Descargados = Math.Max(0, p.Indice - 1);
            TotalArchivos = p.Total;
            ArchivoActual = p.Archivo;
            BytesHechos = p.BytesHechos;
            // When the total size is unknown (zero or less) the bytes done are used as total, so
            // the bar reads full rather than dividing by zero.
            BytesTotales = p.BytesTotales > 0 ? p.BytesTotales : p.BytesHechos;
            PorCiento = p.PorCiento;
            Notify();
        });

        ResultadoDescarga resultado = await Engine.DescargarVersionAsync(version, _settings, progreso, _cancelacion.Token);

        if (resultado.Estado == EstadoDescarga.Cancelada)
        {
            Go(ScreenE.Licenses);
            return null;
        }

        return resultado;
    }

    public void CancelarDescarga()
    {
        _cancelacion?.Cancel();
        Notify();
    }

    private async Task LanzarAsync(string version, LicenseDTO license)
    {
        BelvevanVersion = version;
        HaPetado = false;

        Go(ScreenE.Launching);

        ResultadoArranque resultado = await Engine.ArrancarBelvevanAsync(version, license.Serie);

        // On success the launcher returns to the license list instead of closing.
        switch (resultado.Estado)
        {
            case EstadoArranque.Arrancado:
                Go(ScreenE.Licenses);
                return;

            case EstadoArranque.Petado:
                // A first failure only sets the flag; the screen stays on launching so it can
                // change its message and offer a retry.
                HaPetado = true;
                Notify();
                return;

            default:
                MostrarAviso("No se ha podido abrir Belvevan",
                    resultado.Mensaje,
                    "error", true,
                    new AccionAviso("Reintentar", () => AbrirAsync(license), true),
                    new AccionAviso("Ver mis licencias", () => { Go(ScreenE.Licenses); return Task.CompletedTask; }));
                return;
        }
    }

    /// Borra la version y la vuelve a bajar, por el metodo de siempre.
    public async Task RepararAsync()
    {
        LicenseDTO license = Abriendo;
        // Without a license being opened there is nothing to repair, so it goes back to the list.
        if (license is null) { Go(ScreenE.Licenses); return; }

        HaPetado = false;

        // The version is deleted before reopening so the download step must fetch every file
        // again.
        if (extensions.IsNotEmpty(BelvevanVersion)) Engine.BorrarVersion(BelvevanVersion);

        await AbrirAsync(license);
    }

    /// Inicia sesión contra la API y, si va bien, deja las licencias en su sitio:
    /// en la lista si son varias, abiertas del tirón si es una sola.
    public async Task LoginAsync(string usuario, string clave)
    {
        LoginError = "";
        Verificando = true;
        Notify();

        ResultadoLogin resultado = await Auth.IniciarSesionAsync(usuario, clave);
        // Cleared before the result is inspected so both the error and success paths stop showing
        // the check as in progress.
        Verificando = false;

        if (!resultado.Correcto) { LoginError = resultado.Mensaje; Notify(); return; }

        RecargarLicencias();

        LicenseDTO recien = Licenses.FirstOrDefault(l => l.Serie.EqualsIgnoreCase(resultado.Serie));
        Go(ScreenE.Licenses);

        // Opens automatically only when the new license is the single one saved; with several the
        // user picks from the list.
        if (recien is not null && Licenses.Count == 1) await AbrirAsync(recien);
    }

    /// Pone o quita un nombre a una licencia.
    public void Renombrar(LicenseDTO license, string alias)
    {
        License guardada = LicenseService.Find(license.Serie);
        if (guardada is null) return;

        // A null alias becomes empty, which removes the name and brings back the placeholder
        // label.
        guardada.Alias = (alias ?? "").Trim();
        LicenseService.Save(guardada);
        RecargarLicencias();
    }

    /// Olvida una licencia de este equipo. Solo de este equipo: en el servidor
    /// sigue donde estaba y, si el usuario vuelve a entrar, otra vez.
    public void Olvidar(LicenseDTO license)
    {
        // Sus atajos se borran a la vez, para que no apunten a una licencia
        // que ya no esta.
        License guardada = LicenseService.Find(license.Serie);
        // Shortcuts are removed before the license itself, while it can still be looked up.
        if (guardada is not null) Atajos.BorrarDe(guardada);

        LicenseService.Forget(license.Serie);
        RecargarLicencias();
    }

    private void RecargarLicencias()
    {
        License actual = LicenseService.Current();

        // The last-used license comes first, the rest in alphabetical order by label ignoring
        // case.
        Licenses = LicenseService.List()
            .Select(l => ADto(l, actual?.Serie))
            .OrderByDescending(l => l.EsUltima)
            .ThenBy(l => l.Label, StringComparer.CurrentCultureIgnoreCase)
            .ToList();

        Notify();
    }

    private static LicenseDTO ADto(License l, string serieActual) => new()
    {
        Serie = l.Serie,
        Alias = l.Alias ?? "",
        EsUltima = extensions.IsNotEmpty(serieActual) && l.Serie.EqualsIgnoreCase(serieActual)
    };

    public void Dispose()
    {
        _cancelacion?.Dispose();
        _cancelacion = null;
        GC.SuppressFinalize(this);
    }

    private void MostrarAviso(string titulo, string texto, string icono, bool grave, params AccionAviso[] acciones)
    {
        AvisoTitulo = titulo;
        AvisoTexto = texto;
        // The detail is cleared on every notice so one from a previous notice never carries over.
        AvisoDetalle = "";
        AvisoIcono = icono;
        AvisoGrave = grave;
        AvisoAcciones = acciones.ToList();
        Go(ScreenE.Aviso);
    }

    public bool AvisoGrave { get; private set; }
}
