' PingOk is set when the payload's "text", trimmed and lowercased, equals "pong", so " PONG "
' counts as success.
Imports System.Text.Json

Public Class PingResponse
    Inherits HttpResponseBase

    ' Propiedades específicas de acceso
    Public Text As String
    Public PingOk As Boolean

    Sub New(Obj As Belvevan.HttpResponseGeneric)
        MyBase.New(Obj)

        If Obj.Obj_Respuesta_PN.EsNulo = False Then
            Text = Obj.Obj_Respuesta_PN.ReadSTR("text", "")
            PingOk = (Text.ToLower.Trim = "pong")
        End If
    End Sub

End Class
