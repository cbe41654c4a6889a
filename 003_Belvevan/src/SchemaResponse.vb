''' <summary>
'''   Respuesta de la llamada al api para obtener la estructura de los datos
''' </summary>
Public Class SchemaResponse : Inherits HttpResponseBase

    Public Sections As List(Of API_SchemaSeccionC)
    Public Reports As List(Of API_SchemaInformeC)
    Public DynamicDocuments As List(Of API_DocDinamicoC)

    Public Sub New(ByVal Obj As HttpResponseGeneric)
        MyBase.New(Obj)
        ' No ha ido bien
        If extensions.EsNulo(Obj.Obj_Respuesta_PN) = True Then
            Obj.Dispose()
            Exit Sub
        End If
        ' The raw text of each part is copied before Obj is disposed below, and deserialization
        ' then works from those strings.
        Dim data_secc As String = extensions.ReadProperty(Obj.Obj_Respuesta_PN, "Sections").GetRawText()
        Dim data_reports As String = extensions.ReadProperty(Obj.Obj_Respuesta_PN, "Reports").GetRawText()
        Dim data_dynamic_docs As String = extensions.ReadProperty(Obj.Obj_Respuesta_PN, "DynamicDocuments").GetRawText()
        Obj.Dispose()
        Sections = System.Text.Json.JsonSerializer.Deserialize(Of List(Of API_SchemaSeccionC))(data_secc)
        Reports = System.Text.Json.JsonSerializer.Deserialize(Of List(Of API_SchemaInformeC))(data_reports)
        DynamicDocuments = System.Text.Json.JsonSerializer.Deserialize(Of List(Of API_DocDinamicoC))(data_dynamic_docs)
    End Sub
End Class
