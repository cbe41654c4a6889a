' Extracts the "tokenform" string from a response payload; the JSON overload wraps raw text in an
' OK response named "formulario", so both routes share one constructor.
Imports System.Text.Json

Public Class FormAddRelationResponse
    Inherits HttpResponseBase

    Public Property TokenForm As String

    Public Shared Function FromJson(json As String, timezone As String) As FormAddRelationResponse
        Return New FormAddRelationResponse(New HttpResponseGeneric("formulario", json, Net.HttpStatusCode.OK, Nothing))
    End Function

    Public Shared Function FromJson(httpResponse As HttpResponseGeneric) As FormAddRelationResponse
        Return New FormAddRelationResponse(httpResponse)
    End Function

    Sub New(Obj As HttpResponseGeneric)
        MyBase.New(Obj)

        If Obj.Obj_Respuesta_PN.EsNulo = False Then
            ' A missing key yields an empty string rather than Nothing.
            TokenForm = Obj.Obj_Respuesta_PN.ReadSTR("tokenform", "")
            Obj.Dispose()
        End If
    End Sub


End Class
