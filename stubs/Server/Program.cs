// Stand-in for every outside service the launcher calls (README, "Stand-ins"). One ASP.NET Core
// program bound to 127.0.0.1 only, with two ports:
//  - an HTTP port that serves each service by the request's Host header (one file per service
//    area: VersionService.cs, Cdn.cs, AuthService.cs), working on the data files under data/;
//  - an HTTP proxy port (Proxy.cs): programs run with HTTPS_PROXY pointing at it reach their
//    https://<host>/... URLs through it, unchanged.
// Options, each as an argument or an environment variable:
//   --http-port / STUBS_HTTP_PORT, --proxy-port / STUBS_PROXY_PORT   0 or none: a free port
//   --state / STUBS_STATE   folder for ca.pem and env (default: a new folder under the temp folder)
//   --data / STUBS_DATA     the data folder (default: data/ beside this file)
// Once it listens it writes <state>/env (HTTPS_PROXY, SSL_CERT_FILE, NO_PROXY, STUBS_URL, one
// NAME=value a line) and prints the same lines; it runs until stopped.
using System.Net;
using System.Reflection;
using Microsoft.AspNetCore.Hosting.Server;
using Microsoft.AspNetCore.Hosting.Server.Features;
using Stubs;

string Option(string name, string variable, string fallback)
{
    var at = Array.IndexOf(args, name);
    if (at >= 0 && at + 1 < args.Length) return args[at + 1];
    var value = Environment.GetEnvironmentVariable(variable);
    return string.IsNullOrEmpty(value) ? fallback : value;
}

var httpPort = int.Parse(Option("--http-port", "STUBS_HTTP_PORT", "0"));
var proxyPort = int.Parse(Option("--proxy-port", "STUBS_PROXY_PORT", "0"));
var state = Path.GetFullPath(Option("--state", "STUBS_STATE", Path.Combine(Path.GetTempPath(), $"solvaza-stubs-{Environment.ProcessId}")));
var data = Path.GetFullPath(Option("--data", "STUBS_DATA",
    typeof(Proxy).Assembly.GetCustomAttributes<AssemblyMetadataAttribute>().First(a => a.Key == "StubsData").Value!));
Directory.CreateDirectory(state);

var builder = WebApplication.CreateBuilder(new WebApplicationOptions { ContentRootPath = AppContext.BaseDirectory });
builder.WebHost.ConfigureKestrel(k => k.Listen(IPAddress.Loopback, httpPort));
var app = builder.Build();
VersionService.Map(app, data);
Cdn.Map(app, data);
AuthService.Map(app, data);
BelvevanApi.Map(app, data);
Ntfy.Map(app, data);
MyAppKV.Map(app, data);
Turnstile.Map(app, data);
Vault.Map(app, data);
PublicIp.Map(app, data);
await app.StartAsync();

var http = new Uri(app.Services.GetRequiredService<IServer>().Features.Get<IServerAddressesFeature>()!.Addresses.First());
var caPem = Path.Combine(state, "ca.pem");
var proxy = new Proxy(caPem, http.Port);
var proxyBound = proxy.Start(proxyPort);

var env = $"""
    HTTPS_PROXY=http://127.0.0.1:{proxyBound}
    SSL_CERT_FILE={caPem}
    NO_PROXY=127.0.0.1,localhost
    STUBS_URL=http://127.0.0.1:{http.Port}

    """;
// Written whole under another name first, so whoever waits for the file never reads half of it.
File.WriteAllText(Path.Combine(state, "env.tmp"), env);
File.Move(Path.Combine(state, "env.tmp"), Path.Combine(state, "env"), true);
Console.Write(env);
Console.WriteLine($"data: {data}");
await app.WaitForShutdownAsync();
