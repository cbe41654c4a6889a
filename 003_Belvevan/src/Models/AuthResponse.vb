' Maps the JSON body of an authentication reply onto typed properties through System.Text.Json,
' binding short lowercase keys such as "tcpdir" or "lickw" to descriptive property names.
' Deserialization matches on these attribute names, so renaming a property is harmless but
' changing a key breaks the binding.
Imports System.Text.Json.Serialization

Namespace Models


  ''' <summary>
  ''' Datos devueltos al par de autenticación.
  ''' </summary>
  Public Class AuthResponse


    <JsonPropertyName("tcpdir")>
    Public Property TcpDir As String


    <JsonPropertyName("tcppass")>
    Public Property TcpPass As String


    <JsonPropertyName("conkw")>
    Public Property TenantConnectionKeyword As String


    <JsonPropertyName("useremail")>
    Public Property UserEmail As String


    <JsonPropertyName("lickw")>
    Public Property TentantLicenseKeyword As String


    <JsonPropertyName("licserie")>
    Public Property LicSerie As String


    <JsonPropertyName("terminalurl")>
    Public Property TerminalUrl As String


    <JsonPropertyName("apiendpoint")>
    Public Property ApiEndpoint As String


    ''' <summary>
    ''' Version and Revision are Integer, so the JSON must carry numbers for them; with default
    ''' options a quoted value fails deserialization.
    ''' </summary>
    <JsonPropertyName("version")>
    Public Property Version As Integer


    <JsonPropertyName("revision")>
    Public Property Revision As Integer


    <JsonPropertyName("versionid")>
    Public Property VersionId As String


    <JsonPropertyName("doblefactor")>
    Public Property TwoFactor As String


    <JsonPropertyName("licid")>
    Public Property LicId As String


    <JsonPropertyName("userid")>
    Public Property UserId As String


  End Class
End Namespace
