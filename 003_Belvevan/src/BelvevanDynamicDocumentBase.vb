''' <summary>
''' Holds the request and last response for a dynamic document call. Each SetVariableValue overload
''' turns its value into a string before storing it in RequestParameters: dates go through
''' ToSQL_Date(False), decimals through ToJSON, and booleans, integers and GUIDs through ToString.
''' ExecuteAsync then sends those parameters through the given client, caches the reply in Response
''' and returns it. RequestParameters must be assigned before any setter or ExecuteAsync is called,
''' because none of them create it.
''' </summary>
Public MustInherit Class BelvevanDynamicDocumentBase

	Public Id As Guid
	Public Title As String
	Public RequestParameters As DynamicDocumentGetRequestParameters
	Public Response As DynamicDocumentResponse

	Public Sub SetVariableValue(_Key As String, _Value As DateOnly)
		RequestParameters.SetVariableValue(_Key, _Value.ToSQL_Date(False))
	End Sub

	Public Sub SetVariableValue(_Key As String, _Value As Boolean)
		RequestParameters.SetVariableValue(_Key, _Value.ToString)
	End Sub

	Public Sub SetVariableValue(_Key As String, _Value As Decimal)
		RequestParameters.SetVariableValue(_Key, _Value.ToJSON)
	End Sub

	Public Sub SetVariableValue(_Key As String, _Value As Integer)
		RequestParameters.SetVariableValue(_Key, _Value.ToString)
	End Sub

	Public Sub SetVariableValue(_Key As String, _Value As Guid)
		RequestParameters.SetVariableValue(_Key, _Value.ToString)
	End Sub

	Public Sub SetVariableValue(_Key As String, _Value As String)
		RequestParameters.SetVariableValue(_Key, _Value)
	End Sub

	Public Async Function ExecuteAsync(BelvevanClient As BelvevanClientC) As Task(Of DynamicDocumentResponse)
		Response = Await BelvevanClient.DynamicDocuments_ExecuteAsync(RequestParameters)
		Return Response
	End Function
End Class
