''' <summary>
''' Wraps a dashboard-loading response and builds a BelvevanDashboarDTO only when the payload is
''' present. FromJson feeds a raw JSON string through the same path, tagged "cargarpanel".
''' </summary>
Public Class DashboardResponse
    Inherits HttpResponseBase
    Public Dashboard As BelvevanDashboarDTO
    Shared Function FromJson(json As String) As DashboardResponse
        Return New DashboardResponse(New HttpResponseGeneric("cargarpanel", json, Net.HttpStatusCode.OK, 0))
    End Function
    Public Sub New(obj As HttpResponseGeneric)
        MyBase.New(obj)
        If obj.Obj_Respuesta_PN.IsNotNull Then
            Me.Dashboard = New BelvevanDashboarDTO(obj.Obj_Respuesta_PN)
        End If
    End Sub
End Class
