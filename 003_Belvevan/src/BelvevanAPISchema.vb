''' <summary>
''' Defines the schema models that System.Text.Json fills from the API's structure payload: fields,
''' sections, reports and report columns, each property bound to its wire key by JsonPropertyName. A
''' section holds its field models in Fields, and a report holds its column models in Columns plus
''' its variables, so one deserialization of a section or report list builds the whole tree. The
''' field model also derives, without any JSON key, whether it shows in the write-operation builder,
''' and gives a readable ToString.
''' </summary>
Public Class APISchema_CampoC

    <Text.Json.Serialization.JsonPropertyName("ID")>
    Public Property ID As Guid
    <Text.Json.Serialization.JsonPropertyName("Label")>
    Public Property Label As String
    <Text.Json.Serialization.JsonPropertyName("IconId")>
    Public Property IconId As String
    <Text.Json.Serialization.JsonPropertyName("Format")>
    Public Property Format As FieldFormatE
    <Text.Json.Serialization.JsonPropertyName("Role")>
    Public Property Role As RoleFieldE
    <Text.Json.Serialization.JsonPropertyName("InternalName")>
    Public Property InternalName As String
    <Text.Json.Serialization.JsonPropertyName("Visible")>
    Public Property Visible As Boolean
    <Text.Json.Serialization.JsonPropertyName("Tab")>
    Public Property Tab As String
    <Text.Json.Serialization.JsonPropertyName("Pos")>
    Public Property Pos As String
    <Text.Json.Serialization.JsonPropertyName("NumericValidation")>
    Public Property NumericValidation As EnumCriterioValidacionCampoEE
    <Text.Json.Serialization.JsonPropertyName("LockedOnAdd")>
    Public Property LockedOnAdd As Boolean = False
    <Text.Json.Serialization.JsonPropertyName("LockedOnEdit")>
    Public Property LockedOnEdit As Boolean = False
    <Text.Json.Serialization.JsonPropertyName("Required")>
    Public Property Required As Boolean
    ''' <summary>
    ''' The wire key is "Module" but the property is Modulos, so payloads and code use different
    ''' names for the same value.
    ''' </summary>
    <Text.Json.Serialization.JsonPropertyName("Module")>
    Public Property Modulos As String
    <Text.Json.Serialization.JsonPropertyName("Keyword")>
    Public Property Keyword As String
    <Text.Json.Serialization.JsonPropertyName("RelatedSectionID")>
    Public Property RelatedSectionID As String
    <Text.Json.Serialization.JsonPropertyName("Importance")>
    Public Property Importance As Int32
    ''' <summary>
    ''' Get-only, so deserialization never sets it; it is recomputed from Format and InternalName on
    ''' each read, and the virtual check runs first. Examples: virtual "pr_total" gives False,
    ''' non-virtual "pr_total" gives True, "nombre" gives True, "precio" gives False. Non-virtual
    ''' fields need InternalName set before this is read.
    ''' </summary>
    Public ReadOnly Property ShowInWriteOperationBuilder As Boolean
        Get
            If Me.Format = FieldFormatE.virtual Then
                Return False
            ElseIf Me.InternalName.StartsWith("pr_") Then
                Return True
            ElseIf Me.InternalName = "nombre" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gives, for example, "Price - pr_price"; in VB a Nothing part concatenates as empty text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Label + " - " + InternalName
    End Function
End Class
''' <summary>
''' Section model; its Fields list is Nothing when the payload has no "Fields" key.
''' </summary>
Public Class API_SchemaSeccionC

    <Text.Json.Serialization.JsonPropertyName("ID")>
    Public Property ID As Guid
    <Text.Json.Serialization.JsonPropertyName("SectionBaseID")>
    Public Property SectionBaseID As Guid
    <Text.Json.Serialization.JsonPropertyName("Title")>
    Public Property Title As String
    <Text.Json.Serialization.JsonPropertyName("SingularLabel")>
    Public Property SingularLabel As String
    <Text.Json.Serialization.JsonPropertyName("PluralLabel")>
    Public Property PluralLabel As String
    <Text.Json.Serialization.JsonPropertyName("IsFeminineLabel")>
    Public Property IsFeminineLabel As Boolean
    <Text.Json.Serialization.JsonPropertyName("Icon")>
    Public Property Icon As Guid
    <Text.Json.Serialization.JsonPropertyName("MainTextAutomatic")>
    Public Property MainTextAutomatic As Boolean
    <Text.Json.Serialization.JsonPropertyName("MainTextLabel")>
    Public Property MainTextLabel As String
    <Text.Json.Serialization.JsonPropertyName("Table")>
    Public Property Table As String
    <Text.Json.Serialization.JsonPropertyName("Fields")>
    Public Property Fields As List(Of APISchema_CampoC)
    <Text.Json.Serialization.JsonPropertyName("Module")>
    Public Property Modulo As String
    <Text.Json.Serialization.JsonPropertyName("Keyword")>
    Public Property Keyword As String
    <Text.Json.Serialization.JsonPropertyName("ContainsList")>
    Public Property ContainsList As Boolean
    <Text.Json.Serialization.JsonPropertyName("SectionListID")>
    Public Property SectionListID As Guid

End Class

''' <summary>
''' Report model tied to a section by SectionId, with its column and variable lists.
''' </summary>
Public Class API_SchemaInformeC

    <Text.Json.Serialization.JsonPropertyName("ID")>
    Public Property ID As Guid
    <Text.Json.Serialization.JsonPropertyName("Title")>
    Public Property Title As String
    <Text.Json.Serialization.JsonPropertyName("IconID")>
    Public Property IconID As String
    <Text.Json.Serialization.JsonPropertyName("SectionId")>
    Public Property SectionId As Guid
    <Text.Json.Serialization.JsonPropertyName("Category")>
    Public Property Category As String
    <Text.Json.Serialization.JsonPropertyName("Subcategory")>
    Public Property Subcategory As String
    <Text.Json.Serialization.JsonPropertyName("Columns")>
    Public Property Columns As List(Of API_SchemaColumnasC)
    <Text.Json.Serialization.JsonPropertyName("Variables")>
    Public Property Variables As List(Of API_OBJVariableC)
    <Text.Json.Serialization.JsonPropertyName("Module")>
    Public Property Modulo As String
    <Text.Json.Serialization.JsonPropertyName("Keyword")>
    Public Property Keyword As String
    <Text.Json.Serialization.JsonPropertyName("CompatibleWithCache")>
    Public Property CompatibleWithCache As Boolean

End Class

''' <summary>
''' Report column model; unlike the field model, Role here is a plain Int32 rather than RoleFieldE.
''' </summary>
Public Class API_SchemaColumnasC

    <Text.Json.Serialization.JsonPropertyName("ID")>
    Public Property ID As Guid
    <Text.Json.Serialization.JsonPropertyName("Title")>
    Public Property Title As String
    <Text.Json.Serialization.JsonPropertyName("Data")>
    Public Property Data As String
    <Text.Json.Serialization.JsonPropertyName("Format")>
    Public Property Format As FieldFormatE
    <Text.Json.Serialization.JsonPropertyName("Role")>
    Public Property Role As Int32
    <Text.Json.Serialization.JsonPropertyName("Keyword")>
    Public Property Keyword As String

End Class
