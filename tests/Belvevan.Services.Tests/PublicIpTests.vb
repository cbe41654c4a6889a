''' <summary>EnvExtensions' public IP lookup against the stand-in of https://ipservice.example/ip.</summary>
Public Class PublicIpTests

    <Fact>
    Public Async Function TheRuntimeReportCarriesThePublicAddress() As Task
        Dim report = Await EnvExtensions.GetRuntimeInfoTextAsync()

        ' The stand-in answers the address the request came from: the proxy's, on this machine.
        Assert.Contains("• IP: 127.0.0.1" & vbLf, report.Replace(vbCr, ""))
    End Function

End Class
