''' <summary>StorageUploadC fetching an image from moto and PUTting its sizes to moto's signed URLs.</summary>
Public Class StorageUploadTests

    <Fact>
    Public Async Function MakesEachSizeItIsAskedFor() As Task
        Dim store = Await NewStore("archivos")
        ' The 640 by 480 source sets a 4:3 aspect ratio, which gives the widths expected for the
        ' smaller sizes.
        Using foto As New Image(Of Rgba32)(640, 480), png As New MemoryStream()
            foto.SaveAsPng(png)
            Await store.BytesUploadAsync("origen/foto.png", png.ToArray())
        End Using
        ' Each requested size gets one signed PUT URL keyed by the size's own name, so the loop
        ' below can read each result back by that name.
        Dim urls = {ImageSizeE.Original, ImageSizeE.H300px, ImageSizeE.H32px}.ToDictionary(
            Function(size) size, Function(size) New List(Of String) From {store.SignPut($"subidas/{size}.png")})

        Await New StorageUploadC(urls, Guid.NewGuid(), "foto.png").Subir(store.SignGet("origen/foto.png"))

        ' Widths keep the source ratio. H300px gives 640 × 300 / 480 = 400. H32px gives 640 × 32 /
        ' 480 = 42.67, which is expected as 43, so the width is rounded to the nearest pixel.
        For Each expected In {(ImageSizeE.Original, 640, 480), (ImageSizeE.H300px, 400, 300), (ImageSizeE.H32px, 43, 32)}
            Dim made = Image.Identify(Await store.BytesReadAsync($"subidas/{expected.Item1}.png"))
            Assert.Equal((expected.Item2, expected.Item3), (made.Width, made.Height))
        Next
        ' Three objects means one per requested size and nothing else under the folder.
        Assert.Equal(3, (Await store.FileList("subidas/")).Count)
    End Function

    <Fact>
    Public Async Function AnImageItCannotFetchUploadsNothing() As Task
        Dim store = Await NewStore()
        Dim urls As New Dictionary(Of ImageSizeE, List(Of String)) From {
            {ImageSizeE.Original, New List(Of String) From {store.SignPut("subidas/foto.png")}}}

        ' The signed GET names a key that was never uploaded, so fetching the source fails and the
        ' upload must not go ahead.
        Await Assert.ThrowsAsync(Of HttpRequestException)(Function() New StorageUploadC(urls, Guid.NewGuid(), "foto.png").Subir(store.SignGet("no-existe.png")))

        Assert.False(Await store.FileExistAsync("subidas/foto.png"))
    End Function

    <Fact>
    Public Async Function ASizeItCannotPutIsAnError() As Task
        ' This client's bucket is never made, so any PUT signed by it targets a bucket that does
        ' not exist.
        Dim gone As New JalvitoS3ClientC($"test:secret@{S3Endpoint()}/t{Guid.NewGuid():N}/")
        Dim urls As New Dictionary(Of ImageSizeE, List(Of String)) From {
            {ImageSizeE.Original, New List(Of String) From {gone.SignPut("subidas/foto.png")}}}

        ' The image bytes are passed directly, so only the PUT step can fail here.
        Await Assert.ThrowsAsync(Of HttpRequestException)(Function() New StorageUploadC(urls, Guid.NewGuid(), "foto.png").Subir(New Byte() {1, 2, 3}))
    End Function

End Class
