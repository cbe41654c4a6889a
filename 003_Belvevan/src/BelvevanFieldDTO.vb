Imports System.Text.Json

''' <summary>
''' A field's definition as the API sends it in "campos", "camposlista" and a report's columns:
''' keyword, formato, rol, oculta and the predefined values (predefinidos_valores / _textos /
''' _iconos) as in the field definitions the library carries, plus its native column name
''' (nombrenativo), the report data path (dato), whether its image is round (imagenredonda) and
''' its place on a form: pestana, ordenpestana, x, y, ancho, alto (the keys a form control uses).
''' </summary>
Public Class BelvevanFieldDTO

    Public ReadOnly Property Keyword As String
    Public ReadOnly Property NativeName As String
    Public ReadOnly Property Format As FieldFormatE
    Public ReadOnly Property Role As RoleFieldE
    Public ReadOnly Property ReportDato As String
    Public ReadOnly Property RoundImage As Boolean
    ''' <summary>The predefined values, with their texts and icons; empty when the field has none.</summary>
    Public ReadOnly Property DropDownItems As New List(Of DropDownItemC)
    Public ReadOnly Property Tab As String
    Public ReadOnly Property TabOrder As Integer
    Public ReadOnly Property isFieldVisible As Boolean
    Public ReadOnly Property X As Integer
    Public ReadOnly Property Y As Integer
    Public ReadOnly Property Width As Integer
    Public ReadOnly Property Height As Integer

    Public Sub New(jObject As JsonElement)
        _Keyword = String.Intern(jObject.ReadSTR("keyword", ""))
        _NativeName = String.Intern(jObject.ReadSTR("nombrenativo", ""))
        _Format = CType(jObject.ReadINT("formato", 0), FieldFormatE)
        _Role = CType(jObject.ReadINT("rol", 0), RoleFieldE)
        _ReportDato = jObject.ReadSTR("dato", "")
        _RoundImage = jObject.ReadBool("imagenredonda")
        _Tab = jObject.ReadSTR("pestana", "")
        _TabOrder = jObject.ReadINT("ordenpestana", 0)
        _isFieldVisible = Not jObject.ReadBool("oculta")
        _X = jObject.ReadINT("x", 0)
        _Y = jObject.ReadINT("y", 0)
        _Width = jObject.ReadINT("ancho", 0)
        _Height = jObject.ReadINT("alto", 0)

        ' The three lists go together by position; a text or icon missing for a value is "".
        Dim values = jObject.ReadListDirectInt("predefinidos_valores")
        Dim texts = jObject.ReadListDirectSTR("predefinidos_textos")
        Dim icons = jObject.ReadListDirectSTR("predefinidos_iconos")
        For i = 0 To values.Count - 1
            DropDownItems.Add(New DropDownItemC With {.ID = values(i), .Text = If(i < texts.Count, texts(i), ""), .Icon = If(i < icons.Count, icons(i), "")})
        Next
    End Sub

End Class
