Imports System.Text.Json

''' <summary>
''' The location ("ubicacion") a report's data belongs to. Nothing in the library reads its values
''' yet, so none are kept.
''' </summary>
Public Class BelvevanLocationDTO

    Public Sub New(jObject As JsonElement)
    End Sub

End Class
