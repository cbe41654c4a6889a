' Parses a query-result payload into section info, paging counters, timing, the SQL text, column
' names and rows as string dictionaries. Nothing is read when the response is not Ok or has no
' payload.
Imports System.Text.Json

Public Class IAQueryResponse
    Inherits HttpResponseBase


    ' Propiedades específicas de acceso
    Public SectionName As String
    Public SectionId As String
    Public Columns As New List(Of String)
    Public Total As Integer
    Public Page As Integer
    Public Limit As Integer
    Public TimeMs As Integer
    Public Data As New List(Of Dictionary(Of String, String))
    Public SQL As String


    Public Shared Function FromJson(json As String) As IAQueryResponse
        Return New IAQueryResponse(New HttpResponseGeneric("iaquery", json, Net.HttpStatusCode.OK, Nothing))
    End Function


    Public Sub New(obj As HttpResponseGeneric)
        MyBase.New(obj)

        If obj IsNot Nothing AndAlso obj.Ok AndAlso obj.Obj_Respuesta_PN.EsNulo = False Then
            SectionName = obj.Obj_Respuesta_PN.ReadSTR("seccion", "")
            SectionId = obj.Obj_Respuesta_PN.ReadSTR("seccionid", "")
            Total = obj.Obj_Respuesta_PN.ReadINT("total", 0)
            Page = obj.Obj_Respuesta_PN.ReadINT("pagina", 0)
            Limit = obj.Obj_Respuesta_PN.ReadINT("limite", 0)
            TimeMs = obj.Obj_Respuesta_PN.ReadINT("tiempo_ms", 0)
            SQL = obj.Obj_Respuesta_PN.ReadSTR("sql", "")

            Dim cl = obj.Obj_Respuesta_PN.ReadListSTR("columnas")
            ' Columns keeps its empty initial list when "columnas" is missing.
            If cl IsNot Nothing Then Columns = cl

            ' Parseo las lineas
            Dim dl = obj.Obj_Respuesta_PN.ReadProperty("datos")
            ' Rows are read only when "datos" is a non-empty array, so Data stays empty otherwise.
            If dl.IsNotNull AndAlso dl.ValueKind = JsonValueKind.Array AndAlso dl.GetArrayLength > 0 Then
                ' Si hay registro
                For Each row In dl.EnumerateArray
                    Dim rowValues As New Dictionary(Of String, String)
                    For Each prop In row.EnumerateObject()
                        ' Each row becomes one dictionary keyed by property name and every value
                        ' is read with GetString, so {"a":"1","b":"2"} gives a→1, b→2; a repeated
                        ' name keeps its last value.
                        rowValues(prop.Name) = prop.Value.GetString(
                        )
                    Next
                    Me.Data.Add(rowValues)
                Next
            End If
        End If
    End Sub


End Class
