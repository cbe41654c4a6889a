''' <summary>
''' Holds a download outcome; Correcta is true only when Estado is Completa.
''' </summary>
Public Class ResultadoDescarga
	Public Property Estado As EstadoDescarga
	Public Property Fallidos As Integer
	Public Property Total As Integer
	Public Property Mensaje As String = ""

	Public ReadOnly Property Correcta As Boolean
		Get
			Return Estado = EstadoDescarga.Completa
		End Get
	End Property

End Class
