// Stand-in for Cloudflare Turnstile's token check (TurnstileValidator.vb,
// https://challenges.cloudflare.com/turnstile/v0/siteverify): a form POST with "secret", "response"
// (the token) and "remoteip". The token passes when data/challenges.cloudflare.com/siteverify.json
// (read at each request) lists it and the secret is the one it holds: {"success":true}; any other
// token or secret gets {"success":false,"error-codes":[…]}. A request without a secret or a token
// is refused with 400.
using System.Text.Json;

namespace Stubs;

static class Turnstile
{
    record Site(string Secret, string[] Tokens);

    public static void Map(WebApplication app, string data)
    {
        var file = Path.Combine(data, "challenges.cloudflare.com", "siteverify.json");
        app.MapPost("/turnstile/v0/siteverify", async (HttpRequest request) =>
        {
            var form = await request.ReadFormAsync();
            string secret = form["secret"].ToString(), token = form["response"].ToString();
            if (secret == "" || token == "")
                return Results.Json(new Dictionary<string, object> { ["success"] = false, ["error-codes"] = new[] { secret == "" ? "missing-input-secret" : "missing-input-response" } }, statusCode: 400);
            var site = JsonSerializer.Deserialize<Site>(File.ReadAllText(file),
                new JsonSerializerOptions { PropertyNameCaseInsensitive = true, ReadCommentHandling = JsonCommentHandling.Skip })!;
            string? refused = secret != site.Secret ? "invalid-input-secret" : !site.Tokens.Contains(token) ? "invalid-input-response" : null;
            return refused is null
                ? Results.Json(new Dictionary<string, object> { ["success"] = true })
                : Results.Json(new Dictionary<string, object> { ["success"] = false, ["error-codes"] = new[] { refused } });
        }).RequireHost("challenges.cloudflare.com");
    }
}
