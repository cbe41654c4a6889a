' Holds one filter condition as three strings (field, operator and value), serialized under the
' short JSON names fi, op and val. The typed constructors turn dates, times, booleans, numbers,
' GUIDs and text into strings and strip control characters from all three parts. EnsureValid
' checks the field and the operator. ToString renders the condition as a SQL-style predicate.
Imports System.Text.Json.Serialization

Public Class FilterCondition
    <JsonPropertyName("fi")>
    Public Property Field As String

    <JsonPropertyName("op")>
    Public Property Operation As String

    <JsonPropertyName("val")>
    Public Property Value As String

    ''' <summary>
    ''' Throws ArgumentException at the first failing check. Outside reports, a field for which
    ''' IsGUID is true is rejected before RutaValida is consulted. The operator must then match one
    ''' of the listed tokens through LikeM.
    ''' </summary>
    Public Sub EnsureValid(isReport As Boolean)
        If Not isReport AndAlso Field.IsGUID Then Throw New ArgumentException($"Field '{Field}' cannot be a GUID.", NameOf(Field))
        If Not RutaValida(Field) Then Throw New ArgumentException($"Field '{Field}' is not a valid field.", NameOf(Field))

        If Not Operation.LikeM("=", "<>", ">", "<", ">=", "<=", "*", "*=", "=*", "in", "en") Then Throw New ArgumentException($"Operator '{Operation}' is not valid. Allowed operators are '=', '<>', '>', '<', '>=', '<=', '*'.", NameOf(Operation))


    End Sub
    ''' <summary>
    ''' The parameterless constructor leaves all three properties Nothing, which lets
    ''' System.Text.Json create the object and fill it from the fi, op and val keys.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(field As String, _operator As String, value As Date)
        Me.Field = field.CleanControlCharacters
        Me.Operation = _operator.CleanControlCharacters
        Me.Value = value.ToSQL(False).CleanControlCharacters
    End Sub
    Public Sub New(field As String, _operator As String, value As DateOnly)
        Me.Field = field.CleanControlCharacters
        Me.Operation = _operator.CleanControlCharacters
        Me.Value = value.ToSQL(False).CleanControlCharacters
    End Sub
    Public Sub New(field As String, _operator As String, value As TimeOnly)
        Me.Field = field.CleanControlCharacters
        Me.Operation = _operator.CleanControlCharacters
        Me.Value = value.ToSQL(False).CleanControlCharacters
    End Sub
    Public Sub New(field As String, _operator As String, value As Boolean)
        Me.Field = field.CleanControlCharacters
        Me.Operation = _operator.CleanControlCharacters
        Me.Value = value.ToSQL.CleanControlCharacters
    End Sub

    Public Sub New(field As String, _operator As String, value As Integer)
        Me.Field = field.CleanControlCharacters
        Me.Operation = _operator.CleanControlCharacters
        Me.Value = value.ToSQL.CleanControlCharacters
    End Sub
    Public Sub New(field As String, _operator As String, value As Decimal)
        Me.Field = field.CleanControlCharacters
        Me.Operation = _operator.CleanControlCharacters
        Me.Value = value.ToSQL.CleanControlCharacters
    End Sub

    Public Sub New(field As String, _operator As String, value As Guid)
        Me.Field = field.CleanControlCharacters
        Me.Operation = _operator.CleanControlCharacters
        Me.Value = value.ToSQL(False).CleanControlCharacters
    End Sub
    ''' <summary>
    ''' Text goes through STR before cleaning, while the other overloads go through ToSQL.
    ''' </summary>
    Public Sub New(field As String, _operator As String, value As String)
        Me.Field = field.CleanControlCharacters
        Me.Operation = _operator.CleanControlCharacters
        Me.Value = value.STR.CleanControlCharacters
    End Sub
    Public Overrides Function ToString() As String
        Dim Resultado As String
        ' Because Value is declared String, this branch is taken for any non-null value, and
        ' TypeOf on Nothing is False, so a null Value falls to the NULL branch. For example,
        ' Nombre, = and O'Hara give Nombre = 'O''Hara'.
        If TypeOf Value Is String Then
            Resultado = $"{Field} {Operation} '{Value.ToString.Replace("'", "''")}'"
        ElseIf Value Is Nothing Then
            Resultado = $"{Field} {Operation} NULL"
        Else
            Resultado = $"{Field} {Operation} {Value}"
        End If
        Return Resultado
    End Function

End Class
