// Stand-in for the sign-in service (https://auth.example/auth/signin, Auth/BelvevanAuthClient.vb):
// POST {email, password}, the password already SHA-1 (lower-case hex), is checked against the
// accounts in data/auth.example/usuarios.json; the answer is that account's AuthResponse JSON (all
// its keys but "passwordsha1"), and 401 for an unknown email or a wrong password.
using System.Text.Json;
using System.Text.Json.Nodes;

namespace Stubs;

static class AuthService
{
    record SignIn(string? Email, string? Password);

    public static void Map(WebApplication app, string data)
    {
        var file = Path.Combine(data, "auth.example", "usuarios.json");
        app.MapPost("/auth/signin", (SignIn request) =>
        {
            var accounts = JsonNode.Parse(File.ReadAllText(file), documentOptions: new() { CommentHandling = JsonCommentHandling.Skip })!.AsArray();
            var account = accounts.OfType<JsonObject>().FirstOrDefault(a =>
                string.Equals((string?)a["useremail"], request.Email, StringComparison.OrdinalIgnoreCase)
                && string.Equals((string?)a["passwordsha1"], request.Password, StringComparison.Ordinal));
            if (account is null) return Results.Unauthorized();
            var answer = (JsonObject)account.DeepClone();
            answer.Remove("passwordsha1");
            return Results.Json(answer);
        }).RequireHost("auth.example");
    }
}
