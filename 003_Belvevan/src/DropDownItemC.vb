' Describes one dropdown entry as a numeric ID plus text and icon strings.
Imports System.Text.Json.Serialization

Public Class DropDownItemC
	Public ID As Integer
	Public Text, Icon As String
End Class
