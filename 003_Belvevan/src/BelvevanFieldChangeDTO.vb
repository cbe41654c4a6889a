' Holds one field-change record read from a JSON element: which field changed, its old and new raw
' and display values, and who edited it and when. Every property is read-only and filled once in
' the constructor.
Imports System.Text.Json

Public Class BelvevanFieldChangeDTO
    Public ReadOnly Property Field As String
    Public ReadOnly Property OldValue As String
    Public ReadOnly Property NewValue As String
    Public ReadOnly Property OldValueText As String
    Public ReadOnly Property NewValueText As String
    Public ReadOnly Property EditedByUserID As Guid
    Public ReadOnly Property EditedByUserName As String
    Public ReadOnly Property EditedOn As DateTime

    Public Sub New(JsonObj As JsonElement)
        _Field = extensions.ReadSTR(JsonObj, "Campo", "")
        _OldValue = extensions.ReadSTR(JsonObj, "ValorAntiguo", "")
        _NewValue = extensions.ReadSTR(JsonObj, "ValorNuevo", "")
        _OldValueText = extensions.ReadSTR(JsonObj, "ValorAntiguoText", "")
        _NewValueText = extensions.ReadSTR(JsonObj, "ValorNuevoText", "")
        _EditedByUserID = extensions.ReadGuid(JsonObj, "UsuarioEdita")
        ' The date arrives as a string and goes through the MySQL UTC date helper, so a missing
        ' Fecha passes it an empty string.
        _EditedOn = extensions.ToDateDesdeMySQL_utc(extensions.ReadSTR(JsonObj, "Fecha", ""))
        _EditedByUserName = extensions.ReadSTR(JsonObj, "UsuarioNombre", "")
    End Sub


End Class
