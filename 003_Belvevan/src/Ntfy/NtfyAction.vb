Imports Belvevan.Models
Imports System.Text.Json
Imports System.Text.Json.Serialization


Namespace Ntfy

    ''' <summary>
    ''' Represents a clickable action button that can be added to a Ntfy notification.
    ''' </summary>
    Public Class NtfyAction

        ''' <summary>
        ''' Gets or sets the action type (e.g., "view", "http").
        ''' </summary>
        <JsonPropertyName("action")>
        Public Property Action As String

        ''' <summary>
        ''' Gets or sets the action button label displayed to the user.
        ''' </summary>
        <JsonPropertyName("label")>
        Public Property Label As String

        ''' <summary>
        ''' Gets or sets the URL to open when the action button is clicked.
        ''' </summary>
        <JsonPropertyName("url")>
        Public Property Url As String

        ''' <summary>
        ''' Gets or sets whether clicking the action should close/dismiss the notification.
        ''' </summary>
        <JsonPropertyName("clear")>
        Public Property Clear As Boolean?

        ''' <summary>
        ''' Creates a view action that opens a URL in the device's app or web browser.
        ''' </summary>
        ''' <param name="label">Button label displayed to the user</param>
        ''' <param name="url">URL to open when clicked</param>
        ''' <param name="clearOnClick">Whether to dismiss notification on click</param>
        ''' <returns>Configured NtfyAction instance</returns>
        Public Shared Function CreateViewAction(label As String, url As String, Optional clearOnClick As Boolean = False) As NtfyAction
            ' Clear is always set, to False unless requested, so actions from these factories
            ' never leave it Nothing; only an action built by hand can omit it. Label and url are
            ' stored as given, without checks.
            Return New NtfyAction() With {.Action = "view", .Label = label, .Url = url, .Clear = clearOnClick}
        End Function

        ''' <summary>
        ''' Creates an HTTP action that sends a POST request to the specified URL.
        ''' </summary>
        ''' <param name="label">Button label displayed to the user</param>
        ''' <param name="url">URL to send POST request to when clicked</param>
        ''' <param name="clearOnClick">Whether to dismiss notification on click</param>
        ''' <returns>Configured NtfyAction instance</returns>
        Public Shared Function CreateHttpAction(label As String, url As String, Optional clearOnClick As Boolean = False) As NtfyAction
            ' Same shape as CreateViewAction except that Action is "http". An empty or Nothing
            ' label or url is kept as passed in.
            Return New NtfyAction() With {.Action = "http", .Label = label, .Url = url, .Clear = clearOnClick}
        End Function
    End Class
End Namespace
