''' <summary>
''' Holds counts and byte sizes for the program, data and launcher; BytesTotales adds only the three
''' byte fields.
''' </summary>
Public Class ResumenDatos
	Public Property Versiones As Integer
	Public Property BytesPrograma As Long
	Public Property Organizaciones As Integer
	Public Property BytesDatos As Long
	Public Property Licencias As Integer
	Public Property BytesLauncher As Long

	Public ReadOnly Property BytesTotales As Long
		Get
			Return BytesPrograma + BytesDatos + BytesLauncher
		End Get
	End Property

End Class
