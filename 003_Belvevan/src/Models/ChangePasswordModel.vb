' Holds a password reset request and reports the first rule it breaks, ending with a complexity
' check tied to the user's email.
Namespace Models

  Public Class ChangePasswordModel

    Public Property ResetToken As String


    Public Property UserEmail As String


    Public Property Password As String


    Public Property ConfirmPassword As String

    ''' <summary>
    ''' Presence and the 4 to 40 length range are checked before the match. Complexity runs last, so
    ''' a short password reports PasswordTooShort and not PasswordComplexityFail.
    ''' </summary>
    Public Function ValidatePasswordChange() As ChangePasswordValidationResult

      If String.IsNullOrEmpty(Password) Then
        Return ChangePasswordValidationResult.PasswordEmpty
      End If

      If String.IsNullOrEmpty(ConfirmPassword) Then
        Return ChangePasswordValidationResult.ConfirmPasswordEmpty
      End If

      If Password.Length < 4 Then
        Return ChangePasswordValidationResult.PasswordTooShort
      End If

      If Password.Length > 40 Then
        Return ChangePasswordValidationResult.PasswordTooLong
      End If

      If Password <> ConfirmPassword Then
        Return ChangePasswordValidationResult.PasswordsDoNotMatch
      End If

      ' Any non-empty text returned by ValidatePassword counts as a complexity failure.
      If Password.ValidatePassword(UserEmail, LenguajeE.Spanish) = "" Then
        Return ChangePasswordValidationResult.Valid
      Else
        Return ChangePasswordValidationResult.PasswordComplexityFail
      End If

    End Function

  End Class
End Namespace
