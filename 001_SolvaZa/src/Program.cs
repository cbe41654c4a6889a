using SolvaZa.Arranque;
using SolvaZa.Core;
using Serilog;
using Log = Serilog.Log;

namespace SolvaZa;

internal static class Program
{
    [STAThread]
    private static void Main(string[] args)
    {
        // Must run before any form is created, since it fixes the visual styles and text rendering
        // defaults for the whole process.
        ApplicationConfiguration.Initialize();
        Belvevan.Logs.Initialize("logs\\log.txt");
        Log.Information("Launcher {version} arrancando con {n} argumento(s).", SelfUpdate.VersionInstalada()?.ToString() ?? "?", args.Length);

        string[] normalizados = Registro.NormalizarArgs(args);

        // Red de seguridad global: una excepcion que se escape en un callback
        // de WinForms o deje tarea sin observar no puede matar el proceso
        // mudo. Se registra, se deja constancia y el launcher sigue vivo.
        Application.ThreadException += (_, e) => Fallo.Registrar(e.Exception, "ThreadException");
        AppDomain.CurrentDomain.UnhandledException += (_, e) => Fallo.Registrar(e.ExceptionObject as Exception, "UnhandledException");
        TaskScheduler.UnobservedTaskException += (_, e) =>
        {
            Fallo.Registrar(e.Exception, "UnobservedTask");
            // Marking it observed keeps an unobserved task fault from escalating once the
            // finalizer reports it.
            e.SetObserved();
        };

        using var arranque = new ArranqueForm(normalizados);
        Application.Run(arranque);

        // Only a launch, an update or a rescue ends the run here; any other outcome falls through
        // to the shell.
        switch (arranque.Desenlace)
        {
            case DesenlaceArranque.Relanzado:
            case DesenlaceArranque.Actualizando:
                Log.Information("Arranque cede el relevo: {desenlace}.", arranque.Desenlace);
                return;

            case DesenlaceArranque.Rescate:
                Application.Run(new FormRescate(arranque.MotivoRescate, normalizados));
                return;
        }

        // Si la ejecucion anterior no llego a pintar la interfaz, se entra en
        // modo rescate en lugar de repetir lo mismo.
        if (MarcaDeArranque.QuedoColgada())
        {
            Log.Warning("La ejecucion anterior no llego a pintar la interfaz: modo rescate.");
            Application.Run(new FormRescate("La ventana no llegó a abrirse la última vez.", normalizados));
            return;
        }

        // The mark is set before the shell runs, so a window that never paints leaves it behind
        // and the next start goes to rescue.
        MarcaDeArranque.Poner();

        using var shell = new ShellForm(normalizados);
        Application.Run(shell);

        // The rescue form runs on its own message loop only after the shell's loop has ended.
        if (shell.NecesitaRescate)
        {
            using var rescate = new FormRescate(shell.MotivoRescate, normalizados);
            Application.Run(rescate);
        }
    }
}
