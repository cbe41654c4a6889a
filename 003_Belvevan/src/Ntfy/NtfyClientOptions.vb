Imports Belvevan.Models
Namespace Ntfy
    ''' <summary>
    ''' Configuration options for the Ntfy client, including server URL and authentication.
    ''' </summary>
    Public Class NtfyClientOptions

        ''' <summary>
        ''' Gets or sets the Ntfy server URL (e.g., "https://ntfy.sh").
        ''' </summary>
        Public Property ServerUrl As String

        ''' <summary>
        ''' Gets or sets the optional Access Token for authenticated requests.
        ''' </summary>
        Public Property AccessToken As String

        ''' <summary>
        ''' Gets or sets the default topic to use when none is specified in the request.
        ''' </summary>
        Public Property DefaultTopic As String

        ''' <summary>
        ''' Gets or sets the default notification priority level.
        ''' </summary>
        Public Property DefaultPriority As NtfyPriority = NtfyPriority.Default

        ''' <summary>
        ''' Gets or sets the default icon URL for notifications that don't specify one.
        ''' </summary>
        Public Property DefaultIcon As String = "https://cdn.platform.example/ico.png"

        ''' <summary>
        ''' Gets or sets the HTTP request timeout for API calls.
        ''' </summary>
        Public Property Timeout As TimeSpan = TimeSpan.FromSeconds(30)
    End Class

End Namespace
