' Reads an enumeration from JSON: the title "titulo", plus items in "valores", each mapping an
' integer "valor" to its "titulo".
Imports System.Text.Json

Public Class BelvevanEnumerationsDTO

	Public ReadOnly Property Title As String
	Public ReadOnly Property Values As New Dictionary(Of Integer, String)

	Sub New(jObject As JsonElement)
		_Title = String.Intern(jObject.ReadSTR("titulo", ""))
		Dim jsonValues = jObject.ReadProperty("valores")
		If jsonValues.IsNotNull AndAlso jsonValues.GetArrayLength() > 0 Then
			For Each itemJson In jsonValues.EnumerateArray()
				' TryAdd keeps the first title when a value repeats.
				Values.TryAdd(itemJson.ReadINT("valor", 0), itemJson.ReadSTR("titulo", ""))
			Next
		End If
		_Title = String.Intern(Me.Title)
	End Sub

End Class
