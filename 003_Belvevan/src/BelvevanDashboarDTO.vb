''' <summary>
''' Builds a read-only dashboard description from a JSON element: interned id, name and icon, its
''' size, three configuration strings, and a widget list filled from the "complementos" array.
''' </summary>
Public Class BelvevanDashboarDTO

    Public ReadOnly Property Name As String

    Public ReadOnly Property Icon As String

    Public ReadOnly Property ID As String

    Public ReadOnly Property Height As Integer

    Public ReadOnly Property Width As Integer

    ''' <summary>
    ''' The list is created empty, so it is empty rather than null when the JSON has no
    ''' "complementos" property.
    ''' </summary>
    Public ReadOnly Property Widgets As List(Of BelvevanDashboarWidgetDTO) = New List(Of BelvevanDashboarWidgetDTO)()


    Public ReadOnly Property ReportCFG As String
    Public ReadOnly Property DocCFG As String
    Public ReadOnly Property URLCFG As String


    Public Function URLIcon() As String
        Return Me.Icon
    End Function

    Public Sub New(jObject As Text.Json.JsonElement)
        Me._ID = String.Intern(ReadSTR(jObject, "id", ""))
        Me._Name = String.Intern(ReadSTR(jObject, "nombre", ""))
        Me._Icon = String.Intern(ReadSTR(jObject, "icono", ""))
        Me._Height = ReadINT(jObject, "alto", 0)
        Me._Width = ReadINT(jObject, "ancho", 0)
        ' These three configuration strings are stored as read, without interning, unlike id, name
        ' and icon.
        Me._ReportCFG = ReadSTR(jObject, "esp_inf", "")
        Me._DocCFG = ReadSTR(jObject, "esp_doc", "")
        Me._URLCFG = ReadSTR(jObject, "esp_url", "")


        ' Each array element becomes one BelvevanDashboarWidgetDTO, added in array order.
        If IsNotNull(ReadProperty(jObject, "complementos")) Then
            For Each e In ReadProperty(jObject, "complementos").EnumerateArray()
                Me.Widgets.Add(New BelvevanDashboarWidgetDTO(e))
            Next
        End If

    End Sub

End Class
