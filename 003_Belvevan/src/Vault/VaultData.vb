Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

Namespace Vault
Public Class VaultData
    Public ConfigurationFilePath As String
    Public Parameters As Dictionary(Of String, String)
    Private mpass As String
    Private murl As String
    Private url As String
    Private pass As String

    Private Shared ReadOnly _httpClient As New HttpClient()

    ''' <summary>
    ''' Gets a parameter value from the vault by key.
    ''' </summary>
    ''' <param name="key">The key of the parameter to retrieve.</param>
    ''' <returns>The value associated with the key, or an empty string if not found.</returns>
    Public Function Read(key As String) As String
        Dim value As String = ""
        Parameters.TryGetValue(key, value)
        Return value
    End Function

    ''' <summary>
    ''' Initializes a new instance of the VaultData class.
    ''' </summary>
    Public Sub New()
        Parameters = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' vault.data.new llamado
        Logs.Verbose("[VaultData] Constructor vacío llamado")
    End Sub

    ''' <summary>
    ''' Inicializa una nueva instancia de la clase VaultData.
    ''' </summary>
    ''' <param name="args">Un arreglo de cadenas de texto que representan los argumentos necesarios para la inicialización.</param>
    ''' <remarks>
    ''' Este constructor asigna un diccionario para los parámetros y revisa los argumentos para encontrar un archivo de configuración.
    ''' Si se encuentra un archivo de configuración, su ruta se almacena.
    ''' Si los argumentos son nulos, no se realiza ninguna acción adicional.
    ''' </remarks>
    Public Sub New(args() As String)
        Parameters = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' vault.data.new_with_args llamado
        Logs.Verbose("[VaultData] Constructor con args llamado, Args count: {ArgsCount}", If(args IsNot Nothing, args.Length, 0))

        If args IsNot Nothing Then
            For i As Integer = 0 To args.Length - 1
                If args(i) <> "" Then
                    If args(i).EndsWith(".json") AndAlso IO.File.Exists(args(i)) Then
                        ConfigurationFilePath = args(i)
                        ' vault.data.config_file_found
                        Logs.Verbose("[VaultData] Archivo de configuración encontrado: {FilePath}", args(i))
                        Return
                    End If
                End If
            Next
        End If
        ' If no config file found, EnableEnvironmentVariableForConsole should be called by user code
    End Sub

    ''' <summary>
    ''' Habilita una variable de entorno para su uso en la consola.
    ''' </summary>
    ''' <param name="environmentVariableName">El nombre de la variable de entorno a habilitar.</param>
    ''' <remarks>
    ''' Este método verifica si el archivo de configuración ya existe. Si no existe, intenta leer la variable de entorno especificada.
    ''' Si la variable de entorno no está definida o el archivo especificado no existe, solicita al usuario que ingrese la ruta del archivo.
    ''' Una vez proporcionada una ruta válida, establece la variable de entorno al nivel de usuario y actualiza la ruta del archivo de configuración.
    ''' </remarks>
    Public Sub EnableEnvironmentVariableForConsole(environmentVariableName As String)
        ' vault.data.enable_env_var_for_console llamado
        Logs.Verbose("[VaultData] EnableEnvironmentVariableForConsole llamado con: {EnvVarName}", environmentVariableName)

        If String.IsNullOrEmpty(ConfigurationFilePath) Then
            Dim defaultFilePath As String = Environment.GetEnvironmentVariable(environmentVariableName, EnvironmentVariableTarget.User)
            While String.IsNullOrEmpty(defaultFilePath) OrElse Not File.Exists(defaultFilePath)
                Console.WriteLine("Please enter the path to the default JSON file:")
                defaultFilePath = Console.ReadLine()
                ' Nothing means the input has ended: no path can come any more.
                If defaultFilePath Is Nothing Then Exit While
                If Not String.IsNullOrEmpty(defaultFilePath) AndAlso File.Exists(defaultFilePath) Then
                    Environment.SetEnvironmentVariable(environmentVariableName, defaultFilePath, EnvironmentVariableTarget.User)
                    ' vault.env_var.set
                    Logs.Verbose("vault.env_var.set {EnvVarName} {FilePath}", environmentVariableName, defaultFilePath)
                    Exit While
                Else
                    Console.WriteLine("Invalid path. Please enter a valid file path.")
                    Logs.Warning("vault.env_var.invalid_path {FilePath}", defaultFilePath)
                End If
            End While
            ConfigurationFilePath = defaultFilePath
        End If
    End Sub

    ''' <summary>
    ''' Inicializa una nueva instancia de la clase <see cref="VaultData"/>.
    ''' </summary>
    ''' <param name="_URL_OR_EnvironmentVariable">La URL o la variable de entorno que contiene la URL.</param>
    ''' <param name="_pass_OR_EnvironmentVariable">La contraseña o la variable de entorno que contiene la contraseña.</param>
    Public Sub New(_URL_OR_EnvironmentVariable As String, _pass_OR_EnvironmentVariable As String)
        Parameters = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' vault.data.new_with_url_pass llamado
        Logs.Verbose("[VaultData] Constructor con URL/Pass llamado")
        Logs.Verbose("[VaultData]   URL_OR_EnvVar: {UrlOrEnv}", _URL_OR_EnvironmentVariable)
        Logs.Verbose("[VaultData]   Pass_OR_EnvVar length: {PassOrEnvLength} chars", If(_pass_OR_EnvironmentVariable IsNot Nothing, _pass_OR_EnvironmentVariable.Length, 0))

        mpass = readEnvironment(_pass_OR_EnvironmentVariable)
        murl = readEnvironment(_URL_OR_EnvironmentVariable)

        ' vault.data.url_pass_resolved
        Logs.Verbose("[VaultData] URL resuelta: {Url}", murl)
        Logs.Verbose("[VaultData] Password resuelta (length): {PassLength} chars", If(mpass IsNot Nothing, mpass.Length, 0))
    End Sub

    ''' <summary>
    ''' Lee el valor de una variable de entorno dada su clave.
    ''' </summary>
    ''' <param name="key">La clave de la variable de entorno a buscar.</param>
    ''' <returns>El valor de la variable de entorno si se encuentra, de lo contrario, la clave original.</returns>
    ''' <remarks>
    ''' Este método busca la variable de entorno en diferentes ámbitos: Machine, Default, Process y User.
    ''' Si no se encuentra la variable con la clave original, se busca con un prefijo específico 'dup_'.
    ''' </remarks>
    Private Function readEnvironment(key As String) As String
        On Error Resume Next
        Console.OutputEncoding = Encoding.UTF8

        ' vault.data.read_environment
        Logs.Verbose("[VaultData] readEnvironment buscando: {Key}", key)

        Dim _v As String = ""
        _v = Environment.GetEnvironmentVariable(key, EnvironmentVariableTarget.Machine)
        If _v <> "" Then
            Logs.Verbose("[VaultData] Encontrado en Machine: {Key}", key)
            Return _v
        End If

        _v = Environment.GetEnvironmentVariable(key)
        If _v <> "" Then
            Logs.Verbose("[VaultData] Encontrado en Default: {Key}", key)
            Return _v
        End If

        _v = Environment.GetEnvironmentVariable(key, EnvironmentVariableTarget.Process)
        If _v <> "" Then
            Logs.Verbose("[VaultData] Encontrado en Process: {Key}", key)
            Return _v
        End If

        _v = Environment.GetEnvironmentVariable(key, EnvironmentVariableTarget.User)
        If _v <> "" Then
            Logs.Verbose("[VaultData] Encontrado en User: {Key}", key)
            Return _v
        End If

        Dim nkey As String = "dup_" & key.Replace("-", "_")
        ' vault.data.alt_key_search
        Logs.Verbose("[VaultData] Buscando con prefijo dup_: {AltKey}", nkey)

        _v = Environment.GetEnvironmentVariable(nkey, EnvironmentVariableTarget.Machine)
        If _v <> "" Then
            Logs.Verbose("[VaultData] Encontrado con prefijo dup_ en Machine: {AltKey}", nkey)
            Return _v
        End If

        _v = Environment.GetEnvironmentVariable(nkey)
        If _v <> "" Then
            Logs.Verbose("[VaultData] Encontrado con prefijo dup_ en Default: {AltKey}", nkey)
            Return _v
        End If

        _v = Environment.GetEnvironmentVariable(nkey, EnvironmentVariableTarget.Process)
        If _v <> "" Then
            Logs.Verbose("[VaultData] Encontrado con prefijo dup_ en Process: {AltKey}", nkey)
            Return _v
        End If

        _v = Environment.GetEnvironmentVariable(nkey, EnvironmentVariableTarget.User)
        If _v <> "" Then
            Logs.Verbose("[VaultData] Encontrado con prefijo dup_ en User: {AltKey}", nkey)
            Return _v
        End If

        Logs.Verbose("[VaultData] Variable no encontrada, retornando key literal: {Key}", key)
        Return key
    End Function

    ''' <summary>
    ''' Realiza una verificación de salud para confirmar que la clase VaultData está funcionando correctamente.
    ''' </summary>
    ''' <returns>Devuelve True si la verificación de salud es exitosa; de lo contrario, devuelve False.</returns>
    Public Function HealthCheck() As Boolean
        ' vault.data.health_check llamado
        Logs.Verbose("[VaultData] HealthCheck iniciado")
        Dim sw = Stopwatch.StartNew()
        Try
            Dim _dic = DescargarDic()
            sw.Stop()
            Dim isHealthy = _dic IsNot Nothing AndAlso _dic.Count > 0
            ' vault.data.health_check_result
            Logs.Verbose("[VaultData] HealthCheck completado en {ElapsedMs}ms, IsHealthy: {IsHealthy}, Keys: {KeyCount}", sw.ElapsedMilliseconds, isHealthy, If(_dic IsNot Nothing, _dic.Count, 0))
            Return isHealthy
        Catch ex As Exception
            sw.Stop()
            ' vault.data.health_check_failed con exception
            Logs.Error(ex, "[VaultData] HealthCheck falló en {ElapsedMs}ms", sw.ElapsedMilliseconds)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inicializa la clase VaultData con la URL y la contraseña proporcionadas.
    ''' </summary>
    ''' <param name="_url">La URL para inicializar la clase.</param>
    ''' <param name="_pass">La contraseña para inicializar la clase.</param>
    Public Sub Initialize(_url As String, _pass As String)
        ' vault.data.initialize_called
        Logs.Verbose("[VaultData] Initialize(url, pass) llamado")
        Logs.Verbose("[VaultData]   URL: {Url}", _url)
        Logs.Verbose("[VaultData]   Pass length: {PassLength} chars", If(_pass IsNot Nothing, _pass.Length, 0))

        url = _url
        pass = _pass
        Dim sw = Stopwatch.StartNew()
        Parameters = DescargarDic()
        sw.Stop()
        ' vault.data.initialize_completed
        Logs.Verbose("[VaultData] Initialize completado en {ElapsedMs}ms, Parameters count: {ParamCount}", sw.ElapsedMilliseconds, Parameters.Count)
    End Sub

    ''' <summary>
    ''' Descarga un diccionario de datos desde la URL especificada, desencripta y deserializa los datos.
    ''' </summary>
    ''' <returns>Un diccionario con los datos descargados y deserializados.</returns>
    Private Function DescargarDic() As Dictionary(Of String, String)
        ' vault.data.descargar_dic
        Logs.Verbose("[VaultData] DescargarDic iniciado")
        Dim dic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim totalSw = Stopwatch.StartNew()
        Dim data As Byte()
        Dim sw As Stopwatch
        Try
            ' vault.data.downloading_data_from
            Logs.Verbose("[VaultData] Descargando datos de: {Url}", url)
            sw = Stopwatch.StartNew()
            data = DownloadData(url)
            sw.Stop()
            ' vault.data.download_completed
            Logs.Verbose("[VaultData] Descarga completada en {ElapsedMs}ms, Bytes: {ByteCount}", sw.ElapsedMilliseconds, If(data IsNot Nothing, data.Length, 0))
        Catch ex As Exception
            totalSw.Stop()
            ' vault.data.download_failed con url y exception
            Logs.Error(ex, "[VaultData] Error al descargar datos de {Url} después de {ElapsedMs}ms", url, totalSw.ElapsedMilliseconds)
            Throw New InvalidOperationException("Failed to download data from the endpoint.", ex)
        End Try
        Try
            ' vault.data.decrypting_data_with_key
            Logs.Verbose("[VaultData] Desencriptando datos...")
            sw = Stopwatch.StartNew()
            data = DecryptData(data, Encoding.UTF8.GetBytes(pass))
            sw.Stop()
            ' vault.data.decrypt_complete
            Logs.Verbose("[VaultData] Desencriptación completada en {ElapsedMs}ms, Bytes resultantes: {ByteCount}", sw.ElapsedMilliseconds, If(data IsNot Nothing, data.Length, 0))
        Catch ex As Exception
            totalSw.Stop()
            ' vault.data.decrypt_failed con exception
            Logs.Error(ex, "[VaultData] Error al desencriptar datos después de {ElapsedMs}ms", totalSw.ElapsedMilliseconds)
            Throw New InvalidOperationException("Failed to decrypt data.", ex)
        End Try
        Try
            ' vault.data.deserializing_data
            Logs.Verbose("[VaultData] Deserializando JSON...")
            Dim json = Encoding.UTF8.GetString(data)
            ' vault.data.json_length
            Logs.Verbose("[VaultData] JSON length: {JsonLength} chars", json.Length)
            Dim dataDict = JsonSerializer.Deserialize(Of Dictionary(Of String, Object))(json)
            If dataDict IsNot Nothing Then
                For Each kvp In dataDict
                    dic(kvp.Key) = kvp.Value?.ToString()
                Next
            End If
            totalSw.Stop()
            ' vault.data.description_dict_completed
            Logs.Verbose("[VaultData] DescargarDic completado en {ElapsedMs}ms, Keys cargadas: {KeyCount}", totalSw.ElapsedMilliseconds, dic.Count)
            If dic.Count > 0 Then
                Logs.Verbose("[VaultData] Keys disponibles: {Keys}", String.Join(", ", dic.Keys))
            End If
        Catch ex As Exception
            totalSw.Stop()
            ' vault.data.deserialize_failed con exception
            Logs.Error(ex, "[VaultData] Error al deserializar JSON después de {ElapsedMs}ms", totalSw.ElapsedMilliseconds)
            Throw New InvalidOperationException("Failed to deserialize decrypted data.", ex)
        End Try
        Return dic
    End Function

    ''' <summary>
    ''' Inicializa la instancia de VaultData utilizando valores por defecto o cargando desde un archivo de configuración.
    ''' </summary>
    ''' <remarks>
    ''' Si las variables murl y mpass no están vacías, se inicializa la clase VaultData con ellas.
    ''' De lo contrario, se carga la configuración desde un archivo JSON.
    ''' </remarks>
    ''' <exception cref="InvalidOperationException">
    ''' Se lanza esta excepción si el archivo de configuración no está especificado o el contenido del archivo está vacío.
    ''' También se lanza si el JSON no se puede deserializar, o si faltan claves requeridas en el JSON.
    ''' </exception>
    ''' <exception cref="FileNotFoundException">
    ''' Se lanza esta excepción si el archivo de configuración especificado no existe.
    ''' </exception>
    Public Sub Initialize()
        ' vault.data.initialize_default_called
        Logs.Verbose("[VaultData] Initialize() llamado")

        If murl <> "" AndAlso mpass <> "" Then
            ' vault.data.using_existing_url_pass
            Logs.Verbose("[VaultData] Usando murl/mpass existentes")
            Initialize(murl, mpass)
        Else
            ' vault.data.loading_from_config_file
            Logs.Verbose("[VaultData] Cargando desde archivo de configuración: {FilePath}", ConfigurationFilePath)
            If String.IsNullOrEmpty(ConfigurationFilePath) Then
                ' vault.data.config_path_not_specified
                Logs.Error("[VaultData] ConfigurationFilePath no especificado")
                Throw New InvalidOperationException("Configuration file path is not specified.")
            End If
            If Not File.Exists(ConfigurationFilePath) Then
                ' vault.data.config_file_not_found
                Logs.Error("[VaultData] Archivo de configuración no existe: {FilePath}", ConfigurationFilePath)
                Throw New FileNotFoundException("The specified configuration file does not exist.")
            End If

            Dim fileContent As String = File.ReadAllText(ConfigurationFilePath, Encoding.UTF8)
            If String.IsNullOrEmpty(fileContent) Then
                ' vault.data.config_file_empty
                Logs.Error("[VaultData] Archivo de configuración vacío: {FilePath}", ConfigurationFilePath)
                Throw New InvalidOperationException("Configuration file content is empty.")
            End If

            ' vault.data.file_content_read
            Logs.Verbose("[VaultData] Archivo leído, length: {ContentLength} chars", fileContent.Length)

            Dim configuration As Dictionary(Of String, String) = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(fileContent)
            If configuration Is Nothing Then
                ' vault.data.json_deserialize_failed
                Logs.Error("[VaultData] Error al deserializar JSON del archivo de configuración")
                Throw New InvalidOperationException("Failed to deserialize JSON content.")
            End If

            If Not configuration.ContainsKey("endpoint") OrElse String.IsNullOrEmpty(configuration("endpoint")) Then
                ' vault.data.endpoint_missing
                Logs.Error("[VaultData] Falta 'endpoint' en el JSON")
                Throw New InvalidOperationException("Missing or empty 'endpoint' in JSON.")
            End If

            If Not configuration.ContainsKey("pass") OrElse String.IsNullOrEmpty(configuration("pass")) Then
                ' vault.data.pass_missing
                Logs.Error("[VaultData] Falta 'pass' en el JSON")
                Throw New InvalidOperationException("Missing or empty 'pass' in JSON.")
            End If

            If Not configuration("endpoint").StartsWith("http") Then
                ' vault.data.endpoint_invalid
                Logs.Error("[VaultData] 'endpoint' no empieza con 'http': {Endpoint}", configuration("endpoint"))
                Throw New InvalidOperationException("'endpoint' does not start with 'http'.")
            End If

            If configuration("pass").Length < 4 Then
                ' vault.data.pass_too_short
                Logs.Error("[VaultData] 'pass' tiene menos de 4 caracteres")
                Throw New InvalidOperationException("'pass' is less than 4 characters.")
            End If

            murl = configuration("endpoint")
            mpass = configuration("pass")

            ' vault.data.configuration_loaded
            Logs.Verbose("[VaultData] Configuración cargada, endpoint: {Endpoint}", murl)
            Initialize(murl, mpass)
        End If
    End Sub

    ''' <summary>
    ''' Descarga los datos desde la URL especificada.
    ''' </summary>
    ''' <param name="url">La URL desde la cual descargar los datos.</param>
    ''' <returns>Un arreglo de bytes que representa los datos descargados.</returns>
    Private Function DownloadData(url As String) As Byte()
        ' vault.data.download_data_called
        Logs.Verbose("[VaultData] DownloadData iniciando para: {Url}", url)
        Dim data = _httpClient.GetByteArrayAsync(url).GetAwaiter().GetResult()
        ' vault.data.download_data_completed
        Logs.Verbose("[VaultData] DownloadData completado, bytes: {ByteCount}", data.Length)
        Return data
    End Function

    ''' <summary>
    ''' Encripta los datos proporcionados utilizando el algoritmo AES.
    ''' </summary>
    ''' <param name="data">Los datos a encriptar, proporcionados como una cadena.</param>
    ''' <param name="key">La clave de encriptación, proporcionada como una cadena.</param>
    ''' <returns>Un arreglo de bytes que representa los datos encriptados.</returns>
    Private Function EncryptData(data As String, key As String) As Byte()
        Return EncryptData(Encoding.UTF8.GetBytes(data), Encoding.UTF8.GetBytes(key))
    End Function

    ''' <summary>
    ''' Encripta los datos proporcionados utilizando el algoritmo AES con una clave específica.
    ''' </summary>
    ''' <param name="data">Los datos a encriptar en formato de arreglo de bytes.</param>
    ''' <param name="key">La clave utilizada para la encriptación en formato de cadena de texto.</param>
    ''' <returns>Devuelve un arreglo de bytes que representa los datos encriptados.</returns>
    Private Function EncryptData(data As Byte(), key As String) As Byte()
        Return EncryptData(data, Encoding.UTF8.GetBytes(key))
    End Function

    ''' <summary>
    ''' Encripta los datos proporcionados utilizando el algoritmo AES.
    ''' </summary>
    ''' <param name="data">Los datos a encriptar en formato de array de bytes.</param>
    ''' <param name="key">La clave en formato de array de bytes utilizada para la encriptación.</param>
    ''' <returns>Un array de bytes que representa los datos encriptados.</returns>
    ''' <remarks>
    ''' Esta función utiliza AES en modo CBC y genera un vector de inicialización (IV) aleatorio. 
    ''' Los datos cifrados retornados incluyen el IV al principio.
    ''' </remarks>
    Private Function EncryptData(data As Byte(), key As Byte()) As Byte()
        Using aesAlg As Aes = Aes.Create()
            aesAlg.Key = AdjustKeySize(key, CInt(aesAlg.KeySize / 8))
            aesAlg.GenerateIV()
            Dim iv As Byte() = aesAlg.IV

            aesAlg.Mode = CipherMode.CBC
            Using encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, iv)
                Using ms As New MemoryStream()
                    ms.Write(iv, 0, iv.Length)
                    Using cs As New CryptoStream(ms, encryptor, CryptoStreamMode.Write)
                        cs.Write(data, 0, data.Length)
                    End Using
                    Return ms.ToArray()
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Desencripta los datos proporcionados utilizando una clave específica y el algoritmo AES.
    ''' </summary>
    ''' <param name="data">Los datos encriptados en formato de arreglo de bytes que se desean desencriptar.</param>
    ''' <param name="key">La clave en formato de cadena de texto utilizada para desencriptar los datos.</param>
    ''' <returns>Devuelve un arreglo de bytes que representa los datos desencriptados.</returns>
    Private Function DecryptData(data As Byte(), key As String) As Byte()
        Return DecryptData(data, Encoding.UTF8.GetBytes(key))
    End Function

    ''' <summary>
    ''' Desencripta los datos proporcionados utilizando el algoritmo AES.
    ''' </summary>
    ''' <param name="data">Los datos encriptados que se desean desencriptar.</param>
    ''' <param name="key">La clave utilizada para la desencriptación.</param>
    ''' <returns>Un arreglo de bytes que contiene los datos desencriptados.</returns>
    Private Function DecryptData(data As Byte(), key As Byte()) As Byte()
        ' vault.data.decrypt_data_called con data_length y key_length
        Logs.Verbose("[VaultData] DecryptData iniciando, data length: {DataLength}, key length: {KeyLength}", If(data IsNot Nothing, data.Length, 0), If(key IsNot Nothing, key.Length, 0))
        Using aesAlg As Aes = Aes.Create()
            aesAlg.Key = AdjustKeySize(key, CInt(aesAlg.KeySize / 8))
            Dim iv As Byte() = New Byte(CInt(aesAlg.BlockSize / 8 - 1)) {}
            Array.Copy(data, iv, iv.Length)
            aesAlg.IV = iv
            aesAlg.Mode = CipherMode.CBC
            Using decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, iv)
                Using ms As New MemoryStream(data, iv.Length, data.Length - iv.Length)
                    Using cs As New CryptoStream(ms, decryptor, CryptoStreamMode.Read)
                        Using decryptedStream As New MemoryStream()
                            cs.CopyTo(decryptedStream)
                            Dim result = decryptedStream.ToArray()
                            ' vault.data.decrypt_data_completed
                            Logs.Verbose("[VaultData] DecryptData completado, resultado length: {ResultLength}", result.Length)
                            Return result
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Lee el valor de una variable de entorno en la consola.
    ''' </summary>
    ''' <param name="environmentVariableName">El nombre de la variable de entorno a leer.</param>
    ''' <returns>El valor de la variable de entorno.</returns>
    Private Function ReadEnvironmentVariableConsole(environmentVariableName As String) As String
        Dim defaultFilePath As String = Environment.GetEnvironmentVariable(environmentVariableName, EnvironmentVariableTarget.User)

        While String.IsNullOrEmpty(defaultFilePath) OrElse Not File.Exists(defaultFilePath)
            Console.WriteLine("Please enter " & environmentVariableName & ":")
            defaultFilePath = Console.ReadLine()
            If defaultFilePath Is Nothing Then Exit While
            If Not String.IsNullOrEmpty(defaultFilePath) Then
                Environment.SetEnvironmentVariable(environmentVariableName, defaultFilePath, EnvironmentVariableTarget.User)
                Exit While
            End If
        End While

        Return defaultFilePath
    End Function

    ''' <summary>
    ''' Calcula el HMAC (Hash-based Message Authentication Code) de los datos proporcionados.
    ''' </summary>
    ''' <param name="passBytes">La clave en formato de array de bytes utilizada para el cálculo del HMAC.</param>
    ''' <param name="data">Los datos en formato de array de bytes de los cuales se calculará el HMAC.</param>
    ''' <returns>Una cadena hexadecimal que representa el valor HMAC calculado.</returns>
    Private Function CalcularHMAC(passBytes() As Byte, data() As Byte) As String
        Dim hmac As New HMACSHA256(passBytes)
        Dim hash As String = System.BitConverter.ToString(hmac.ComputeHash(data)).Replace("-", "").ToLower
        hmac.Dispose()
        Return hash
    End Function

    ''' <summary>
    ''' Calcula el HMAC (Hash-based Message Authentication Code) utilizando SHA-256 para una cadena de datos y una clave secreta.
    ''' </summary>
    ''' <param name="passText">La clave secreta en formato de cadena se convierte internamente a bytes usando UTF8.</param>
    ''' <param name="data">Los datos en formato de array de bytes para los cuales se calculará el HMAC.</param>
    ''' <returns>El valor del HMAC en formato de cadena hexadecimal.</returns>
    Private Function CalcularHMAC(passText As String, data() As Byte) As String
        Return CalcularHMAC(Encoding.UTF8.GetBytes(passText), data)
    End Function

    ''' <summary>
    ''' Ajusta el tamaño de la clave a un tamaño especificado utilizando el algoritmo SHA256.
    ''' </summary>
    ''' <param name="key">La clave en formato de array de bytes.</param>
    ''' <param name="size">El tamaño deseado para la clave ajustada.</param>
    ''' <returns>Un array de bytes del tamaño indicado que representa la clave ajustada.</returns>
    Friend Function AdjustKeySize(key As Byte(), size As Integer) As Byte()
        Using sha As SHA256 = SHA256.Create()
            Dim hash As Byte() = sha.ComputeHash(key)
            Dim adjustedKey(size - 1) As Byte
            Array.Copy(hash, adjustedKey, size)
            Return adjustedKey
        End Using
    End Function

    ''' <summary>
    ''' Comprime los datos proporcionados utilizando el formato de compresión GZip.
    ''' </summary>
    ''' <param name="data">Los datos a comprimir en formato de array de bytes.</param>
    ''' <returns>Un array de bytes que contiene los datos comprimidos.</returns>
    Private Function Gzip_Compress(data As Byte()) As Byte()
        Using outputStream As New MemoryStream()
            Using gzip As New Compression.GZipStream(outputStream, Compression.CompressionMode.Compress)
                gzip.Write(data, 0, data.Length)
                gzip.Close()
                Return outputStream.ToArray()
            End Using
        End Using
    End Function

    Private Async Function Gzip_Decompress_Async(data As Byte()) As Task(Of Byte())
        Using inputStream As New MemoryStream(data)
            Using gzip As New Compression.GZipStream(inputStream, Compression.CompressionMode.Decompress)
                Using decompressedStream As New MemoryStream()
                    Await gzip.CopyToAsync(decompressedStream)
                    Return decompressedStream.ToArray()
                End Using
            End Using
        End Using
    End Function
End Class
End Namespace
