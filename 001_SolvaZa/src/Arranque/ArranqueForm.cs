using System.Drawing;
using System.Windows.Forms;
using SolvaZa.Core;
using Serilog;

namespace SolvaZa.Arranque;

/// <summary>Lo que hay que hacer cuando la etapa de arranque termina.</summary>
public enum DesenlaceArranque
{
    /// <summary>
    /// Each value tells the caller what to do after the start window closes; only Seguir leads on
    /// to the main window.
    /// </summary>
    Seguir,        // todo en orden: se puede montar la ventana grande
    Relanzado,     // este ejecutable dejaba paso a otro: no hay que mostrar nada más
    Actualizando,  // la versión nueva está lanzada desde la carpeta buena
    Rescate        // no se ha podido preparar el launcher: hay ventana de emergencia
}

/// <summary>
/// La ventana pequeña que se muestra durante el arranque.
///
/// Tiene los colores de Belvevan, una franja en los cuatro colores de marca y el
/// icono. No usa ningún control de terceros: cualquier cosa con un visor web o con
/// controles propios habría obligado a montar primero ese soporte, y esta ventana
/// existe precisamente para poder pintar algo mientras se monta.
/// </summary>
public sealed class ArranqueForm : Form
{
    private readonly string[] _args;

    public DesenlaceArranque Desenlace { get; private set; }
    public string MotivoRescate { get; private set; } = "";

    private readonly Label _titulo = new();
    private readonly Label _detalle = new();
    private readonly ProgressBar _barra = new();

    public ArranqueForm(string[] args)
    {
        _args = args;

        Text = "Belvevan";
        Icon = Marca.Icono();
        FormBorderStyle = FormBorderStyle.FixedDialog;
        MaximizeBox = false;
        MinimizeBox = false;
        StartPosition = FormStartPosition.CenterScreen;
        ClientSize = new Size(460, 210);
        BackColor = Marca.Fondo;
        ShowInTaskbar = true;

        // La franja de arriba, con los cuatro colores.
        var franja = new Panel { Dock = DockStyle.Top, Height = 3, BackColor = Marca.Fondo };
        franja.Paint += (_, e) =>
        {
            // The strip is split evenly, e.g. 460 px across four colours gives 115 px per band;
            // the extra pixel in each fill hides rounding gaps between bands.
            float ancho = franja.Width / (float)Marca.Colores.Length;
            for (int i = 0; i < Marca.Colores.Length; i++)
            {
                using var brush = new SolidBrush(Marca.Colores[i]);
                e.Graphics.FillRectangle(brush, i * ancho, 0, ancho + 1, franja.Height);
            }
        };
        Controls.Add(franja);

        var icono = new PictureBox
        {
            Image = Marca.Icono()?.ToBitmap(),
            SizeMode = PictureBoxSizeMode.Zoom,
            Size = new Size(56, 56),
            Location = new Point(202, 34),
            BackColor = Color.Transparent
        };
        Controls.Add(icono);

        _titulo.Text = "Preparando tu Belvevan";
        _titulo.ForeColor = Marca.Texto;
        _titulo.Font = new Font("Segoe UI", 13f, FontStyle.Regular);
        _titulo.TextAlign = ContentAlignment.MiddleCenter;
        _titulo.SetBounds(0, 104, ClientSize.Width, 28);
        _titulo.BackColor = Color.Transparent;
        Controls.Add(_titulo);

        _detalle.Text = "Comprobando si hay una versión nueva...";
        _detalle.ForeColor = Marca.Suave;
        _detalle.Font = new Font("Segoe UI", 9f);
        _detalle.TextAlign = ContentAlignment.MiddleCenter;
        _detalle.SetBounds(0, 132, ClientSize.Width, 22);
        _detalle.BackColor = Color.Transparent;
        Controls.Add(_detalle);

        _barra.SetBounds(60, 164, ClientSize.Width - 120, 8);
        _barra.Style = ProgressBarStyle.Marquee;
        _barra.MarqueeAnimationSpeed = 30;
        Controls.Add(_barra);

        Shown += AlMostrarse;
        // The dark title bar needs a window handle, so it is applied once the handle exists rather
        // than in the constructor.
        HandleCreated += (_, _) => BarraOscura.Aplicar(Handle);
    }

