Imports System.Text.Json.Serialization

''' <summary>
''' DTO liviano para transmitir permisos.
''' Solo contiene lo necesario para que el cliente ejecute la validacion de permisos.
''' Usa nombres de propiedad cortos para minimizar el tamaño del JSON.
''' </summary>
Public Class UserPermissionsDTO

    ''' <summary>
    ''' The short names are the JSON keys; renaming one changes the key, and a reader expecting the
    ''' old key gets no value.
    ''' </summary>
    <JsonPropertyName("a1")>
    Public Property AllPermission As Boolean

    ''' <summary>
    ''' Permisos indexados por claveSeccion para O(1) lookup en el cliente.
    ''' </summary>
    <JsonPropertyName("a2")>
    Public Property BySection As New Dictionary(Of String, SectionPermissionDTO)

    ''' <summary>
    ''' A right missing from the JSON deserializes as False, so an absent key denies access.
    ''' </summary>
    Public Class SectionPermissionDTO

        ''' <summary>
        ''' Names continue from a3, so no key repeats one on the outer object.
        ''' </summary>
        <JsonPropertyName("a3")>
        Public Property Acceso As Boolean

        <JsonPropertyName("a4")>
        Public Property VerEliminados As Boolean

        <JsonPropertyName("a5")>
        Public Property VerComentarios As Boolean

        <JsonPropertyName("a6")>
        Public Property Comentar As Boolean

        <JsonPropertyName("a7")>
        Public Property Agregar As Boolean

        <JsonPropertyName("a8")>
        Public Property Modificar As Boolean

        <JsonPropertyName("a9")>
        Public Property Eliminar As Boolean

        <JsonPropertyName("a10")>
        Public Property Restaurar As Boolean

        <JsonPropertyName("a11")>
        Public Property ListaImprimir As Boolean

        <JsonPropertyName("a12")>
        Public Property ListaExportar As Boolean

        <JsonPropertyName("a13")>
        Public Property Imprimir As Boolean

    End Class

End Class
