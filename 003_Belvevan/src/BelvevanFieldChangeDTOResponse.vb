''' <summary>
''' Builds a list of BelvevanFieldChangeDTO from the response payload when it is a non-empty array.
''' FromJson sends a raw JSON string through the same constructor, tagged "historial" with status
''' OK.
''' </summary>
Public Class BelvevanFieldChangeDTOResponse
    Inherits HttpResponseBase
    Public History As List(Of BelvevanFieldChangeDTO) = New List(Of BelvevanFieldChangeDTO)()
    Shared Function FromJson(json As String) As BelvevanFieldChangeDTOResponse
        ' A Nothing response leaves History as the empty list and does not throw.
        Return New BelvevanFieldChangeDTOResponse(New HttpResponseGeneric("historial", json, Net.HttpStatusCode.OK, 0))
    End Function
    Public Sub New(obj As HttpResponseGeneric)
        MyBase.New(obj)
        If obj IsNot Nothing Then
            Dim Json As Text.Json.JsonElement = obj.Obj_Respuesta_PN
            If Json.IsNotNull AndAlso Json.GetArrayLength > 0 Then
                For Each item In Json.EnumerateArray()
                    Me.History.Add(New BelvevanFieldChangeDTO(item))
                Next
            End If
        End If
    End Sub
End Class
