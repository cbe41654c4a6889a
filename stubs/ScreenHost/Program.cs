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

// The desktop start's own page files (icoa.svg) and its host page, with the script of Blazor Server
// (which starts Shell in #app) in place of the WebView's.
string wwwroot = Path.GetFullPath(Path.Combine(app.Environment.ContentRootPath, "..", "..", "001_SolvaZa", "Desktop", "wwwroot"));
string pagina = File.ReadAllText(Path.Combine(wwwroot, "index.html")).Replace(
    """<script src="_framework/blazor.webview.js"></script>""",
    """<script src="_framework/blazor.server.js" autostart="false"></script>"""
    + """<script>Blazor.start().then(() => Blazor.rootComponents.add(document.getElementById('app'), 'shell', {}));</script>""");

app.UseStaticFiles(new StaticFileOptions { FileProvider = new PhysicalFileProvider(wwwroot) });
app.MapStaticAssets();
app.MapGet("/", () => Results.Content(pagina, "text/html; charset=utf-8"));
app.MapBlazorHub();

app.Run();
