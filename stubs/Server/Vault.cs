// Stand-in for the secrets endpoint that Vault/VaultData.vb downloads (its URL from a variable, an
// argument or a configuration file; here https://vault.example/secrets): at start it encrypts
// data/vault.example/secrets.json (a flat JSON object of names and values) with the password in
// data/vault.example/password.txt, the way VaultData decrypts: AES-256-CBC, PKCS7 padding, key =
// SHA-256 of the password's UTF-8 bytes, a random IV written before the cipher text. GET /secrets
// answers those bytes; any other path is 404.
using System.Security.Cryptography;
using System.Text;

namespace Stubs;

static class Vault
{
    public static void Map(WebApplication app, string data)
    {
        var folder = Path.Combine(data, "vault.example");
        using var aes = Aes.Create();
        aes.Key = SHA256.HashData(Encoding.UTF8.GetBytes(File.ReadAllText(Path.Combine(folder, "password.txt")).Trim()));
        aes.GenerateIV();
        var plain = File.ReadAllBytes(Path.Combine(folder, "secrets.json"));
        byte[] secrets = [.. aes.IV, .. aes.EncryptCbc(plain, aes.IV)];
        app.MapGet("/secrets", () => Results.Bytes(secrets, "application/octet-stream")).RequireHost("vault.example");
    }
}
