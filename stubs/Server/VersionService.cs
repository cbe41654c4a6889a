// Stand-in for the launcher's version service (AppSettings.UpdateUrl,
// https://storage.example/bash/desktop/update): GET .../update/?lic=<serie> answers, as plain text,
// the Belvevan version that data/storage.example/licencias.txt gives that licence, and 404 for a
// licence the file does not hold.
namespace Stubs;

static class VersionService
{
    public static void Map(WebApplication app, string data)
    {
        var file = Path.Combine(data, "storage.example", "licencias.txt");
        app.MapGet("/bash/desktop/update", (string? lic) =>
        {
            var version = File.ReadLines(file)
                .Where(line => !line.StartsWith('#'))
                .Select(line => line.Split(' ', StringSplitOptions.RemoveEmptyEntries))
                .FirstOrDefault(row => row.Length == 2 && string.Equals(row[0], lic?.Trim(), StringComparison.OrdinalIgnoreCase))?[1];
            return version is null ? Results.NotFound() : Results.Text(version);
        }).RequireHost("storage.example");
    }
}
