''' <summary>
''' Where the stand-ins are: test.sh starts them and hands their addresses over. moto's host and port
''' come in S3_ENDPOINT; the fixed https hosts reach the stand-in server through HTTPS_PROXY.
''' </summary>
Module Stands

    Function S3Endpoint() As String
        Dim endpoint = Environment.GetEnvironmentVariable("S3_ENDPOINT")
        Assert.False(String.IsNullOrEmpty(endpoint), "S3_ENDPOINT is not set: run the tests with test.sh")
        Return endpoint
    End Function

    ''' <summary>A client of a new bucket on moto, under the folder given; the bucket is made here (the clients make none).</summary>
    Async Function NewStore(Optional folder As String = "") As Task(Of JalvitoS3ClientC)
        Dim bucket = "t" & Guid.NewGuid().ToString("N")
        Dim store As New JalvitoS3ClientC($"test:secret@{S3Endpoint()}/{bucket}/{folder}")
        store.Iniciar()
        Await store.MinioClient.MakeBucketAsync(New Minio.DataModel.Args.MakeBucketArgs().WithBucket(bucket))
        Return store
    End Function

    ''' <summary>A port of this machine where nothing listens.</summary>
    Function ClosedPort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

End Module
