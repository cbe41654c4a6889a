' Holds the sign-up form data for a temporary user account and checks it in two ways:
' DataAnnotations attributes for framework-driven validation, and an explicit method that applies
' stricter rules in a fixed order. That method returns only the first failing reason. The Return_
' properties are not set by the validation and carry the created account's id and code back to the
' caller.
Imports System.ComponentModel.DataAnnotations

Namespace Models

  ''' <summary>
  ''' Representa los datos necesarios para crear una cuenta de usuario temporal.
  ''' </summary>
  Public Class AccountCreationModel

    <Required(ErrorMessage:="Se requiere indicar en el campo de nombre su nombre o el de su empresa."), StringLength(50)>
    <Display(Name:="Nombre", Description:="Su nombre.")>
    Public Property UserName As String


    <Required(ErrorMessage:="Se requiere indicar en el campo de identificación el usuario o el correo electrónico."), StringLength(50)>
    <Display(Name:="Identificador", Description:="Correo electrónico o nombre de usuario.")>
    Public Property UserEmail As String


    <Required(ErrorMessage:="Se requiere indicar la contraseña.")>
    <Display(Name:="Contraseña")>
    Public Property UserPassword As String


    <Required(ErrorMessage:="Se requiere indicar repetir contraseña.")>
    <Display(Name:="Repetir Contraseña")>
    Public Property UserConfirmPassword As String


    ''' <summary>
    ''' Each check returns at once, so later fields are never inspected once an earlier one fails.
    ''' For example, UserName "Al" yields NameTooShort even if the email and passwords are also
    ''' wrong.
    ''' </summary>
    Public Function GetValidationReason(Optional allowMore As Boolean = False) As AccountCreationValidationResult

      If String.IsNullOrEmpty(UserName) Then
        Return AccountCreationValidationResult.NameRequired
      End If

      ' Length is read only after the empty check above has returned for Nothing or "", so these
      ' lengths cannot throw on a missing name.
      If UserName.Length < 3 Then
        Return AccountCreationValidationResult.NameTooShort
      End If

      If UserName.Length > 50 Then
        Return AccountCreationValidationResult.NameTooLong
      End If

      If String.IsNullOrEmpty(UserEmail) Then
        Return AccountCreationValidationResult.IdentifierRequired
      End If

      ' Format is tested before length, so a malformed value such as "ab" reports
      ' InvalidEmailFormat rather than EmailTooShort.
      If Not UserEmail.IsEmail Then
        Return AccountCreationValidationResult.InvalidEmailFormat
      End If

      If UserEmail.Length < 3 Then
        Return AccountCreationValidationResult.EmailTooShort
      End If

      If UserEmail.Length > 50 Then
        Return AccountCreationValidationResult.EmailTooLong
      End If

      If String.IsNullOrEmpty(UserPassword) Then
        Return AccountCreationValidationResult.PasswordRequired
      End If

      If String.IsNullOrEmpty(UserConfirmPassword) Then
        Return AccountCreationValidationResult.ConfirmPasswordRequired
      End If

      ' Only UserPassword is held to the 4 to 40 inclusive range, after both fields are known to
      ' be present. A mismatch is checked last, so "abc" with confirmation "abcd" returns
      ' PasswordTooShort.
      If UserPassword.Length < 4 Then
        Return AccountCreationValidationResult.PasswordTooShort
      End If

      If UserPassword.Length > 40 Then
        Return AccountCreationValidationResult.PasswordTooLong
      End If

      If UserPassword <> UserConfirmPassword Then
        Return AccountCreationValidationResult.PasswordsDoNotMatch
      End If

      Return AccountCreationValidationResult.Valid
    End Function


    Public Property Return_TemporaryAccountId As Guid


    Public Property Return_ValidationCode As String


  End Class




End Namespace
