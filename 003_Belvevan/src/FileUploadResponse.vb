' Wraps the server's reply to a file upload, built either from a known file DTO or from the
' "archivoid", "archivonombre" and "archivo" keys of a response payload, after which the
' underlying response is disposed.
Imports System.Text.Json

''' <summary>
''' Representa la respuesta a una operación de subida de archivo.
''' </summary>
Public Class FileUploadResponse
    Inherits HttpResponseBase

    Public FileData As BelvevanFileDTO
    Public FileId As Guid
    Public FileName As String

    Sub New(_FileData As BelvevanFileDTO)
        MyBase.New(Nothing)

        FileData = _FileData
        FileId = FileData.Id
        FileName = FileData.Name
    End Sub

    Public Sub Iniciar(Obj As Belvevan.HttpResponseGeneric)
        If Obj.Obj_Respuesta_PN.IsNotNull Then
            ' Id and name come from their own keys, so they are set even when "archivo" is absent
            ' and FileData stays unset.
            FileId = Obj.Obj_Respuesta_PN.ReadSTR("archivoid", "").ToGUID
            FileName = Obj.Obj_Respuesta_PN.ReadSTR("archivonombre", "")
            Dim fl = Obj.Obj_Respuesta_PN.ReadProperty("archivo")
            If fl.IsNotNull Then
                FileData = New BelvevanFileDTO(fl)
            End If
        End If
    End Sub

    Public Sub New(Obj As Belvevan.HttpResponseGeneric)
        MyBase.New(Obj)

        Iniciar(Obj)
        httpResponseGeneric.Dispose()
    End Sub

End Class
