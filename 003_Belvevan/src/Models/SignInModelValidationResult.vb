' Lists the outcomes of validating a sign-in, each with English and Spanish text from
' MultiLanguageDescription; these descriptions use title case. Valid is zero and the default.
Imports Belvevan.Models

Namespace Models
Public Enum SignInModelValidationResult
    <MultiLanguageDescription("Valid", "Válido")>
    Valid

    <MultiLanguageDescription("Invalid Email Format", "Formato De Correo Inválido")>
    InvalidEmailFormat

    <MultiLanguageDescription("Email Too Short", "Correo Demasiado Corto")>
    EmailTooShort

    <MultiLanguageDescription("Email Too Long", "Correo Demasiado Largo")>
    EmailTooLong

    <MultiLanguageDescription("Password Missing", "Contraseña Faltante")>
    PasswordMissing

    <MultiLanguageDescription("Invalid Password", "Contraseña Inválida")>
    InvalidPassword
End Enum
End Namespace
