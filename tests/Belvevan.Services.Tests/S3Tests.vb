''' <summary>
''' JalvitoS3ClientC and JalvitoS3MultiClientC against moto: each test has buckets of its own, and the
''' clients are given a folder inside them, as a connection string may.
''' </summary>
Public Class S3Tests

    <Fact>
    Public Async Function PutsReadsAndStatsAnObjectInsideItsFolder() As Task
        Dim store = Await NewStore("oficina")
        Await store.BytesUploadAsync("docs/nota.txt", Encoding.UTF8.GetBytes("hola"))

        Assert.Equal("hola", Encoding.UTF8.GetString(Await store.BytesReadAsync("docs/nota.txt")))
        Dim stat = Await store.GetFileMetadataAsync("docs/nota.txt")
        ' The client prepends its folder, so the relative key docs/nota.txt is stored as
        ' oficina/docs/nota.txt. A Size of 4 is the byte count of "hola".
        Assert.Equal("oficina/docs/nota.txt", stat.ObjectName)
        Assert.Equal(4, stat.Size)
        ' BytesUploadAsync is given no type, so the content type is expected to follow from the
        ' .txt extension.
        Assert.Equal("text/plain", stat.ContentType)
        Assert.True(Await store.FileExistAsync("docs/nota.txt"))
    End Function

    <Fact>
    Public Async Function ListsOnlyWhatIsUnderTheFolderAsked() As Task
        Dim store = Await NewStore("oficina")
        For Each key In {"facturas/2024/a.pdf", "facturas/2025/b.pdf", "fotos/c.png"}
            Await store.BytesUploadAsync(key, New Byte() {1, 2, 3})
        Next

        Dim files = Await store.FileList("facturas")
        ' Keys come back with the folder prefix and in no fixed order, hence Order() before
        ' comparing. fotos/c.png must be left out.
        Assert.Equal({"oficina/facturas/2024/a.pdf", "oficina/facturas/2025/b.pdf"}, files.Select(Function(f) f.Key).Order())
        ' A non-recursive listing yields only the next level of prefixes, each ending in a slash,
        ' not the files beneath them.
        Dim folders = Await store.DirList("facturas/", recursive:=False)
        Assert.Equal({"oficina/facturas/2024/", "oficina/facturas/2025/"}, folders.Select(Function(f) f.Key).Order())
    End Function

    <Fact>
    Public Async Function RemovesAnObject() As Task
        Dim store = Await NewStore("oficina")
        Await store.BytesUploadAsync("borrar.txt", Encoding.UTF8.GetBytes("x"))

        Await store.FileRemoveAsync("borrar.txt")

        Assert.False(Await store.FileExistAsync("borrar.txt"))
        ' The metadata of a removed object is expected to be Nothing rather than an exception.
        Assert.Null(Await store.GetFileMetadataAsync("borrar.txt"))
    End Function

    <Fact>
    Public Async Function SignedUrlsPutAndGetWithoutTheKeys() As Task
        Dim store = Await NewStore("publico")
        Using http As New HttpClient()
            ' A plain HttpClient with no credentials sends this request, so the PUT only succeeds
            ' if the signed URL itself carries the authorization.
            Dim put = Await http.PutAsync(store.SignPut("subido.txt"), New StringContent("firmado"))
            Assert.True(put.IsSuccessStatusCode)
            Assert.Equal("firmado", Encoding.UTF8.GetString(Await store.BytesReadAsync("subido.txt")))

            Assert.Equal("firmado", Await http.GetStringAsync(store.SignGet("subido.txt")))
        End Using
    End Function

    <Fact>
    Public Async Function TheMultiClientWritesToEveryStoreAndReadsFromTheFirstThatHasIt() As Task
        Dim first = Await NewStore("a")
        Dim second = Await NewStore("b")
        Dim multi As New JalvitoS3MultiClientC(New List(Of JalvitoS3ClientC) From {first, second})

        Assert.True(Await multi.WriteObjectAsync("cfg/ajustes.json", New Dictionary(Of String, String) From {{"tema", "oscuro"}}))
        Assert.NotNull(Await first.GetFileMetadataAsync("cfg/ajustes.json"))
        ' Removing the first store's copy forces the read below to fall through to the second
        ' store, which proves the write reached both.
        Await first.FileRemoveAsync("cfg/ajustes.json")

        Assert.Equal("oscuro", (Await multi.ReadObjectAsync(Of Dictionary(Of String, String))("cfg/ajustes.json"))("tema"))
        Dim local = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "ajustes.json")
        Assert.True(Await multi.DownloadFileAsync(local, "cfg/ajustes.json"))
        ' The dictionary is stored as compact JSON. The GUID folder in the local path does not
        ' exist beforehand, so DownloadFileAsync must create it.
        Assert.Equal("{""tema"":""oscuro""}", File.ReadAllText(local))
    End Function

    <Fact>
    Public Async Function TheMultiClientPassesOverAStoreItCannotReach() As Task
        Dim down As New JalvitoS3ClientC($"test:secret@127.0.0.1:{ClosedPort()}/caido/")
        Dim up = Await NewStore()
        Dim multi As New JalvitoS3MultiClientC(New List(Of JalvitoS3ClientC) From {down, up})

        Await multi.WriteBytesAsync("x.txt", Encoding.UTF8.GetBytes("llegó"))

        Assert.Equal("llegó", Encoding.UTF8.GetString(Await multi.ReadBytesAsync("x.txt")))
        ' The write to the unreachable store did not throw, and asking it for metadata afterwards
        ' yields Nothing.
        Assert.Null(Await down.GetFileMetadataAsync("x.txt"))
    End Function

    <Fact>
    Public Async Function UploadsAFileOnlyWhenItDiffersFromTheOneInItsFolder() As Task
        Dim store = Await NewStore("oficina")
        Dim local = Path.GetTempFileName()
        File.WriteAllText(local, "local")
        ' The contents differ, but the local copy is dated an hour back. The test expects "nuevo"
        ' to survive, so the older local file must not overwrite the remote object.
        File.SetLastWriteTimeUtc(local, DateTime.UtcNow.AddHours(-1))
        Await store.BytesUploadAsync("copia.txt", Encoding.UTF8.GetBytes("nuevo"))

        Await store.FileUploadIfIsDifferentAsync("copia.txt", local)

        Assert.Equal("nuevo", Encoding.UTF8.GetString(Await store.BytesReadAsync("copia.txt")))
    End Function

    <Fact>
    Public Async Function ASecretWithASlashAndAPlusIsKeptWhole() As Task
        Dim bucket = "t" & Guid.NewGuid().ToString("N")
        ' A secret containing "/" and "+" is passed as its own argument. It must reach MinioClient
        ' unchanged, and requests signed with it must succeed.
        Dim store As New JalvitoS3ClientC("test", "se/cr+et", S3Endpoint(), bucket, "oficina")
        ' Iniciar is called before MinioClient is used. The bucket is made by hand because this
        ' store is not built through NewStore.
        store.Iniciar()
        Await store.MinioClient.MakeBucketAsync(New Minio.DataModel.Args.MakeBucketArgs().WithBucket(bucket))

        Await store.BytesUploadAsync("a.txt", Encoding.UTF8.GetBytes("a"))

        Assert.Equal("se/cr+et", store.MinioClient.Config.SecretKey)
        Assert.Equal("oficina/a.txt", (Await store.GetFileMetadataAsync("a.txt")).ObjectName)
    End Function

    Private Shared Function Unreachable() As JalvitoS3ClientC
        Return New JalvitoS3ClientC($"test:secret@127.0.0.1:{ClosedPort()}/caido/")
    End Function

    <Fact>
    Public Async Function AnUploadThatFailsIsAnError() As Task
        Dim local = Path.GetTempFileName()
        Dim stream As Stream = New MemoryStream(New Byte() {1})
        ' Each call gets a new unreachable client, and any exception type is accepted. What
        ' matters is that every upload path reports the failure instead of returning quietly.
        Await Assert.ThrowsAnyAsync(Of Exception)(Function() Unreachable().BytesUploadAsync("x.txt", New Byte() {1}))
        Await Assert.ThrowsAnyAsync(Of Exception)(Function() Unreachable().JObjectWriteAsync("x.json", New Dictionary(Of String, String)))
        Await Assert.ThrowsAnyAsync(Of Exception)(Function() Unreachable().FileUploadAsync("x.txt", local))
        Await Assert.ThrowsAnyAsync(Of Exception)(Function() Unreachable().StreamUploadAsync("x.txt", stream))
    End Function

    <Fact>
    Public Async Function TheMultiClientReadsAFileFromTheNextStoreWhenTheFirstIsDown() As Task
        Dim up = Await NewStore()
        Await up.BytesUploadAsync("x.txt", Encoding.UTF8.GetBytes("llegó"))
        Dim multi As New JalvitoS3MultiClientC(New List(Of JalvitoS3ClientC) From {Unreachable(), up})

        ' ReadFileAsync passes over the unreachable first store and returns the copy held by the
        ' second.
        Assert.Equal("llegó", Encoding.UTF8.GetString(Await multi.ReadFileAsync("x.txt")))
    End Function

End Class
