
''' <summary>
''' Pairs a main row with its list rows. ToWriteOperation starts from the main row's write operation
''' and appends each list row's filtered dictionary to DataListRows in list order. The constructor
''' keeps the caller's list instance.
''' </summary>
Public MustInherit Class BelvevanRowBaseWithList(Of M As BelvevanRowBase, L As BelvevanRowBase)
	Public MainRow As M
	Public ListRows As New List(Of L)

	Public Function ToWriteOperation() As WriteOperation
		Dim _WriteOperation = MainRow.ToWriteOperation
		For Each ListRow In ListRows
			_WriteOperation.DataListRows.Add(ListRow.ToWriteOperationCompatibleDic)
		Next
		Return _WriteOperation
	End Function

	Sub New(mainRow As M, listrows As List(Of L))
		Me.MainRow = mainRow

		Me.ListRows = listrows
	End Sub
End Class
