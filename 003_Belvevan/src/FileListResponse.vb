''' <summary>
''' Turns the payload, when it is a non-empty array, into a list of BelvevanFileDTO. The constructor
''' calls Iniciar and only then disposes the generic response.
''' </summary>
Public Class FileListResponse
    Inherits HttpResponseBase
    Public Files As List(Of BelvevanFileDTO) = New List(Of BelvevanFileDTO)()
    Public Sub Iniciar(Obj As HttpResponseGeneric)
        If Obj.Obj_Respuesta_PN.EsNulo = False AndAlso Obj.Obj_Respuesta_PN.GetArrayLength <> 0 Then
            For Each item In Obj.Obj_Respuesta_PN.EnumerateArray
                Files.Add(New BelvevanFileDTO(item))
            Next
        End If
    End Sub

    Public Sub New(Obj As HttpResponseGeneric)
        MyBase.New(Obj)
        Me.Iniciar(Obj)
        Obj.Dispose()
    End Sub
End Class
