' Lists the outcomes of validating a password change, each with English and Spanish text from
' MultiLanguageDescription. Valid is zero and the default, and the rest count upward in
' declaration order.
Imports Belvevan.Models
Namespace Models
Public Enum ChangePasswordValidationResult
    <MultiLanguageDescription("Valid", "Válido")>
    Valid

    <MultiLanguageDescription("Password empty", "Contraseña vacía")>
    PasswordEmpty

    <MultiLanguageDescription("Confirm password empty", "Confirmación de contraseña vacía")>
    ConfirmPasswordEmpty

    <MultiLanguageDescription("Password too short", "Contraseña demasiado corta")>
    PasswordTooShort

    <MultiLanguageDescription("Password too long", "Contraseña demasiado larga")>
    PasswordTooLong

    <MultiLanguageDescription("Passwords do not match", "Las contraseñas no coinciden")>
    PasswordsDoNotMatch

    ''' <summary>
    ''' PasswordComplexityFail is a separate outcome from the length checks above it.
    ''' </summary>
    <MultiLanguageDescription("Password complexity fail", "Fallo en la complejidad de la contraseña")>
    PasswordComplexityFail

End Enum
End Namespace
