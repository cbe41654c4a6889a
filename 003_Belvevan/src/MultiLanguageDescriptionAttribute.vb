''' <summary>
''' Atributo genérico para añadir descripciones de enumerados en varios idiomas.
''' </summary>
<AttributeUsage(AttributeTargets.Field, AllowMultiple:=False, Inherited:=False)>
Public Class MultiLanguageDescriptionAttribute
    Inherits Attribute

    ''' <summary>
    ''' Set only by the constructor. AllowMultiple is False, so each enum field has at most one pair
    ''' of descriptions.
    ''' </summary>
    Private _EnglishDescription As String
    Private _SpanishDescription As String

    ''' <summary>
    ''' Descripción en Inglés del enumerado
    ''' </summary>
    Public ReadOnly Property EnglishDescription() As String
        Get
            Return _EnglishDescription
        End Get
    End Property

    ''' <summary>
    ''' Descripción en Español del enumerado
    ''' </summary>
    Public ReadOnly Property SpanishDescription() As String
        Get
            Return _SpanishDescription
        End Get
    End Property


    ''' <summary>
    ''' Constructor por defecto
    ''' </summary>
    Sub New(ByVal englishDescription As String, spanishDescription As String)
        ' Both texts are stored exactly as passed, with no null or empty check.
        _EnglishDescription = englishDescription
        _SpanishDescription = spanishDescription
    End Sub

End Class
