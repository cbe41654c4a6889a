Namespace Models

  ''' <summary>
  ''' Representa los datos necesarios para activar una cuenta temporal.
  ''' </summary>
  Public Class AccountActivationModel


    Public Property TemporaryAccountId As Guid


    Public Property ActivationCode As String


    Public Property Return_EntityId As String


    Public Property Return_Identifier As String


    ''' <summary>
    ''' Valida el modelo <see cref="AccountActivationModel"/> para la activación de cuenta.
    ''' </summary>
    ''' <returns>
    ''' Un valor de <see cref="AccountActivationValidationResult"/> que indica el resultado de la validación:
    ''' <list type="bullet">
    ''' <item><description><see cref="AccountActivationValidationResult.ActivationCodeMissing"/>: El código de activación está vacío.</description></item>
    ''' <item><description><see cref="AccountActivationValidationResult.InvalidActivationProcess"/>: El identificador de la cuenta temporal no es válido.</description></item>
    ''' <item><description><see cref="AccountActivationValidationResult.Valid"/>: La validación se completó con éxito.</description></item>
    ''' </list>
    ''' </returns>
    ''' <remarks>
    ''' Realiza las siguientes verificaciones:
    ''' <list type="bullet">
    ''' <item><description>Valida que el código de activación no esté vacío.</description></item>
    ''' <item><description>Valida que el identificador de la cuenta temporal no sea un GUID vacío.</description></item>
    ''' </list>
    ''' </remarks>
    Public Function GetValidationReason() As AccountActivationValidationResult

      ' The empty GUID check runs first, so a request with no account id reports
      ' InvalidActivationProcess even when the activation code is missing too.
      If TemporaryAccountId = Guid.Empty Then

        Return AccountActivationValidationResult.InvalidActivationProcess

      ElseIf String.IsNullOrEmpty(ActivationCode) Then

        ' IsNullOrEmpty does not trim, so a code made only of spaces gets past this check.
        Return AccountActivationValidationResult.ActivationCodeMissing

      End If

      ' Only the id and code are checked; the Return_ properties play no part in validation.
      Return AccountActivationValidationResult.Valid
    End Function

  End Class
End Namespace
