''' <summary>
''' Builds a read-only business record from a JSON element, reading its Guid id and interning its
''' name, which defaults to empty.
''' </summary>
Public Class BelvevanBusinessDTO

    Public ReadOnly Property ID As Guid

    ''' <summary>
    ''' Nombre de la empresa
    ''' </summary>
    Public ReadOnly Property Name As String

    Public Sub New(jObject As Text.Json.JsonElement)
        Me._ID = ReadGuid(jObject, "id")
        Me._Name = String.Intern(ReadSTR(jObject, "nombre", ""))
    End Sub

End Class
