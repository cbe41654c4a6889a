' Lists the outcomes of validating a password recovery email, each with English and Spanish text;
' Valid is zero and the default.
Imports Belvevan.Models
Namespace Models
Public Enum PasswordRecoveryValidationResult
    <MultiLanguageDescription("Valid", "Válido")>
    Valid

    <MultiLanguageDescription("Email missing", "Correo faltante")>
    EmailMissing

    <MultiLanguageDescription("Invalid email format", "Formato de correo inválido")>
    InvalidEmailFormat

    <MultiLanguageDescription("Email too short", "Correo demasiado corto")>
    EmailTooShort

    <MultiLanguageDescription("Email too long", "Correo demasiado largo")>
    EmailTooLong
End Enum
End Namespace
