' Sends one image to pre-signed URLs in several sizes. Subir accepts an http(s) URL, a local path
' or raw bytes. CalcularTamanos loads the image once with ImageSharp, re-encodes the original and
' makes height-scaled copies. SubirTamanos then PUTs each size's bytes to every URL listed for
' that size. The URLsFirmadas map, set through the constructor, decides both whether resizing
' happens at all and where each result goes.
Imports System.IO
Imports System.Net.Http
Imports SixLabors.ImageSharp
Imports SixLabors.ImageSharp.Formats.Jpeg
Imports SixLabors.ImageSharp.Processing

Friend Class StorageUploadC
    Public URLsFirmadas As New Dictionary(Of ImageSizeE, List(Of String))
    Public FileId As Guid
    Public FileName As String
    Private Shared ReadOnly _httpClient As New HttpClient()
    ''' <summary>
    ''' Original is seeded with the input bytes so that the early return still carries them. The
    ''' loaded path replaces them with a re-encoded copy.
    ''' </summary>
    Public Function CalcularTamanos(bytes() As Byte) As Dictionary(Of ImageSizeE, Byte())
        Dim images As New Dictionary(Of ImageSizeE, Byte()) From {
            {ImageSizeE.Original, bytes}  ' Guardar imagen original directamente
        }

        ' Si solo hay un tamaño a generar, no es necesario redimensionar
        If Me.URLsFirmadas.Count = 1 Then
            ' With exactly one URLsFirmadas entry, the input bytes go out untouched, without
            ' decoding, format detection or re-encoding.
            Return images
        End If

        ' Detectar formato de la imagen
        Dim formato As String
        ' Only a name ending in .png keeps PNG output. Every other name, including .jpeg or .gif,
        ' is written as JPEG.
        If FileName.EndsWithIgnoreCase(".png") Then
            formato = "png"
        Else
            formato = "jpg"
        End If

        ' Cargar imagen UNA SOLA VEZ
        Using memStream As New MemoryStream(bytes)
            Using original As Image = Image.Load(memStream)
                If original Is Nothing Then
                    Throw New Exception("No se ha detectado una imagen con formato válido.")
                End If

                ' Procesar imagen original con compresión si es necesario
                images(ImageSizeE.Original) = ProcesarImagenOriginal(original, formato)

                ' Generar todos los tamaños desde la misma imagen original cargada
                images(ImageSizeE.H1080px) = RedimensionarPorAlto_ImageSharp(original, 1080, formato)
                ' Each size is cloned from the same loaded original, so losses do not stack. All
                ' five sizes are built whatever sizes the map lists. A target taller than the
                ' source is upscaled.
                images(ImageSizeE.H720px) = RedimensionarPorAlto_ImageSharp(original, 720, formato)
                images(ImageSizeE.H300px) = RedimensionarPorAlto_ImageSharp(original, 300, formato)
                images(ImageSizeE.H100px) = RedimensionarPorAlto_ImageSharp(original, 100, formato)
                images(ImageSizeE.H32px) = RedimensionarPorAlto_ImageSharp(original, 32, formato)
            End Using
        End Using

        Return images
    End Function

    ''' <summary>
    ''' The original is written back at its own dimensions, as JPEG at quality 70 or PNG with
    ''' default settings. The uploaded original can therefore differ in bytes and size from the
    ''' input.
    ''' </summary>
    Private Function ProcesarImagenOriginal(image As Image, formato As String) As Byte()
        ' Clonar la imagen
        Using processedImage = image.Clone(Function(x) x)
            Using output As New MemoryStream()
                ' Guardar con calidad apropiada
                If formato.Equals("png", StringComparison.OrdinalIgnoreCase) Then
                    processedImage.SaveAsPng(output)
                Else
                    Dim jpegEncoder As New JpegEncoder With {.Quality = 70} ' Calidad optimizada
                    processedImage.SaveAsJpeg(output, jpegEncoder)
                End If

                Return output.ToArray()
            End Using
        End Using
    End Function

    Private Function RedimensionarPorAlto_ImageSharp(image As Image, targetHeight As Integer, formato As String) As Byte()
        ' In VB, / on Integers yields Double, so the ratio keeps its fraction. For example,
        ' 4000x3000 at height 300 gives scale 0.1 and width 400. CInt then rounds to the nearest
        ' whole number.
        Dim scale As Double = targetHeight / image.Height
        Dim newWidth As Integer = CInt(image.Width * scale)

        Using resized = image.Clone(Sub(x) x.Resize(newWidth, targetHeight))
            Using output As New MemoryStream()

                If formato.Equals("png", StringComparison.OrdinalIgnoreCase) Then
                    resized.SaveAsPng(output)
                Else
                    Dim jpegEncoder As New JpegEncoder With {.Quality = 70} ' Calidad específica para JPEG
                    resized.SaveAsJpeg(output, jpegEncoder)
                End If

                Return output.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The dictionary is stored by reference, so later changes by the caller affect which sizes are
    ''' uploaded.
    ''' </summary>
    Public Sub New(
                  urls As Dictionary(Of ImageSizeE, List(Of String)),
                  fileId As Guid,
                  fileName As String
              )
        Me.URLsFirmadas = urls
        Me.FileId = fileId
        Me.FileName = fileName
    End Sub

    Public Sub New()
    
    End Sub
    Public Async Function Subir(url As String) As Task
        Dim bytes As Byte()
        ' Any string beginning with http, https included, is downloaded with the shared client.
        ' Everything else is treated as a file path.
        If url.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then
            bytes = Await _httpClient.GetByteArrayAsync(url)
        Else
            If Not File.Exists(url) Then
                Throw New FileNotFoundException("Archivo no encontrado", url)
            End If
            bytes = Await File.ReadAllBytesAsync(url)
        End If
        Await Subir(bytes)
    End Function

    Private Async Function SubirTamanos(bytes() As Byte) As Task
        Dim images As Dictionary(Of ImageSizeE, Byte()) = CalcularTamanos(bytes)
        Dim tareasSubida As New List(Of Task)()
        ' Every PUT is started before any is awaited, so the uploads run concurrently. Awaiting
        ' them in list order surfaces the first failure in that order while the remaining uploads
        ' keep running.
        For Each kvp In images
            Dim urls = Me.URLsFirmadas.GetM(kvp.Key)
            If Not urls.IsEmpty() Then
                For Each url In urls
                    tareasSubida.Add(SubirArchivoAURLFirmada(url, kvp.Value))
                Next
            End If
        Next
        For Each tarea In tareasSubida
            Await tarea
        Next
    End Function
    ''' <summary>
    ''' Each call builds its own client with a 30-minute timeout. A non-success status throws after
    ''' the body is sent. The stream, content and client are released in Finally even when the PUT
    ''' fails.
    ''' </summary>
    Public Async Function SubirArchivoAURLFirmada(url As String, bytes() As Byte) As Task
        Dim memjpeg As New MemoryStream(bytes)
        Dim contenidoJPEG As New StreamContent(memjpeg)
        Dim clienteHTTP As New HttpClient()
        clienteHTTP.Timeout = TimeSpan.FromMinutes(30)
        Try
            Dim respuesta = Await clienteHTTP.PutAsync(url, contenidoJPEG)
            respuesta.EnsureSuccessStatusCode()
        Finally
            memjpeg.Close()
            contenidoJPEG.Dispose()
            clienteHTTP.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' All public upload paths end here and go through SubirTamanos.
    ''' </summary>
    Public Async Function Subir(bytes() As Byte) As Task
        Await SubirTamanos(bytes)
    End Function
End Class
