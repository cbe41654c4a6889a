' Turns a report-rows payload into Rows, a dictionary of RowData keyed by each row's "id" value.
' The constructor hands the response to the base class, runs Iniciar, then disposes it, so all
' parsing must finish inside Iniciar. Iniciar reads "registros", "campos" and "camposlista",
' builds two field dictionaries once, then for each record builds its file, comment and gallery
' annotation lists and one RowData. FromJson lets raw JSON text take the same path as a live
' response.
Imports System.Net
Imports System.Text.Json

''' <summary>
''' Respuesta de la llamada API para obtener los datos de un informe
''' </summary>
Public Class RowsGetResponse : Inherits HttpResponseBase

    ' Datos de la respuesta.
    Public Rows As New Dictionary(Of String, RowData) '(key: id de la fila, value: datos de la fila)
    ''' <summary>
    ''' Wraps the text in an HttpResponseGeneric marked HttpStatusCode.OK so the ordinary
    ''' constructor and Iniciar parse it.
    ''' </summary>
    Public Shared Function FromJson(json As String) As RowsGetResponse
        Return New RowsGetResponse(New HttpResponseGeneric("data", json, HttpStatusCode.OK, 0))
    End Function
    ' Procesar y parsear la respuesta.
    Public Sub Iniciar(ByVal Obj As HttpResponseGeneric)

        ' Comprobar si no hay respuesta.
        If extensions.EsNulo(Obj.Obj_Respuesta_PN) = True Then

            ' No se puede acceder al valor de la propiedad <<Successfull>> porque todavía no se ha iniciado la respuesta
            Return

        End If
        ' Obtener los parámetros de la respuesta
        Dim param_schema_registro = Obj.Obj_Respuesta_PN.ReadProperty("registros") ' '' Datos
        Dim param_schema_campos = Obj.Obj_Respuesta_PN.ReadProperty("campos") ' '' Nombres de variables de los campos
        Dim param_schema_camposlista = Obj.Obj_Respuesta_PN.ReadProperty("camposlista") ' '' Nombres de variables de los campos de la lista

        ' Comprobar si no hay registros.
        If extensions.EsNulo(param_schema_registro) Then
            ' With no "registros" value, Rows stays empty.
            Exit Sub
        End If
        ' An empty record array also leaves Rows empty, before any field dictionary is built.
        If param_schema_registro.GetArrayLength = 0 Then
            Exit Sub
        End If

        ' Keyed by NativeName; Dictionary.Add throws ArgumentException if two fields share a
        ' NativeName.
        Dim lista_fields_maincta As New Dictionary(Of String, BelvevanFieldDTO)
        Dim lista_fields_listcta As New Dictionary(Of String, BelvevanFieldDTO)
        Dim field As BelvevanFieldDTO
        ' A missing or empty "campos" leaves the main-field dictionary empty rather than failing.
        If extensions.IsNotNull(param_schema_campos) AndAlso param_schema_campos.GetArrayLength() > 0 Then
            For Each e As JsonElement In param_schema_campos.EnumerateArray()
                field = New BelvevanFieldDTO(e)
                lista_fields_maincta.Add(field.NativeName, field)
            Next
        End If

        If extensions.IsNotNull(param_schema_camposlista) AndAlso param_schema_camposlista.GetArrayLength() > 0 Then
            For Each e As JsonElement In param_schema_camposlista.EnumerateArray()
                field = New BelvevanFieldDTO(e)
                lista_fields_listcta.Add(field.NativeName, field)
            Next
        End If

        ' Declared outside the loop and overwritten for every record.
        Dim listador_files As JsonElement = Nothing
        Dim listador_comments As JsonElement = Nothing
        Dim listador_gallery As JsonElement = Nothing
        Dim listadorfilesidgallery As JsonElement = Nothing
        ' Filas del informe
        For Each e As JsonElement In param_schema_registro.EnumerateArray()
            ' Parsear la fila.
            listador_files = e.ReadProperty("listador_archivos")
            listador_comments = e.ReadProperty("listador_comentarios")
            listador_gallery = e.ReadProperty("listador_galeria")
            listadorfilesidgallery = e.ReadProperty("listador_archivosidengaleria")
            Dim filelistadorfilesid As List(Of String) = e.ReadListSTR("listador_archivosidengaleria")
            ' The "listador" map holds the row's main values and must contain an "id" key, which
            ' becomes the row's key in Rows.
            Dim listadorcta As Dictionary(Of String, String) = e.ReadGeneric(Of Dictionary(Of String, String))("listador")
            Dim lista_listadorctamain As List(Of Dictionary(Of String, String)) = e.ReadGeneric(Of List(Of Dictionary(Of String, String)))("lista")

            'ANNOTATIONS
            Dim lista_annot_files As New List(Of BelvevanAnnotationDTO)
            Dim lista_annot_comments As New List(Of BelvevanAnnotationDTO)
            Dim lista_annot_gallery As New List(Of BelvevanAnnotationDTO)
            ' Each annotation list stays empty, never Nothing, when its array is missing or empty.
            If Extensions.IsNotNull(listador_files) AndAlso listador_files.GetArrayLength() > 0 Then
                For Each j As JsonElement In listador_files.EnumerateArray()
                    lista_annot_files.Add(New BelvevanAnnotationDTO(j))
                Next
            End If
            If Extensions.IsNotNull(listador_comments) AndAlso listador_comments.GetArrayLength() > 0 Then
                For Each j As JsonElement In listador_comments.EnumerateArray()
                    lista_annot_comments.Add(New BelvevanAnnotationDTO(j))
                Next
            End If
            If Extensions.IsNotNull(listador_gallery) AndAlso listador_gallery.GetArrayLength() > 0 Then
                For Each j As JsonElement In listador_gallery.EnumerateArray()
                    lista_annot_gallery.Add(New BelvevanAnnotationDTO(j))
                Next
            End If

            Dim entry As New RowData(listadorcta, lista_listadorctamain)
            entry.AnnotationsFiles = lista_annot_files
            entry.AnnotationsComments = lista_annot_comments
            entry.AnnotationsPublicGallery = lista_annot_gallery
            entry.AnnotationsFilesIdInPublicGallery = filelistadorfilesid
            ' Every row gets the same two dictionary instances, so changing one row's field map
            ' changes it for all rows.
            entry.MainRowFields = lista_fields_maincta
            entry.ListRowsFields = lista_fields_listcta

            ' A record without "id" raises KeyNotFoundException, and a repeated id raises
            ' ArgumentException from Add.
            Rows.Add(listadorcta("id"), entry)
        Next e
    End Sub
    Public Sub New(ByVal Obj As HttpResponseGeneric)
        MyBase.New(Obj)

        ' Parsear respuesta
        Iniciar(Obj)
        ' Disposed only after Iniciar, so later readers rely only on the objects already built.
        Obj.Dispose()
    End Sub
End Class
