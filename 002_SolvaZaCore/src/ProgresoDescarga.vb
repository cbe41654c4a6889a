''' <summary>
''' Reports download progress as a file number out of Total plus byte counts, and PorCiento turns
''' these into an overall percentage that counts partial progress within the current file.
''' </summary>
Public Class ProgresoDescarga
	Public Property Indice As Integer
	Public Property Total As Integer
	Public Property Archivo As String = ""
	Public Property BytesArchivo As Long
	Public Property BytesArchivoTotal As Long
	Public Property BytesHechos As Long
	Public Property BytesTotales As Long

	Public ReadOnly Property PorCiento As Integer
		Get
			If Total <= 0 Then Return 0
			Dim totalPromil As Long = Total * 1000L
			' Indice is 1-based: files before the current one count as complete. For example,
			' Total=4, Indice=2 and 50 of 200 bytes gives (1000+250)*100\4000 = 31.
			Dim hechosPromil As Long = Math.Max(0, Indice - 1) * 1000L
			If BytesArchivoTotal > 0 Then
				hechosPromil += (BytesArchivo * 1000L) \ BytesArchivoTotal
			End If
			Return CInt(Math.Min(100L, Math.Max(0L, (hechosPromil * 100L) \ totalPromil)))
		End Get
	End Property

End Class
