' Turns a response payload into a VirtualFormDTO and keeps the expiry flag and notice text beside
' it. Both FromJson overloads build a FormResponse, copy Aviso onto the form and return only the
' form. The response is disposed even when parsing throws.
Imports System.Text.Json

Public Class FormResponse
    Inherits HttpResponseBase

    Public Property WindowsForms As VirtualFormDTO
    Public Property Caducado As Boolean
    Public Property Aviso As String

    Public Shared Function FromJson(httpResponse As HttpResponseGeneric, timezone As String) As VirtualFormDTO
        Dim response = New FormResponse(httpResponse, timezone)
        ' Aviso is copied because callers receive only the DTO, not this wrapper.
        If response.WindowsForms IsNot Nothing Then response.WindowsForms.Aviso = response.Aviso
        Return response.WindowsForms
    End Function

    Public Shared Function FromJson(json As String, timezone As String) As VirtualFormDTO
        Dim httpRG = New HttpResponseGeneric("formulario", json, Net.HttpStatusCode.OK, Nothing)
        Dim response = New FormResponse(httpRG, timezone)
        If response.WindowsForms IsNot Nothing Then response.WindowsForms.Aviso = response.Aviso
        Return response.WindowsForms
    End Function

    Public Sub Iniciar(Obj As Belvevan.HttpResponseGeneric, timezone As String)
        If Obj.Obj_Respuesta_PN.EsNulo = False Then
            Caducado = Obj.Obj_Respuesta_PN.ReadBool("caducado")
            Aviso = Obj.Obj_Respuesta_PN.ReadSTR("aviso", "")

            ' When "formulario" is absent, WindowsForms stays Nothing and FromJson returns
            ' Nothing.
            Dim fr = Obj.Obj_Respuesta_PN.ReadProperty("formulario")
            If fr.EsNulo = False Then
                WindowsForms = New VirtualFormDTO(fr, timezone)

                ' valido el formuario recibido.
                If WindowsForms.Token.IsEmpty Then Throw New Exception("No se ha detectado token")
                ' A form is rejected unless its token is non-empty and equals the main form's
                ' token, so a mismatched payload throws instead of returning a form.
                If WindowsForms.Token <> WindowsForms.MainForm.Token Then Throw New Exception("No se ha detectado token valido")
            End If
        End If
    End Sub
    Sub New(Obj As HttpResponseGeneric, timezone As String)
        MyBase.New(Obj)

        Try
            Iniciar(Obj, timezone)
        Finally
            Obj.Dispose()
        End Try
    End Sub


End Class
