Imports System.Text.Json

''' <summary>
''' A section as the API describes it (id, titulo, iconoid, etiquetas, …). Only what the library
''' reads is kept: the icon id that makes the section's icon URL.
''' </summary>
Public Class BelvevanSectionDTO

    Public ReadOnly Property IconoID As String

    ''' <summary>A missing or null element leaves IconoID empty.</summary>
    Public Sub New(jObject As JsonElement)
        _IconoID = String.Intern(jObject.ReadSTR("iconoid", ""))
    End Sub

End Class
