' Builds HttpClient instances whose handler decompresses gzip, deflate and Brotli responses and
' whose default headers advertise those three encodings. Each call creates a new handler and
' client, and the caller owns both. The two overloads differ only in whether a request timeout is
' set.
Imports System.Net.Http
Imports System.Net.Http.Headers

Public Module HttpClientFactory

    Public Function Create() As HttpClient
        Dim handler As New HttpClientHandler() With {
            .AutomaticDecompression = Net.DecompressionMethods.GZip Or Net.DecompressionMethods.Deflate Or Net.DecompressionMethods.Brotli
        }

        Dim client As New HttpClient(handler)

        ' A freshly built client has no default headers, so this check passes here and the
        ' encodings are not added twice.
        If client.DefaultRequestHeaders.AcceptEncoding.Count = 0 Then
            client.DefaultRequestHeaders.AcceptEncoding.Add(New StringWithQualityHeaderValue("gzip"))
            client.DefaultRequestHeaders.AcceptEncoding.Add(New StringWithQualityHeaderValue("deflate"))
            client.DefaultRequestHeaders.AcceptEncoding.Add(New StringWithQualityHeaderValue("br"))
        End If

        Return client
    End Function

    Public Function Create(timeout As TimeSpan) As HttpClient
        Dim handler As New HttpClientHandler() With {
            .AutomaticDecompression = Net.DecompressionMethods.GZip Or Net.DecompressionMethods.Deflate Or Net.DecompressionMethods.Brotli
        }

        ' Applies to each request. For example, TimeSpan.FromSeconds(30) cancels any request that
        ' runs longer than thirty seconds.
        Dim client As New HttpClient(handler) With {
            .Timeout = timeout
        }

        If client.DefaultRequestHeaders.AcceptEncoding.Count = 0 Then
            client.DefaultRequestHeaders.AcceptEncoding.Add(New StringWithQualityHeaderValue("gzip"))
            client.DefaultRequestHeaders.AcceptEncoding.Add(New StringWithQualityHeaderValue("deflate"))
            client.DefaultRequestHeaders.AcceptEncoding.Add(New StringWithQualityHeaderValue("br"))
        End If

        Return client
    End Function

End Module
