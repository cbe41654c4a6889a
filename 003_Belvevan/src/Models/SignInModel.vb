' Holds sign-in credentials, validates them in a fixed order, and exposes response messages,
' selectable locations and session details for the caller.
Namespace Models


  Public Class SignInModel


    Public Property UserEmail As String


    Public Property Password As String


    ''' <summary>
    ''' Verifica si los datos de inicio de sesión son válidos.
    ''' </summary>
    Public Function ValidateInput() As SignInModelValidationResult


      ' A missing email and a malformed one both report InvalidEmailFormat, because the result has
      ' no separate missing-email reason.
      If String.IsNullOrEmpty(UserEmail) Then
        Return SignInModelValidationResult.InvalidEmailFormat
      End If

      If UserEmail.IsEmail = False Then
        Return SignInModelValidationResult.InvalidEmailFormat
      End If


      If UserEmail.Length < 3 Then
        Return SignInModelValidationResult.EmailTooShort
      End If


      If UserEmail.Length > 50 Then
        Return SignInModelValidationResult.EmailTooLong
      End If

      If String.IsNullOrEmpty(Password) Then
        Return SignInModelValidationResult.PasswordMissing
      End If

      ' The password must pass the same complexity rule used for changes, so any message returned
      ' makes the input InvalidPassword before any credential check.
      Dim vresult = Password.ValidatePassword(UserEmail, LenguajeE.Spanish)

      If String.IsNullOrEmpty(vresult) = False Then
        Return SignInModelValidationResult.InvalidPassword
      End If

      Return SignInModelValidationResult.Valid
    End Function


    Public Property ResponseSuccessMessages As List(Of String)


    Public Property ResponseErrorMessages As List(Of String)


    Public Property ResponseLocationsToSelect As Dictionary(Of Guid, String)


    Public Property SessionDetails As BelvevanUserSessionDTO


    Public Sub New()

    End Sub

  End Class
End Namespace
