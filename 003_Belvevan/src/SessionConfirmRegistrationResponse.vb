''' <summary>
''' Copies the user id and email from the response payload, then disposes the source response.
''' </summary>
Public Class SessionConfirmRegistrationResponse
    Inherits HttpResponseBase

    Public userId As String
    Public email As String

    Public Sub New(ByVal Obj As HttpResponseGeneric)
        MyBase.New(Obj)
        ' With no response or a null payload, both fields stay Nothing.
        If Obj IsNot Nothing AndAlso Obj.Obj_Respuesta_PN.IsNotNull Then
            Me.userId = Obj.Obj_Respuesta_PN.ReadSTR("entidadid", "")
            Me.email = Obj.Obj_Respuesta_PN.ReadSTR("identificador", "")
        End If
        Obj?.Dispose()
    End Sub
End Class
