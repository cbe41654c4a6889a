// Stands in for the WebView that Windows gives the desktop launcher (ShellForm in
// 001_SolvaZa/src/Arranque): serves the Blazor Shell, with LauncherFlowService registered as
// ShellForm registers it, to a browser on this machine, with interactive server rendering. The
// launcher's own arguments (a licence, or dinaupdsktp://<serie>) are the program's arguments; the
// address it listens on comes from ASPNETCORE_URLS.
// Each page load is one launcher window: its own flow, started again from the beginning.
using Microsoft.AspNetCore.Components.Web;
using Microsoft.Extensions.FileProviders;
using SolvaZa.Components;
using SolvaZa.Core;
using SolvaZa.Services;

string[] launcherArgs = Registro.NormalizarArgs(args);

var builder = WebApplication.CreateBuilder();
// blazor.server.js is read from the framework's package, as a build (not a publish) serves it.
builder.WebHost.UseStaticWebAssets();
builder.Services.AddServerSideBlazor(o => o.RootComponents.RegisterForJavaScript<Shell>("shell"));
builder.Services.AddScoped(_ => new LauncherFlowService(launcherArgs, () => Console.WriteLine("Interfaz pintada.")));

var app = builder.Build();

// The desktop start's own page files (icoa.svg); the page below is its index.html with the
// script of Blazor Server in place of the WebView's.
string wwwroot = Path.Combine(app.Environment.ContentRootPath, "..", "..", "001_SolvaZa", "Desktop", "wwwroot");
app.UseStaticFiles(new StaticFileOptions { FileProvider = new PhysicalFileProvider(Path.GetFullPath(wwwroot)) });
app.MapStaticAssets();
app.MapGet("/", () => Results.Content(Pagina, "text/html; charset=utf-8"));
app.MapBlazorHub();

app.Run();

partial class Program
{
    const string Pagina = """
        <!DOCTYPE html>
        <html lang="es">
        <head>
            <meta charset="utf-8" />
            <title>Belvevan</title>
            <base href="/" />
            <link rel="icon" href="icoa.svg" />
        </head>
        <body>
            <div id="app">Cargando...</div>
            <script src="_framework/blazor.server.js" autostart="false"></script>
            <script>
                Blazor.start().then(() => Blazor.rootComponents.add(document.getElementById('app'), 'shell', {}));
            </script>
        </body>
        </html>
        """;
}
