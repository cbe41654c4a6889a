' Wraps a response without reading any payload; only the base constructor runs.
Imports System.Text.Json


Public Class GetDashboardsResponse
    Inherits HttpResponseBase


    ' Propiedades específicas de acceso
    Public DetallesSesion As BelvevanUserSessionDTO


    Sub New(Obj As HttpResponseGeneric)
        MyBase.New(Obj)

    End Sub

End Class
