Imports System.Text.Json

''' <summary>
''' A report's description ("informe" of a report reply, a dashboard widget or a data flow).
''' Nothing in the library reads its values yet, so none are kept; the constructor takes any
''' element, a missing one included.
''' </summary>
Public Class BelvevanReportDTO

    Public Sub New(jObject As JsonElement)
    End Sub

End Class
