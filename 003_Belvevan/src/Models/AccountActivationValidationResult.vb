' Lists the outcomes of validating an account activation, each with English and Spanish text from
' MultiLanguageDescription; Valid is zero.
Imports Belvevan.Models
Namespace Models
Public Enum AccountActivationValidationResult
    <MultiLanguageDescription("Valid", "Válido")>
    Valid

    <MultiLanguageDescription("Invalid activation process", "Proceso de activación inválido")>
    InvalidActivationProcess

    <MultiLanguageDescription("Activation code missing", "Código de activación faltante")>
    ActivationCodeMissing
End Enum
End Namespace
