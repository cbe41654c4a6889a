' Describes the nested shape of a JSON response: an Estado block with status code, description,
' API function and OK/error notice lists, and a Respuesta block with record rows and two lists of
' field definitions. Each row's Listador holds string values by string key.
Imports System.Text.Json

Public Class BelvevanDataResponseDTO

    Public Property Estado As EstadoDTO
    Public Property Respuesta As RespuestaDTO

    Public Class EstadoDTO
        Public Property AvisosOk As List(Of Object)
        Public Property AvisosError As List(Of Object)
        Public Property EstadoProp As String
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property FuncionApi As String
    End Class

    Public Class RespuestaDTO
        Public Property Registros As List(Of RegistroDTO)
        Public Property Campos As List(Of BelvevanFieldDTO)
        Public Property CamposLista As List(Of BelvevanFieldDTO)
    End Class

    Public Class RegistroDTO
        Public Property Listador As Dictionary(Of String, String)
        Public Property ListadorArchivosIdEnGaleria As List(Of Object)
    End Class
End Class
