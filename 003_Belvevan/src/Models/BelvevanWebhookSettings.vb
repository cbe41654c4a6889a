Namespace Models
  ''' <summary>
  ''' Contiene los valores de configuración para escuchar eventos del BelvevanCore.
  ''' </summary>
  Public Class BelvevanWebhookSettings

    Public Property EndPoint As String


    Public Property Token As String


    Public Sub New(endPoint As String, token As String)

      ' Emptiness is checked before URL format; the token only has to be non-empty.
      ThrowIf_IsEmpty(endPoint, NameOf(endPoint))
      ThrowIf_IsNotUrl(endPoint, NameOf(endPoint))
      ThrowIf_IsEmpty(token, NameOf(token))
      Me.EndPoint = endPoint
      Me.Token = token

    End Sub

  End Class
End Namespace
