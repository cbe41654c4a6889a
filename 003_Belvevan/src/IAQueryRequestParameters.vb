Imports System.Text.Json

''' <summary>
''' Clase para representar los parametros necesarios para realizar un request de fechas.
''' </summary>
Public Class FechaIARequestParameters
    Public SeccionesID As List(Of Guid)

    Public Sub New(ByVal _SeccionesID As IEnumerable(Of Guid))
        ' ToList copies the sequence, so later changes to the source are not seen. A Nothing
        ' argument throws.
        Me.SeccionesID = _SeccionesID.ToList()
    End Sub

End Class


''' <summary>
''' Parámetros para ejecutar una consulta a través de la API para devolver información sobre un sección.
''' </summary>
Public Class IAQueryRequestParameters

    ''' <summary>
    ''' Identificador de la sección en la que ejecutar la consulta.
    ''' </summary>
    Public SectionId As String

    ''' <summary>
    ''' Campos indicados en la consulta
    ''' </summary>
    Public Campos As New List(Of IAQueryField)

    ''' <summary>
    ''' Condiciones aplicadas a la consulta
    ''' </summary>
    Public Where As New List(Of IAQueryCondition)

    ''' <summary>
    ''' Agrupar por ...
    ''' </summary>
    Public GroupBy As New List(Of IAQueryGroupByField)

    ''' <summary>
    ''' Ordenar por ...
    ''' </summary>
    Public OrderBy As New Dictionary(Of String, String)

    ''' <summary>
    ''' Having ...
    ''' </summary>
    Public Having As New List(Of IAQueryCondition)

    ''' <summary>
    ''' Limite de los datos devueltos
    ''' </summary>
    Public Limite As Integer = 100

    ''' <summary>
    ''' Página que se desea ser devuelta
    ''' </summary>
    Public Pagina As Integer = 1

    Public Sub New(ByVal sectionId As String)
        Me.SectionId = sectionId
    End Sub
    ''' <summary>
    ''' limite is stored as given, zero or negative included, and Pagina stays 1.
    ''' </summary>
    Public Sub New(ByVal sectionId As String, ByVal limite As Integer)
        Me.SectionId = sectionId
        Me.Limite = limite
    End Sub

    ''' <summary>
    ''' Añadir un campo a la query.
    ''' </summary>
    Public Function AddField(ByVal campo As String, Optional ByVal funcion As String = "", Optional ByVal [alias] As String = "") As IAQueryRequestParameters
        ' Each Add method appends to its list and returns this instance, so calls can be
        ' chained.
        Me.Campos.Add(New IAQueryField() With {.Campo = campo, .Funcion = funcion, .Alias = [alias]})
        Return Me
    End Function


    ''' <summary>
    ''' Añadir una condición a la query.
    ''' </summary>
    Public Function AddWhere(ByVal campo As String, ByVal op As String, ByVal valor As String, Optional ByVal logico As String = "and") As IAQueryRequestParameters
        Me.Where.Add(New IAQueryCondition() With {.Campo = campo, .Op = op, .Valor = valor, .Logico = logico})
        Return Me
    End Function

    ''' <summary>
    ''' Añadir un GroupBy La consulta
    ''' </summary>
    Public Function AddGroupBy(ByVal campo As String, Optional ByVal funcion As String = "") As IAQueryRequestParameters
        Me.GroupBy.Add(New IAQueryGroupByField() With {.Campo = campo, .Funcion = funcion})
        Return Me
    End Function

    ''' <summary>
    ''' Añadir un OrderBy La consulta
    ''' </summary>
    Public Function AddOrderBy(ByVal campo As String, Optional ByVal direction As String = "asc") As IAQueryRequestParameters
        ' Keys are unique, so adding the same campo twice throws ArgumentException. A Nothing
        ' direction throws on ToLower.
        Me.OrderBy.Add(campo, direction.ToLower())
        Return Me
    End Function

    ''' <summary>
    ''' Añadir una condición Having a la query.
    ''' </summary>
    Public Function AddHaving(ByVal campo As String, ByVal op As String, ByVal valor As String, Optional ByVal logico As String = "and") As IAQueryRequestParameters
        Me.Having.Add(New IAQueryCondition() With {.Campo = campo, .Op = op, .Valor = valor, .Logico = logico})
        Return Me
    End Function

    ''' <summary>
    ''' Serializar los campos seleccionados a JSON para enviar al API.
    ''' </summary>
    Friend Function SerializeCampos() As String
        ' An empty list gives "" rather than "[]". AddField("importe","sum","total") gives
        ' [{"campo":"importe","funcion":"sum","alias":"total"}].
        If Me.Campos.Count = 0 Then Return ""

        Dim list As New List(Of Dictionary(Of String, String))()
        For Each item As IAQueryField In Me.Campos
            Dim d As New Dictionary(Of String, String)
            d.Add("campo", item.Campo)
            ' Empty and Nothing values are both left out, because in VB a Nothing string
            ' compares equal to "".
            If item.Funcion <> "" Then d.Add("funcion", item.Funcion)
            If item.Alias <> "" Then d.Add("alias", item.Alias)
            list.Add(d)
        Next
        Return System.Text.Json.JsonSerializer.Serialize(list)
    End Function

    ''' <summary>
    ''' Serializar las condiciones WHERE a JSON para enviar al API.
    ''' </summary>
    Friend Function SerializeWhere() As String
        Return SerializeConditions(Me.Where)
    End Function

    ''' <summary>
    ''' Serializar las condiciones HAVING a JSON para enviar al API.
    ''' </summary>
    Friend Function SerializeHaving() As String
        Return SerializeConditions(Me.Having)
    End Function

    Private Shared Function SerializeConditions(ByVal conditions As List(Of IAQueryCondition)) As String
        If conditions.Count = 0 Then Return ""

        Dim list As New List(Of Dictionary(Of String, String))()
        For Each c As IAQueryCondition In conditions
            Dim d As New Dictionary(Of String, String)
            d.Add("campo", c.Campo)
            d.Add("op", c.Op)
            ' Only a Nothing Valor is dropped, so "" is still sent. The comparison with "and"
            ' is case-sensitive, so "AND" is written out.
            If c.Valor IsNot Nothing Then d.Add("valor", c.Valor)
            If c.Logico <> "and" Then d.Add("logico", c.Logico) 'Por defecto es and        
            list.Add(d)
        Next
        Return System.Text.Json.JsonSerializer.Serialize(list)
    End Function
    ''' <summary>
    ''' Serializar GROUP BY a JSON para enviar al API.
    ''' SOLO se serializa en notación simple u objeto:
    ''' Oficial de la API.
    ''' </summary>
    Friend Function SerializeGroupBy() As String
        ' There are two output shapes. If any entry has a function, every entry becomes an
        ' object, e.g. [{"campo":"fecha","funcion":"month"},{"campo":"cliente"}]. Otherwise
        ' the result is a plain string array, e.g. ["fecha","cliente"].
        If Me.GroupBy.Count = 0 Then Return ""

        ' Verificar si hay alguna función específica configurada
        Dim notacionCampos As Boolean = False
        For Each f As IAQueryGroupByField In Me.GroupBy
            If f.Funcion <> "" Then
                notacionCampos = True
                Exit For
            End If
        Next

        If notacionCampos Then
            Dim list As New List(Of Dictionary(Of String, String))()
            For Each item As IAQueryGroupByField In Me.GroupBy
                Dim d As New Dictionary(Of String, String)
                d.Add("campo", item.Campo)
                If item.Funcion <> "" Then d.Add("funcion", item.Funcion)
                list.Add(d)
            Next
            Return System.Text.Json.JsonSerializer.Serialize(list)
        Else
            Dim list As New List(Of String)()
            For Each item As IAQueryGroupByField In Me.GroupBy
                list.Add(item.Campo)
            Next
            Return System.Text.Json.JsonSerializer.Serialize(list)
        End If


    End Function

    ''' <summary>
    ''' Serializar ORDER BY a JSON (diccionario campo→dirección) para enviar al API.
    ''' </summary>
    Friend Function SerializeOrderBy() As String
        ' Written as a single JSON object mapping field to direction, e.g. {"fecha":"desc"}.
        If Me.OrderBy.Count = 0 Then Return ""
        Return System.Text.Json.JsonSerializer.Serialize(Me.OrderBy)
    End Function


End Class

''' <summary>
''' Define un campo a seleccionar en una QueryIA.
''' </summary>
Public Class IAQueryField
    Public Campo As String
    ''' <summary>
    ''' The empty defaults keep these keys out of the JSON unless they are set.
    ''' </summary>
    Public Funcion As String = ""
    Public [Alias] As String = ""
End Class

''' <summary>
''' Define una condición para un query.
''' </summary>
Public Class IAQueryCondition
    Public Campo As String
    Public Op As String
    Public Valor As String
    ''' <summary>
    ''' The default "and" is left out of the serialized condition.
    ''' </summary>
    Public Logico As String = "and"
End Class

Public Class IAQueryGroupByField
    Public Campo As String
    Public Funcion As String = ""
End Class
