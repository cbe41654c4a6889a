' Reads the "archivo" object of a response payload into File, leaving it Nothing when the payload
' or that key is missing, then disposes the response.
Imports System.Text.Json


Public Class File_SigURLGetResponse
    Inherits HttpResponseBase

    Public File As BelvevanFileDTO


    Sub New(Obj As HttpResponseGeneric)
        MyBase.New(Obj)

        If Obj.Obj_Respuesta_PN.EsNulo = False Then
            Dim fl = Obj.Obj_Respuesta_PN.ReadProperty("archivo")
            If fl.EsNulo = False Then
                File = New BelvevanFileDTO(fl)
            End If
        End If
        Obj.Dispose()
    End Sub

End Class
