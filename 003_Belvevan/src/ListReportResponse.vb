' Collects the "informes" array of an Ok response into Reports, one BelvevanReportDTO per element;
' Reports stays an empty list when the response failed, has no payload or the array is empty.
Imports System.Text.Json

Public Class ListReportResponse
    Inherits Belvevan.HttpResponseBase

    ' Propiedades
    Public Reports As New List(Of BelvevanReportDTO)

    Sub New(obj As Belvevan.HttpResponseGeneric)
        MyBase.New(obj)

        If obj IsNot Nothing AndAlso obj.Ok AndAlso obj.Obj_Respuesta_PN.EsNulo = False Then
            Dim jl = obj.Obj_Respuesta_PN.ReadProperty("informes")
            If jl.IsNotNull AndAlso jl.GetArrayLength > 0 Then
                For Each i In jl.EnumerateArray
                    Reports.Add(New BelvevanReportDTO(i))
                Next
            End If
        End If
    End Sub

End Class
