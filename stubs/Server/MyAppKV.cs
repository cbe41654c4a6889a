// Stand-in for the apps' key-value store (MyAppKVClient.vb, https://api.platform.example/myapp-kv):
// POST /myapp-kv/{key} stores the body (text) as the key's value, GET /myapp-kv/{key} answers it,
// each app with its own keys. The app is the "dup-myappid" header, and "Authorization: Bearer
// <token>" must carry its token as data/api.platform.example/myapp-kv-apps.json lists it (read at
// each request); any other app or token gets 401. Answers are {"success":…, "value":…, "error":…};
// a key the app never set is {"success":false,"error":"key not found"}. Values live as long as the
// server runs.
using System.Collections.Concurrent;
using System.Text.Json;

namespace Stubs;

static class MyAppKV
{
    static readonly ConcurrentDictionary<(string App, string Key), string> Values = new();

    public static void Map(WebApplication app, string data)
    {
        var apps = Path.Combine(data, "api.platform.example", "myapp-kv-apps.json");

        string? App(HttpRequest request)
        {
            var tokens = JsonSerializer.Deserialize<Dictionary<string, string>>(File.ReadAllText(apps),
                new JsonSerializerOptions { ReadCommentHandling = JsonCommentHandling.Skip })!;
            var id = request.Headers["dup-myappid"].ToString().ToLowerInvariant();
            return tokens.TryGetValue(id, out var token) && request.Headers.Authorization.ToString() == $"Bearer {token}" ? id : null;
        }

        app.MapPost("/myapp-kv/{key}", async (string key, HttpRequest request) =>
        {
            if (App(request) is not { } id) return Unauthorized();
            Values[(id, key)] = await new StreamReader(request.Body).ReadToEndAsync();
            return Results.Json(new { success = true, message = "stored" });
        }).RequireHost("api.platform.example");

        app.MapGet("/myapp-kv/{key}", (string key, HttpRequest request) =>
        {
            if (App(request) is not { } id) return Unauthorized();
            return Values.TryGetValue((id, key), out var value)
                ? Results.Json(new { success = true, value })
                : Results.Json(new { success = false, error = "key not found" });
        }).RequireHost("api.platform.example");
    }

    static IResult Unauthorized() => Results.Json(new { success = false, error = "unknown app or token" }, statusCode: 401);
}
