' Lists the outcomes of validating a new account's name, identifier, email and password fields,
' each carrying English and Spanish text through MultiLanguageDescription. Valid is declared first
' without a value, so it is zero and the enum's default. Later members take consecutive values in
' declaration order, so inserting one mid-list shifts the number of every member after it.
Imports Belvevan.Models
Namespace Models
Public Enum AccountCreationValidationResult
    <MultiLanguageDescription("Valid", "Válido")>
    Valid

    <MultiLanguageDescription("Name required", "Nombre requerido")>
    NameRequired

    <MultiLanguageDescription("Name too short", "Nombre demasiado corto")>
    NameTooShort

    <MultiLanguageDescription("Name too long", "Nombre demasiado largo")>
    NameTooLong

    <MultiLanguageDescription("Identifier required", "Identificador requerido")>
    IdentifierRequired

    <MultiLanguageDescription("Invalid email format", "Formato de correo inválido")>
    InvalidEmailFormat

    <MultiLanguageDescription("Email too short", "Correo demasiado corto")>
    EmailTooShort

    <MultiLanguageDescription("Email too long", "Correo demasiado largo")>
    EmailTooLong

    <MultiLanguageDescription("Plus symbol not allowed", "Símbolo '+' no permitido")>
    PlusSymbolNotAllowed

    <MultiLanguageDescription("Password required", "Contraseña requerida")>
    PasswordRequired

    <MultiLanguageDescription("Confirm password required", "Confirmación de contraseña requerida")>
    ConfirmPasswordRequired

    <MultiLanguageDescription("Password too short", "Contraseña demasiado corta")>
    PasswordTooShort

    <MultiLanguageDescription("Password too long", "Contraseña demasiado larga")>
    PasswordTooLong

    ''' <summary>
    ''' PasswordsDoNotMatch is last, so adding new outcomes after it leaves every existing value
    ''' unchanged.
    ''' </summary>
    <MultiLanguageDescription("Passwords do not match", "Las contraseñas no coinciden")>
    PasswordsDoNotMatch

End Enum
End Namespace
