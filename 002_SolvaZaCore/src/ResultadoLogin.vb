''' <summary>
''' Holds a login outcome: a success flag, a series string and a message.
''' </summary>
Public Class ResultadoLogin

	Public Property Correcto As Boolean
	Public Property Serie As String = ""
	Public Property Mensaje As String = ""

End Class