    /// <summary>
    /// Async void is required for an event handler, so every exception must be caught here or it
    /// would escape to the message loop.
    /// </summary>
    private async void AlMostrarse(object? remitente, EventArgs e)
    {
        try
        {
            Desenlace = await PrepararAsync();
        }
        catch (Exception ex)
        {
            // Aquí hay que asumir cualquier fallo: si esta etapa muere sin más, el
            // usuario se queda sin nada.
            Log.Error(ex, "Fallo en la etapa de arranque.");
            // The message is carried to the rescue window so the user sees why preparation failed.
            MotivoRescate = ex.Message;
            Desenlace = DesenlaceArranque.Rescate;
        }

        // Closing always happens, on success or failure, so the caller can read Desenlace
        // afterwards.
        Close();
    }

    private async Task<DesenlaceArranque> PrepararAsync()
    {
        var settings = AppSettings.Load();

        // La consulta de versión sale ya, a la vez que se comprueba la instalación.
        var consultaVersion = SelfUpdate.StartVersionCheck(settings);
        // Progress captures the UI context at creation, so MostrarProgreso runs on the UI thread
        // when created here.
        var progreso = new Progress<ProgresoDescarga>(MostrarProgreso);

        Detalle("Comprobando la instalación...");
        var instalacion = await SelfInstall.EnsureInstalledAsync(_args, settings, progreso);

        // Si este ejecutable ha dejado paso a otro, no hay nada más que hacer aquí.
        if (instalacion == EstadoInstalacion.Relanzado)
            return DesenlaceArranque.Relanzado;

        // A launcher that could not be installed in its folder is treated as a failure to prepare,
        // not as a reason to continue.
        if (instalacion == EstadoInstalacion.NoSePudo)
        {
            MotivoRescate = "No se ha podido instalar el launcher en su carpeta de siempre.";
            return DesenlaceArranque.Rescate;
        }

        Detalle("Buscando actualizaciones...");
        if (await SelfUpdate.TryUpdateAsync(settings, _args, consultaVersion, progreso))
        {
            Detalle("Reiniciando con la versión nueva...");
            return DesenlaceArranque.Actualizando;
        }

        // Desde la carpeta de instalación se vuelven a escribir los registros del sistema.
        if (SelfInstall.EnRutaCanonica())
            Registro.RegistrarTodo();

        return DesenlaceArranque.Seguir;
    }

    private void MostrarProgreso(ProgresoDescarga p)
    {
        // Without a known total there is nothing to show as a percentage, so the marquee keeps
        // running.
        if (p.BytesArchivoTotal <= 0) return;

        if (_barra.Style != ProgressBarStyle.Continuous)
        {
            _barra.Style = ProgressBarStyle.Continuous;
            _barra.Maximum = 100;
        }
        // The multiplication is done in the byte type before dividing, e.g. 5 MB of 20 MB gives
        // 25; the clamp guards against a count above the total.
        _barra.Value = Math.Clamp((int)(p.BytesArchivo * 100 / p.BytesArchivoTotal), 0, 100);
        Detalle($"Descargando el launcher... {Mantenimiento.BytesLegibles(p.BytesArchivo)} de {Mantenimiento.BytesLegibles(p.BytesArchivoTotal)}");
    }

    private void Detalle(string texto)
    {
        // Status text can arrive from a background continuation; BeginInvoke hops to the UI thread
        // without blocking the caller.
        if (InvokeRequired) { BeginInvoke(() => Detalle(texto)); return; }
        _detalle.Text = texto;
    }
}
