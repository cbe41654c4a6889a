Namespace Database.Definitions
  ''' <summary>
  ''' Units follow the names: command timeout in seconds, retry delays in milliseconds.
  ''' </summary>
  Public Class PGClientOptions
    Public Property MaxPoolSize As Integer = 10
    Public Property MinPoolSize As Integer = 1
    Public Property CommandTimeoutSeconds As Integer = 30
    Public Property MaxRetries As Integer = 3
    Public Property RetryBaseDelayMs As Integer = 500
    Public Property RetryMaxDelayMs As Integer = 8000
    Public Property ApplicationName As String = ""
    Public Property Schema As String = ""
    Public Property UseSsl As Boolean = True
  End Class
End Namespace
