// Stand-in for an ntfy push server (Ntfy/NtfyClientC.vb; NtfyClientOptions.ServerUrl is set to
// https://ntfy.example, which the proxy brings here and which is the base of its file URLs):
// POST / takes a JSON message ({"topic":…, "message":…, "priority":…, "actions":[…], …}); PUT or
// POST /{topic} takes a file as the body, its message in the headers (X-Message, X-Title, Priority,
// Filename, Icon; X-Message and X-Title percent-encoded, as the client sends them). Each message is
// kept with an id and time under its topic and answered as JSON; a file is kept and served at
// /file/{id}{extension}, its message's "attachment" says where. GET /{topic}/json lists the topic's
// messages, one JSON object a line, oldest first. A topic must match ntfy's [-_A-Za-z0-9]{1,64}: any
// other is refused with 400. Messages and files live as long as the server runs.
using System.Collections.Concurrent;
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;

namespace Stubs;

static class Ntfy
{
    const string Host = "ntfy.example";
    static readonly Regex TopicName = new("^[-_A-Za-z0-9]{1,64}$");
    static readonly ConcurrentDictionary<string, List<JsonObject>> Topics = new();
    static readonly ConcurrentDictionary<string, (byte[] Bytes, string Type)> Files = new();
    static readonly JsonSerializerOptions Written = new() { Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping };

    public static void Map(WebApplication app, string data)
    {
        app.MapPost("/", async (HttpRequest request) =>
        {
            var message = await JsonNode.ParseAsync(request.Body) as JsonObject;
            return message is null ? Refuse("invalid request: body is not a JSON object") : Publish((string?)message["topic"], message);
        }).RequireHost(Host);

        app.MapMethods("/{topic}", ["PUT", "POST"], async (string topic, HttpRequest request) =>
        {
            using var body = new MemoryStream();
            await request.Body.CopyToAsync(body);
            var message = new JsonObject { ["message"] = Header(request, "X-Message") };
            if (Header(request, "X-Title") is { } title) message["title"] = title;
            if (int.TryParse(request.Headers["Priority"], out var priority)) message["priority"] = priority;
            if (request.Headers["Icon"] is [{ } icon]) message["icon"] = icon;
            if (body.Length > 0)
            {
                var name = request.Headers["Filename"] is [{ } given] ? given : "attachment";
                var type = request.ContentType ?? "application/octet-stream";
                var file = Guid.NewGuid().ToString("N")[..12] + Path.GetExtension(name);
                Files[file] = (body.ToArray(), type);
                message["attachment"] = new JsonObject
                {
                    ["name"] = name, ["type"] = type, ["size"] = body.Length,
                    ["url"] = $"https://{Host}/file/{file}",
                };
            }
            return Publish(topic, message);
        }).RequireHost(Host);

        app.MapGet("/{topic}/json", (string topic) =>
        {
            var messages = Topics.TryGetValue(topic, out var list) ? Snapshot(list) : [];
            return Results.Text(string.Concat(messages.Select(m => m.ToJsonString(Written) + "\n")), "application/x-ndjson");
        }).RequireHost(Host);

        app.MapGet("/file/{name}", (string name) =>
            Files.TryGetValue(name, out var file) ? Results.Bytes(file.Bytes, file.Type) : Results.NotFound()).RequireHost(Host);
    }

    static IResult Publish(string? topic, JsonObject message)
    {
        if (topic is null || !TopicName.IsMatch(topic)) return Refuse("invalid request: topic invalid");
        message["id"] = Guid.NewGuid().ToString("N")[..12];
        message["time"] = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
        message["event"] = "message";
        message["topic"] = topic;
        var list = Topics.GetOrAdd(topic, _ => []);
        lock (list) list.Add(message);
        return Results.Text(message.ToJsonString(Written), "application/json");
    }

    static JsonObject[] Snapshot(List<JsonObject> list)
    {
        lock (list) return list.ToArray();
    }

    static string? Header(HttpRequest request, string name) =>
        request.Headers[name] is [{ } value] ? Uri.UnescapeDataString(value) : null;

    static IResult Refuse(string error) =>
        Results.Json(new { code = 40000, http = 400, error }, statusCode: 400);
}
