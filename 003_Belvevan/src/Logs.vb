Imports Serilog
Imports Serilog.Core
Imports Serilog.Events

''' <summary>
''' The library's logger: a thin layer over Serilog's static Log. Initialize sends the events to a
''' daily file; SetLoggingLevel moves the minimum level at any time.
''' </summary>
Public Module Logs

    Private ReadOnly LevelSwitch As New LoggingLevelSwitch(LogEventLevel.Information)

    ''' <summary>Writes the log to <paramref name="path"/> (relative to the program's folder), one file a day.</summary>
    Public Sub Initialize(path As String)
        Dim file = IO.Path.Combine(AppContext.BaseDirectory, path.Replace("\"c, IO.Path.DirectorySeparatorChar))
        Log.Logger = New LoggerConfiguration() _
            .MinimumLevel.ControlledBy(LevelSwitch) _
            .WriteTo.File(file, rollingInterval:=RollingInterval.Day) _
            .CreateLogger()
    End Sub

    Public Sub SetLoggingLevel(level As LogEventLevel)
        LevelSwitch.MinimumLevel = level
    End Sub

    Public Sub [Error](ex As Exception, messageTemplate As String, ParamArray propertyValues() As Object)
        Log.Error(ex, messageTemplate, propertyValues)
    End Sub

End Module
