' Loads the settings from appsettings.json in the application's base directory, and falls back to
' the built-in defaults when that file is missing or fails to parse.
Imports System.IO
Imports System.Text.Json
Imports Serilog

Public Class AppSettings
    Public Property UpdateUrl As String = "https://storage.example/bash/desktop/update"
    Public Property CdnBaseUrl As String = "https://cdn.example/versiones"
    Public Property LauncherUpdateBaseUrl As String = "https://cdn.example/dl"

    Public Shared Function Load() As AppSettings
        Dim path = System.IO.Path.Combine(AppContext.BaseDirectory, "appsettings.json")
        If Not File.Exists(path) Then Return New AppSettings()
        Try
            ' Keys absent from the JSON keep the default URLs above, because the deserializer
            ' constructs the object first and then sets only the properties it finds.
            Return JsonSerializer.Deserialize(Of AppSettings)(File.ReadAllText(path))
        Catch ex As Exception
            Log.Warning(ex, "Failed to parse appsettings.json, using defaults.")
            Return New AppSettings()
        End Try
    End Function
End Class
