Imports System.Text.Json

''' <summary>
''' One question ("pregunta") of a dynamic document: the variable its answer fills, known by its
''' keyword.
''' </summary>
Public Class BelvevanVariableDTO

    Public ReadOnly Property KeyWord As String

    Public Sub New(jObject As JsonElement)
        _KeyWord = jObject.ReadSTR("keyword", "")
    End Sub

End Class
