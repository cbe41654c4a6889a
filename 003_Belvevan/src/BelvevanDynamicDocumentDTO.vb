' Builds a dynamic document from JSON. The ID, title, section ID and print flag are read directly,
' while the embedded section and the question list are built only when present, and the question
' list only when it is also non-empty.
Imports System.Text.Json
Public Class BelvevanDynamicDocumentDTO
    Implements IQuestionContainer
    Public ReadOnly Property IsPrintable As Boolean
    Public ReadOnly Property SectionID As Guid
    Public ReadOnly Property Section As BelvevanSectionDTO
    Public ReadOnly Property ID As Guid
    Public ReadOnly Property IDSTR As String
        Get
            Return Me.ID.STR
        End Get
    End Property
    Public ReadOnly Property Title As String
    Public ReadOnly Property VariableList As BelvevanVariablesListDTO Implements IQuestionContainer.VariableList
    Public Overrides Function ToString() As String
        Return Title
    End Function
    Public Sub New(JObject As JsonElement)
        _ID = JObject.ReadGuid("id")
        _Title = JObject.ReadSTR("titulo")
        _SectionID = JObject.ReadGuid("seccionid")
        _IsPrintable = JObject.ReadBool("esimpresion")
        If JObject.ReadProperty("seccion").IsNotNull Then
            _Section = New BelvevanSectionDTO(JObject.ReadProperty("seccion"))
        End If

        Dim tQuestions = JObject.ReadProperty("preguntas")
        ' VariableList stays Nothing for a missing or empty "preguntas" array, so
        ' IQuestionContainer users must check it before use.
        If tQuestions.IsNotNull AndAlso tQuestions.GetArrayLength > 0 Then
            _VariableList = New BelvevanVariablesListDTO(tQuestions)
        End If
    End Sub

End Class
