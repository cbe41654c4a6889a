Namespace Models
  ''' <summary>
  ''' Contiene los valores de configuración para consumir el API BelvevanFramework o Connect.
  ''' </summary>
  Public Class BelvevanClientSettings

    Public Property EndPoint As String


    Public Property APIKey As Guid


    Public Property SecretKey As String


    Public Sub New(endPoint As String, aPIKey As Guid, secretKey As String)

      ' Emptiness is checked before URL format, so a missing endpoint reports the empty-value
      ' error.
      ThrowIf_IsEmpty(endPoint, NameOf(endPoint))
      ThrowIf_IsNotUrl(endPoint, NameOf(endPoint))
      ThrowIf_IsEmpty(aPIKey, NameOf(aPIKey))
      ThrowIf_IsEmpty(secretKey, NameOf(secretKey))
      Me.EndPoint = endPoint
      ' VB names are case-insensitive, so APIKey on the right resolves to the aPIKey parameter,
      ' not the property.
      Me.APIKey = APIKey
      Me.SecretKey = secretKey

    End Sub

  End Class
End Namespace
