Imports Belvevan.Database.Definitions
Imports Npgsql
Imports Belvevan.Extensions

Namespace Database

''' <summary>
''' Client for connecting to the database.
''' </summary>
Public Class PGClient
    Implements IDisposable

    ' ------------------------------------------------------------------ '
    '  Private state                                                       '
    ' ------------------------------------------------------------------ '

    Private ReadOnly _options As PGClientOptions
    Private _host As String = ""
    Private _port As Integer
    Private _databaseName As String = ""
    Private _currentSchema As String = ""
    Private _connectionString As String = ""
    Private internalClient As PGInternalClient
    Private disposedValue As Boolean

    ' Allows only letters, digits, underscore and one optional dot (schema.table)
    Private Shared ReadOnly IdentifierRegex As New System.Text.RegularExpressions.Regex(
        "^[A-Za-z_][A-Za-z0-9_]*(\.[A-Za-z_][A-Za-z0-9_]*)?$",
        System.Text.RegularExpressions.RegexOptions.Compiled)

    ' ------------------------------------------------------------------ '
    '  Public properties                                                   '
    ' ------------------------------------------------------------------ '

    Public ReadOnly Property Options As PGClientOptions
        Get
            Return _options
        End Get
    End Property

    Public ReadOnly Property Host As String
        Get
            Return _host
        End Get
    End Property

    Public ReadOnly Property Port As Integer
        Get
            Return _port
        End Get
    End Property

    Public ReadOnly Property DatabaseName As String
        Get
            Return _databaseName
        End Get
    End Property

    Public ReadOnly Property CurrentSchema As String
        Get
            Return _currentSchema
        End Get
    End Property

    ''' <summary>The human-readable connection label (ApplicationName).</summary>
    Public ReadOnly Property Description As String
        Get
            Return _options.ApplicationName
        End Get
    End Property

    ''' <summary>Indicates whether the internal client is still connected.</summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            Dim c = internalClient
            Return c IsNot Nothing AndAlso c.IsConnected
        End Get
    End Property

    ' ------------------------------------------------------------------ '
    '  Constructors                                                        '
    ' ------------------------------------------------------------------ '

    ''' <summary>Default constructor. Call Connect() afterwards.</summary>
    Public Sub New()
        _options = New PGClientOptions()
    End Sub

    ''' <summary>Constructor with custom options.</summary>
    Public Sub New(options As PGClientOptions)
        _options = If(options, New PGClientOptions())
    End Sub

    ''' <summary>Constructor with a connection string and optional options.</summary>
    Public Sub New(connectionString As String, Optional options As PGClientOptions = Nothing)
        _options = If(options, New PGClientOptions())
        Connect(connectionString)
    End Sub

    ''' <summary>
    ''' Constructor with individual parameters.
    ''' </summary>
    ''' <param name="host">The database server host.</param>
    ''' <param name="port">The database server port.</param>
    ''' <param name="username">The user name used to connect.</param>
    ''' <param name="password">The user password.</param>
    ''' <param name="databaseName">The database to connect to.</param>
    ''' <param name="options">Optional connection options.</param>
    Public Sub New(host As String, port As Integer, username As String, password As String, databaseName As String, Optional options As PGClientOptions = Nothing)
        _options = If(options, New PGClientOptions())
        Connect(host, port, username, password, databaseName)
    End Sub

    ' ------------------------------------------------------------------ '
    '  Connection                                                          ' 
    ' ------------------------------------------------------------------ '

    ''' <summary>
    ''' Connects to the database using a connection string or a URI.
    ''' </summary>
    ''' <param name="connectionString">The connection string or URI.</param>
    Public Sub Connect(connectionString As String)
        ConnectWithRawString(NormaliseConnectionString(connectionString))
    End Sub

    ''' <summary>
    ''' Connects to the database using individual parameters.
    ''' </summary>
    ''' <param name="host">The database server host.</param>
    ''' <param name="port">The database server port.</param>
    ''' <param name="username">The user name used to connect.</param>
    ''' <param name="password">The user password.</param>
    ''' <param name="databaseName">The database to connect to.</param>
    Public Sub Connect(host As String, port As Integer, username As String, password As String, databaseName As String)
        ConnectWithRawString(BuildConnectionString(host, port, username, password, databaseName, _options.UseSsl))
    End Sub

    ''' <summary>
    ''' Duplicates the current connection, returning a new PGClient with the same options and firmed connection.
    ''' </summary>
    ''' <returns>A new PGClient with the same options and firmed connection.</returns>
    Public Function DuplicateConnection() As PGClient
        Dim newClient = New PGClient(_options) With {
            ._currentSchema = _currentSchema
        }
        newClient.Connect(_connectionString)
        Return newClient
    End Function

    Public Function EnsureConnectionOk() As Boolean
        Try
            Return ReadValue("SELECT 1") = "1"
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the PostgreSQL search_path for the given schema.
    ''' </summary>
    Friend Shared Function BuildSearchPath(schema As String) As String
        If schema.Equals("public", StringComparison.OrdinalIgnoreCase) Then
            Return schema
        End If
        Return schema & ", public"
    End Function

    ''' <summary>
    ''' If the client is working in a schema (not public), prefixes the table name with the schema.
    ''' </summary>
    ''' <param name="table">The table name to prefix.</param>
    ''' <returns>The table name, prefixed with the schema if applicable.</returns>
    Private Function TableWithSchema(table As String) As String
        If _currentSchema <> "" AndAlso Not table.Contains("."c) Then
            Return CurrentSchema & "." & table
        End If
        Return table
    End Function

    Private Function NormaliseConnectionString(connectionString As String) As String
        If String.IsNullOrWhiteSpace(connectionString) Then
            Throw New ArgumentException("connectionString cannot be empty.", NameOf(connectionString))
        End If

        If connectionString.StartsWith("postgres://", StringComparison.Ordinal) OrElse
           connectionString.StartsWith("postgresql://", StringComparison.Ordinal) Then

            Dim uri As New Uri(connectionString)
            Dim userInfo = uri.UserInfo.Split(":"c, 2)
            If userInfo.Length < 2 Then
                Throw New ArgumentException("URI connection string must include both user and password.", NameOf(connectionString))
            End If

            Dim sslMode = System.Web.HttpUtility.ParseQueryString(uri.Query)("sslmode")
            Dim hasSslMode = sslMode IsNot Nothing AndAlso {"require", "verify-ca", "verify-full"}.Contains(sslMode.ToLowerInvariant())
            Dim useSsl = _options.UseSsl OrElse hasSslMode
            Return BuildConnectionString(uri.Host, uri.Port, System.Uri.UnescapeDataString(userInfo(0)), System.Uri.UnescapeDataString(userInfo(1)),
                                         System.Uri.UnescapeDataString(uri.AbsolutePath.Trim("/"c)), useSsl)
        End If

        Return connectionString
    End Function

    Private Shared Function BuildConnectionString(host As String, port As Integer, username As String, password As String,
                                                  databaseName As String, useSsl As Boolean) As String
        ' Default port 5432 when none is provided.
        If port <= 0 Then port = 5432

        ' VerifyFull validates the server certificate chain and host name.
        Dim sslPart As SslMode = If(useSsl, SslMode.VerifyFull, SslMode.Disable)

        Return (New NpgsqlConnectionStringBuilder With {
            .Host = host, .Port = port, .Username = username, .Password = password, .Database = databaseName, .SslMode = sslPart
        }).ToString()
    End Function

    ''' <summary>
    ''' Enriches the connection string with application name, pooling settings, etc.
    ''' </summary>
    ''' <param name="cs">The base connection string.</param>
    ''' <returns>The enriched connection string.</returns>
    Private Function EnrichConnectionString(cs As String) As String
        If Not String.IsNullOrEmpty(_options.ApplicationName) AndAlso Not cs.Contains("ApplicationName=") Then
            cs = cs.TrimEnd(";"c) & ";ApplicationName=" & _options.ApplicationName
        End If
        If Not cs.Contains("Pooling=") Then
            cs &= $";Pooling=true;MinPoolSize={_options.MinPoolSize};MaxPoolSize={_options.MaxPoolSize}"
        End If

        If Not cs.Contains("Options=") Then
            Dim optionsPart = "Options=-c standard_conforming_strings=off"
            If Not String.IsNullOrEmpty(_currentSchema) Then
                optionsPart &= " -c search_path=" & BuildSearchPath(_currentSchema).Replace(" ", "")
            End If
            cs &= ";" & optionsPart
        End If

        Return cs
    End Function

    Private Sub ConnectWithRawString(rawCs As String)
        _currentSchema = _options.Schema
        Dim enriched = EnrichConnectionString(rawCs)
        Using conn As New NpgsqlConnection(enriched)
            conn.Open()
            _host = conn.Host
            _port = conn.Port
            _databaseName = conn.Database
        End Using
        _connectionString = rawCs
        internalClient = New PGInternalClient(_options) With {
            .DefaultSchema = _currentSchema,
            .ConnectionString = enriched
        }
    End Sub

    ''' <summary>Executes a scalar query and returns the value.</summary>
    Public Function ReadValue(SQL As String) As String
        Dim read = internalClient.ExecuteReader(SQL, False, True, False)
        If read IsNot Nothing AndAlso read.Data IsNot Nothing AndAlso read.Data.Length = 1 Then
            Return read.Data(0)
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Executes a query and returns the first column of each row as a flattened list of strings.
    ''' </summary>
    Public Function ReadList(SQL As String) As List(Of String)
        Dim result As New List(Of String)
        Dim values = Read(SQL, False).Data
        If values.IsNotEmpty() Then
            result.AddRange(values)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Executes a query and returns a dictionary with the key-value pair of the query.
    ''' Assumes that column pairing is : KEY1 | VALUE1 | KEY2 | VALUE 2 ...
    ''' </summary>
    Public Function ReadKVDictionary(SQL As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        Dim values = Read(SQL, False).Data
        If values.IsEmpty Then Return result
        For i = 0 To values.Length - 1 Step 2
            result.Add(values(i), values(i + 1))
        Next
        Return result
    End Function

    ''' <summary>Executes a query and returns all the data.</summary>
    Public Function Read(SQL As String, receiveColumns As Boolean, Optional optimizeMemory As Boolean = False) As PGResult
        Return internalClient.ExecuteReader(SQL, receiveColumns, False, optimizeMemory)
    End Function

    ''' <summary>Executes a query and returns the data.</summary>
    Public Function ReadCopy(SQL As String, Optional optimizeMemory As Boolean = False) As String()
        Return internalClient.ExecuteReader(SQL, False, True, optimizeMemory).Data
    End Function

    ''' <summary>
    ''' Executes a query and returns a list of models.
    ''' </summary>
    ''' <typeparam name="T">The model class.</typeparam>
    ''' <param name="cols">The model columns.</param>
    ''' <param name="SQL">The query.</param>
    ''' <returns>The query results as a list of models.</returns>
    Public Function ReadModel(Of T As BaseModelConverter)(cols As String(), SQL As String) As List(Of T)
        Dim data = internalClient.ExecuteReader(SQL, False, True, False).Data
        Return ParseModelResult(Of T)(cols, data)
    End Function

    ''' <summary>
    ''' Executes a query to find the records updated since the provided date.
    ''' </summary>
    ''' <typeparam name="T">The model class.</typeparam>
    ''' <param name="fromDate">The starting datetime.</param>
    ''' <returns>The list of results as models.</returns>
    Public Function ReadModelsUpdated(Of T As BaseModelConverter)(fromDate As Date) As List(Of T)
        Dim instance As T = Activator.CreateInstance(Of T)()
        ValidateModelMetadata(instance)
        Return ReadModel(Of T)(instance.Fields, BuildUpdatedSinceSql(instance, fromDate))
    End Function

    Private Shared Sub ValidateModelMetadata(instance As BaseModelConverter)
        If instance.LastModifiedFieldDatetimeUTC.IsEmpty Then
            Throw New InvalidOperationException("LastModifiedFieldDatetimeUTC is empty.")
        End If
        If instance.Table.IsEmpty Then
            Throw New InvalidOperationException("Table is empty.")
        End If
        If instance.Fields.IsEmpty Then
            Throw New InvalidOperationException("Fields are empty.")
        End If
    End Sub

    ''' <summary>
    ''' Builds the SQL query used to fetch records modified on/after a given date.
    ''' </summary>
    Private Function BuildUpdatedSinceSql(instance As BaseModelConverter, fromDate As Date) As String
        ValidateIdentifier(instance.Table, "Table")
        ValidateIdentifier(instance.LastModifiedFieldDatetimeUTC, "LastModifiedFieldDatetimeUTC")
        For Each col In instance.Fields
            ValidateIdentifier(col, "Field")
        Next
        Return $"SELECT {String.Join(",", instance.Fields)} FROM {TableWithSchema(instance.Table)} WHERE {instance.LastModifiedFieldDatetimeUTC} >= '{fromDate.ToSQL(False)}'"
    End Function

    Private Shared Function ParseModelResult(Of T As BaseModelConverter)(cols As String(), data As String()) As List(Of T)
        If Not data.IsNotEmpty Then
            Return New List(Of T)
        End If

        Dim result As New List(Of T)(CInt(data.Length / cols.Length) + 10)
        For i = 0 To data.Length - 1 Step cols.Length
            Dim dictionary As New Dictionary(Of String, String)
            For j = 0 To cols.Length - 1
                dictionary.Add(cols(j), data(i + j))
            Next
            Dim model As T = Activator.CreateInstance(Of T)()
            model.FromDic(dictionary)
            result.Add(model)
        Next
        Return result
    End Function

    ''' <summary>Executes a non-query SQL statement and returns affected row count.</summary>
    Public Function ExecuteNonQuery(SQL As String) As Integer
        Return internalClient.ExecuteNonQuery(SQL, Nothing)
    End Function

    ' ------------------------------------------------------------------ '
    '  Batch reading                                                       '
    ' ------------------------------------------------------------------ '

    Friend Function InitializeBatchReading(
        countSQL As String,
        dataSQL As String,
        resultsPerBatch As Integer,
        Optional startPosition As Integer = 0
    ) As PGBatchResult

        Return New PGBatchResult() With {
            .ReadQuery_Count = countSQL,
            .ReadQuery_Query = dataSQL,
            .Read_ResultsPerBatch = resultsPerBatch,
            .Read_TotalResults = INT(ReadValue(countSQL), 0),
            .Read_StartPosition = startPosition,
            .Read_CurrentPosition = startPosition,
            .Client = Me
        }
    End Function

    ' ------------------------------------------------------------------ '
    '  INSERT / UPDATE                                                     '
    ' ------------------------------------------------------------------ '

    Public Function InsertOrIgnoreRecord(tableName As String, dataDict As Dictionary(Of String, String)) As Boolean
        Dim query = BuildInsertSingle(dataDict, tableName)
        Return internalClient.ExecuteNonQuery(query.sql & " ON CONFLICT DO NOTHING", query.parameters) <> 0
    End Function

    ''' <summary>
    ''' Inserts a record into a given table.
    ''' </summary>
    ''' <param name="tableName">The name of the table.</param>
    ''' <param name="record">The dictionary containing the information to save. Each key is the column name.</param>
    ''' <returns>The number of records saved.</returns>
    Public Function InsertRecord(tableName As String, record As Dictionary(Of String, String)) As Integer
        Dim query = BuildInsertSingle(record, tableName)
        Return internalClient.ExecuteNonQuery(query.sql, query.parameters)
    End Function

    ''' <summary>
    ''' Inserts one or more records into a given table.
    ''' </summary>
    ''' <param name="tableName">The name of the table.</param>
    ''' <param name="records">The list of dictionaries. Each dictionary contains the info of a record. Each key of each dictionary must be the column name.</param>
    ''' <returns>The number of rows affected.</returns>
    Public Function InsertRecords(tableName As String, records As List(Of Dictionary(Of String, String))) As Integer
        Dim query = BuildInsertMultiple(records, tableName)
        Return internalClient.ExecuteNonQuery(query.sql, query.parameters)
    End Function

    Public Function UpdateRecord(tableName As String, dataDict As Dictionary(Of String, String), idField As String, idValue As String) As Integer
        Dim query = BuildUpdate(dataDict, tableName, idField, idValue)
        Return internalClient.ExecuteNonQuery(query.sql, query.parameters)
    End Function

    ''' <summary>
    ''' Inserts a record into a given table, updating the record if the ID already exists.
    ''' </summary>
    ''' <param name="tableName">The name of the table.</param>
    ''' <param name="dataDict">The dictionary containing the info. Each key must be the column name, and the value, the info to save.</param>
    ''' <param name="idField">The column name of the key field (ex: id or code).</param>
    ''' <param name="updateFields">An array of columns to update when a record already exists. If Nothing, it will update all the columns except the id.</param>
    Public Function InsertOrUpdateRecord(tableName As String, dataDict As Dictionary(Of String, String), idField As String, Optional updateFields As String() = Nothing) As Integer
        Return InsertOrUpdateRecords(tableName, New List(Of Dictionary(Of String, String)) From {dataDict}, idField, updateFields)
    End Function

    ''' <summary>
    ''' Save one or more information dictionaries into a table. If the ID already exists, the record will be updated.
    ''' </summary>
    ''' <param name="tableName">The table name.</param>
    ''' <param name="dataDicts">A list containing the dictionary info. The key of the dictionary is the column name and the value, the information to save.</param>
    ''' <param name="idField">The column name of the key field (ex: id or code).</param>
    ''' <param name="updateFields">An array of columns to update if an id is found. If Nothing, it will update all the columns except the id.</param>
    ''' <returns>The number of records saved.</returns>
    Public Function InsertOrUpdateRecords(tableName As String, dataDicts As List(Of Dictionary(Of String, String)), idField As String, Optional updateFields As String() = Nothing) As Integer
        Dim query = BuildUpsert(dataDicts, tableName, idField, updateFields)
        Return internalClient.ExecuteNonQuery(query.sql, query.parameters)
    End Function

    ' ------------------------------------------------------------------ '
    '  Async read methods                                                  '
    ' ------------------------------------------------------------------ '

    ''' <summary>
    ''' Asynchronously executes a scalar (single-value) query and returns the result in their string representation.
    ''' </summary>
    Public Async Function ReadValueAsync(SQL As String) As Task(Of String)
        Dim read = Await internalClient.ExecuteReaderAsync(SQL, False, True, False)
        If read IsNot Nothing AndAlso read.Data IsNot Nothing AndAlso read.Data.Length = 1 Then
            Return read.Data(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Asynchronously executes a query and returns the first column of each row as a flattened list of strings.
    ''' </summary>
    Public Async Function ReadListAsync(SQL As String) As Task(Of List(Of String))
        Dim result As New List(Of String)
        Dim values = (Await ReadAsync(SQL, False)).Data
        If values.IsNotEmpty() Then
            result.AddRange(values)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Asynchronously executes a query and returns a dictionary with the key-value pair of the query.
    ''' Assumes that column pairing is : KEY1 | VALUE1 | KEY2 | VALUE 2 ...
    ''' </summary>
    Public Async Function ReadKVDictionaryAsync(SQL As String) As Task(Of Dictionary(Of String, String))
        Dim result As New Dictionary(Of String, String)
        Dim values = (Await ReadAsync(SQL, False)).Data
        If values.IsEmpty Then Return result
        For i = 0 To values.Length - 1 Step 2
            result.Add(values(i), values(i + 1))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Executes a query and returns the results in form of a sequence of dictionaries.
    ''' </summary>
    Public Iterator Function ReadDictionaryList(SQL As String) As IEnumerable(Of Dictionary(Of String, String))
        Dim read = Me.Read(SQL, True)
        While read.ReadNextRow()
            Dim result As New Dictionary(Of String, String)
            For Each col In read.ColumnMappings
                result.TryAdd(col.Key, read(col.Key))
            Next
            Yield result
        End While
    End Function

    Public Async Function ReadDictionaryListAsync(SQL As String) As Task(Of List(Of Dictionary(Of String, String)))
        Dim read = Await ReadAsync(SQL, True)
        Dim result As New List(Of Dictionary(Of String, String))
        While read.ReadNextRow()
            Dim row As New Dictionary(Of String, String)
            For Each col In read.ColumnMappings
                row.TryAdd(col.Key, read(col.Key))
            Next
            result.Add(row)
        End While
        Return result
    End Function

    Public Async Function ReadAsync(SQL As String, receiveColumns As Boolean, Optional optimizeMemory As Boolean = False) As Task(Of PGResult)
        Return Await internalClient.ExecuteReaderAsync(SQL, receiveColumns, False, optimizeMemory)
    End Function

    Public Async Function ReadCopyAsync(SQL As String, Optional optimizeMemory As Boolean = False) As Task(Of String())
        Return (Await internalClient.ExecuteReaderAsync(SQL, False, True, optimizeMemory)).Data
    End Function

    Public Iterator Function ReadObjectList(Of T As BaseModelConverter)(SQL As String) As IEnumerable(Of T)
        Dim read = Me.Read(SQL, True)
        While read.ReadNextRow()
            Dim result As New Dictionary(Of String, String)
            For Each col In read.ColumnMappings
                result.TryAdd(col.Key, read(col.Key))
            Next

            Dim item As T = Activator.CreateInstance(Of T)()
            item.FromDic(result)

            Yield item
        End While
    End Function

    Public Async Function ReadObjectListAsync(Of T As BaseModelConverter)(SQL As String) As Task(Of List(Of T))
        Dim read = Await ReadAsync(SQL, True)
        Dim result As New List(Of T)
        While read.ReadNextRow()
            Dim row As New Dictionary(Of String, String)
            For Each col In read.ColumnMappings
                row.TryAdd(col.Key, read(col.Key))
            Next

            Dim item As T = Activator.CreateInstance(Of T)()
            item.FromDic(row)
            result.Add(item)
        End While
        Return result
    End Function

    Public Async Function ReadModelAsync(Of T As BaseModelConverter)(cols As String(), SQL As String) As Task(Of List(Of T))
        Dim data = (Await internalClient.ExecuteReaderAsync(SQL, False, True, False)).Data
        Return ParseModelResult(Of T)(cols, data)
    End Function

    Public Async Function ReadModelsUpdatedAsync(Of T As BaseModelConverter)(fromDate As Date) As Task(Of List(Of T))
        Dim instance As T = Activator.CreateInstance(Of T)()
        ValidateModelMetadata(instance)
        Return Await ReadModelAsync(Of T)(instance.Fields, BuildUpdatedSinceSql(instance, fromDate))
    End Function

    ' ------------------------------------------------------------------ '
    '  Async execute methods                                               '
    ' ------------------------------------------------------------------ '

    Public Async Function ExecuteNonQueryAsync(SQL As String) As Task(Of Integer)
        Return Await internalClient.ExecuteNonQueryAsync(SQL, Nothing)
    End Function

    ' ------------------------------------------------------------------ '
    '  Async batch reading                                                 '
    ' ------------------------------------------------------------------ '

    ''' <summary>
    ''' Generator to read batches of results as list of dictionaries.
    ''' </summary>
    ''' <param name="countSQL">Query that returns the total number of matching rows.</param>
    ''' <param name="dataSQL">Paginated query without LIMIT/OFFSET appended.</param>
    ''' <param name="batchSize">Maximum rows per batch.</param>
    ''' <param name="startFrom">Row offset to start reading from. Default: 0.</param>
    Public Iterator Function BatchReadDictionaries(description As String, countSQL As String, dataSQL As String, batchSize As Integer, Optional startFrom As Integer = 0) As IEnumerable(Of List(Of Dictionary(Of String, String)))

        If dataSQL.ContainsIgnoreCase("order by ") = False Then
            Throw New InvalidOperationException("ORDER BY clause is required for batch reading.")
        End If

        Dim result As New List(Of Dictionary(Of String, String))
        Dim reader = InitializeBatchReading(countSQL, dataSQL, batchSize, startFrom)

        While reader.ReadNextRow
            result.Add(reader.ToDictionary)
            If result.Count < batchSize Then Continue While
            Yield result
            result = New List(Of Dictionary(Of String, String))
        End While

        If result.Count > 0 Then
            Yield result
        End If

    End Function

    ''' <summary>
    ''' Generator to read batches of results as lists of typed objects.
    ''' </summary>
    ''' <typeparam name="T">The model class.</typeparam>
    ''' <param name="countSQL">Query that returns the total number of matching rows.</param>
    ''' <param name="dataSQL">Paginated query without LIMIT/OFFSET appended.</param>
    ''' <param name="batchSize">Maximum rows per batch.</param>
    ''' <param name="startFrom">Row offset to start reading from. Default: 0.</param>
    Public Iterator Function BatchReadObjects(Of T As BaseModelConverter)(description As String, countSQL As String, dataSQL As String, batchSize As Integer, Optional startFrom As Integer = 0) As IEnumerable(Of List(Of T))
        For Each batch In BatchReadDictionaries(description, countSQL, dataSQL, batchSize, startFrom)
            Dim result As New List(Of T)
            For Each row In batch
                Dim item As T = Activator.CreateInstance(Of T)()
                item.Build(row)
                result.Add(item)
            Next
            Yield result
        Next
    End Function

    ''' <summary>
    ''' Async batch read and yield every batch of results as list of dictionaries.
    ''' </summary>
    ''' <param name="countSQL">Query that returns the total number of matching rows.</param>
    ''' <param name="dataSQL">Paginated query without LIMIT/OFFSET appended.</param>
    ''' <param name="batchSize">Maximum rows per batch.</param>
    ''' <param name="startFrom">Row offset to start reading from. Default: 0.</param>
    Public Async Function BatchReadDictionariesAsync(description As String, countSQL As String, dataSQL As String, batchSize As Integer, Optional startFrom As Integer = 0) As Task(Of List(Of List(Of Dictionary(Of String, String))))
        If dataSQL.ContainsIgnoreCase("order by ") = False Then
            Throw New InvalidOperationException("ORDER BY clause is required for batch reading.")
        End If

        Dim total = INT(Await ReadValueAsync(countSQL), 0)
        Dim result As New List(Of List(Of Dictionary(Of String, String)))
        Dim position As Integer = startFrom

        While position < total
            Dim skippedSQL = $"{dataSQL} LIMIT {batchSize} OFFSET {position}"
            Dim read = Await ReadAsync(skippedSQL, True)

            Dim batch As New List(Of Dictionary(Of String, String))
            While read.ReadNextRow
                batch.Add(read.ToDictionary)
            End While

            If batch.Count > 0 Then result.Add(batch)
            position += batchSize
        End While

        Return result
    End Function

    ''' <summary>
    ''' Async batch read and yield every batch of results as lists of typed objects.
    ''' </summary>
    ''' <typeparam name="T">The model class.</typeparam>
    ''' <param name="countSQL">Query that returns the total number of matching rows.</param>
    ''' <param name="dataSQL">Paginated query without LIMIT/OFFSET appended.</param>
    ''' <param name="batchSize">Maximum rows per batch.</param>
    ''' <param name="startFrom">Row offset to start reading from. Default: 0.</param>
    Public Async Function BatchReadObjectsAsync(Of T As BaseModelConverter)(description As String, countSQL As String, dataSQL As String, batchSize As Integer, Optional startFrom As Integer = 0) As Task(Of List(Of List(Of T)))
        Dim batches = Await BatchReadDictionariesAsync(description, countSQL, dataSQL, batchSize, startFrom)

        Dim result As New List(Of List(Of T))
        For Each batch In batches
            Dim items As New List(Of T)
            For Each row In batch
                Dim item As T = Activator.CreateInstance(Of T)()
                item.Build(row)
                items.Add(item)
            Next
            result.Add(items)
        Next
        Return result
    End Function

    ' ------------------------------------------------------------------ '
    '  Async insert / update methods                                       '
    ' ------------------------------------------------------------------ '

    Public Async Function InsertOrIgnoreRecordAsync(tableName As String, dataDict As Dictionary(Of String, String)) As Task(Of Boolean)
        Dim query = BuildInsertSingle(dataDict, tableName)

        Return Await internalClient.ExecuteNonQueryAsync(query.sql & " ON CONFLICT DO NOTHING", query.parameters) <> 0
    End Function

    Public Async Function InsertRecordAsync(tableName As String, record As Dictionary(Of String, String)) As Task(Of Integer)
        Dim query = BuildInsertSingle(record, tableName)

        Return Await internalClient.ExecuteNonQueryAsync(query.sql, query.parameters)
    End Function

    Public Async Function InsertRecordsAsync(tableName As String, records As List(Of Dictionary(Of String, String))) As Task(Of Integer)
        Dim query = BuildInsertMultiple(records, tableName)

        Return Await internalClient.ExecuteNonQueryAsync(query.sql, query.parameters)
    End Function

    Public Async Function UpdateRecordAsync(tableName As String, dataDict As Dictionary(Of String, String), idField As String, idValue As String) As Task(Of Integer)
        Dim query = BuildUpdate(dataDict, tableName, idField, idValue)

        Return Await internalClient.ExecuteNonQueryAsync(query.sql, query.parameters)
    End Function

    Public Async Function InsertOrUpdateRecordAsync(tableName As String, dataDict As Dictionary(Of String, String), idField As String, Optional updateFields As String() = Nothing) As Task(Of Integer)
        Return Await InsertOrUpdateRecordsAsync(tableName, New List(Of Dictionary(Of String, String)) From {dataDict}, idField, updateFields)
    End Function

    Public Async Function InsertOrUpdateRecordsAsync(tableName As String, dataDicts As List(Of Dictionary(Of String, String)), idField As String, Optional updateFields As String() = Nothing) As Task(Of Integer)
        Dim query = BuildUpsert(dataDicts, tableName, idField, updateFields)

        Return Await internalClient.ExecuteNonQueryAsync(query.sql, query.parameters)
    End Function

    ''' <summary>
    ''' Creates a new connected instance of the client using the provided connection string.
    ''' </summary>
    ''' <param name="connectionString">The database connection string.</param>
    ''' <param name="options">The client options.</param>
    ''' <returns>A new connected instance of the client.</returns>
    Public Shared Async Function CreateAsync(connectionString As String, Optional options As PGClientOptions = Nothing) As Task(Of PGClient)
        Dim client As New PGClient(If(options, New PGClientOptions))
        Await client.ConnectAsync(connectionString)
        Return client
    End Function

    ''' <summary>
    ''' Creates a new connected instance of the client using the provided connection parameters.
    ''' </summary>
    ''' <param name="host">The database server host.</param>
    ''' <param name="port">The database server port.</param>
    ''' <param name="username">The user name used to connect.</param>
    ''' <param name="password">The user password.</param>
    ''' <param name="databaseName">The database to connect to.</param>
    ''' <param name="options">The client options.</param>
    ''' <returns>A new connected instance of the client.</returns>
    Public Shared Async Function CreateAsync(host As String, port As Integer, username As String, password As String,
                                              databaseName As String, Optional options As PGClientOptions = Nothing) As Task(Of PGClient)
        Dim client As New PGClient(if(options,new PGClientOptions))
        Await client.ConnectAsync(host, port, username, password, databaseName)
        Return client
    End Function

    ''' <summary>
    ''' Asynchronously connects using a connection string/URL. Mirrors Connect and
    ''' uses the async internals so callers awaiting it truly do not block.
    ''' </summary>
    Public Async Function ConnectAsync(connectionString As String) As Task
        Await ConnectWithRawStringAsync(NormaliseConnectionString(connectionString))
    End Function

    ''' <summary>
    ''' Asynchronously connects using individual parameters.
    ''' </summary>
    Public Async Function ConnectAsync(host As String, port As Integer, username As String, password As String,
                                       databaseName As String) As Task
        Await ConnectWithRawStringAsync(BuildConnectionString(host, port, username, password,
                                                              databaseName, _options.UseSsl))
    End Function

    Public Async Function DuplicateConnectionAsync() As Task(Of PGClient)
        Dim newClient = New PGClient(_options) With {
            ._currentSchema = _currentSchema
        }
        Await newClient.ConnectAsync(_connectionString)
        Return newClient
    End Function

    Private Async Function ConnectWithRawStringAsync(rawCs As String) As Task
        _currentSchema = _options.Schema
        Dim enriched = EnrichConnectionString(rawCs)
        Using conn As New NpgsqlConnection(enriched)
            Await conn.OpenAsync()
            _host = conn.Host
            _port = conn.Port
            _databaseName = conn.Database
        End Using
        _connectionString = rawCs
        internalClient = New PGInternalClient(_options) With {
            .DefaultSchema = _currentSchema,
            .ConnectionString = enriched
        }
    End Function

    ' ------------------------------------------------------------------ '
    '  Private SQL builder helpers                                         '
    ' ------------------------------------------------------------------ '

    Friend Shared Sub ValidateIdentifier(value As String, role As String)
        If String.IsNullOrEmpty(value) OrElse Not IdentifierRegex.IsMatch(value) Then
            Throw New ArgumentException($"Invalid SQL identifier for {role}: '{value}'. " &
                                        "Only letters, digits, underscore and one optional dot are allowed.")
        End If
    End Sub

    Private Shared Function IsRawSqlExpression(value As String) As Boolean
        ' A record value is data: one that starts like a SQL call (to_tsvector(...)) is bound as a
        ' parameter too, never pasted into the statement.
        Return False
    End Function

    Private Shared Function MakeParameter(name As String, value As String) As NpgsqlParameter
        If value Is Nothing Then
            Return New NpgsqlParameter(name, DBNull.Value)
        End If
        Return New NpgsqlParameter(name, NpgsqlTypes.NpgsqlDbType.Unknown) With {.Value = value}
    End Function

    Friend Function BuildInsertSingle(dataDict As Dictionary(Of String, String),
                                       tableName As String) As (sql As String, parameters As NpgsqlParameter())
        ValidateIdentifier(tableName, "tableName")

        Dim parameters As New List(Of NpgsqlParameter)
        Dim placeholders As New List(Of String)

        For Each kvp In dataDict
            ValidateIdentifier(kvp.Key, "column")
            If kvp.Value Is Nothing Then
                placeholders.Add("NULL")
            ElseIf IsRawSqlExpression(kvp.Value) Then
                placeholders.Add(kvp.Value)
            Else
                Dim paramName = "@p" & parameters.Count.ToString()
                parameters.Add(MakeParameter(paramName, kvp.Value))
                placeholders.Add(paramName)
            End If
        Next

        Dim sql = "INSERT INTO " & tableName & " (" & String.Join(", ", dataDict.Keys) &
                  ") VALUES (" & String.Join(", ", placeholders) & ")"

        Return (sql, parameters.ToArray())
    End Function

    Friend Function BuildInsertMultiple(records As List(Of Dictionary(Of String, String)),
                                         tableName As String) As (sql As String, parameters As NpgsqlParameter())
        If records Is Nothing OrElse records.Count = 0 Then
            Throw New ArgumentException("The input list of dictionaries is empty.")
        End If
        ValidateIdentifier(tableName, "tableName")

        Dim columns = records.SelectMany(Function(d) d.Keys).Distinct().ToList()
        For Each col In columns
            ValidateIdentifier(col, "column")
        Next

        Dim parameters As New List(Of NpgsqlParameter)
        Dim rows As New List(Of String)

        For Each rec In records
            Dim rowPlaceholders As New List(Of String)
            For Each col In columns
                If Not rec.ContainsKey(col) Then
                    rowPlaceholders.Add("NULL")
                    Continue For
                End If
                Dim val = rec(col)
                If val Is Nothing Then
                    rowPlaceholders.Add("NULL")
                ElseIf IsRawSqlExpression(val) Then
                    rowPlaceholders.Add(val)
                Else
                    Dim paramName = "@p" & parameters.Count.ToString()
                    parameters.Add(MakeParameter(paramName, val))
                    rowPlaceholders.Add(paramName)
                End If
            Next
            rows.Add("(" & String.Join(", ", rowPlaceholders) & ")")
        Next

        Dim columnList = String.Join(", ", columns)
        Dim sql = $"INSERT INTO {tableName} ({columnList}) VALUES {String.Join(", ", rows)};"
        Return (sql, parameters.ToArray())
    End Function

    Friend Function BuildUpsert(dataDicts As List(Of Dictionary(Of String, String)),
                                 tableName As String,
                                 idField As String,
                                 updateFields As String()) As (sql As String, parameters As NpgsqlParameter())
        If dataDicts Is Nothing OrElse dataDicts.Count = 0 Then
            Throw New ArgumentException("The input list of dictionaries is empty.")
        End If
        ValidateIdentifier(tableName, "tableName")
        ValidateIdentifier(idField, "idField")

        For Each rec In dataDicts
            If String.IsNullOrEmpty(rec.GetM(idField)) Then
                Throw New ArgumentException($"A value for '{idField}' was expected in every record.")
            End If
        Next

        Dim columns = dataDicts.SelectMany(Function(d) d.Keys).Distinct().ToList()
        For Each col In columns
            ValidateIdentifier(col, "column")
        Next

        Dim parameters As New List(Of NpgsqlParameter)
        Dim rows As New List(Of String)
        For Each dict In dataDicts
            Dim rowPlaceholders As New List(Of String)
            For Each col In columns
                If Not dict.ContainsKey(col) Then
                    rowPlaceholders.Add("NULL")
                    Continue For
                End If
                Dim value = dict(col)
                If value Is Nothing Then
                    rowPlaceholders.Add("NULL")
                ElseIf IsRawSqlExpression(value) Then
                    rowPlaceholders.Add(value)
                Else
                    Dim paramName = "@p" & parameters.Count.ToString()
                    parameters.Add(MakeParameter(paramName, value))
                    rowPlaceholders.Add(paramName)
                End If
            Next
            rows.Add("(" & String.Join(", ", rowPlaceholders) & ")")
        Next

        If updateFields IsNot Nothing AndAlso updateFields.Length > 0 Then
            For Each col In updateFields
                ValidateIdentifier(col, "updateField")
            Next
        End If

        Dim updateColumns As List(Of String)
        If updateFields IsNot Nothing AndAlso updateFields.Length > 0 Then
            updateColumns = updateFields.Where(Function(c) c <> idField AndAlso c <> "fecham" AndAlso c <> "fecha").ToList()
        Else
            updateColumns = columns.Where(Function(c) c <> idField AndAlso c <> "fecham" AndAlso c <> "fecha").ToList()
        End If

        Dim columnList = String.Join(", ", columns)
        Dim sql = $"INSERT INTO {tableName} ({columnList}) VALUES {String.Join(", ", rows)}"

        If updateColumns.Count = 0 Then
            sql &= $" ON CONFLICT ({idField}) DO NOTHING"
        Else
            Dim updates = updateColumns.Select(Function(c) $"{c} = EXCLUDED.{c}")
            sql &= $" ON CONFLICT ({idField}) DO UPDATE SET " & String.Join(", ", updates)
        End If

        Return (sql, parameters.ToArray())
    End Function

    Private Function BuildUpdate(dataDict As Dictionary(Of String, String),
                                 tableName As String,
                                 idField As String,
                                 idValue As String,
                                 Optional preventDateAutoAssignment As Boolean = False) As (sql As String, parameters As NpgsqlParameter())
        ValidateIdentifier(tableName, "tableName")
        ValidateIdentifier(idField, "idField")

        Dim parameters As New List(Of NpgsqlParameter)
        Dim setClauses As New List(Of String)
        Dim differenceClauses As New List(Of String)

        For Each kvp In dataDict
            If kvp.Key = idField Then Continue For
            If preventDateAutoAssignment AndAlso (kvp.Key = "fecham" OrElse kvp.Key = "fecha") Then Continue For

            ValidateIdentifier(kvp.Key, "column")
            If kvp.Value Is Nothing Then
                setClauses.Add(kvp.Key & " = NULL")
                differenceClauses.Add(kvp.Key & " IS NOT NULL")
            ElseIf IsRawSqlExpression(kvp.Value) Then
                setClauses.Add(kvp.Key & " = " & kvp.Value)
                differenceClauses.Add(kvp.Key & " <> " & kvp.Value)
            Else
                Dim paramName = "@p" & parameters.Count.ToString()
                parameters.Add(MakeParameter(paramName, kvp.Value))
                setClauses.Add(kvp.Key & " = " & paramName)
                differenceClauses.Add("(" & kvp.Key & " IS NULL OR " & kvp.Key & " <> " & paramName & ")")
            End If
        Next

        Dim idParamName = "@pid"
        parameters.Add(MakeParameter(idParamName, idValue))

        Dim sql = "UPDATE " & tableName & " SET " & String.Join(", ", setClauses) &
                  " WHERE " & idField & " = " & idParamName
        If differenceClauses.Count > 0 Then
            sql &= " AND (" & String.Join(" OR ", differenceClauses) & ")"
        End If

        Return (sql, parameters.ToArray())
    End Function

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If internalClient IsNot Nothing Then
                    Try
                        internalClient.Dispose()
                    Catch : End Try
                    internalClient = Nothing
                End If
            End If
            Me.disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

End Class

End Namespace
