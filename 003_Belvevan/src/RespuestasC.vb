''' <summary>
''' Contendrá las respuestas de las preguntas necesarias para la ejecución de la expresión
''' </summary>
Public Class RespuestasC
    ''' <summary>
    ''' Diccionario de respuestas. Formado por KEY: Etiqueta, VALUE: Respuesta
    ''' </summary>
    Public Respuestas As New Dictionary(Of String, String)

    ''' <summary>
    ''' Añade una respuesta con el formato requerido
    ''' </summary>
    ''' <param name="_Key">Nombre de la etiqueta de la respuesta.</param>
    ''' <param name="_Value">Valor de la respuesta a añadir</param>
    Public Overloads Sub Add(ByVal _Key As String, ByVal _Value As String)
        ' Dictionary.Add throws ArgumentException when the label is already present, so each label
        ' can be answered only once; every overload keeps this rule.
        Respuestas.Add(_Key, _Value)
    End Sub

    ''' <summary>
    ''' Añade una respuesta con el formato requerido
    ''' </summary>
    ''' <param name="_Key">Nombre de la etiqueta de la respuesta</param>
    ''' <param name="_Value">Valor de la respuesta a añadir</param>
    Public Overloads Sub Add(ByVal _Key As String, ByVal _Value As Guid)
        ' The non-string overloads store the value's text form, so the dictionary only ever holds
        ' strings.
        Respuestas.Add(_Key, _Value.STR)
    End Sub

    Public Overloads Sub Add(_Key As String, _Value As Decimal)
        Respuestas.Add(_Key, _Value.STR)
    End Sub

    Public Overloads Sub Add(_Key As String, _Value As Integer)
        Respuestas.Add(_Key, _Value.STR)
    End Sub

    Public Overloads Sub Add(_Key As String, _Value As Boolean)
        Respuestas.Add(_Key, _Value.STR)
    End Sub

End Class
