using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;
using SolvaZa.Core;
using Serilog;

namespace SolvaZa.Arranque;

/// <summary>
/// Ventana de emergencia: lo que aparece cuando el montaje de la ventana grande ha
/// fallado o se ha quedado colgado.
///
/// No está hecha con Blazor, para no depender de lo que acaba de fallar. Permite
/// abrir Belvevan directamente desde la versión descargada, sin pasar por el resto
/// del montaje, y deja a mano lo necesario para volver a intentarlo.
/// </summary>
public sealed class FormRescate : Form
{
    private readonly string[] _args;

    public FormRescate(string motivo, string[] args)
    {
        _args = args;

        // Si estaba la marca de que algo seguía montándose hay que quitarla: de lo
        // contrario el próximo arranque la daría por colgada.
        MarcaDeArranque.Quitar();

        Text = "Belvevan";
        Icon = Marca.Icono();
        StartPosition = FormStartPosition.CenterScreen;
        ClientSize = new Size(560, 330);
        FormBorderStyle = FormBorderStyle.FixedDialog;
        MaximizeBox = false;
        BackColor = Marca.Fondo;

        var titulo = new Label
        {
            Text = "No se ha podido abrir la ventana de Belvevan",
            ForeColor = Marca.Texto,
            Font = new Font("Segoe UI", 13f)
        };
        titulo.SetBounds(24, 24, ClientSize.Width - 48, 30);
        Controls.Add(titulo);

        var mensaje = new Label
        {
            Text = string.IsNullOrWhiteSpace(motivo)
                ? "Belvevan sigue funcionando: puedes abrirlo desde aquí mientras se arregla."
                : motivo + "\r\n\r\nBelvevan sigue funcionando: puedes abrirlo desde aquí mientras se arregla.",
            ForeColor = Marca.Suave,
            Font = new Font("Segoe UI", 9.5f)
        };
        mensaje.SetBounds(24, 60, ClientSize.Width - 48, 70);
        Controls.Add(mensaje);

        var abrir = new Button { Text = "Abrir Belvevan", Font = new Font("Segoe UI", 9.5f) };
        abrir.SetBounds(24, 150, 160, 32);
        // The click handler awaits the launch so the window stays responsive while Belvevan starts.
        abrir.Click += async (_, _) => await AbrirBelvevanAsync();
        Controls.Add(abrir);

        var reintentar = new Button { Text = "Reintentar la ventana", Font = new Font("Segoe UI", 9.5f) };
        reintentar.SetBounds(196, 150, 170, 32);
        reintentar.Click += (_, _) => Reintentar();
        Controls.Add(reintentar);

        var carpeta = new Button { Text = "Abrir carpeta", Font = new Font("Segoe UI", 9.5f) };
        carpeta.SetBounds(378, 150, 140, 32);
        carpeta.Click += (_, _) => Mantenimiento.AbrirCarpeta();
        Controls.Add(carpeta);

        var detalleTecnico = new TextBox
        {
            Multiline = true,
            ReadOnly = true,
            BackColor = ColorTranslator.FromHtml("#2A2B2F"),
            ForeColor = Marca.Suave,
            BorderStyle = BorderStyle.None,
            Font = new Font("Consolas", 8.5f),
            Text = Diagnostico()
        };
        detalleTecnico.SetBounds(24, 198, ClientSize.Width - 48, 100);
        Controls.Add(detalleTecnico);

        HandleCreated += (_, _) => BarraOscura.Aplicar(Handle);
    }

    /// <summary>
    /// Datos mínimos para que, llegado el caso, se pueda saber por qué ha fallado
    /// sin tener que pedir que el usuario se ponga a mirar registros.
    /// </summary>
    private static string Diagnostico()
    {
        // Each line is kept short and plain so the user can copy the whole box as it is.
        var lineas = new List<string>
        {
            "Versión del launcher: " + (SelfUpdate.VersionInstalada()?.ToString() ?? "desconocida"),
            "Ejecutable: " + (Environment.ProcessPath ?? "?"),
            "Licencias guardadas: " + LicenseService.List().Count
        };

        var settings = AppSettings.Load();
        lineas.Add("Servidor de versiones: " + settings.UpdateUrl);
        lineas.Add("CDN del launcher: " + settings.LauncherUpdateBaseUrl);

        // La última excepción no controlada que ha registrado este proceso.
        if (!string.IsNullOrEmpty(Fallo.Ultimo))
            lineas.Add("Último error: " + Fallo.Ultimo);

        return string.Join(Environment.NewLine, lineas);
    }

    private async Task AbrirBelvevanAsync()
    {
        // An empty version means nothing has been downloaded yet, so there is nothing to launch
        // directly.
        var version = Engine.UltimaVersionLocal();
        if (string.IsNullOrEmpty(version))
        {
            MessageBox.Show(this,
                "Todavía no hay ninguna versión de Belvevan descargada en este equipo.",
                "Belvevan", MessageBoxButtons.OK, MessageBoxIcon.Information);
            return;
        }

        // Qué serie se usa para comprobar la licencia
        //
        // Por orden: el argumento con el que se ha arrancado, la que esté marcada como
        // activa, y si no, la primera de las que haya.
        var serie = _args.FirstOrDefault();
        if (string.IsNullOrEmpty(serie))
            serie = LicenseService.Current()?.Serie;
        if (string.IsNullOrEmpty(serie))
            serie = LicenseService.List().FirstOrDefault()?.Serie;

        // Without any serial the licence check cannot run, and adding a licence needs the main
        // window.
        if (string.IsNullOrEmpty(serie))
        {
            MessageBox.Show(this,
                "Este equipo no tiene ninguna licencia guardada, y para añadirla hace falta la ventana de Belvevan.",
                "Belvevan", MessageBoxButtons.OK, MessageBoxIcon.Information);
            return;
        }

        var resultado = await Engine.ArrancarBelvevanAsync(version, serie);

        // Only a successful launch closes this window; a process that exits at once or fails to
        // start leaves it open so the user can try something else.
        if (resultado.Estado == EstadoArranque.Arrancado)
        {
            // Belvevan ya está abierto: basta con cerrar esta ventana.
            Close();
            return;
        }

        MessageBox.Show(this,
            resultado.Estado == EstadoArranque.Petado
                ? $"Belvevan se ha cerrado nada más arrancar (código {resultado.CodigoSalida})."
                : "No se ha podido abrir Belvevan: " + resultado.Mensaje,
            "Belvevan", MessageBoxButtons.OK, MessageBoxIcon.Warning);
    }

    private void Reintentar()
    {
        // Se relanza el proceso y se cierra este.
        try
        {
            // The marker is cleared before restarting so the new process does not take this
            // attempt as hung.
            MarcaDeArranque.Quitar();
            // UseShellExecute is off so the arguments are passed through ArgumentList exactly as
            // received.
            var info = new ProcessStartInfo(Environment.ProcessPath!)
            {
                UseShellExecute = false
            };
            foreach (var a in _args) info.ArgumentList.Add(a);
            Process.Start(info);
            // This window closes only after Process.Start returns; if starting fails it stays open
            // and shows the error.
            Close();
        }
        catch (Exception e)
        {
            MessageBox.Show(this, "No se ha podido reintentar: " + e.Message, "Belvevan",
                MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }
    }
}
