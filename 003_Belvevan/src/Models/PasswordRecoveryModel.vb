' Holds a password recovery request, validates only its email, and carries result messages and a
' generated code back to the caller.
Namespace Models

  Public Class PasswordRecoveryModel

    Public Property UserEmail As String


    Public Property Code As String


    ''' <summary>
    ''' Code is not examined here. Format is checked before length, so an invalid short value
    ''' reports InvalidEmailFormat.
    ''' </summary>
    Public Function GetValidationReason() As PasswordRecoveryValidationResult

      If String.IsNullOrEmpty(UserEmail) Then

        Return PasswordRecoveryValidationResult.EmailMissing

      ElseIf UserEmail.IsEmail = False Then

        Return PasswordRecoveryValidationResult.InvalidEmailFormat

      ElseIf UserEmail.Length < 3 Then

        Return PasswordRecoveryValidationResult.EmailTooShort

      ElseIf UserEmail.Length > 50 Then

        Return PasswordRecoveryValidationResult.EmailTooLong

      End If


      Return PasswordRecoveryValidationResult.Valid

    End Function


    Public Property Return_SuccessMessages As List(Of String)


    Public Property Return_ErrorMessages As List(Of String)


    Public Property Return_GeneratedCode As String


    Public Sub New()

    End Sub

  End Class
End Namespace
