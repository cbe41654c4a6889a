Imports System.Text.Json

''' <summary>
''' Clase utilizada en los gestionadores de instancias, esta clase posee la informacion del destinador y de la seccion (destinatario) que las agrupa.
''' </summary>
Public Class DataFlowParentDTO

    Private _DataFlow As DataFlowConfigDTO

    ''' <summary>
    ''' Settable, unlike the read-only properties of DataFlowChildDTO, so callers can replace the
    ''' config after construction.
    ''' </summary>
    Public Property DataFlow() As DataFlowConfigDTO
        Get
            Return _DataFlow
        End Get
        Set(ByVal value As DataFlowConfigDTO)
            _DataFlow = value
        End Set
    End Property

    Private _Section As BelvevanSectionDTO

    Public Property Section() As BelvevanSectionDTO
        Get
            Return _Section
        End Get
        Set(ByVal value As BelvevanSectionDTO)
            _Section = value
        End Set
    End Property

    Private _OriginID As String

    Public Property OriginID() As String
        Get
            Return _OriginID
        End Get
        Set(ByVal value As String)
            _OriginID = value
        End Set
    End Property

    Private _OriginName As String

    Public Property OriginName() As String
        Get
            Return _OriginName
        End Get
        Set(ByVal value As String)
            _OriginName = value
        End Set
    End Property

    ''' <summary>
    ''' Releases the references to DataFlow and Section. OriginID and OriginName are kept.
    ''' </summary>
    Public Sub Dispose()
        Me.DataFlow = Nothing
        Me.Section = Nothing
    End Sub
    ''' <summary>
    ''' DataFlow is read from "destinador" and Section from "origenseccion". Each stays Nothing when
    ''' its key is absent or null. OriginID and OriginName come from "origenid" and "origennombre".
    ''' </summary>
    Public Sub New(JObject As JsonElement)
        Dim dataFlowJson = JObject.ReadProperty("destinador")
        Dim sectionJson = JObject.ReadProperty("origenseccion")
        If dataFlowJson.IsNotNull Then
            Me.DataFlow = New DataFlowConfigDTO(dataFlowJson)
        End If
        If sectionJson.IsNotNull Then
            Me.Section = New BelvevanSectionDTO(sectionJson)
        End If
        Me.OriginID = String.Intern(JObject.ReadSTR("origenid", ""))
        Me.OriginName = String.Intern(JObject.ReadSTR("origennombre", ""))

    End Sub
End Class
