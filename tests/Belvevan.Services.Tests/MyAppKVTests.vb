''' <summary>
''' MyAppKVClient against the key-value stand-in (https://api.platform.example/myapp-kv through the
''' stand-in's proxy), with the apps of stubs/Server/data/api.platform.example/myapp-kv-apps.json.
''' </summary>
Public Class MyAppKVTests

    Private Shared ReadOnly OficinaApp As New BelvevanExternalAppSettings(Guid.Parse("5f0c2d1e-7a4b-4c3d-9e8f-1a2b3c4d5e6f"), "kv-oficina-3J8w")
    Private Shared ReadOnly TallerApp As New BelvevanExternalAppSettings(Guid.Parse("0b9e8d7c-6f5a-4b3c-8d2e-9f0a1b2c3d4e"), "kv-taller-Q4m1")

    <Fact>
    Public Async Function SetsAndGetsEachAppsValue() As Task
        ' A fresh GUID suffix keeps the key unused by earlier runs, since the values this test
        ' writes are never removed.
        Dim key = "pedido-" & Guid.NewGuid().ToString("N")
        Dim oficina As New MyAppKVClient(OficinaApp)
        Dim taller As New MyAppKVClient(TallerApp)

        ' Both apps write the same key, and each must read back only its own value, so values are
        ' kept per app.
        Assert.True(Await oficina.SetKVAsync(key, "{""estado"":""enviado""}"))
        Assert.True(Await taller.SetKVAsync(key, "pendiente"))

        Assert.Equal("{""estado"":""enviado""}", Await oficina.GetKVAsync(key))
        Assert.Equal("pendiente", Await taller.GetKVAsync(key))
    End Function

    <Fact>
    Public Async Function AKeyNeverSetIsAnError() As Task
        Dim ex = Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() New MyAppKVClient(OficinaApp).GetKVAsync("nunca-" & Guid.NewGuid().ToString("N")))
        Assert.Contains("key not found", ex.Message)
    End Function

    <Fact>
    Public Async Function AWrongTokenIsRefused() As Task
        ' This has OficinaApp's AppId but a different second argument, so the 401 comes from that
        ' argument not matching.
        Dim intruder As New MyAppKVClient(New BelvevanExternalAppSettings(OficinaApp.AppId, "kv-adivinado"))

        Dim ex = Await Assert.ThrowsAsync(Of HttpRequestException)(Function() intruder.SetKVAsync("clave", "valor"))
        Assert.Contains("(401)", ex.Message)
    End Function

End Class
