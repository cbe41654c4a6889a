''' <summary>
''' Reads named columns from a report stored as one flat string array, where each row fills
''' consecutive slots in column-label order. The constructor maps each label to its position,
''' keeping the first index when a label repeats. CurrentRow must hold the array index where a row
''' begins, because Item and ToDic read DataArray at CurrentRow plus the column position. For
''' example, with labels A and B and CurrentRow 2, Item("B") returns DataArray(3). An unknown key
''' makes the dictionary lookup throw.
''' </summary>
Public MustInherit Class BelvevanReportDataReaderBase

    Default Public MustOverride ReadOnly Property Item(Key As String) As String
    Public MustOverride Function ToDic() As Dictionary(Of String, String)

End Class


Public Class BelvevanReportDataReaderArray
    Inherits BelvevanReportDataReaderBase

    Private _columnPosition As New Dictionary(Of String, Integer)

    Public CurrentRow As Integer
    Public DataArray As String()

    Public Sub New(reportDTO As BelvevanReportDataDTO)
        Dim columnsLabels As List(Of String) = reportDTO.ColumnsLabels
        Me.DataArray = reportDTO.ArrayRows

        For i As Integer = 0 To columnsLabels.Count - 1
            If Not _columnPosition.ContainsKey(columnsLabels(i)) Then _columnPosition.Add(columnsLabels(i), i)
        Next i
    End Sub

    Default Public Overrides ReadOnly Property Item(Key As String) As String
        Get
            Return DataArray(CurrentRow + _columnPosition(Key))
        End Get
    End Property

    Public Overrides Function ToDic() As Dictionary(Of String, String)
        Dim dic As New Dictionary(Of String, String)

        For Each keyValue As KeyValuePair(Of String, Integer) In Me._columnPosition
            dic.Add(keyValue.Key, DataArray(Me.CurrentRow + keyValue.Value))
        Next

        Return dic
    End Function

End Class
