Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports Microsoft.Extensions.Diagnostics.HealthChecks
Imports Minio
Imports Minio.DataModel
Imports Minio.DataModel.Args

Namespace S3
''' <summary>
''' This is a client for one bucket and an optional prefix inside it, which is started lazily on
''' first use. It also serves as an ASP.NET Core health check.
''' </summary>
Public Class JalvitoS3ClientC
    Implements IHealthCheck

    Private mStringConnection As String
    Public Ini As Boolean = False
    Public MinioClient As MinioClient

    ''' <summary>
    ''' Indica si la conexión con S3 es válida
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Connected As Boolean
        Get
            ' Reading this property starts the client on first use, so it can have side effects
            ' and costs work on the first call.
            Iniciar()
            Return MinioClient IsNot Nothing
        End Get
    End Property

    Public EndPoint As String
    Public BucketName As String
    ''' <summary>
    ''' Si la conexión apunta a una carpeta dentro del bucket, esta variable indica la ruta relativa
    ''' </summary>
    Public Prefix As String

    Public host As String

    ''' <summary>
    ''' Genera un singed Get para acceder al item indicado
    ''' </summary>
    ''' <param name="file"></param>
    ''' <param name="expirationSeconds"></param>
    ''' <returns></returns>
    Public Function SignGet(file As Item, Optional expirationSeconds As Integer = 600) As String
        Return SignGet(file.Key, "", expirationSeconds, True)
    End Function
    Public Function SignGet(_RutaRelativas3 As String, Optional NombreArchivo As String = "", Optional expirationSeconds As Integer = 600, Optional disposition As Boolean = True) As String
        If Not Connected Then Throw New Exception("No se puede firmar el archivo porque la conexión a S3 no es válida")
        _RutaRelativas3 = NormalizePathWithPrefix(_RutaRelativas3)

        Dim args As New PresignedGetObjectArgs()
        args = args.WithBucket(BucketName).WithObject(_RutaRelativas3).WithExpiry(expirationSeconds)
        ' With no file name, no response headers are signed. With a name, the Content-Type comes
        ' from its extension, and the disposition is added only when disposition is True.
        If NombreArchivo <> "" Then
            Dim requestParameters = New Dictionary(Of String, String) From {
                    {"Content-Type", GetMimeType(NombreArchivo)}
                    }

            If disposition Then
                requestParameters.Add("response-content-disposition", "inline; filename=""" & NombreArchivo & """")
            End If

            ' Añadir los parámetros como cabeceras al objeto de argumentos
            args = args.WithHeaders(requestParameters)
        End If
        ' .Result blocks the calling thread until signing finishes. A failure surfaces wrapped in
        ' an AggregateException.
        Return MinioClient.PresignedGetObjectAsync(args).Result
    End Function

    ''' <summary>
    ''' Genera una firma singed put para subir un elemento a la ruta indicada. El bucket y prefijo ya  estan indicados en la conexion.
    ''' </summary>
    ''' <param name="file">Donde se indica la ruta relativa al prefijo de la conexión en la propiedad Key del objeto</param>
    ''' <param name="expirationSeconds"></param>
    ''' <returns></returns>
    <Reflection.Obfuscation(Exclude:=False, Feature:="-ctrl flow")>
    Public Function SignPut(file As Item, Optional expirationSeconds As Integer = 600) As String
        Return SignPut(file.Key, expirationSeconds)
    End Function
    ''' <summary>
    ''' Genera una firma singed put para subir un elemento a la ruta indicada. El bucket y prefijo ya  estan indicados en la conexion.
    ''' </summary>
    ''' <param name="_RutaRelativas3">La ruta relativa al prefijo de la conexión en la propiedad Key del objeto</param>
    ''' <param name="expirationSeconds"></param>
    ''' <returns></returns>
    <Reflection.Obfuscation(Exclude:=False, Feature:="-ctrl flow")>
    Public Function SignPut(_RutaRelativas3 As String, Optional expirationSeconds As Integer = 600) As String
        If Not Connected Then Throw New Exception("No se puede firmar el archivo porque la conexión a S3 no es válida")
        _RutaRelativas3 = NormalizePathWithPrefix(_RutaRelativas3)

        Dim args As New PresignedPutObjectArgs()
        args = args.WithBucket(BucketName).WithObject(_RutaRelativas3).WithExpiry(expirationSeconds)
        ' This blocks like SignGet. The URL allows one PUT to this key until expirationSeconds
        ' runs out.
        Return MinioClient.PresignedPutObjectAsync(args).Result
    End Function

    ''' <summary>
    ''' Enumera todo el contenido de la carpeta indicada y todas sus subcarpetas si recursive es true. Ejecutarlo en .NET tiene el beneficio de no tener que esperar a que todos los archivos se enumeren
    ''' </summary>
    ''' <param name="_RutaRelativas3"></param>
    ''' <param name="files"></param>
    ''' <param name="directories"></param>
    ''' <param name="recursive"></param>
    ''' <returns></returns>
    Public Function ListAll_GetEnumerator(_RutaRelativas3 As String, Optional files As Boolean = True, Optional directories As Boolean = False, Optional recursive As Boolean = True) As IAsyncEnumerator(Of Item)
        Iniciar()
        _RutaRelativas3 = NormalizePathWithPrefix(_RutaRelativas3)

        Dim listObjectsArgs As New ListObjectsArgs()
        listObjectsArgs.WithBucket(BucketName)
        listObjectsArgs.WithPrefix(_RutaRelativas3)
        listObjectsArgs.WithRecursive(recursive)

        ' The raw listing is returned without filtering. ListAll applies the files and directories
        ' options.
        Dim listObservable = MinioClient.ListObjectsEnumAsync(listObjectsArgs)
        Return listObservable.GetAsyncEnumerator
    End Function

    Public Sub ConfiguracionSegunProveedor(_ProveedorEndPoint As String, s3Config As MinioClient)
        _ProveedorEndPoint.RemoveLastPart(".", 1).RemoveLastPart(".", 1)
        If _ProveedorEndPoint.Contains("r2.cloudflarestorage") Then
            s3Config.WithRegion("auto")
            Return
        End If
        ' The first matching rule returns, so a host containing both "rbx-archive" and "ovh.net"
        ' gets region "rbx-archive".
        If _ProveedorEndPoint.Contains("rbx-archive") Then
            s3Config.WithRegion("rbx-archive")
            Return
        End If
        If _ProveedorEndPoint.Contains("ovh.net") Then
            ' List.Remove drops only the first match of each word, and the region is set only when
            ' exactly one part is left. For example, "s3.gra.io.cloud.ovh.net" leaves "gra". A
            ' host leaving zero or several parts gets no region.
            Dim partes = New List(Of String)(_ProveedorEndPoint.Split("."c))
            partes.Remove("s3")
            partes.Remove("ovh")
            partes.Remove("com")
            partes.Remove("net")
            partes.Remove("es")
            partes.Remove("io")
            partes.Remove("cloud")
            partes.Remove("perf")
            If partes.Count = 1 Then s3Config.WithRegion(partes(0))
        End If
    End Sub

    Public Sub Iniciar()
        If Not Ini Then
            Dim uri = New System.Uri(mStringConnection)
            ' UserInfo carries the access key and the secret separated by ":", exactly as the
            ' constructors put them together, each escaped so that a "/" or "+" in it stays in it.
            Dim accesKey As String = System.Uri.UnescapeDataString(uri.UserInfo.Split(":")(0))
            Dim secretKey As String = System.Uri.UnescapeDataString(uri.UserInfo.Split(":")(1))
            host = uri.Host
            EndPoint = uri.Host
            If uri.AbsolutePath <> "" Then
                BucketName = uri.AbsolutePath.TrimStartWith("/").GetFirstSegments("/")
                Prefix = uri.AbsolutePath.TrimStartWith("/").RemoveFirstSegments("/")
            End If
            Dim s3Config As New MinioClient()
            s3Config.WithEndpoint(uri.Authority)
            ' A forced region always wins. Detection from the host name runs only when the forced
            ' region is empty.
            If forzarRegion <> "" Then
                s3Config.WithRegion(forzarRegion)
            Else
                ConfiguracionSegunProveedor(uri.Host.ToString, s3Config)
            End If
            s3Config.WithCredentials(accesKey, secretKey)
            s3Config.WithSSL(True)
            s3Config.Build()
            Try
                MinioClient = s3Config
                Ini = True
            Catch ex As Exception
                Logs.Error(ex, "s3.client.init_failed {Host} {Bucket}", host, BucketName)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' An empty value means the region is chosen from the host name in ConfiguracionSegunProveedor.
    ''' </summary>
    Private forzarRegion As String

    ''' <summary>
    ''' Constructor de la conexion a un bucket
    ''' </summary>
    ''' <param name="_s3Token"></param>
    ''' <param name="_s3Secret"></param>
    ''' <param name="_s3EndPoint">endpoint del servidor s3, debe ser siempre y solo el host, sin bucket ni carpetas.</param>
    ''' <param name="_Bucket">Nombre del bucket, no soporta qualifier ni . en el nombre de bucket.</param>
    ''' <param name="_BaseDir">Ruta base dentro de bucket donde deseamos que haga las operaciones para tratar la carpeta como si fuese un bucket diferente</param>
    ''' <param name="_regionForazada"></param>
    Public Sub New(_s3Token As String, _s3Secret As String, _s3EndPoint As String, _Bucket As String, Optional _BaseDir As String = "", Optional _regionForazada As String = "")
        forzarRegion = _regionForazada
        _s3EndPoint = _s3EndPoint.Replace("https://", "").Replace("http://", "").TrimEndWith("/")
        mStringConnection = "s3://" & System.Uri.EscapeDataString(_s3Token) & ":" & System.Uri.EscapeDataString(_s3Secret) & "@" & _s3EndPoint & "/" & _Bucket & "/" & _BaseDir
    End Sub
    ''' <summary>
    ''' _s3EndPoint debe ser siempre y solo el host, sin bucket ni carpetas.
    ''' </summary>
    ''' <param name="_connectionString">aaaaa:bbbb@servidor.example/container/dir/dir</param>
    Public Sub New(_connectionString As String, Optional _regionForazada As String = "")
        forzarRegion = _regionForazada
        _connectionString = _connectionString.Replace("s3://", "").Replace("https://", "").Replace("http://", "").Replace("//", "/")
        mStringConnection = "s3://" & _connectionString
    End Sub
    Public Sub New(param As Dictionary(Of String, String))
        ' Expected keys are accessKey, secretKey, endpoint, bucketName, prefix and region.
        Me.New(param.GetM("accessKey"), param.GetM("secretKey"), param.GetM("endpoint"), param.GetM("bucketName"), param.GetM("prefix"), param.GetM("region"))
    End Sub
    ''' <summary>
    ''' This only changes where the client points if it is called before the first Iniciar, whether
    ''' direct, through Connected or through any operation. Bucket and prefix are parsed once and
    ''' kept while Ini is True.
    ''' </summary>
    Public Sub EntrarDir(dir As String)
        mStringConnection = mStringConnection.EnsureEndsWith("/") & dir
    End Sub
    ''' <summary>
    ''' With an empty Prefix the path is returned as given, including any leading "/". Otherwise the
    ''' prefix and the path are joined with a single "/".
    ''' </summary>
    Private Function NormalizePathWithPrefix(ruta As String) As String
        If Prefix <> "" Then
            ruta = Prefix.EnsureEndsWith("/") & ruta.TrimStartWith("/")
        End If
        Return ruta
    End Function

    ''' <summary>
    ''' Items are buffered in a thread-safe queue. Recibir1 returns the default value when the queue
    ''' is empty. fin is set both on completion and on error, so the two cannot be told apart.
    ''' </summary>
    Public Class ObserverDescargadorTodos(Of item)
        Implements IObserver(Of item)

        Public Cola As New Queue(Of item)
        Public fin As Boolean
        Public Function Recibir1() As item
            SyncLock Cola
                If Cola.Count > 0 Then
                    Return Cola.Dequeue
                End If
            End SyncLock
            Return Nothing
        End Function
        Public Sub OnNext(a As item) Implements IObserver(Of item).OnNext
            SyncLock Cola
                Cola.Enqueue(a)
            End SyncLock
        End Sub

        Public Sub OnError(ex As Exception) Implements IObserver(Of item).OnError
            fin = True
        End Sub

        Public Sub OnCompleted() Implements IObserver(Of item).OnCompleted
            fin = True
        End Sub
    End Class
    ''' <summary>
    ''' Items rejected by filtro are never buffered. Without a filter, every item is kept.
    ''' GetAndRemoveBuffer returns the oldest item, or the default value when empty.
    ''' </summary>
    Public Class Observer(Of item)
        Implements IObserver(Of item)
        Public Cola As New List(Of item)
        Public fin As Boolean
        Public filtro As Func(Of item, Boolean)

        Public Function GetAndRemoveBuffer() As item
            If Cola.Count > 0 Then
                SyncLock Cola
                    Dim first = Cola.First
                    Cola.RemoveAt(0)
                    Return first
                End SyncLock
            End If
            Return Nothing
        End Function

        Public Sub OnNext(a As item) Implements IObserver(Of item).OnNext
            If filtro Is Nothing OrElse filtro(a) Then
                SyncLock Cola
                    Cola.Add(a)
                End SyncLock
            End If
        End Sub

        Public Sub OnError(ex As Exception) Implements IObserver(Of item).OnError
            fin = True
        End Sub

        Public Sub OnCompleted() Implements IObserver(Of item).OnCompleted
            fin = True
        End Sub
        Public Sub New(_ArbitroDeterminadoSiIncluye As Func(Of item, Boolean))
            filtro = _ArbitroDeterminadoSiIncluye
        End Sub
        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Lee el contenido de un objeto json de la ruta indicada y lo convierte en un objeto de tipo T (genérico). Devuelve null si el archivo no existe.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="_RutaRelativas3"></param>
    ''' <returns></returns>
    Public Async Function JObjectReadAsync(Of T)(_RutaRelativas3 As String) As Task(Of T)
        ' Any failure returns the default of T instead of throwing: a missing object, empty
        ' content or JSON that does not match T. Failures are logged only at Debug level.
        Try
            Dim bytes = Await BytesReadAsync(_RutaRelativas3)
            If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing
            Dim json = Encoding.UTF8.GetString(bytes)
            If json Is Nothing OrElse json.Length = 0 Then Return Nothing
            Return JsonSerializer.Deserialize(Of T)(json)
        Catch ex As Exception
            Logs.Debug(ex, "s3.jobject.read_failed {S3Path}", _RutaRelativas3)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Convierte el objeto a json y lo sube a la ruta indicada
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="_RutaRelativas3"></param>
    ''' <param name="data"></param>
    Public Async Function JObjectWriteAsync(Of T)(_RutaRelativas3 As String, data As T) As Task
        ' Null data is stored as a zero-byte object. JObjectReadAsync reads that back as the
        ' default of T. Errors, including a lost connection, are logged and thrown.
        Try
            Dim json = ""
            If Not data Is Nothing Then json = JsonSerializer.Serialize(data)
            Await BytesUploadAsync(_RutaRelativas3, Encoding.UTF8.GetBytes(json))
        Catch ex As Exception
            Logs.Error(ex, "s3.jobject.write_failed {S3Path}", _RutaRelativas3)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Se asume que el contenido es muy pequeño. Lee como texto el contenido del archivo de la ruta indicada
    ''' </summary>
    ''' <param name="_RutaRelativas3"></param>
    ''' <returns>Si el archivo existe se devuelve su contenido</returns>
    Public Async Function NoSQL_ReadAsync(_RutaRelativas3 As String, Optional _dup_param As Boolean = True) As Task(Of String)
        ' With _dup_param, key "x" is read from "_dup_param/x.txt" under the prefix, the same
        ' place NoSQL_WriteAsync writes. An empty string is returned if the stream cannot be read.
        ' Errors from GetObjectAsync itself propagate.
        Dim resultado = ""
        Iniciar()
        If Not Connected Then Throw New Exception("No se puede descargar el archivo porque la conexión a S3 no es válida")
        If _dup_param Then
            _RutaRelativas3 = NormalizePathWithPrefix("_dup_param/" & _RutaRelativas3 & ".txt")
        Else
            _RutaRelativas3 = NormalizePathWithPrefix(_RutaRelativas3)
        End If
        Dim args As New GetObjectArgs()
        args = args.WithBucket(BucketName).WithObject(_RutaRelativas3).WithCallbackStream(Sub(x)
                                                                                              Try
                                                                                                  Using reader As New StreamReader(x)
                                                                                                      resultado = reader.ReadToEnd()
                                                                                                  End Using
                                                                                                  x.Dispose()
                                                                                              Catch ex As Exception
                                                                                                  Logs.Debug(ex, "s3.nosql.stream_read_failed")
                                                                                              End Try
                                                                                          End Sub)
        Await MinioClient.GetObjectAsync(args)
        Return resultado
    End Function
    ''' <summary>
    ''' Crea o actualiza un archivo txt al final de la ruta indicada con el contenido proporcionado
    ''' </summary>
    ''' <param name="_RutaRelativas3"></param>
    ''' <param name="ValorNoSQL"></param>
    Public Async Function NoSQL_WriteAsync(_RutaRelativas3 As String, ValorNoSQL As String, Optional _dup_param As Boolean = True) As Task
        ' The prefix is not applied here because BytesUploadAsync applies it. Applying it here as
        ' well would put it in the key twice.
        If _dup_param Then
            _RutaRelativas3 = "_dup_param/" & _RutaRelativas3 & ".txt"
        End If
        Await BytesUploadAsync(_RutaRelativas3, Encoding.UTF8.GetBytes(ValorNoSQL))
    End Function

    ''' <summary>
    ''' Elimina la el archivo de texto de la ruta indicada
    ''' </summary>
    ''' <param name="_RutaRelativas3"></param>
    ''' <param name="_dup_param"></param>
    Public Async Function NoSQL_RemoveAsync(_RutaRelativas3 As String, Optional _dup_param As Boolean = True) As Task
        ' As in NoSQL_WriteAsync, FileRemoveAsync adds the prefix, so it is left off here.
        If _dup_param Then
            _RutaRelativas3 = "_dup_param/" & _RutaRelativas3 & ".txt"
        End If

        Await FileRemoveAsync(_RutaRelativas3)

    End Function


    ''' <summary>
    ''' Comprueba si el archivo existe.
    ''' </summary>
    ''' <param name="_RutaRelativas3"></param>
    ''' <returns></returns>
    Public Async Function FileExistAsync(_RutaRelativas3 As String) As Task(Of Boolean)
        Iniciar()
        If Not Connected Then Throw New Exception("No se puede descargar el archivo porque la conexión a S3 no es válida")
        Dim listObjectsArgs As New ListObjectsArgs()
        listObjectsArgs.WithBucket(BucketName)
        ' This matches every key that starts with the given text, so "a" also matches "ab.txt". It
        ' stops at the first entry returned.
        listObjectsArgs.WithPrefix(NormalizePathWithPrefix(_RutaRelativas3))
        listObjectsArgs.WithRecursive(False)
        Dim enumerator = MinioClient.ListObjectsEnumAsync(listObjectsArgs).GetAsyncEnumerator()
        While Await enumerator.MoveNextAsync()
            Return True
        End While
        Return False
    End Function

    ''' <summary>
    ''' Sube el archivo de destino al S3 si lo anterior subido lleva la fecha mas antigua que el archivo a subir o si no hay subido aún o no le ocupa lo mismo, se machaca o se sube. 
    ''' </summary>
    ''' <param name="_RutaRelativas3"></param>
    ''' <param name="ArchivoASubir">Archivo con ruta completa en local para poder subirlo. Si no existe no se sube nada</param>
    ''' <returns></returns>
    Public Async Function FileUploadIfIsDifferentAsync(_RutaRelativas3 As String, ArchivoASubir As String) As Task
        Iniciar()
        If Not Connected Then Throw New Exception("No se puede descargar el archivo porque la conexión a S3 no es válida")
        Dim rutaSinPrefijo = _RutaRelativas3
        _RutaRelativas3 = NormalizePathWithPrefix(_RutaRelativas3)
        ' A missing or empty local path uploads nothing and raises no error.
        If ArchivoASubir <> "" AndAlso IO.File.Exists(ArchivoASubir) Then
            Dim infoLocal As New IO.FileInfo(ArchivoASubir)
            ' FileList adds the prefix itself, so it gets the path without it.
            Dim remotos = Await FileList(rutaSinPrefijo, True, -1)
            If remotos IsNot Nothing AndAlso remotos.Count > 0 Then
                Dim destino = remotos.First
                ' The upload is skipped only when the sizes match and the local file was last
                ' written before the remote object was modified. For example, 100 bytes locally
                ' and 100 bytes remotely with a later remote date skips; 99 bytes remotely uploads.
                Dim mismoTamano As Boolean = destino.Size = infoLocal.Length
                Dim remotoMasReciente As Boolean = False
                If infoLocal.LastWriteTimeUtc < destino.LastModifiedDateTime Then remotoMasReciente = True
                If mismoTamano Then
                    If remotoMasReciente Then
                        Return
                    End If
                End If
            End If
            Dim args As New Minio.DataModel.Args.PutObjectArgs()
            args = args.WithBucket(BucketName).WithObject(_RutaRelativas3).WithFileName(ArchivoASubir)
            args.WithContentType(GetMimeType(ArchivoASubir))
            Try
                ' Upload failures are logged and thrown, so callers see them.
                Await MinioClient.PutObjectAsync(args)
                Logs.Verbose("s3.file.uploaded {S3Path} {LocalFile}", _RutaRelativas3, ArchivoASubir)
            Catch ex As Exception
                Logs.Error(ex, "s3.file.upload_failed {S3Path} {LocalFile}", _RutaRelativas3, ArchivoASubir)
                Throw
            End Try
        End If
    End Function
    Public Async Function FileUploadAsync(_RutaRelativas3 As String, ArchivoASubir As String) As Task
        Iniciar()
        If Not Connected Then Throw New Exception("No se puede descargar el archivo porque la conexión a S3 no es válida")
        _RutaRelativas3 = NormalizePathWithPrefix(_RutaRelativas3)
        If ArchivoASubir <> "" AndAlso IO.File.Exists(ArchivoASubir) Then
            Dim args As New Minio.DataModel.Args.PutObjectArgs()
            args = args.WithBucket(BucketName).WithObject(_RutaRelativas3).WithFileName(ArchivoASubir)
            args.WithContentType(GetMimeType(ArchivoASubir))
            Try
                Await MinioClient.PutObjectAsync(args)
                Logs.Verbose("s3.file.uploaded {S3Path} {LocalFile}", _RutaRelativas3, ArchivoASubir)
            Catch ex As Exception
                Logs.Error(ex, "s3.file.upload_failed {S3Path} {LocalFile}", _RutaRelativas3, ArchivoASubir)
                Throw
            End Try
        End If
    End Function
    Public Async Function FileRemoveAsync(_RutaRelativas3 As String) As Task
        Iniciar()
        If Not Connected Then Throw New Exception("No se puede borrar el archivo porque la conexión a S3 no es válida")
        _RutaRelativas3 = NormalizePathWithPrefix(_RutaRelativas3)
        Dim args As New Minio.DataModel.Args.RemoveObjectArgs()
        ' Governance bypass lets objects under governance-mode retention be deleted. Removal
        ' failures are logged and thrown.
        args = args.WithBucket(BucketName).WithObject(_RutaRelativas3).WithBypassGovernanceMode(True)
        Try
            Await MinioClient.RemoveObjectAsync(args)
            Logs.Verbose("s3.file.removed {S3Path}", _RutaRelativas3)
        Catch ex As Exception
            Logs.Error(ex, "s3.file.remove_failed {S3Path}", _RutaRelativas3)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sube el contenido de un archivo a la ruta relativa indicada
    ''' </summary>
    ''' <param name="_RutaRelativas3">Ruta relativa en el bucket</param>
    ''' <param name="contenido">El contenido binario a subir</param>
    ''' <returns></returns>
    Public Async Function BytesUploadAsync(_RutaRelativas3 As String, contenido As Byte()) As Task
        Iniciar()
        If Not Connected Then Throw New Exception("No se puede descargar el archivo porque la conexión a S3 no es válida")
        _RutaRelativas3 = NormalizePathWithPrefix(_RutaRelativas3)
        ' Null content uploads nothing. An empty array uploads a zero-byte object. The
        ' Content-Type is taken from the object key, not from the content.
        If contenido IsNot Nothing Then
            Dim stream = New MemoryStream(contenido)
            Dim args As New Minio.DataModel.Args.PutObjectArgs()
            args = args.WithBucket(BucketName).WithObject(_RutaRelativas3).WithObjectSize(contenido.Length).WithStreamData(stream)
            Try
                args.WithContentType(GetMimeType(_RutaRelativas3))
                Await MinioClient.PutObjectAsync(args)
                Logs.Verbose("s3.bytes.uploaded {S3Path} {ByteCount}", _RutaRelativas3, contenido.LongLength)
            Catch ex As Exception
                Logs.Error(ex, "s3.bytes.upload_failed {S3Path} {ByteCount}", _RutaRelativas3, contenido.LongLength)
                Throw
            Finally
                ' The memory stream is disposed whether the upload worked or failed.
                stream.Dispose()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Sube el stream al archivo y a ruta relativa indicada
    ''' </summary>
    ''' <param name="_RutaRelativas3">Ruta relativa en el bucket</param>
    ''' <param name="contenido">Contenedor de datos a pasar al labar</param>
    ''' <returns></returns>
    Public Async Function StreamUploadAsync(_RutaRelativas3 As String, contenido As Stream) As Task
        Iniciar()
        If Not Connected Then Throw New Exception("No se puede descargar el archivo porque la conexión a S3 no es válida")
        _RutaRelativas3 = NormalizePathWithPrefix(_RutaRelativas3)
        If contenido IsNot Nothing Then
            ' The stream is rewound so the whole content is sent, whatever its position was. It
            ' must be seekable, because Position and Length are used. It stays open, since the
            ' caller owns it.
            contenido.Position = 0
            Dim args As New Minio.DataModel.Args.PutObjectArgs()
            args = args.WithBucket(BucketName).WithObject(_RutaRelativas3).WithObjectSize(contenido.Length).WithStreamData(contenido)
            Try
                args.WithContentType(GetMimeType(_RutaRelativas3))
                Await MinioClient.PutObjectAsync(args)
                Logs.Verbose("s3.stream.uploaded {S3Path} {ByteCount}", _RutaRelativas3, contenido.Length)
            Catch ex As Exception
                Logs.Error(ex, "s3.stream.upload_failed {S3Path} {ByteCount}", _RutaRelativas3, contenido.Length)
                Throw
            End Try
        End If
    End Function

    ''' <summary>
    ''' Sube el stream al archivo y a ruta relativa indicada
    ''' </summary>
    ''' <param name="_RutaRelativas3">Ruta relativa en el bucket</param>
    ''' <param name="contenido">Contenedor de datos a pasar al labar</param>
    ''' <returns></returns>
    Public Async Function StreamUploadAsync(_RutaRelativas3 As String, contenido As MemoryStream) As Task
        Iniciar()
        If Not Connected Then Throw New Exception("No se puede descargar el archivo porque la conexión a S3 no es válida")
        _RutaRelativas3 = NormalizePathWithPrefix(_RutaRelativas3)
        If contenido IsNot Nothing Then

            contenido.Position = 0
            Dim args As New Minio.DataModel.Args.PutObjectArgs()
            args = args.WithBucket(BucketName).WithObject(_RutaRelativas3).WithObjectSize(contenido.Length).WithStreamData(contenido)
            Try
                args.WithContentType(GetMimeType(_RutaRelativas3))
                Await MinioClient.PutObjectAsync(args)
                Logs.Verbose("s3.stream.uploaded {S3Path} {ByteCount}", _RutaRelativas3, contenido.Length)
            Catch ex As Exception
                Logs.Error(ex, "s3.stream.upload_failed {S3Path} {ByteCount}", _RutaRelativas3, contenido.Length)
                Throw
            End Try

        End If
    End Function

    ''' <summary>
    ''' Descarga el contenido de un archivo desde la ruta relativa indicada
    ''' </summary>
    ''' <param name="_RutaRelativas3">Ruta relativa en el bucket</param>
    ''' <returns>El contenido binario</returns>
    Public Async Function BytesReadAsync(_RutaRelativas3 As String) As Task(Of Byte())
        Iniciar()
        If Not Connected Then Throw New Exception("No se puede descargar el archivo porque la conexión a S3 no es válida")
        _RutaRelativas3 = NormalizePathWithPrefix(_RutaRelativas3)
        Dim args As New GetObjectArgs()
        ' This stays Nothing if the callback fails while copying. The whole object is held in
        ' memory.
        Dim salida As Byte() = Nothing
        args = args.WithBucket(BucketName).WithObject(_RutaRelativas3).WithCallbackStream(Sub(x)
                                                                                              Try
                                                                                                  Using ms = New MemoryStream()
                                                                                                      x.CopyTo(ms)
                                                                                                      salida = ms.ToArray()
                                                                                                  End Using
                                                                                                  x.Dispose()
                                                                                              Catch ex As Exception
                                                                                                  Logs.Debug(ex, "s3.bytes.stream_read_failed")
                                                                                              End Try
                                                                                          End Sub)
        Await MinioClient.GetObjectAsync(args)
        Return salida
    End Function

    ''' <summary>
    ''' Descarga el contenido de una archivo a un archivo en local
    ''' </summary>
    ''' <param name="minioitem">Item elemento devuelto por ejemplo al buscar elementos en un directorio</param>
    ''' <param name="savePath">Ruta cmpleta donde se guardará el elemento, hay que incluir el nombre del elemento</param>
    ''' <returns></returns>
    Public Async Function FileDownloadAsync(minioitem As Minio.DataModel.Item, savePath As String) As Task
        Iniciar()
        If Not Connected Then Throw New Exception("No se puede descargar el archivo porque la conexión a S3 no es válida")

        Dim args As New GetObjectArgs()
        ' The key is used unchanged, without the prefix, because it already names the full object.
        args = args.WithBucket(BucketName).WithObject(minioitem.Key).WithFile(savePath)
        Dim dir As String = IO.Path.GetDirectoryName(savePath)
        ' The target folder is created first. If creating it fails, that is only logged, and the
        ' download then fails on its own.
        If dir <> "" AndAlso Not IO.Directory.Exists(dir) Then
            Try
                IO.Directory.CreateDirectory(dir)
            Catch ex As Exception
                Logs.Debug(ex, "s3.download.create_dir_failed {Dir}", dir)
            End Try
        End If
        Await MinioClient.GetObjectAsync(args)
    End Function
    ''' <summary>
    ''' Descarga el contenido de una archivo a un archivo en local
    ''' </summary>
    ''' <param name="_RutaRelativas3">Ruta relativa en S3 del elemento a descargar</param>
    ''' <param name="savePath">Ruta cmpleta local donde se guardará el elemento, hay que incluir el nombre del elemento</param>
    ''' <returns></returns>
    Public Async Function FileDownloadAsync(_RutaRelativas3 As String, savePath As String) As Task
        Iniciar()
        If Not Connected Then Throw New Exception("No se puede descargar el archivo porque la conexión a S3 no es válida")
        _RutaRelativas3 = NormalizePathWithPrefix(_RutaRelativas3)

        Dim dir As String = IO.Path.GetDirectoryName(savePath)
        If dir <> "" AndAlso Not IO.Directory.Exists(dir) Then
            Try
                IO.Directory.CreateDirectory(dir)
            Catch ex As Exception
                Logs.Debug(ex, "s3.download.create_dir_failed {Dir}", dir)
            End Try
        End If

        Dim args As New GetObjectArgs()
        args = args.WithBucket(BucketName).WithObject(_RutaRelativas3).WithFile(savePath)

        Await MinioClient.GetObjectAsync(args)
    End Function
    ''' <summary>
    ''' Any failure returns Nothing, including a missing object, so Nothing does not mean "not
    ''' found" only.
    ''' </summary>
    Public Async Function GetFileMetadataAsync(_RutaRelativas3 As String) As Task(Of Minio.DataModel.ObjectStat)
        Iniciar()
        If Not Connected Then Throw New Exception("No se puede obtener metadatos porque la conexión a S3 no es válida")
        _RutaRelativas3 = NormalizePathWithPrefix(_RutaRelativas3)
        Try
            Dim args As New StatObjectArgs()
            args = args.WithBucket(BucketName).WithObject(_RutaRelativas3)
            Return Await MinioClient.StatObjectAsync(args)
        Catch ex As Exception
            Logs.Debug(ex, "s3.metadata.stat_failed {S3Path}", _RutaRelativas3)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The item key is used as is, without applying the prefix.
    ''' </summary>
    Public Async Function GetFileMetadataAsync(_item As Item) As Task(Of Minio.DataModel.ObjectStat)
        Iniciar()
        If Not Connected Then Throw New Exception("No se puede obtener metadatos porque la conexión a S3 no es válida")
        Try
            Dim args As New StatObjectArgs()
            args = args.WithBucket(BucketName).WithObject(_item.Key)
            Return Await MinioClient.StatObjectAsync(args)
        Catch ex As Exception
            Logs.Debug(ex, "s3.metadata.stat_failed {S3Path}", _item.Key)
            Return Nothing
        End Try
    End Function


    Public Async Function FileList(_RutaRelativas3 As String, Optional recursive As Boolean = True, Optional limit As Integer = -1) As Task(Of List(Of Minio.DataModel.Item))
        Iniciar()
        _RutaRelativas3 = NormalizePathWithPrefix(_RutaRelativas3)
        Dim listItems As New List(Of Minio.DataModel.Item)

        Dim listObjectsArgs As New ListObjectsArgs()
        listObjectsArgs.WithBucket(BucketName)
        listObjectsArgs.WithPrefix(_RutaRelativas3)
        listObjectsArgs.WithRecursive(recursive)

        Dim listObservable = MinioClient.ListObjectsEnumAsync(listObjectsArgs)
        Dim enumerator = listObservable.GetAsyncEnumerator
        While Await enumerator.MoveNextAsync()
            listItems.Add(enumerator.Current)
            ' A limit of -1 means no limit. Any other value is checked after an item is added, so
            ' a limit of 0 still returns one item.
            If limit <> -1 AndAlso listItems.Count >= limit Then Return listItems
        End While
        Return listItems
    End Function

    Public Async Function DirList(_RutaRelativas3 As String, Optional recursive As Boolean = True) As Task(Of IEnumerable(Of Minio.DataModel.Item))
        Iniciar()
        _RutaRelativas3 = NormalizePathWithPrefix(_RutaRelativas3)
        Dim listItems As New List(Of Minio.DataModel.Item)

        Dim listObjectsArgs As New ListObjectsArgs()
        listObjectsArgs.WithBucket(BucketName)
        listObjectsArgs.WithPrefix(_RutaRelativas3)
        listObjectsArgs.WithRecursive(recursive)

        Dim listObservable = MinioClient.ListObjectsEnumAsync(listObjectsArgs)
        Dim enumerator = listObservable.GetAsyncEnumerator
        While Await enumerator.MoveNextAsync()
            ' Only entries marked as directories are returned. Plain files are dropped.
            If enumerator.Current.IsDir Then
                listItems.Add(enumerator.Current)
            End If
        End While
        Return listItems
    End Function

    Public Async Function ListAll(_RutaRelativas3 As String, Optional files As Boolean = True, Optional directories As Boolean = False, Optional recursive As Boolean = True) As Task(Of List(Of Minio.DataModel.Item))
        Iniciar()
        Dim listItems As New List(Of Minio.DataModel.Item)
        Dim enumerator As IAsyncEnumerator(Of Item) = ListAll_GetEnumerator(_RutaRelativas3, files, directories, recursive)
        ' When both files and directories are False, the result is always empty.
        While Await enumerator.MoveNextAsync()
            If enumerator.Current.IsDir AndAlso directories Then
                listItems.Add(enumerator.Current)
            ElseIf Not enumerator.Current.IsDir AndAlso files Then
                listItems.Add(enumerator.Current)
            End If
        End While
        Return listItems
    End Function

    Public Async Function Ping() As Task(Of Boolean)
        Iniciar()
        Await NoSQL_WriteAsync("ping_3333333", "pong", True)
        ' This returns True only when the value written can be read back unchanged. Writing to
        ' "_dup_param/ping_3333333.txt" under the prefix tests both directions.
        Return (Await NoSQL_ReadAsync("ping_3333333", True) = "pong")
    End Function

    ''' <summary>
    ''' Comprueba si existe el archivo de control; si no existe lo sube y vuelve a comprobar que exista.
    ''' </summary>
    ''' <param name="context"></param>
    ''' <param name="cancellationToken"></param>
    ''' <returns></returns>
    Public Async Function CheckHealthAsync(context As HealthCheckContext, Optional cancellationToken As CancellationToken = Nothing) As Task(Of HealthCheckResult) Implements IHealthCheck.CheckHealthAsync
        ' Exceptions become an Unhealthy result with the exception attached instead of escaping to
        ' the health check host.
        Try
            If Await HealthCheckAsync() Then Return HealthCheckResult.Healthy()
            Return HealthCheckResult.Unhealthy()
        Catch ex As Exception
            Return HealthCheckResult.Unhealthy("Error", ex)
        End Try
    End Function
    ''' <summary>
    ''' Comprueba si existe el archivo de control; si no existe lo sube y vuelve a comprobar que exista.
    ''' </summary>
    ''' <returns></returns>
    Public Async Function HealthCheckAsync() As Task(Of Boolean)
        ' The one-byte marker is uploaded only when the check finds nothing. An upload failure
        ' is logged and thrown by BytesUploadAsync and passed over here, so the second check
        ' decides the result.
        If Await FileExistAsync("HealthCheck.dat") = False Then
            Try
                Await BytesUploadAsync("HealthCheck.dat", Text.Encoding.UTF8.GetBytes("e"))
            Catch
            End Try
        End If
        Return Await FileExistAsync("HealthCheck.dat")
    End Function

    ''' <summary>
    ''' When not connected, this returns DateTime.MinValue, the value Nothing takes for a DateTime.
    ''' Errors from StatObjectAsync propagate here, unlike in GetFileMetadataAsync.
    ''' </summary>
    Public Async Function LastModified(_sePath As String) As Task(Of DateTime)
        If Connected Then
            _sePath = NormalizePathWithPrefix(_sePath)
            Dim args As New StatObjectArgs()
            args = args.WithBucket(BucketName).WithObject(_sePath)
            Dim objectStat = Await MinioClient.StatObjectAsync(args)
            Return objectStat.LastModified
        Else
            Return Nothing
        End If
    End Function
End Class
End Namespace
