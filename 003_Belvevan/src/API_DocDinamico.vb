' Plain data classes that System.Text.Json maps to and from the API's JSON, with each property
' bound to the exact key in its JsonPropertyName attribute. A document record holds a list of
' variable records, and each variable points back to a report by Guid.
Imports System.Text.Json.Serialization

Public Class API_DocDinamicoC

    <JsonPropertyName("ID")>
    Public Property ID As Guid

    <JsonPropertyName("Title")>
    Public Property Title As String

    <JsonPropertyName("Category")>
    Public Property Category As String

    <JsonPropertyName("Subcategory")>
    Public Property Subcategory As String

    <JsonPropertyName("Variables")>
    Public Property Variables As List(Of API_OBJVariableC)

    Public Sub New()
    End Sub
End Class

Public Class API_OBJVariableC

    <JsonPropertyName("Label")>
    Public Property Label As String

    <JsonPropertyName("Keyword")>
    Public Property Keyword As String

    <JsonPropertyName("Info")>
    Public Property Info As String

    <JsonPropertyName("Format")>
    Public Property Format As FieldFormatE

    <JsonPropertyName("Rol")>
    Public Property Rol As RoleFieldE

    <JsonPropertyName("SectionId")>
    Public Property SectionId As String

    <JsonPropertyName("ReportID")>
    Public Property ReportID As Guid

    ''' <summary>
    ''' Deserialization calls this constructor first and then sets only the keys that are present,
    ''' so absent string keys stay empty rather than Nothing.
    ''' </summary>
    Public Sub New()
        Label = ""
        Keyword = ""
        Info = ""
        SectionId = ""
    End Sub

End Class
