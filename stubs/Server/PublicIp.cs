// Stand-in for the public-IP service (EnvExtensions.vb, https://ipservice.example/ip): answers, as
// plain text, the address the request came from.
namespace Stubs;

static class PublicIp
{
    public static void Map(WebApplication app, string data) =>
        app.MapGet("/ip", (HttpContext context) => Results.Text(context.Connection.RemoteIpAddress?.ToString() ?? ""))
            .RequireHost("ipservice.example");
}
