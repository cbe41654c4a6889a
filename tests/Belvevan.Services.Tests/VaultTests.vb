''' <summary>
''' VaultData against the vault stand-in (https://vault.example/secrets through the stand-in's proxy),
''' which serves stubs/Server/data/vault.example/secrets.json encrypted with its password.txt.
''' </summary>
Public Class VaultTests

    Private Const Endpoint = "https://vault.example/secrets"
    Private Const Password = "Boveda-Oficina-2024"

    <Fact>
    Public Sub LoadsTheSecretsOfTheEndpointItsConfigurationFileNames()
        ' A unique temporary file name lets parallel test runs avoid overwriting each other's
        ' configuration.
        Dim config = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".json")
        File.WriteAllText(config, JsonSerializer.Serialize(New Dictionary(Of String, String) From {{"endpoint", Endpoint}, {"pass", Password}}))
        ' This form of the constructor takes "--serve" followed by a path; the endpoint and
        ' password are then read from the JSON file at that path.
        Dim vault As New VaultData({"--serve", config})

        vault.Initialize()

        ' Initialize fetches and opens the secrets, and Read then looks up one key among them.
        Assert.Equal("kv-oficina-3J8w", vault.Read("belvevan_apptoken"))
        ' Settings built from the vault take their app id from the loaded secrets.
        Assert.Equal(Guid.Parse("5f0c2d1e-7a4b-4c3d-9e8f-1a2b3c4d5e6f"), New BelvevanExternalAppSettings(vault).AppId)
    End Sub

    <Fact>
    Public Sub RefusesAWrongPassword()
        Environment.SetEnvironmentVariable("VAULT_TESTS_URL", Endpoint)
        Environment.SetEnvironmentVariable("VAULT_TESTS_PASS", "Boveda-Taller-2024")
        ' This overload receives the names of environment variables, not the values, and resolves
        ' them itself.
        Dim vault As New VaultData("VAULT_TESTS_URL", "VAULT_TESTS_PASS")

        Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() vault.Initialize())
        ' The file came (the variable named the endpoint); it is the opening that failed.
        Assert.NotEqual("Failed to download data from the endpoint.", ex.Message)
        ' A failed opening leaves Parameters empty rather than partly filled.
        Assert.Empty(vault.Parameters)
    End Sub

    <Fact>
    Public Sub ReportsAnEndpointItCannotReach()
        ' ClosedPort returns a loopback port with no listener, so the connection is refused at
        ' once and nothing waits on a timeout.
        Dim vault As New VaultData($"http://127.0.0.1:{ClosedPort()}/secrets", Password)

        Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() vault.Initialize())
        Assert.Equal("Failed to download data from the endpoint.", ex.Message)
    End Sub

End Class
