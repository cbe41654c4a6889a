// The Belvevan library's web pieces in one short back end, wired as a caller wires them (README,
// "The web example"): the API client (section Belvevan of appsettings.json, or Belvevan__* in the
// environment), the correlation id and maintenance middlewares, the user's web session behind the
// sign-in page (Blazor Server: the session writes its cookies through the browser's JS), the
// culture service on that page, one action under SingleExecutionController and one endpoint that
// queues work for QueuedHostedService.
using Belvevan;
using Belvevan.CultureService;
using Belvevan.Models;
using WebExample.Components;

var builder = WebApplication.CreateBuilder(args);
// blazor.web.js is read from the framework's package, as a build (not a publish) serves it.
builder.WebHost.UseStaticWebAssets();
var api = builder.Configuration.GetSection("Belvevan");

builder.Services.AddSingleton(new BelvevanClientC(new BelvevanClientSettings(api["EndPoint"], Guid.Parse(api["ApiKey"]), api["SecretKey"])));
builder.Services.AddHostedService<ApiConnection>();
builder.Services.AddHttpContextAccessor();
builder.Services.AddScoped<ICookie, Belvevan.Cookie>();
builder.Services.AddScoped<BelvevanUserWebSession>();
builder.Services.AddSingleton(builder.Configuration.GetSection("Cultura").Get<CultureServiceOptions>() ?? new());
builder.Services.AddScoped<ICultureService, CultureService>();
builder.Services.AddSingleton<IBackgroundTaskQueue, BackgroundTaskQueue>();
builder.Services.AddHostedService<QueuedHostedService>();
builder.Services.AddControllers();
builder.Services.AddRazorComponents().AddInteractiveServerComponents();

var app = builder.Build();
app.UseCorrelationId();
app.UseMiddleware<BelvevanWebMiddleware>();
app.UseAntiforgery();
app.MapStaticAssets();
app.MapControllers();
app.MapRazorComponents<App>().AddInteractiveServerRenderMode();

// Queues n jobs of a second each; GET shows what is still waiting and what QueuedHostedService ran.
app.MapPost("/api/cola", (IBackgroundTaskQueue cola, int n) =>
{
    for (var i = 1; i <= n; i++)
        cola.Enqueue(ct => Task.Delay(TimeSpan.FromSeconds(1), ct), $"tarea {i}");
    return new { pendientes = cola.Count() };
});
app.MapGet("/api/cola", (IBackgroundTaskQueue cola) =>
{
    lock (QueuedHostedService.Log) return new { pendientes = cola.ResumenCola(), hechas = QueuedHostedService.Log.ToArray() };
});

app.Run();

[Microsoft.AspNetCore.Mvc.ApiController]
public sealed class InformeController : Microsoft.AspNetCore.Mvc.ControllerBase
{
    // A slow job that must not run twice at once: a second call while it runs gets 429.
    [Microsoft.AspNetCore.Mvc.HttpPost("/api/informe"), SingleExecutionController]
    public async Task<object> Generar()
    {
        await Task.Delay(TimeSpan.FromSeconds(3));
        return new { generado = DateTime.UtcNow };
    }
}

/// <summary>
/// The API's default session: the service user (Belvevan:ServiceUser) signed in while the API
/// answers, and none while it does not, so BelvevanWebMiddleware shows the maintenance page until
/// it answers again. Checked every 3 seconds.
/// </summary>
sealed class ApiConnection(BelvevanClientC client, IConfiguration config) : BackgroundService
{
    protected override async Task ExecuteAsync(CancellationToken stop)
    {
        while (!stop.IsCancellationRequested)
        {
            if (BelvevanClientC.DefaultSession is BelvevanUserSessionDTO session)
            {
                if (!(await client.Session_GetDetailsAsync(session.SessionId, "", "WebExample")).Ok) BelvevanClientC.DefaultSession = null;
            }
            else
            {
                var api = config.GetSection("Belvevan");
                BelvevanClientC.DefaultSession = (await client.Session_SignInAsync(api["ServiceUser"], api["ServicePassword"], "WebExample", "", false)).SessionDetails;
            }
            await Task.Delay(TimeSpan.FromSeconds(3), stop);
        }
    }
}
