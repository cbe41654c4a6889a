''' <summary>
''' Pairs an earlier and a later value of one type; both properties remain writable after
''' construction.
''' </summary>
Public Class PreviousAndCurrentValue(Of TValue)
    Property Previous As TValue
    Property Current As TValue

    Public Sub New(previousValue As TValue, currentValue As TValue)
        Me.Previous = previousValue
        Me.Current = currentValue
    End Sub

End Class
