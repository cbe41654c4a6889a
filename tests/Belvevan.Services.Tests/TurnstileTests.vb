''' <summary>
''' TurnstileValidator against the siteverify stand-in (https://challenges.cloudflare.com through the
''' stand-in's proxy), with the secret and tokens of stubs/Server/data/challenges.cloudflare.com.
''' </summary>
Public Class TurnstileTests

    <Fact>
    Public Async Function AcceptsAListedTokenAndRefusesAnother() As Task
        TurnstileValidator.secretKey = "0x4AAAAAAAstandin-secret"

        Assert.True(Await TurnstileValidator.ValidateToken("XXXX.DUMMY.TOKEN.oficina-1", "198.51.100.20"))
        Assert.False(Await TurnstileValidator.ValidateToken("XXXX.DUMMY.TOKEN.caducado", "198.51.100.20"))
    End Function

End Class
