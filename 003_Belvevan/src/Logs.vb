Imports Serilog
Imports Serilog.Core
Imports Serilog.Events
Imports Serilog.Parsing

''' <summary>
''' The library's logger: a thin layer over Serilog's static Log. Initialize sends the events to a
''' daily file; SetLoggingLevel moves the minimum level at any time. The other members take a
''' Serilog message template and its values; values the template has no place for are kept with
''' the event as "Args", so an object passed after a plain text (the API call report) is not lost.
''' </summary>
Public Module Logs

    Private ReadOnly LevelSwitch As New LoggingLevelSwitch(LogEventLevel.Information)
    Private ReadOnly Parser As New MessageTemplateParser()

    ''' <summary>
    ''' Writes the log to <paramref name="path"/> (relative to the program's folder), one file a day;
    ''' each line ends with the event's other properties (its "Args", the request's correlation id).
    ''' </summary>
    Public Sub Initialize(path As String)
        Dim file = IO.Path.Combine(AppContext.BaseDirectory, path.Replace("\"c, IO.Path.DirectorySeparatorChar))
        Log.Logger = New LoggerConfiguration() _
            .MinimumLevel.ControlledBy(LevelSwitch) _
            .Enrich.FromLogContext() _
            .WriteTo.File(file, rollingInterval:=RollingInterval.Day,
                          outputTemplate:="{Timestamp:yyyy-MM-dd HH:mm:ss.fff zzz} [{Level:u3}] {Message:lj} {Properties:j}{NewLine}{Exception}") _
            .CreateLogger()
    End Sub

    Public Sub SetLoggingLevel(level As LogEventLevel)
        LevelSwitch.MinimumLevel = level
    End Sub

    Public Sub Verbose(messageTemplate As String, ParamArray propertyValues() As Object)
        Write(LogEventLevel.Verbose, Nothing, messageTemplate, propertyValues)
    End Sub

    Public Sub Debug(messageTemplate As String, ParamArray propertyValues() As Object)
        Write(LogEventLevel.Debug, Nothing, messageTemplate, propertyValues)
    End Sub

    Public Sub Debug(ex As Exception, messageTemplate As String, ParamArray propertyValues() As Object)
        Write(LogEventLevel.Debug, ex, messageTemplate, propertyValues)
    End Sub

    Public Sub Warning(messageTemplate As String, ParamArray propertyValues() As Object)
        Write(LogEventLevel.Warning, Nothing, messageTemplate, propertyValues)
    End Sub

    Public Sub Warning(ex As Exception, messageTemplate As String, ParamArray propertyValues() As Object)
        Write(LogEventLevel.Warning, ex, messageTemplate, propertyValues)
    End Sub

    Public Sub [Error](messageTemplate As String, ParamArray propertyValues() As Object)
        Write(LogEventLevel.Error, Nothing, messageTemplate, propertyValues)
    End Sub

    Public Sub [Error](ex As Exception, messageTemplate As String, ParamArray propertyValues() As Object)
        Write(LogEventLevel.Error, ex, messageTemplate, propertyValues)
    End Sub

    Private Sub Write(level As LogEventLevel, ex As Exception, messageTemplate As String, propertyValues() As Object)
        Dim logger = Log.Logger
        If Not logger.IsEnabled(level) Then Return
        Dim values = If(propertyValues, Array.Empty(Of Object)())
        Dim places = Parser.Parse(messageTemplate).Tokens.OfType(Of PropertyToken)().Count()
        If values.Length > places Then
            Dim extra = values.Skip(places).ToArray()
            logger = logger.ForContext("Args", If(extra.Length = 1, extra(0), extra), destructureObjects:=True)
            values = values.Take(places).ToArray()
        End If
        logger.Write(level, ex, messageTemplate, values)
    End Sub

    ''' <summary>
    ''' Times a block: Using Logs.BeginMeasure("name") … End Using writes a Debug event with the
    ''' block's name and its milliseconds when the block ends.
    ''' </summary>
    Public Function BeginMeasure(name As String) As IDisposable
        Return New Measure(name)
    End Function

    Private NotInheritable Class Measure
        Implements IDisposable

        Private ReadOnly _name As String
        Private ReadOnly _watch As Stopwatch = Stopwatch.StartNew()
        Private _done As Boolean

        Public Sub New(name As String)
            _name = name
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _done Then Return
            _done = True
            Debug("{Measure} took {ElapsedMs} ms", _name, _watch.Elapsed.TotalMilliseconds)
        End Sub
    End Class

End Module
