''' <summary>
''' Turns an array of count results into CountResponse objects. Each CountResponse holds a data
''' section, a classification section and the CountItemResponse entries read from its "cuentas"
''' array. Parsing happens only for an Ok response whose payload is a non-empty array; otherwise
''' CountsResponse stays empty but never Nothing.
''' </summary>
Public Class CountClasificationsResponse
	Inherits HttpResponseBase
	Public CountsResponse As List(Of CountResponse) = New List(Of CountResponse)()
	Public Sub New(Obj As HttpResponseGeneric)
		MyBase.New(Obj)
		' AndAlso short-circuits, so GetArrayLength is reached only once the payload is known to
		' be present.
		If Obj IsNot Nothing AndAlso Obj.Ok AndAlso Obj.Obj_Respuesta_PN.EsNulo = False AndAlso Obj.Obj_Respuesta_PN.IsNotNull AndAlso Obj.Obj_Respuesta_PN.GetArrayLength > 0 Then
			For Each item In Obj.Obj_Respuesta_PN.EnumerateArray()
				Me.CountsResponse.Add(New CountResponse(item))
			Next
		End If
	End Sub
	Public Class CountItemResponse
		Public Count As Integer
		Private Data_SectionID As String
		Private Clasification_SectionID As String
		Private FielName As String
		Private FieldID As String
		Private FieldLabel As String
		Private FieldKeyword As String
		Public ClasificationRow As BelvevanBasicRowInfoDTO
		Public Sub New(JsonObj As Text.Json.JsonElement)
			' "cuenta" is read as text and then converted with default 0, so a missing or
			' non-numeric count gives 0.
			Count = ReadSTR(JsonObj, "cuenta").INT(0)
			ClasificationRow = New BelvevanBasicRowInfoDTO(ReadProperty(JsonObj, "datoclasificacion"))
			Data_SectionID = ReadSTR(JsonObj, "seccioniddatosindirectos")
			Clasification_SectionID = ReadSTR(JsonObj, "seccioniddatosclasificacion")
			FieldID = ReadSTR(JsonObj, "campoid")
			FieldLabel = ReadSTR(JsonObj, "campoetiqueta")
			FielName = ReadSTR(JsonObj, "camponombre")
			FieldKeyword = ReadSTR(JsonObj, "campokeyword")
		End Sub
	End Class
	Public Class CountResponse
		Public Section As BelvevanSectionDTO
		Public SectionClasification As BelvevanSectionDTO
		Public CountItems As List(Of CountItemResponse) = New List(Of CountItemResponse)()
		Public Sub New(JsonObj As Text.Json.JsonElement)
			' With On Error Resume Next, any failing statement below is skipped and construction
			' carries on. A malformed section or count entry can therefore leave Section,
			' SectionClasification or part of CountItems unset instead of raising an error.
			On Error Resume Next
			Dim JsonSecciondatos As Text.Json.JsonElement = ReadProperty(JsonObj, "secciondatos")
			Dim JsonSeccionClasificacion As Text.Json.JsonElement = ReadProperty(JsonObj, "seccionclasificacion")
			Dim JsonCount As Text.Json.JsonElement = ReadProperty(JsonObj, "cuentas")
			Me.Section = New BelvevanSectionDTO(JsonSecciondatos)
			Me.SectionClasification = New BelvevanSectionDTO(JsonSeccionClasificacion)
			' Checking IsNotNull first keeps GetArrayLength away from a missing "cuentas"
			' property.
			If JsonCount.IsNotNull Then
				If JsonCount.GetArrayLength > 0 Then
					For Each item In JsonCount.EnumerateArray()
						Me.CountItems.Add(New CountItemResponse(item))
					Next
				End If
			End If
		End Sub
	End Class

End Class
