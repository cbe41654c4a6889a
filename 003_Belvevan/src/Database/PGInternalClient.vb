Namespace Database

''' <summary>
''' The connection under PGClient: runs its queries and statements on a pooled Npgsql data source
''' built from ConnectionString (which PGClient has already enriched with pooling, the application
''' name and the search_path), with PGClientOptions' command timeout and retries.
''' <para>Values come back as PostgreSQL's own text for each type ("t"/"f", "2024-01-31 10:00:00"…),
''' the same text on both read paths. SQL NULL comes back as Nothing on both paths, as PGClient's
''' inserts and updates write a Nothing value as NULL, so a row read and written back is unchanged.</para>
''' <para>Retries: a transient failure (the server cannot be reached, drops or breaks the connection,
''' or is shutting down) is retried up to MaxRetries times, after RetryBaseDelayMs doubled on each
''' retry and capped at RetryMaxDelayMs. SQL errors, and a statement that ran out of time (it would
''' again), are thrown at once.</para>
''' </summary>
Friend Class PGInternalClient
    Implements IDisposable

    Private ReadOnly _options As Definitions.PGClientOptions
    Private _connectionString As String = ""
    Private _dataSource As Npgsql.NpgsqlDataSource
    Private disposedValue As Boolean

    Public Sub New(options As Definitions.PGClientOptions)
        _options = If(options, New Definitions.PGClientOptions())
    End Sub

    ''' <summary>The schema PGClient works in; ConnectionString's search_path already applies it.</summary>
    Public Property DefaultSchema As String = ""

    Public Property ConnectionString As String
        Get
            Return _connectionString
        End Get
        Set(value As String)
            _dataSource?.Dispose()
            _connectionString = value
            Dim builder As New Npgsql.NpgsqlDataSourceBuilder(value)
            ' Every command and COPY export of the data source takes this timeout.
            builder.ConnectionStringBuilder.CommandTimeout = _options.CommandTimeoutSeconds
            _dataSource = builder.Build()
        End Set
    End Property

    ''' <summary>True from the moment a connection string is set until Dispose.</summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _dataSource IsNot Nothing AndAlso Not disposedValue
        End Get
    End Property

    ' ------------------------------------------------------------------ '
    '  Reading                                                             '
    ' ------------------------------------------------------------------ '

    ''' <summary>
    ''' Runs a query and returns every value, row by row.
    ''' </summary>
    ''' <param name="receiveColumns">Also fill ColumnMappings/ColumnMappingsByID (the plain path only:
    ''' COPY text carries no column names). Both are empty, never Nothing, otherwise.</param>
    ''' <param name="copyText">Run the query as COPY (…) TO STDOUT in text format and un-escape its
    ''' fields (ReadValue, ReadCopy and ReadModel), instead of a plain reader.</param>
    ''' <param name="optimizeMemory">Equal values of the result share one string, and the plain
    ''' reader runs with SequentialAccess (a row's columns are not buffered together).</param>
    Public Function ExecuteReader(sql As String, receiveColumns As Boolean, copyText As Boolean, optimizeMemory As Boolean) As Definitions.PGResult
        Return WithRetry(
            Function()
                Using conn = _dataSource.OpenConnection()
                    If copyText Then
                        Using text = conn.BeginTextExport(CopySql(sql))
                            Dim lines As New List(Of String)
                            Dim line = text.ReadLine()
                            While line IsNot Nothing
                                lines.Add(line)
                                line = text.ReadLine()
                            End While
                            Return FromCopyLines(sql, lines, optimizeMemory)
                        End Using
                    End If

                    Using cmd = NewQuery(sql, conn),
                          reader = cmd.ExecuteReader(ReaderBehavior(optimizeMemory))
                        Dim result = NewResult(sql, reader, receiveColumns)
                        Dim values As New List(Of String)
                        While reader.Read()
                            For i = 0 To reader.FieldCount - 1
                                values.Add(If(reader.IsDBNull(i), Nothing, reader.GetString(i)))
                            Next
                            result.ResultCount += 1
                        End While
                        Return Finish(result, values.ToArray(), optimizeMemory)
                    End Using
                End Using
            End Function)
    End Function

    Public Function ExecuteReaderAsync(sql As String, receiveColumns As Boolean, copyText As Boolean, optimizeMemory As Boolean) As Task(Of Definitions.PGResult)
        Return WithRetryAsync(
            Async Function()
                Using conn = Await _dataSource.OpenConnectionAsync()
                    If copyText Then
                        Using text = Await conn.BeginTextExportAsync(CopySql(sql))
                            Dim lines As New List(Of String)
                            Dim line = Await text.ReadLineAsync()
                            While line IsNot Nothing
                                lines.Add(line)
                                line = Await text.ReadLineAsync()
                            End While
                            Return FromCopyLines(sql, lines, optimizeMemory)
                        End Using
                    End If

                    Using cmd = NewQuery(sql, conn),
                          reader = Await cmd.ExecuteReaderAsync(ReaderBehavior(optimizeMemory))
                        Dim result = NewResult(sql, reader, receiveColumns)
                        Dim values As New List(Of String)
                        While Await reader.ReadAsync()
                            For i = 0 To reader.FieldCount - 1
                                values.Add(If(Await reader.IsDBNullAsync(i), Nothing, reader.GetString(i)))
                            Next
                            result.ResultCount += 1
                        End While
                        Return Finish(result, values.ToArray(), optimizeMemory)
                    End Using
                End Using
            End Function)
    End Function

    ' ------------------------------------------------------------------ '
    '  Statements                                                          '
    ' ------------------------------------------------------------------ '

    ''' <summary>Runs a statement; parameters may be Nothing. Returns the rows affected.</summary>
    Public Function ExecuteNonQuery(sql As String, parameters As Npgsql.NpgsqlParameter()) As Integer
        Return WithRetry(
            Function()
                Using conn = _dataSource.OpenConnection(), cmd = NewStatement(sql, conn, parameters)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Function)
    End Function

    Public Function ExecuteNonQueryAsync(sql As String, parameters As Npgsql.NpgsqlParameter()) As Task(Of Integer)
        Return WithRetryAsync(
            Async Function()
                Using conn = Await _dataSource.OpenConnectionAsync(), cmd = NewStatement(sql, conn, parameters)
                    Return Await cmd.ExecuteNonQueryAsync()
                End Using
            End Function)
    End Function

    ' ------------------------------------------------------------------ '
    '  Helpers                                                             '
    ' ------------------------------------------------------------------ '

    ''' <summary>A trailing ";" would end the query inside COPY's parentheses; a trailing comment is
    ''' kept off the closing one by the line break.</summary>
    Private Shared Function CopySql(sql As String) As String
        Return "COPY (" & sql.TrimEnd().TrimEnd(";"c) & vbLf & ") TO STDOUT"
    End Function

    ''' <summary>Every column comes back as the server's text (see the class comment).</summary>
    Private Shared Function NewQuery(sql As String, conn As Npgsql.NpgsqlConnection) As Npgsql.NpgsqlCommand
        Return New Npgsql.NpgsqlCommand(sql, conn) With {.AllResultTypesAreUnknown = True}
    End Function

    ''' <summary>A retry runs a new command, and a parameter belongs to one command at a time: each
    ''' command gets copies.</summary>
    Private Shared Function NewStatement(sql As String, conn As Npgsql.NpgsqlConnection, parameters As Npgsql.NpgsqlParameter()) As Npgsql.NpgsqlCommand
        Dim cmd As New Npgsql.NpgsqlCommand(sql, conn)
        If parameters IsNot Nothing Then
            For Each p In parameters
                cmd.Parameters.Add(p.Clone())
            Next
        End If
        Return cmd
    End Function

    Private Shared Function ReaderBehavior(optimizeMemory As Boolean) As System.Data.CommandBehavior
        Return If(optimizeMemory, System.Data.CommandBehavior.SequentialAccess, System.Data.CommandBehavior.Default)
    End Function

    Private Shared Function NewResult(sql As String, reader As Npgsql.NpgsqlDataReader, receiveColumns As Boolean) As Definitions.PGResult
        Dim result As New Definitions.PGResult With {
            .SQLQuery = sql,
            .ColumnCount = reader.FieldCount,
            .ColumnMappings = New Dictionary(Of String, Definitions.PGColumn),
            .ColumnMappingsByID = New Dictionary(Of Integer, Definitions.PGColumn)
        }
        If receiveColumns Then
            For i = 0 To reader.FieldCount - 1
                Dim column As New Definitions.PGColumn With {.ColumnName = reader.GetName(i), .ID = i + 1}
                ' A repeated column name keeps its first column, as PGBatchResult.ToDictionary does.
                result.ColumnMappings.TryAdd(column.ColumnName, column)
                result.ColumnMappingsByID.Add(column.ID, column)
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' COPY text: one line per row, fields split on tabs. A field that is exactly \N is NULL
    ''' (Nothing); the others go through PgEscapeRemover, which takes no Nothing entries and would
    ''' drop the \N of a NULL in a field that holds a \\, so NULLs are set apart first.
    ''' </summary>
    Private Shared Function FromCopyLines(sql As String, lines As List(Of String), optimizeMemory As Boolean) As Definitions.PGResult
        Dim result As New Definitions.PGResult With {
            .SQLQuery = sql,
            .ResultCount = lines.Count,
            .ColumnCount = If(lines.Count = 0, 0, lines(0).Split(ControlChars.Tab).Length),
            .ColumnMappings = New Dictionary(Of String, Definitions.PGColumn),
            .ColumnMappingsByID = New Dictionary(Of Integer, Definitions.PGColumn)
        }
        Dim values As New List(Of String)(lines.Count * result.ColumnCount)
        Dim nulls As New List(Of Integer)
        For Each line In lines
            For Each field In line.Split(ControlChars.Tab)
                If field = "\N" Then
                    nulls.Add(values.Count)
                    field = ""
                End If
                values.Add(field)
            Next
        Next
        Dim data = values.ToArray()
        Dim remover As New Definitions.PgEscapeRemover(data)
        remover.Process()
        For Each i In nulls
            data(i) = Nothing
        Next
        Return Finish(result, data, optimizeMemory)
    End Function

    Private Shared Function Finish(result As Definitions.PGResult, data As String(), optimizeMemory As Boolean) As Definitions.PGResult
        result.Data = data
        If optimizeMemory Then
            Dim seen As New HashSet(Of String)
            For i = 0 To result.Data.Length - 1
                Dim same As String = Nothing
                If result.Data(i) Is Nothing Then Continue For
                If seen.TryGetValue(result.Data(i), same) Then result.Data(i) = same Else seen.Add(result.Data(i))
            Next
        End If
        Return result
    End Function

    ' ------------------------------------------------------------------ '
    '  Retries                                                             '
    ' ------------------------------------------------------------------ '

    Private Function WithRetry(Of T)(work As Func(Of T)) As T
        Dim attempt = 0
        Do
            Try
                Return work()
            Catch ex As Npgsql.NpgsqlException When attempt < _options.MaxRetries AndAlso IsTransient(ex)
                attempt += 1
            End Try
            Threading.Thread.Sleep(RetryDelayMs(attempt))
        Loop
    End Function

    Private Async Function WithRetryAsync(Of T)(work As Func(Of Task(Of T))) As Task(Of T)
        Dim attempt = 0
        Do
            Try
                Return Await work()
            Catch ex As Npgsql.NpgsqlException When attempt < _options.MaxRetries AndAlso IsTransient(ex)
                attempt += 1
            End Try
            Await Task.Delay(RetryDelayMs(attempt))
        Loop
    End Function

    ''' <summary>From the server, class 08 (connection exception) and 57P (admin/crash shutdown, cannot
    ''' connect now, idle session timeout): any other server error is the SQL's own. Else Npgsql's own
    ''' I/O and socket failures, but not a command timeout.</summary>
    Private Shared Function IsTransient(ex As Npgsql.NpgsqlException) As Boolean
        Dim serverError = TryCast(ex, Npgsql.PostgresException)
        If serverError Is Nothing Then Return ex.IsTransient AndAlso Not TypeOf ex.InnerException Is TimeoutException
        Return serverError.SqlState.StartsWith("08") OrElse serverError.SqlState.StartsWith("57P")
    End Function

    ''' <summary>RetryBaseDelayMs, doubled on each further retry, at most RetryMaxDelayMs.</summary>
    Private Function RetryDelayMs(attempt As Integer) As Integer
        Return CInt(Math.Min(_options.RetryBaseDelayMs * Math.Pow(2, attempt - 1), _options.RetryMaxDelayMs))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not disposedValue Then
            _dataSource?.Dispose()
            disposedValue = True
        End If
    End Sub

End Class

End Namespace
