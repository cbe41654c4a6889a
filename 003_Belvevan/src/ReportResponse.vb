' Reads a report definition from "informe" and its data from "listado" in an Ok response; either
' may be absent on its own and is then left Nothing. FromJson wraps raw JSON as an OK response so
' the same constructor applies.
Imports System.Text.Json


Public Class ReportResponse
    Inherits HttpResponseBase


    ' Propiedades específicas de acceso
    Public Report As BelvevanReportDTO
    Public DataList As BelvevanReportDataDTO


    Public Shared Function FromJson(json As String) As ReportResponse
        Return New ReportResponse(New HttpResponseGeneric("informe", json, Net.HttpStatusCode.OK, Nothing))
    End Function

    Public Sub New(obj As HttpResponseGeneric)
        MyBase.New(obj)

        If obj IsNot Nothing AndAlso obj.Ok AndAlso obj.Obj_Respuesta_PN.EsNulo = False Then
            Dim jr = obj.Obj_Respuesta_PN.ReadProperty("informe")
            Dim jdr = obj.Obj_Respuesta_PN.ReadProperty("listado")

            If jr.IsNotNull Then Report = New BelvevanReportDTO(jr)
            If jdr.IsNotNull Then DataList = New BelvevanReportDataDTO(jdr)
        End If
    End Sub

End Class
