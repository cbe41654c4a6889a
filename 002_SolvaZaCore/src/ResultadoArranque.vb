''' <summary>
''' Holds the outcome of a start attempt: its state, exit code and message.
''' </summary>
Public Class ResultadoArranque
	Public Property Estado As EstadoArranque
	Public Property CodigoSalida As Integer
	Public Property Mensaje As String = ""

End Class
