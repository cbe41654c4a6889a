// Stand-in for the way out to the internet: an HTTP proxy on 127.0.0.1 for programs run with
// HTTPS_PROXY. A "CONNECT host:443" tunnel is answered with TLS under a certificate for that host,
// signed by a CA made at start (written as PEM to the path given, which SSL_CERT_FILE points at),
// and the decrypted bytes are piped to this server's own HTTP port, which serves them by their Host
// header. A plain proxied request (http://host/... in its first line) is piped there as it comes.
using System.Collections.Concurrent;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace Stubs;

sealed class Proxy
{
    readonly X509Certificate2 _ca;
    readonly int _target;
    readonly ConcurrentDictionary<string, X509Certificate2> _certificates = new(StringComparer.OrdinalIgnoreCase);

    public Proxy(string caPemPath, int targetPort)
    {
        _target = targetPort;
        var key = ECDsa.Create(ECCurve.NamedCurves.nistP256);
        var request = new CertificateRequest("CN=SolvaZa stand-in CA", key, HashAlgorithmName.SHA256);
        request.CertificateExtensions.Add(new X509BasicConstraintsExtension(true, false, 0, true));
        request.CertificateExtensions.Add(new X509KeyUsageExtension(X509KeyUsageFlags.KeyCertSign | X509KeyUsageFlags.CrlSign, true));
        request.CertificateExtensions.Add(new X509SubjectKeyIdentifierExtension(request.PublicKey, false));
        _ca = request.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddYears(1));
        File.WriteAllText(caPemPath, _ca.ExportCertificatePem() + "\n");
    }

    /// <summary>Listens on 127.0.0.1:port (0: a free one) and returns the port it got.</summary>
    public int Start(int port)
    {
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        _ = Task.Run(async () =>
        {
            while (true) _ = ServeAsync(await listener.AcceptTcpClientAsync());
        });
        return ((IPEndPoint)listener.LocalEndpoint).Port;
    }

    async Task ServeAsync(TcpClient client)
    {
        using var _ = client;
        using var upstream = new TcpClient();
        try
        {
            Stream down = client.GetStream();
            var head = await ReadHeadAsync(down);
            if (head.Length == 0) return;
            var first = Encoding.ASCII.GetString(head).Split("\r\n")[0].Split(' ');
            await upstream.ConnectAsync(IPAddress.Loopback, _target);
            var up = upstream.GetStream();
            if (first[0] == "CONNECT")
            {
                await down.WriteAsync("HTTP/1.1 200 Connection Established\r\n\r\n"u8.ToArray());
                var tls = new SslStream(down);
                await tls.AuthenticateAsServerAsync(new SslServerAuthenticationOptions { ServerCertificate = CertificateFor(first[1].Split(':')[0]) });
                down = tls;
            }
            else
            {
                await up.WriteAsync(head);
            }
            await Task.WhenAny(down.CopyToAsync(up), up.CopyToAsync(down));
        }
        catch (Exception)
        {
            // A client that goes away ends its own tunnel only.
        }
    }

    /// <summary>The request line and headers, up to the blank line; what follows stays unread.</summary>
    static async Task<byte[]> ReadHeadAsync(Stream stream)
    {
        var head = new List<byte>();
        var one = new byte[1];
        while (head.Count < 16384 && await stream.ReadAsync(one) == 1)
        {
            head.Add(one[0]);
            if (head.Count >= 4 && head[^1] == '\n' && head[^2] == '\r' && head[^3] == '\n' && head[^4] == '\r') return head.ToArray();
        }
        return [];
    }

    X509Certificate2 CertificateFor(string host) => _certificates.GetOrAdd(host, h =>
    {
        var key = ECDsa.Create(ECCurve.NamedCurves.nistP256);
        var request = new CertificateRequest($"CN={h}", key, HashAlgorithmName.SHA256);
        var names = new SubjectAlternativeNameBuilder();
        names.AddDnsName(h);
        request.CertificateExtensions.Add(names.Build());
        request.CertificateExtensions.Add(new X509BasicConstraintsExtension(false, false, 0, true));
        request.CertificateExtensions.Add(new X509EnhancedKeyUsageExtension([new Oid("1.3.6.1.5.5.7.3.1")], false));
        request.CertificateExtensions.Add(X509AuthorityKeyIdentifierExtension.CreateFromCertificate(_ca, true, false));
        var serial = RandomNumberGenerator.GetBytes(16);
        serial[0] &= 0x7F;
        using var signed = request.Create(_ca, DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddDays(90), serial);
        return signed.CopyWithPrivateKey(key);
    });
}
