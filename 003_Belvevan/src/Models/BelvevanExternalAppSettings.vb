' Builds an external application's id and token either from a vault's parameter dictionary or from
' values passed in directly, and rejects bad configuration with exceptions at construction.
Namespace Models
  ''' <summary>
  ''' Contiene valores de conexión de una aplicación externa.
  ''' </summary>
  Public Class BelvevanExternalAppSettings


    Public Property AppId As Guid


    Public Property AppToken As String


    ''' <summary>
    ''' Checks run in order: a null vault, then empty parameters, then both keys present, then the
    ''' shape of each value. The first failure throws, so the properties are assigned only when
    ''' every check passes.
    ''' </summary>
    Public Sub New(vault As Belvevan.Vault.VaultData)

      ThrowIf_IsNull(vault, NameOf(vault))

      'Validate that we've got parameters.
      '----------------------------------------------------
      If IsEmpty(vault.Parameters) = True Then

        Throw New InvalidOperationException("Vault parameters are empty. Application cannot start without configuration.")

      End If
      '------------------------------------------------------------------

      'Validate that required parameters exists.
      '-----------------------------------------------------------
      If vault.Parameters.ContainsKey("BELVEVAN_APPID") = False Then

        Throw New KeyNotFoundException($"Missing required parameter: BELVEVAN_APPID.")

      End If

      If vault.Parameters.ContainsKey("BELVEVAN_APPTOKEN") = False Then

        Throw New KeyNotFoundException($"Missing required parameter: BELVEVAN_APPTOKEN.")

      End If

      If vault.Parameters("BELVEVAN_APPID").IsGUID() = False Then

        Throw New FormatException($"BELVEVAN_APPID parameter is not a valid GUID.")

      End If

      ' The token must not parse as a GUID, while the id must, so the two values cannot be swapped
      ' without the constructor throwing.
      If vault.Parameters("BELVEVAN_APPTOKEN").IsGUID() Then

        Throw New FormatException($"BELVEVAN_APPTOKEN parameter should not be a GUID.")

      End If

      AppId = vault.Read("BELVEVAN_APPID").ToGUID()
      AppToken = vault.Read("BELVEVAN_APPTOKEN")

    End Sub

    ''' <summary>
    ''' This overload only rejects empty values and skips the GUID-shape rule on the token that the
    ''' vault path enforces.
    ''' </summary>
    Public Sub New(appId As Guid, appToken As String)
      ThrowIf_IsEmpty(appId, NameOf(appId))
      ThrowIf_IsEmpty(appToken, NameOf(appToken))

      Me.AppId = appId
      Me.AppToken = appToken
    End Sub

  End Class
End Namespace
