// Stand-in for the CDN (AppSettings.CdnBaseUrl https://cdn.example/versiones and
// LauncherUpdateBaseUrl https://cdn.example/dl): serves the files under data/cdn.example/ by their
// path, with their Content-Length. A version's <version>/Desktop/archivos.json is the list of the
// files that folder holds. An .exe.config is served only under the name .exe.config.txt (what the
// launcher's RemoteName and NombreRemoto ask for), as a CDN that does not hand out .config files.
namespace Stubs;

static class Cdn
{
    public static void Map(WebApplication app, string data)
    {
        var root = Path.GetFullPath(Path.Combine(data, "cdn.example")) + Path.DirectorySeparatorChar;
        app.MapGet("/{**path}", (string? path) =>
        {
            var file = Path.GetFullPath(Path.Combine(root, path ?? ""));
            if (!file.StartsWith(root)) return Results.NotFound();
            var folder = Path.GetDirectoryName(file)!;
            if (Path.GetFileName(file) == "archivos.json" && Path.GetFileName(folder) == "Desktop" && Directory.Exists(folder))
                return Results.Json(Directory.GetFiles(folder).Select(Path.GetFileName).Order(StringComparer.Ordinal));
            if (file.EndsWith(".exe.config")) return Results.NotFound();
            if (file.EndsWith(".exe.config.txt")) file = file[..^".txt".Length];
            return File.Exists(file) ? Results.File(file, "application/octet-stream") : Results.NotFound();
        }).RequireHost("cdn.example");
    }
}
