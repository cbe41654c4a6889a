' Reads a data flow configuration from JSON into public fields. Labels and the name are interned,
' and IsMoney is derived from the name once the other fields are set.
Imports System.Text.Json
Public Class DataFlowConfigDTO

    Public ID As String
    Public PluralLabel As String
    Public SingularLabel As String
    Public Name As String
    Public QuickMode As Boolean
    Public AutoMode As Boolean
    Public IconURL As String
    Public Report As BelvevanReportDTO
    Public RelationField As String
    Public DataFlowField As String

    Public IsMoney As Boolean

    Public DataFlowType As DataFlowTypeE

    Public Sub New(JObject As JsonElement)
        ' String.Intern makes equal strings from many DTOs share one instance.
        Me.ID = String.Intern(JObject.ReadSTR("id", ""))
        Me.PluralLabel = String.Intern(JObject.ReadSTR("etiquetaplural", ""))
        Me.SingularLabel = String.Intern(JObject.ReadSTR("etiquetasingular", ""))
        Me.Name = String.Intern(JObject.ReadSTR("nombre", ""))
        Me.QuickMode = JObject.ReadBool("modorapido")
        Me.AutoMode = JObject.ReadBool("modoauto")
        Me.IconURL = JObject.ReadSTR("iconourl", "")
        ' Report is always constructed, even when "informe" is absent.
        Me.Report = New BelvevanReportDTO(JObject.ReadProperty("informe"))
        Me.RelationField = JObject.ReadSTR("extcamporelacion", "")
        Me.DataFlowField = JObject.ReadSTR("extcampodestinador", "")
        ' The integer read from "tipo" is converted to the enum, and its default is 0.
        Me.DataFlowType = JObject.ReadINT("tipo", 0)
        ' IsMoney becomes True when Name contains "cobro" or "pago", ignoring case. For example,
        ' "Pagos proveedor" gives True and "Entrada" leaves the default False.
        If Name.ContainsIgnoreCase("cobro") Then
            IsMoney = True
        End If
        If Name.ContainsIgnoreCase("pago") Then
            IsMoney = True
        End If
    End Sub

End Class
