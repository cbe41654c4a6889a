''' <summary>
''' Holds two file response wrappers. FileResponse indexes the "archivos" array by file Id.
''' FileSignURLPutResponse records an uploaded file's id and name and, for each image size, the
''' signed URL list the server returned, inside a StorageUploadC.
''' </summary>
Public Class FileResponse
    Inherits HttpResponseBase
    Public Files As Dictionary(Of Guid, BelvevanFileDTO) = New Dictionary(Of Guid, BelvevanFileDTO)()
    Shared Function FromJson(json As String) As FileResponse
        Return New FileResponse(New HttpResponseGeneric("archivo", json, Net.HttpStatusCode.OK, 0))
    End Function
    Public Sub New(Obj As HttpResponseGeneric)
        MyBase.New(Obj)
        If Obj.Obj_Respuesta_PN.EsNulo = False Then
            Dim JSon As Text.Json.JsonElement = ReadProperty(Obj.Obj_Respuesta_PN, "archivos")

            If JSon.EsNulo = False AndAlso JSon.GetArrayLength <> 0 Then
                For Each item In JSon.EnumerateArray
                    Dim fileDTO As New BelvevanFileDTO(item)
                    ' When two files share an Id, TryAdd keeps the first and silently drops the
                    ' later ones.
                    Me.Files.TryAdd(fileDTO.Id, fileDTO)
                Next
            End If

        End If
    End Sub

End Class

Friend Class FileSignURLPutResponse
    Inherits HttpResponseBase
    Friend StorageUpload As New StorageUploadC()
    ''' <summary>
    ''' Only the keys are iterated below. Each size is read from the property "s" plus its integer
    ''' value, so a member with value 3 would read "s3".
    ''' </summary>
    Private Shared DicExtraer As Dictionary(Of ImageSizeE, String) = New Dictionary(Of ImageSizeE, String) From {
        {ImageSizeE.Original, "s" & INT(ImageSizeE.Original).STR},
        {ImageSizeE.H100px, "s" & INT(ImageSizeE.H100px).STR},
        {ImageSizeE.H300px, "s" & INT(ImageSizeE.H300px).STR},
        {ImageSizeE.H32px, "s" & INT(ImageSizeE.H32px).STR},
        {ImageSizeE.H1080px, "s" & INT(ImageSizeE.H1080px).STR},
        {ImageSizeE.H720px, "s" & INT(ImageSizeE.H720px).STR}}
    Public Sub New(Obj As HttpResponseGeneric, _fileName As String)
        MyBase.New(Obj)
        If Obj.Obj_Respuesta_PN.EsNulo = False Then
            StorageUpload.FileId = ReadGuid(Obj.Obj_Respuesta_PN, "id")
            StorageUpload.FileName = _fileName
            For Each kvp In DicExtraer
                Dim Lista As List(Of String) = ReadListSTR(Obj.Obj_Respuesta_PN, "s" & CInt(kvp.Key))
                ' Sizes with an empty list are left out, so URLsFirmadas holds only the sizes the
                ' server actually signed.
                If Lista.IsEmpty = False Then StorageUpload.URLsFirmadas.Add(kvp.Key, Lista)
            Next
            ' Disposal happens only when the payload is present, after all reads from it are done.
            Obj.Dispose()
        End If
    End Sub
End Class
