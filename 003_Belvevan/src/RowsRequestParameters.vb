Option Explicit On
Option Infer On
Option Strict On

Imports System.Text.Json.Serialization

''' <summary>
''' Clase que permite indicar las diferentes anotaciones que se desean incluir como parámetros en la solicitud
''' </summary>
Public Class RowsRequestParameters

    ''' <summary>
    ''' Constructor de la clase sin parámetros que filtra los elementos no eliminados
    ''' </summary>
    Public Sub New()
        ' The parameterless form still filters: it asks only for rows whose "eliminado" field is
        ' False, so deleted rows are left out. Pass explicit conditions to include them.
        Me.New(New FilterCondition() {New FilterCondition("eliminado", "=", False)})
    End Sub

    ''' <summary>
    ''' Constructor de la clase con un parámetro de tipo String con el id del elemento que se desea obtener
    ''' </summary>
    ''' <param name="id">Identificador del elemento</param>
    Public Sub New(ByVal id As String)
        ' Matches a single row by its "id" field. The Guid overload below builds the same
        ' condition from a Guid value.
        Me.New(New FilterCondition() {New FilterCondition("id", "=", id)})
    End Sub

    ''' <summary>
    ''' Constructor de la clase con un parámetro de tipo GUID con el id del elemento que se desea obtener
    ''' </summary>
    ''' <param name="id">Identificador del elemento</param>
    Public Sub New(ByVal id As Guid)
        Me.New(New FilterCondition() {New FilterCondition("id", "=", id)})
    End Sub
    ''' <summary>
    ''' Constructor de la clase con una condición
    ''' </summary>
    Public Sub New(ByVal field As String, ByVal _operator As String, ByVal value As String)
        ' Each single-condition overload wraps one condition in an expression with one
        ' alternative. The typed overloads hand the value to FilterCondition with its own type
        ' instead of converting it to text here.
        Me.New(New FilterCondition() {New FilterCondition(field, _operator, value)})
    End Sub
    ''' <summary>
    ''' Constructor de la clase con una condición
    ''' </summary>
    Public Sub New(ByVal field As String, ByVal _operator As String, ByVal value As Integer)
        Me.New(New FilterCondition() {New FilterCondition(field, _operator, value)})
    End Sub
    ''' <summary>
    ''' Constructor de la clase con una condición
    ''' </summary>
    Public Sub New(ByVal field As String, ByVal _operator As String, ByVal value As Decimal)
        Me.New(New FilterCondition() {New FilterCondition(field, _operator, value)})
    End Sub
    ''' <summary>
    ''' Constructor de la clase con una condición
    ''' </summary>
    Public Sub New(ByVal field As String, ByVal _operator As String, ByVal value As DateTime)
        Me.New(New FilterCondition() {New FilterCondition(field, _operator, value)})
    End Sub
    ''' <summary>
    ''' Constructor de la clase con una condición
    ''' </summary>
    Public Sub New(ByVal field As String, ByVal _operator As String, ByVal value As DateOnly)
        Me.New(New FilterCondition() {New FilterCondition(field, _operator, value)})
    End Sub

    ''' <summary>
    ''' Constructor de la clase con una condición
    ''' </summary>
    Public Sub New(ByVal field As String, ByVal _operator As String, ByVal value As TimeOnly)
        Me.New(New FilterCondition() {New FilterCondition(field, _operator, value)})
    End Sub

    ''' <summary>
    '''Constructor de la clase con una condición
    ''' </summary>
    Public Sub New(ByVal field As String, ByVal _operator As String, ByVal value As Boolean)
        Me.New(New FilterCondition() {New FilterCondition(field, _operator, value)})
    End Sub

    ''' <summary>
    '''Constructor de la clase con una condición
    ''' </summary>
    Public Sub New(ByVal field As String, ByVal _operator As String, ByVal value As Guid)
        Me.New(New FilterCondition() {New FilterCondition(field, _operator, value)})
    End Sub

    ''' <summary>
    ''' Constructor de la clase con una alternativa
    ''' </summary>
    ''' <param name="expresion">Condiciones a aplicar</param>
    Public Sub New(ByVal expresion As FilterCondition())
        ' Builds an expression with one alternative whose conditions all apply in sequence. ToList
        ' copies the array, so later edits to it do not reach Expresion. A Nothing array throws
        ' ArgumentNullException.
        Me.Expresion = New List(Of List(Of FilterCondition))({expresion.ToList()})
    End Sub

    ''' <summary>
    ''' Constructor de la clase con dos alternativas
    ''' </summary>
    ''' <param name="alternative1">Conjunto de condiciones a aplicar en la alternativa 1(secuencia)</param>
    ''' <param name="alternative2">Conjunto de condiciones a aplicar en la alternativa 2(secuencia)</param>
    Public Sub New(ByVal alternative1 As FilterCondition(), ByVal alternative2 As FilterCondition())
        ' Alternatives are stored in argument order and combined as OR, while the conditions
        ' inside each one apply together. Every constructor sets Expresion, so it is never Nothing
        ' right after construction.
        Me.Expresion = New List(Of List(Of FilterCondition))
        Me.Expresion.Add(alternative1.ToList())
        Me.Expresion.Add(alternative2.ToList())
    End Sub

    ''' <summary>
    ''' Constructor de la clase con tres alternativas
    ''' </summary>
    ''' <param name="alternative1">Conjunto de condiciones a aplicar en la alternativa 1(secuencia)</param>
    ''' <param name="alternative2">Conjunto de condiciones a aplicar en la alternativa 2(secuencia)</param>
    ''' <param name="alternative3">Conjunto de condiciones a aplicar en la alternativa 3(secuencia)</param>
    Public Sub New(ByVal alternative1 As FilterCondition(), ByVal alternative2 As FilterCondition(), ByVal alternative3 As FilterCondition())
        ' Same pattern for three alternatives. A Nothing argument makes ToList throw, so no object
        ' is created.
        Me.Expresion = New List(Of List(Of FilterCondition))
        Me.Expresion.Add(alternative1.ToList())
        Me.Expresion.Add(alternative2.ToList())
        Me.Expresion.Add(alternative3.ToList())
    End Sub

    ''' <summary>
    ''' Constructor de la clase con cuatro alternativas
    ''' </summary>
    ''' <param name="alternative1">Conjunto de condiciones a aplicar en la alternativa 1(secuencia)</param>
    ''' <param name="alternative2">Conjunto de condiciones a aplicar en la alternativa 2(secuencia)</param>
    ''' <param name="alternative3">Conjunto de condiciones a aplicar en la alternativa 3(secuencia)</param>
    ''' <param name="alternative4">Conjunto de condiciones a aplicar en la alternativa 4(secuencia)</param>
    Public Sub New(ByVal alternative1 As FilterCondition(), ByVal alternative2 As FilterCondition(), ByVal alternative3 As FilterCondition(), ByVal alternative4 As FilterCondition())
        ' Four alternatives is the most these constructors take. For more, add lists to Expresion
        ' after construction.
        Me.Expresion = New List(Of List(Of FilterCondition))
        Me.Expresion.Add(alternative1.ToList())
        Me.Expresion.Add(alternative2.ToList())
        Me.Expresion.Add(alternative3.ToList())
        Me.Expresion.Add(alternative4.ToList())
    End Sub

    ''' <summary>
    ''' Elementos del buscador a incluir en la consulta
    ''' </summary>
    <JsonPropertyName("QuerySearch")>
    Public Property QuerySearch As String = ""

    ''' <summary>
    ''' Conjunto de condiciones en alternativas(OR) que hay que cumplir en la consulta
    ''' </summary>
    <JsonPropertyName("Expresion")>
    Public Property Expresion As List(Of List(Of FilterCondition))

    ''' <summary>
    ''' Indica si desea que se incluyan los comentarios de los elementos obtenidos.
    ''' </summary>
    <JsonPropertyName("IncludeAnnotationsComments")>
    Public Property IncludeAnnotationsComments As Boolean = False
    ''' <summary>
    ''' Indica si desea que se incluyan los ficheros de los elementos obtenidos.
    ''' </summary>
    <JsonPropertyName("IncludeAnnotationsFiles")>
    Public Property IncludeAnnotationsFiles As Boolean = False

    ''' <summary>
    ''' Indica si desea que se incluya la galería pública de los elementos obtenidos.
    ''' </summary>
    <JsonPropertyName("IncludeAnnotationsPublicGallery")>
    Public Property IncludeAnnotationsPublicGallery As Boolean = False

    ''' <summary>
    ''' Indica si desea que se incluya el identificador de los ficheros en las anotaciones de la solicitud.
    ''' </summary>
    <JsonPropertyName("IncludeAnnotationsFilesId")>
    Public Property IncludeAnnotationsFilesId As Boolean = False

    ''' <summary>
    ''' Limite máximo de resultados a mostrar por consulta.
    ''' </summary>
    <JsonPropertyName("Limit")>
    Public Property Limit As Integer = 100

    ''' <summary>
    ''' Número de elementos a omitir en la consulta inicial
    ''' </summary>
    <JsonPropertyName("Skip")>
    Public Property Skip As Integer

    ''' <summary>
    ''' Identificador de la sección en la que se recuperarán los resultados, esto se usará para estadísticas.
    ''' </summary>
    <JsonPropertyName("SectionId")>
    Public Property SectionId As String

    ''' <summary>
    ''' Indica que si se desean incluir las afecciones y elementos relacionados. (Mejora el rendimiento, en clientes que no lo requieren o disponen de ellos)
    ''' </summary>
    <JsonPropertyName("IncludeDetailsFields")>
    Public Property IncludeDetailsFields As Boolean

    ''' <summary>
    ''' Indica que no se debe generar nada relativo a las listas de valores. (Mejora el rendimiento, en clientes que lo utilicen)
    ''' </summary>
    <JsonPropertyName("IgnoreList")>
    Public Property IgnoreList As Boolean

End Class
