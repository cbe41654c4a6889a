' Typed reply classes built from a parsed generic reply: each constructor passes the reply to the
' base and copies what it needs from the respuesta JSON. Most of them dispose the generic reply at
' the end, which releases its JSON document, so every read of the JSON must happen before that
' call. The base still holds the reference afterwards, so the status and notice properties keep
' working.
Imports System.Net
Imports System.Text.Json
Imports System.Text.Json.Serialization

Public Class SessionChangePasswordWithCodeResponse
    Inherits HttpResponseBase

    Public Sub New(Obj As HttpResponseGeneric)
        MyBase.New(Obj)
    End Sub

End Class

Public Class SessionRegisterAccountResponse
    Inherits HttpResponseBase
    Public Code As String

    Public TemporalaccountId As String

    ''' <summary>
    ''' Accepts Nothing: the base then reports its defaults and Code and TemporalaccountId stay
    ''' Nothing; otherwise missing keys give empty strings.
    ''' </summary>
    Public Sub New(obj As HttpResponseGeneric)
        MyBase.New(obj)
        If obj IsNot Nothing Then
            If obj.Obj_Respuesta_PN.IsNotNull Then
                Code = obj.Obj_Respuesta_PN.ReadSTR("codigovalidacion", "")
                TemporalaccountId = obj.Obj_Respuesta_PN.ReadSTR("cuentatemporalid", "")
            End If
        End If
        If obj IsNot Nothing Then obj.Dispose()
    End Sub

End Class

Public Class SessionRegisterAccountResult
    Inherits HttpResponseBase
    Public Code As String

    Public TemporalaccountId As String

    Public Sub New(obj As HttpResponseGeneric)
        MyBase.New(obj)
        If obj IsNot Nothing Then
            If obj.Obj_Respuesta_PN.IsNotNull Then
                Code = obj.Obj_Respuesta_PN.ReadSTR("codigovalidacion", "")
                TemporalaccountId = obj.Obj_Respuesta_PN.ReadSTR("cuentatemporalid", "")
            End If
        End If
        If obj IsNot Nothing Then obj.Dispose()
    End Sub
End Class

Public Class SessionCreatePasswordRecoveryResponse
    Inherits HttpResponseBase

    Public Code As String
    Public RecoveryId As String


    ''' <summary>
    ''' Reassigns the wrapped reply before reading, so the base properties follow whatever object is
    ''' passed in; Obj must not be Nothing.
    ''' </summary>
    Public Sub Iniciar(Obj As HttpResponseGeneric)
        httpResponseGeneric = Obj
        If Obj.Obj_Respuesta_PN.IsNotNull() Then
            Code = Obj.Obj_Respuesta_PN.ReadSTR("codigo", "")
            RecoveryId = Obj.Obj_Respuesta_PN.ReadSTR("recuperacionid", "")
        End If
    End Sub


    Public Sub New(Obj As HttpResponseGeneric)
        MyBase.New(Obj)
        Iniciar(Obj)
        Obj.Dispose()
    End Sub
End Class

Public Class SessionSignInResponse
    Inherits HttpResponseBase

    Public Result As SessionSignInResultE
    Public Enum SessionSignInResultE
        Undefined
        SelectContext
        Ok
        AnError
    End Enum

    Public Locations As New Dictionary(Of Guid, String)

    Public SessionDetails As BelvevanUserSessionDTO

    Public Sub Iniciar(Obj As HttpResponseGeneric)
        httpResponseGeneric = Obj
        ' Status 611 is checked before Ok, since Ok is True only for 200; it gives SelectContext
        ' with the location map and returns before any session is built.
        Select Case Obj.ResponseCode
            Case CType(611, HttpStatusCode)
                'Context
                Result = SessionSignInResultE.SelectContext
                Dim DatosC As JsonElement = Obj.Obj_Respuesta_PN
                If DatosC.IsNotNull Then
                    Locations = DatosC.ReadDic_GuidStr("ubicaciones")
                End If
                Return
        End Select
        If Obj.Ok Then
            SessionDetails = New BelvevanUserSessionDTO(Obj.Obj_Respuesta_PN)
            Obj.Session = SessionDetails
            Result = SessionSignInResultE.Ok
        Else
            Result = SessionSignInResultE.AnError
            ' When there are no error notices, a new list replaces the wrapped one, and the
            ' reply's description is added to it through the base property, so the caller gets the
            ' description as the message.
            If httpResponseGeneric.ErrorNotices.IsEmpty Then
                httpResponseGeneric.ErrorNotices = New List(Of String)
                ErrorNotices.Add(Obj.Description)
            End If
        End If
    End Sub

    Public Sub New(Obj As HttpResponseGeneric)
        MyBase.New(Obj)
        Iniciar(Obj)
        Obj.Dispose()
    End Sub

End Class

Public Class Session_Check2FAResponse
    Inherits HttpResponseBase

    Public Result As Boolean


    Public Sub New(obj As HttpResponseGeneric)
        MyBase.New(obj)
        ' obj is not disposed here, so its JSON stays readable and disposing it is left to the
        ' caller.
        If obj.Obj_Respuesta_PN.IsNotNull Then
            Result = obj.Obj_Respuesta_PN.ReadBool("resultado")
        End If
    End Sub
End Class

Public Class Session_GetDetailsResponse
    Inherits HttpResponseBase

    Public Details As BelvevanUserSessionDTO


    Public Sub New(obj As HttpResponseGeneric)
        MyBase.New(obj)
        If obj.Obj_Respuesta_PN.IsNotNull Then
            Details = New BelvevanUserSessionDTO(obj.Obj_Respuesta_PN)
        End If
    End Sub

    Public Shared Function FromJson(json As String) As Session_GetDetailsResponse
        ' The string must have the full reply shape, with estado and respuesta at its root; the
        ' status is fixed at OK and the duration at 0. An empty string skips parsing, and text
        ' that fails to parse turns the status into 502.
        Return New Session_GetDetailsResponse(New HttpResponseGeneric("sesion", json, HttpStatusCode.OK, 0))
    End Function
End Class

Public Class CheckVATAEATResponse

    Public Property Nif As String = ""
    Public Property Nombre As String = ""
    Public Property Resultado As String = ""

    Public ReadOnly Property Identificado As Boolean
        Get
            ' Only the exact value IDENTIFICADO gives True; any other text, including an empty
            ' one, gives False.
            Return Resultado = "IDENTIFICADO"
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(Obj As HttpResponseGeneric)
        Nif = Obj.Obj_Respuesta_PN.ReadSTR("nif", "")
        Nombre = Obj.Obj_Respuesta_PN.ReadSTR("nombre", "")
        Resultado = Obj.Obj_Respuesta_PN.ReadSTR("resultado", "")
    End Sub
End Class
