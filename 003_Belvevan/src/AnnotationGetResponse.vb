Option Explicit On
Option Infer On
Option Strict On

Imports System.Text.Json

''' <summary>
''' Respuesta devuelta al obtener las anotaciones.
''' </summary>
''' <remarks>
''' Hereda <see cref="HttpResponseBase"/>
''' </remarks>
Public Class AnnotationGetResponse
    Inherits HttpResponseBase

    ''' <summary>
    ''' Listado de anotaciones que se han obtenido.
    ''' </summary>
    Public Annotations As List(Of BelvevanAnnotationDTO)

    ''' <summary>
    ''' Constructor de la respuesta.
    ''' </summary>
    ''' <param name="obj">
    ''' Objeto con la información sobre la que se desea instanciar el objeto.
    ''' </param>
    Public Sub New(ByVal obj As HttpResponseGeneric)
        ' Annotations is created before the null check, so it is never Nothing. It stays empty
        ' when obj is Nothing or the payload array is null or empty.
        MyBase.New(obj)
        Me.Annotations = New List(Of BelvevanAnnotationDTO)
        If obj IsNot Nothing Then
            Dim annotationsJson As JsonElement = obj.Obj_Respuesta_PN
            If annotationsJson.IsNotNull AndAlso annotationsJson.GetArrayLength > 0 Then
                For Each item As JsonElement In annotationsJson.EnumerateArray
                    Me.Annotations.Add(New BelvevanAnnotationDTO(item))
                Next
            End If
        End If
        ' Disposes the caller's object once it has been read. The null-conditional call tolerates
        ' Nothing.
        obj?.Dispose()
    End Sub

End Class
