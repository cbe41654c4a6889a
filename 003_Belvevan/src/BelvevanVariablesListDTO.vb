' Builds a lookup of variables keyed by their interned KeyWord from a JSON array, skipping null
' entries; a missing or empty array gives an empty dictionary.
Imports Belvevan.extensions
Imports System.Text.Json

Public Class BelvevanVariablesListDTO
    Public ReadOnly Property Variables As New Dictionary(Of String, BelvevanVariableDTO)
    Friend Sub New()

    End Sub

    Friend Sub New(JObject As JsonElement)
        If IsNotNull(JObject) AndAlso JObject.GetArrayLength > 0 Then
            For Each JSubElement As JsonElement In JObject.EnumerateArray()
                If IsNotNull(JSubElement) Then
                    Dim NVariable As New BelvevanVariableDTO(JSubElement)
                    ' A repeated KeyWord makes Dictionary.Add throw.
                    Variables.Add(String.Intern(NVariable.KeyWord), NVariable)
                End If
            Next
        End If
    End Sub

End Class
