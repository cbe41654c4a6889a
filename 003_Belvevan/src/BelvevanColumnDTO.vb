Imports System.Text.Json

''' <summary>
''' Modelo de los datos del informe en el Schema
''' </summary>
Public Class BelvevanColumnDTO
    ReadOnly Property id As Guid
    ReadOnly Property iconoid As Guid
    ReadOnly Property nombre As String
    ReadOnly Property informeid As Guid
    ReadOnly Property dato As String
    ReadOnly Property rol As Integer
    ReadOnly Property formato As EnumFormatoE

    ' Constructor vacío
    Public Sub New()
    End Sub

    ' Constructor que acepta un JsonElement
    Public Sub New(JObject As JsonElement)
        ' Writes the backing fields of the ReadOnly properties. They can only be set here.
        Me._id = JObject.ReadGuid("id")
        Me._iconoid = JObject.ReadGuid("iconoid")
        Me._nombre = JObject.ReadSTR("nombre", "")
        Me._informeid = JObject.ReadGuid("informeid")
        Me._dato = JObject.ReadSTR("dato", "")
        Me._rol = JObject.ReadINT("rol", 0)
        ' The cast does not validate the value. An integer outside EnumFormatoE keeps its raw
        ' value, and a missing "formato" becomes 0.
        Me._formato = CType(JObject.ReadINT("formato", 0), EnumFormatoE)
    End Sub
End Class
