''' <summary>
''' Carries the result of a version lookup: Hallada stores the found version with state Encontrada,
''' while NoReconocida and SinRed each build a new instance whose Version stays empty.
''' </summary>
Public Class ConsultaVersion
	Public Property Estado As EstadoVersion
	Public Property Version As String = ""

	Public Shared Function Hallada(version As String) As ConsultaVersion
		Return New ConsultaVersion With {.Estado = EstadoVersion.Encontrada, .Version = version}
	End Function

	Public Shared ReadOnly Property NoReconocida As ConsultaVersion
		Get
			Return New ConsultaVersion With {.Estado = EstadoVersion.NoReconocida}
		End Get
	End Property

	Public Shared ReadOnly Property SinRed As ConsultaVersion
		Get
			Return New ConsultaVersion With {.Estado = EstadoVersion.SinRed}
		End Get
	End Property

End Class
