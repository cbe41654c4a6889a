''' <summary>
''' Holds a Boolean flag plus extension, name and CRC string lists, each starting empty.
''' </summary>
Public Class RecibirArchivosC

    Public Filtrar_SubidosPorAPI As Boolean
    Public Filtrar_Extensiones As New List(Of String)
    Public Filtrar_Nombres As New List(Of String)
    Public Filtrar_CRCs As New List(Of String)


End Class
